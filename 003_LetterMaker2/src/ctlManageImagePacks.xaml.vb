' A WPF user control for editing image packs. It lists the packs in a ribbon combo box owned by
' the parent window, shows the chosen pack's images as ctlImage controls in a wrap panel, supports
' click, Ctrl and Shift selection, and adds or removes tags on the selected images. Images arrive
' on background workers, one reading files picked in a dialog and one reading entries from the
' pack's zip file. Each image is passed to the UI thread through the Dispatcher, and the shared
' _bAddingImage flag makes the worker wait until the previous image is placed.
' SetMainRibbonHandler must run first, because it fetches the ribbon controls, wires their
' handlers and fills the pack list. Switching packs goes through the combo's SelectionChanged
' handler, and SetUpTagsToImage rebuilds both tag lists after every selection or tag change.
Imports RMessageBox
Imports DevComponents.WpfRibbon
Imports System.Windows.Threading
Imports System.IO
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class ctlManageImagePacks
    Implements IDisposable

    ''' <summary>
    ''' Matches AddImageToPackFromFile, so the workers' ProgressChanged handler can queue each image
    ''' read onto the Dispatcher.
    ''' </summary>
    Public Delegate Sub LoadFileProgressChangedDelegate(ByVal ImageLoadObject As ImagePacks.CImageLoadObject, ByVal iProgress As Integer)
    Public Delegate Sub LoadPackProgressChangedDelegate(ByVal SLMImage As CSLMImage, ByVal iProgress As Integer)
    ''' <summary>
    ''' Matches WorkComplete, which is invoked on the Dispatcher when either worker finishes.
    ''' </summary>
    Public Delegate Sub WorkCompleteDelegate()
    ''' <summary>
    ''' The program-wide pack collection, taken from My.Application.ImagePacks in
    ''' SetMainRibbonHandler.
    ''' </summary>
    Private _ImagePacks As ImagePacks.CImagePacks
    ''' <summary>
    ''' The pack being edited. It is Nothing until the combo selects a pack, and again after that
    ''' pack is deleted.
    ''' </summary>
    Private _CurrentImagePack As ImagePacks.CImagePack = Nothing
    ''' <summary>
    ''' The images the user has selected, in selection order. The tag lists describe the tags on
    ''' these images.
    ''' </summary>
    Private _SelectedImages As List(Of ctlImage) = New List(Of ctlImage)
    ''' <summary>
    ''' A snapshot of the pack values that is bound to the combo. SetPackList rebuilds it after any
    ''' pack is added or removed.
    ''' </summary>
    Private _PackList As List(Of ImagePacks.CImagePack)
    Private _ParentWindow As wpfManageImagePacks = Nothing
    ''' <summary>
    ''' The anchor for Shift range selection. It is Nothing when the last plain or Ctrl click
    ''' deselected an image.
    ''' </summary>
    Private _LastSelectedImage As ctlImage = Nothing
    ''' <summary>
    ''' A new worker is created for each load and disposed in WorkComplete. WithEvents lets the
    ''' Handles clauses attach to whichever instance is currently assigned.
    ''' </summary>
    Private WithEvents _bwLoadImagesFromFile, _bwLoadImagesFromPack As BackgroundWorker
    ''' <summary>
    ''' A single progress window, created on the first load and reused. After each load it is
    ''' hidden, not closed.
    ''' </summary>
    Private _ProgressForm As wpfProgress
    ''' <summary>
    ''' The handshake between a worker and the UI thread. The worker sets it before reporting an
    ''' image and spins until AddImageToPackFromFile clears it, so at most one image is waiting to
    ''' be placed at a time.
    ''' </summary>
    Private _bAddingImage As Boolean = False
    ''' <summary>
    ''' Set while the combo is put back to the current pack, so that the handler does not treat the
    ''' change as a new choice.
    ''' </summary>
    Private _bIgnoreSelectionChange As Boolean = False
    ''' <summary>
    ''' Captured once at construction and used by SetCanModify.
    ''' </summary>
    Private _bDebbugerAttached As Boolean = False
    ''' <summary>
    ''' Recomputed by SetCanModify on each pack selection change. It enables or disables the editing
    ''' buttons.
    ''' </summary>
    Private _bCanModify As Boolean = False
    ''' <summary>
    ''' These ribbon controls belong to the parent window and are fetched in SetMainRibbonHandler.
    ''' They stay Nothing until that call.
    ''' </summary>
    Private cmdAddImageFile As ButtonDropDown
    Private cmdDeleteImagePack As ButtonDropDown
    Private cmdDeleteImageFile As ButtonDropDown
    Private cmdNewImagePack As ButtonDropDown
    Private cmdSaveImagePack As ButtonDropDown
    Private cmdShowImageName As ButtonDropDown
    Private cmbSelectImagePack As System.Windows.Controls.ComboBox
    Private chkRALRAREXImagepack As System.Windows.Controls.CheckBox
    ''' <summary>
    ''' Counts the images placed on the UI thread during the current load. The pack worker waits
    ''' until this count equals the manifest's image count.
    ''' </summary>
    Private _iUpdateCounter As Integer = 0
    ''' <summary>
    ''' True only around the combo selection made in cmdCreateNew_Click.
    ''' </summary>
    Private _bCreatingnewImagePack As Boolean = False

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Read once here, so a debugger attached later does not change the value.
        _bDebbugerAttached = Debugger.IsAttached
        ' Add any initialization after the InitializeComponent() call.

    End Sub
#Region "Properties"

    ''' <summary>
    ''' True while either loader runs, so a caller can check for work in progress before closing.
    ''' </summary>
    Friend ReadOnly Property IsBusy() As Boolean
        Get
            ' Each worker field is Nothing between loads because WorkComplete releases it.
            If _bwLoadImagesFromFile IsNot Nothing AndAlso _bwLoadImagesFromFile.IsBusy Then
                Return True
            ElseIf _bwLoadImagesFromPack IsNot Nothing AndAlso _bwLoadImagesFromPack.IsBusy Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' A cached value. Call SetCanModify first if the pack selection or the checkbox may have
    ''' changed.
    ''' </summary>
    Private ReadOnly Property CanModify() As Boolean
        Get
            Return _bCanModify
        End Get
    End Property

    ''' <summary>
    ''' Found lazily, by walking up the visual tree the first time the property is read.
    ''' </summary>
    Private ReadOnly Property ParentWindow() As wpfManageImagePacks
        Get
            If _ParentWindow Is Nothing Then
                SetParentWindow()
            End If
            Return _ParentWindow
        End Get
    End Property

    ''' <summary>
    ''' Each list entry is a TextBlock whose Tag holds the CTag, so this returns the tags behind the
    ''' selected assigned entries.
    ''' </summary>
    Private ReadOnly Property CurrentSelectedAssignedTags() As List(Of Tags.CTag)
        Get
            Return GetListBoxSelectedCTags(lbTags)
        End Get
    End Property

    Private ReadOnly Property CurrentSelectedAvailableTags() As List(Of Tags.CTag)
        Get
            Return GetListBoxSelectedCTags(lbAvailableTags)
        End Get
    End Property

    ''' <summary>
    ''' An indeterminate IsChecked (Nothing) counts as unchecked.
    ''' </summary>
    Private ReadOnly Property BSSIMagePackChecked() As Boolean
        Get
            If chkRALRAREXImagepack.IsChecked.HasValue AndAlso chkRALRAREXImagepack.IsChecked.Value Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Only requests cancellation. Each worker checks CancellationPending before its next item, and
    ''' WorkComplete still runs after the worker stops.
    ''' </summary>
    Friend Sub CancelAnyWork()
        If _bwLoadImagesFromFile IsNot Nothing AndAlso _bwLoadImagesFromFile.IsBusy Then
            _bwLoadImagesFromFile.CancelAsync()
        End If
        If _bwLoadImagesFromPack IsNot Nothing AndAlso _bwLoadImagesFromPack.IsBusy Then
            _bwLoadImagesFromPack.CancelAsync()
        End If
    End Sub
    ''' <summary>
    ''' Tests the field rather than the property. On the first call the field is Nothing, the
    ''' property finds and stores the parent, and later calls skip the block, so the handlers are
    ''' attached only once.
    ''' </summary>
    Friend Sub SetMainRibbonHandler()
        If _ParentWindow Is Nothing Then
            ' Reading ParentWindow here fills _ParentWindow through SetParentWindow.
            cmdAddImageFile = ParentWindow.cmdAddImageToPack
            cmdDeleteImageFile = ParentWindow.cmdDeleteImageFromPack
            cmdNewImagePack = ParentWindow.cmdNewImagePack
            cmbSelectImagePack = ParentWindow.cmbSelectImagePack
            cmdSaveImagePack = ParentWindow.cmdSaveImagePack
            cmdShowImageName = ParentWindow.cmdShowImageName
            cmdDeleteImagePack = ParentWindow.cmdDeleteImagePack
            chkRALRAREXImagepack = ParentWindow.chkRALRAREXImagepack
            ' The controls live in the parent window, so their routed events are wired with
            ' AddHandler instead of Handles clauses.
            cmdAddImageFile.AddHandler(ButtonDropDown.ClickEvent, New RoutedEventHandler(AddressOf cmdAddImages_Click))
            cmdDeleteImageFile.AddHandler(ButtonDropDown.ClickEvent, New RoutedEventHandler(AddressOf cmdDeleteImages_Click))
            cmdNewImagePack.AddHandler(ButtonDropDown.ClickEvent, New RoutedEventHandler(AddressOf cmdCreateNew_Click))
            cmbSelectImagePack.AddHandler(System.Windows.Controls.Primitives.Selector.SelectionChangedEvent, New SelectionChangedEventHandler(AddressOf cmbSelectImagePack_SelectionChanged))
            cmdSaveImagePack.AddHandler(ButtonDropDown.ClickEvent, New RoutedEventHandler(AddressOf cmdSaveImagePack_Click))
            cmdDeleteImagePack.AddHandler(ButtonDropDown.ClickEvent, New RoutedEventHandler(AddressOf cmdDeleteImagePack_Click))
            ' Both the checked and unchecked events go to one handler, which reapplies the display
            ' mode.
            cmdShowImageName.AddHandler(ButtonDropDown.CheckedEvent, New RoutedEventHandler(AddressOf cmdShowImageName_CheckedChanged))
            cmdShowImageName.AddHandler(ButtonDropDown.UncheckedEvent, New RoutedEventHandler(AddressOf cmdShowImageName_CheckedChanged))
            _ImagePacks = My.Application.ImagePacks
            SetPackList()

            ' With no images selected, this lists every addable tag as available and none as
            ' assigned.
            SetUpTagsToImage()
        End If
    End Sub

    Private Sub SetCanModify()
        ' A pack can be changed only when one is selected and either a debugger is attached or the
        ' RALRAREX box is unchecked. For example, with no debugger and the box checked this gives
        ' False, so all editing buttons go disabled.
        _bCanModify = (cmbSelectImagePack.SelectedItem IsNot Nothing AndAlso (_bDebbugerAttached OrElse Not (_bDebbugerAttached OrElse BSSIMagePackChecked)))
    End Sub

#Region "Tag Methods"

    ''' <summary>
    ''' Expects every selected item to be a TextBlock built by AddTagToAssignTags or
    ''' AddTagToAvailableTags, because the loop casts each one.
    ''' </summary>
    Private Function GetListBoxSelectedCTags(ByVal lb As ListBox) As List(Of Tags.CTag)
        Dim Tags As New List(Of Tags.CTag)

        For Each tb As TextBlock In lb.SelectedItems
            Tags.Add(tb.Tag)
        Next

        Return Tags
    End Function

    ''' <summary>
    ''' ImageTagNames ends as the first image's tags that every other selected image also has.
    ''' DarkenedTags collects the first image's tags that some later image lacks. Example: A has {x,
    ''' y} and B has {x}. The list starts as {x, y}, B lacks y, so y moves to DarkenedTags. x is
    ''' shown normally and y darkened. A tag that B has but A lacks is never listed as assigned.
    ''' </summary>
    Private Sub SetUpTagsToImage()
        Dim ImageTagNames As List(Of String) = New List(Of String)
        Dim DarkenedTags As List(Of String) = New List(Of String)
        lbAvailableTags.Items.Clear()
        lbTags.Items.Clear()
        ' With no selected images both name lists stay empty.
        For i As Integer = 0 To _SelectedImages.Count - 1
            Dim SLIm As CSLMImage = _SelectedImages(i).SLMImage
            If i = 0 Then
                For Each s As String In SLIm.Tags
                    ImageTagNames.Add(s)
                Next
            Else

                ' Walks backwards so that RemoveAt does not skip the entry after the one removed.
                For j As Integer = ImageTagNames.Count - 1 To 0 Step -1
                    If Not SLIm.Tags.Contains(ImageTagNames(j)) Then
                        If Not DarkenedTags.Contains(ImageTagNames(j)) Then
                            DarkenedTags.Add(ImageTagNames(j))
                        End If
                        ImageTagNames.RemoveAt(j)
                    End If
                Next
            End If
        Next

        ' The global tag list drives the order and content of both list boxes. A tag name that an
        ' image carries but TagList lacks is not shown.
        For Each TagName As String In Tags.CTags.TagList.Keys
            Dim Tag As Tags.CTag = Tags.CTags.TagList(TagName)
            If ImageTagNames.Contains(TagName) Then
                AddTagToAssignTags(Tag, False)
            ElseIf DarkenedTags.Contains(TagName) Then
                ' A partly shared tag appears in both lists: darkened under assigned and, if
                ' addable, under available, so it can be applied to the remaining images.
                AddTagToAssignTags(Tag, True)
                If Tags.CTags.TagList(TagName).IsAddable Then
                    AddTagToAvailableTags(Tag)
                End If
            Else
                If Tags.CTags.TagList(TagName).IsAddable Then
                    AddTagToAvailableTags(Tag)
                End If
            End If
        Next

        SetTagButtonEnables()
    End Sub

    ''' <summary>
    ''' Shows or hides the available list together with both headings. The assigned list box itself
    ''' stays visible.
    ''' </summary>
    Private Sub SetAvailTagsVisibilty(ByVal vis As Visibility)
        lbAvailableTags.Visibility = vis
        tbAssignedTags.Visibility = vis
        tbAvailableTags.Visibility = vis
    End Sub

    ''' <summary>
    ''' The colour shows two facts. Green shades mark addable tags and gray marks fixed ones, and
    ''' the darker shade means only some selected images carry the tag.
    ''' </summary>
    Private Sub AddTagToAssignTags(ByVal Tag As Tags.CTag, ByVal bDarken As Boolean)
        Dim tb As TextBlock = New TextBlock
        tb.Text = Tag.TagName
        tb.Tag = Tag
        lbTags.Items.Add(tb)
        If Tag.IsAddable Then
            If bDarken Then
                tb.Foreground = Brushes.Green
            Else
                tb.Foreground = Brushes.LightGreen
            End If
        Else
            If bDarken Then
                tb.Foreground = Brushes.DarkGray
            Else
                tb.Foreground = Brushes.LightGray
            End If
        End If
    End Sub

    ''' <summary>
    ''' Default tags are drawn in steel blue. SetTagButtonEnables blocks deleting them.
    ''' </summary>
    Private Sub AddTagToAvailableTags(ByVal Tag As Tags.CTag)
        Dim tb As TextBlock = New TextBlock
        tb.Text = Tag.TagName
        tb.Tag = Tag
        lbAvailableTags.Items.Add(tb)
        If Tag.IsDefaultTag Then
            tb.Foreground = Brushes.LightSteelBlue
        Else
            tb.Foreground = Brushes.White
        End If
    End Sub

#End Region
    ''' <summary>
    ''' Needs a selected pack. The pack is marked dirty as soon as files are chosen. The file worker
    ''' then reports each file, and AddImageToPackFromFile places it.
    ''' </summary>
    Private Sub AddImageToPack()
        _iUpdateCounter = 0
        Dim ofd As New Microsoft.Win32.OpenFileDialog
        ofd.Multiselect = True
        ofd.Filter = "Image Files (*.bmp, *.jpg, *.png)|*.bmp;*.jpg;*.png"
        ' ShowDialog returns a nullable Boolean. Cancelling gives False, so nothing changes.
        If ofd.ShowDialog() AndAlso ofd.FileNames.Length > 0 Then
            _CurrentImagePack.IsDirty = True
            ' The combo stays disabled until WorkComplete, so the pack cannot change during a
            ' load.
            cmbSelectImagePack.IsEnabled = False
            If _ProgressForm Is Nothing Then
                _ProgressForm = New wpfProgress(0, ofd.FileNames.Length)
            End If
            _ProgressForm.Value = 0
            _ProgressForm.Max = ofd.FileNames.Length
            _ProgressForm.Owner = _ParentWindow
            _ProgressForm.Title = "Adding Images to Pack"
            _ProgressForm.Show()
            ' A fresh worker for each load. Assigning it to the WithEvents field hooks its DoWork,
            ' ProgressChanged and RunWorkerCompleted handlers.
            _bwLoadImagesFromFile = New BackgroundWorker
            _bwLoadImagesFromFile.WorkerReportsProgress = True
            _bwLoadImagesFromFile.WorkerSupportsCancellation = True

            _bwLoadImagesFromFile.RunWorkerAsync(ofd.FileNames)
        End If

    End Sub

    ''' <summary>
    ''' Reads the pack's zip file on the pack worker. The progress maximum is the manifest's image
    ''' count, the same count the worker waits for before it finishes.
    ''' </summary>
    Private Sub LoadImagesFromPack()
        _iUpdateCounter = 0
        ' Clicks on images are blocked until WorkComplete turns hit testing back on.
        wpImages.IsHitTestVisible = False
        wpImages.Children.Clear()
        cmbSelectImagePack.IsEnabled = False
        If _ProgressForm Is Nothing Then
            _ProgressForm = New wpfProgress(0, _CurrentImagePack.Manifest.ImageList.Count)
        End If
        _ProgressForm.Title = "Loading Images From Pack"
        _ProgressForm.Owner = _ParentWindow
        _ProgressForm.Value = 0
        _ProgressForm.Max = _CurrentImagePack.Manifest.ImageList.Count
        _ProgressForm.Show()
        _bwLoadImagesFromPack = New BackgroundWorker
        _bwLoadImagesFromPack.WorkerReportsProgress = True
        _bwLoadImagesFromPack.WorkerSupportsCancellation = True

        _bwLoadImagesFromPack.RunWorkerAsync(_CurrentImagePack)
    End Sub

    ''' <summary>
    ''' Used when the pack's images are already in memory. It re-adds their existing controls
    ''' synchronously, without a worker, applying the current display mode to each.
    ''' </summary>
    Private Sub ShowImageFromPack()
        wpImages.IsHitTestVisible = False
        _bAddingImage = True
        wpImages.Children.Clear()
        For Each SLMImage As CSLMImage In _CurrentImagePack.ImageList.Values
            SetImageDisplayType(SLMImage.ImageControl)
            wpImages.Children.Add(SLMImage.ImageControl)
        Next
        _bAddingImage = False
    End Sub

    ''' <summary>
    ''' Runs on the UI thread through the Dispatcher, once for each image either worker reads.
    ''' iProgress is the worker's 1-based count.
    ''' </summary>
    Private Sub AddImageToPackFromFile(ByVal ImageLoadObject As ImagePacks.CImageLoadObject, ByVal iProgress As Integer)
        _bAddingImage = True
        ' ImageList keys are lowercase names, so lookups ignore case.
        Dim strName As String = ImageLoadObject.FileName.ToLower
        Dim SLMImage As CSLMImage
        ' A file whose name is already in the pack reuses the existing image instead of adding a
        ' duplicate, and its load object is done with.
        If _CurrentImagePack.ImageList.ContainsKey(strName) Then
            SLMImage = _CurrentImagePack.ImageList(strName)
            ImageLoadObject.Dispose()
        Else
            SLMImage = New CSLMImage(ImageLoadObject)
            ' On a name collision, appends "-2", "-3" and so on.
            InsureUniqueName(SLMImage)
            ' A load object that carries tags supplies both the image's name and its full tag
            ' list.
            If ImageLoadObject.Tags.Count > 0 Then
                SLMImage.Name = ImageLoadObject.FileName
                SLMImage.Tags.Clear()
                SLMImage.Tags.AddRange(ImageLoadObject.Tags)
            End If
            ImageLoadObject.Dispose()
            ' Additions to ImageList are made while holding a lock on the dictionary itself.
            SyncLock _CurrentImagePack.ImageList
                _CurrentImagePack.ImageList.Add(SLMImage.Name.ToLower, SLMImage)
            End SyncLock
        End If

        ' A reused image may already be shown, with its handler attached.
        If Not wpImages.Children.Contains(SLMImage.ImageControl) Then
            AddHandler SLMImage.ImageControl.MouseDown, AddressOf ctlImage_MouseDown
            SetImageDisplayType(SLMImage.ImageControl)
            wpImages.Children.Add(SLMImage.ImageControl)
        End If
        ' Keeps the newest image in view as the load goes on.
        svImages.ScrollToBottom()
        SyncLock _ProgressForm
            If _ProgressForm IsNot Nothing Then
                _ProgressForm.UpdateProgress(ImageLoadObject.FileName, iProgress)
            End If
        End SyncLock
        ' Releases the worker, which is spinning on this flag, so it reads the next item.
        _bAddingImage = False
        ' Also counts reused images, so the pack worker's wait compares images placed, not new
        ' entries.
        _iUpdateCounter += 1
    End Sub

    ''' <summary>
    ''' Example: the pack has "cat" and "cat-2" and a new image is named "Cat". "Cat-2" is tried and
    ''' found taken, because keys compare lowercase, then "Cat-3" is kept. strTempName keeps the
    ''' base name, so suffixes do not pile up.
    ''' </summary>
    Private Sub InsureUniqueName(ByVal SLMImage As CSLMImage)
        Dim i As Integer = 1
        Dim strTempName As String = SLMImage.Name
        While _CurrentImagePack.ImageList.ContainsKey(SLMImage.Name.ToLower)
            i += 1
            SLMImage.Name = strTempName & "-" & i.ToString
        End While
    End Sub

    'Button set logic
    Private Sub SetTagButtonEnables()
        ' Recomputes every tag button's state from the two list selections, the selected images
        ' and CanModify.
        Dim aSelectedTags As List(Of Tags.CTag) = CurrentSelectedAvailableTags
        Dim selectedImagePackTags As List(Of Tags.CTag) = CurrentSelectedAssignedTags
        Dim bModify As Boolean = CanModify
        cmdAdd.IsEnabled = (lbAvailableTags.SelectedItems.Count > 0 AndAlso _SelectedImages.Count > 0 AndAlso bModify)
        cmdRemove.IsEnabled = (lbTags.SelectedItems.Count > 0 AndAlso AnySelectedTagIsAddable(selectedImagePackTags) AndAlso bModify)
        ' Delete is blocked if any selected available tag is a default one.
        cmdDeleteTag.IsEnabled = (lbAvailableTags.SelectedItems.Count > 0 AndAlso Not AnySelectedTagDefault(aSelectedTags) AndAlso bModify)
        cmdAddNewTag.IsEnabled = (_SelectedImages.Count > 0 AndAlso bModify)
        ' Remove All is enabled if at least one assigned tag is addable. It never strips fixed
        ' tags.
        Dim AddableFound As Boolean = False
        For Each tb As TextBlock In lbTags.Items
            Dim Tag As Tags.CTag = tb.Tag
            If Tag.IsAddable Then
                AddableFound = True
                Exit For
            End If
        Next
        cmdRemoveAll.IsEnabled = (AddableFound AndAlso bModify)
    End Sub

    Private Function AnySelectedTagDefault(ByVal SelectedTags As List(Of Tags.CTag)) As Boolean
        For Each Tag As Tags.CTag In SelectedTags
            If Tag.IsDefaultTag Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Function AnySelectedTagIsAddable(ByVal SelectedTags As List(Of Tags.CTag)) As Boolean
        For Each Tag As Tags.CTag In SelectedTags
            If Tag.IsAddable Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Marks the pack dirty and removes the tag from each selected image. Callers then rebuild both
    ''' lists with SetUpTagsToImage.
    ''' </summary>
    Private Sub RemoveTagFromCurrentImage(ByVal Tag As Tags.CTag)
        _CurrentImagePack.IsDirty = True
        For Each Image As ctlImage In _SelectedImages
            Image.SLMImage.RemoveTag(Tag)
        Next
        lbTags.Items.Remove(Tag)
        lbAvailableTags.Items.Add(Tag)
    End Sub

    Private Sub ClearAllSelectedImages()
        ClearAllSelectedImages(True)
    End Sub
    ''' <summary>
    ''' Shift-click passes False to keep the anchor while the range is re-selected.
    ''' </summary>
    Private Sub ClearAllSelectedImages(ByVal bClearLastSelected As Boolean)
        For Each img As ctlImage In _SelectedImages
            img.Selected = False
        Next
        _SelectedImages.Clear()
        If bClearLastSelected Then
            _LastSelectedImage = Nothing
        End If
    End Sub

    Private Sub SetImageDisplayType(ByVal cImage As ctlImage)
        If cmdShowImageName.IsChecked Then
            cImage.DisplayMode = ctlImage.eDisplayMode.NameReadOnly
        Else
            cImage.DisplayMode = ctlImage.eDisplayMode.ImageOnly
        End If
    End Sub

    ''' <summary>
    ''' Adds every shown image to the selection without duplicates, then rebuilds the tags. The
    ''' anchor is left unchanged.
    ''' </summary>
    Private Sub SelectAllImages()
        For Each cImg As ctlImage In wpImages.Children
            cImg.Selected = True
            If Not _SelectedImages.Contains(cImg) Then
                _SelectedImages.Add(cImg)
            End If
        Next
        SetUpTagsToImage()
    End Sub

    ''' <summary>
    ''' After confirmation, each selected image is removed from the pack's dictionary by its
    ''' lowercased name. The first manifest entry with the same name, compared without case, is also
    ''' removed. Its control is then taken off the panel.
    ''' </summary>
    Private Sub DeleteSelected()
        If _SelectedImages.Count > 0 AndAlso RMessageBox.R.MessageBox.Show("Are you sure you wish to delete Selected Image/s?", "Confirm Deletions", eMessageBoxButtonType.YesNo, eMessageBoxImage.Warning, True) = MessageBoxResult.Yes Then
            _CurrentImagePack.IsDirty = True
            For Each cImage As ctlImage In _SelectedImages
                _CurrentImagePack.ImageList.Remove(cImage.SLMImage.Name.ToLower)
                If _CurrentImagePack.Manifest IsNot Nothing Then
                    For Each cManfiest As ImagePacks.CImageManifest In _CurrentImagePack.Manifest.ImageList
                        If cManfiest.Name.ToLower = cImage.SLMImage.Name.ToLower Then
                            ' Exit For follows at once, because changing the list further while
                            ' enumerating it would fail on the next step.
                            _CurrentImagePack.Manifest.ImageList.Remove(cManfiest)
                            Exit For
                        End If
                    Next
                End If
                wpImages.Children.Remove(cImage)
                ' Released as UnloadImages does, which walks only the images still shown.
                RemoveHandler cImage.MouseDown, AddressOf ctlImage_MouseDown
                cImage.Dispose()
            Next
            _SelectedImages.Clear()
            _LastSelectedImage = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Builds a new list each time, so the combo gets a fresh ItemsSource. Its order follows the
    ''' dictionary's values.
    ''' </summary>
    Private Sub SetPackList()
        _PackList = _ImagePacks.ImagePackList.Values.ToList
        cmbSelectImagePack.ItemsSource = _PackList
    End Sub

    ''' <summary>
    ''' Returns False when no pack is selected or Save fails. The failure box appears whatever
    ''' bShowSaveSuccess is.
    ''' </summary>
    Private Function SaveImagePack(ByVal bShowSaveSuccess As Boolean) As Boolean
        Dim bSuccess As Boolean = False
        If _CurrentImagePack IsNot Nothing Then
            ' The previous cursor override is kept and put back after the save, before any message
            ' box.
            Dim csr As Cursor = Mouse.OverrideCursor
            Mouse.OverrideCursor = Cursors.Wait
            ' ECheckSum follows the RALRAREX checkbox at the moment of saving.
            If chkRALRAREXImagepack.IsChecked.HasValue AndAlso chkRALRAREXImagepack.IsChecked.Value = True Then
                _CurrentImagePack.ECheckSum = True
            Else
                _CurrentImagePack.ECheckSum = False
            End If

            bSuccess = _CurrentImagePack.Save()
            Mouse.OverrideCursor = csr
            If bSuccess Then
                _CurrentImagePack.IsDirty = False
                If bShowSaveSuccess Then
                    RMessageBox.R.MessageBox.Show("Image Pack " & _CurrentImagePack.Name & " Saved Successfully", "Image Pack Saved", eMessageBoxButtonType.OK, eMessageBoxImage.Information, True)
                End If
            Else
                RMessageBox.R.MessageBox.Show("Image Pack " & _CurrentImagePack.Name & " Failed to Saved", "Saved Failed", eMessageBoxButtonType.OK, eMessageBoxImage.Error, True)
            End If
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Disposes each shown image control after detaching its handler, then asks the pack to drop
    ''' its images. Setting IsFullyLoaded to False makes the next selection of this pack load from
    ''' its file again if its manifest lists images.
    ''' </summary>
    Private Sub UnloadImages()
        For Each cimg As ctlImage In wpImages.Children
            RemoveHandler cimg.MouseDown, AddressOf ctlImage_MouseDown
            cimg.Dispose()
        Next
        wpImages.Children.Clear()
        If _CurrentImagePack IsNot Nothing Then
            _CurrentImagePack.IsFullyLoaded = False
            _CurrentImagePack.UnloadImages()

        End If
    End Sub

    ''' <summary>
    ''' Climbs the visual parents from this control until it finds a wpfManageImagePacks. The type
    ''' must match exactly.
    ''' </summary>
    Private Sub SetParentWindow()
        Dim obj As DependencyObject = Me
        While obj Is Nothing OrElse obj.GetType IsNot GetType(wpfManageImagePacks)
            obj = VisualTreeHelper.GetParent(obj)
        End While
        _ParentWindow = obj
    End Sub
#End Region

#Region "Worker Methods"
    ''' <summary>
    ''' Runs on the UI thread after either worker ends, including after a cancel. It re-enables the
    ''' combo, releases both workers, marks the current pack fully loaded, hides the progress window
    ''' and restores clicks on images.
    ''' </summary>
    Private Sub WorkComplete()
        cmbSelectImagePack.IsEnabled = True
        If _bwLoadImagesFromFile IsNot Nothing Then
            _bwLoadImagesFromFile.Dispose()
            _bwLoadImagesFromFile = Nothing
        End If
        If _bwLoadImagesFromPack IsNot Nothing Then
            _bwLoadImagesFromPack.Dispose()
            _bwLoadImagesFromPack = Nothing
        End If
        _CurrentImagePack.IsFullyLoaded = True
        _ProgressForm.Hide()
        wpImages.IsHitTestVisible = True
    End Sub

#End Region


#Region "Event Handleing"

    ''' <summary>
    ''' Left button only. A plain click makes this image the only selection, or deselects it if it
    ''' was already the only selection. Ctrl toggles the image. Shift selects from the anchor to
    ''' this image in panel order.
    ''' </summary>
    Private Sub ctlImage_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        If sender.GetType Is GetType(ctlImage) AndAlso e.LeftButton = MouseButtonState.Pressed Then
            Dim cImg As ctlImage = sender
            Dim bWasSelected As Boolean = _SelectedImages.Contains(cImg)
            ' Captured before the selection is cleared. A plain click on one of several selected
            ' images therefore keeps it as the sole selection instead of toggling it off.
            Dim bMulitpleSelected As Boolean = (_SelectedImages.Count > 1)
            If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
                'Adding mutiselect, if action on a selected item then toggle the selected status.
                If bWasSelected Then
                    _SelectedImages.Remove(cImg)
                    cImg.Selected = False
                    _LastSelectedImage = Nothing
                Else
                    _SelectedImages.Add(cImg)
                    cImg.Selected = True
                    _LastSelectedImage = cImg
                End If
            ElseIf Keyboard.IsKeyDown(Key.LeftShift) OrElse Keyboard.IsKeyDown(Key.RightShift) Then
                'Selecting a range of images
                'Clear Selection of non selected images in between the last and current.
                ClearAllSelectedImages(False)
                ' With no anchor, the range is just the clicked image.
                If _LastSelectedImage Is Nothing Then
                    _LastSelectedImage = cImg
                End If
                ' The indexes come from wpImages.Children, so the range follows display order.
                ' Example: anchor at 2 and click at 5 selects 2, 3, 4, 5. Click at 0 selects 2, 1,
                ' 0.
                Dim iLast As Integer = wpImages.Children.IndexOf(_LastSelectedImage)
                Dim iCurrent As Integer = wpImages.Children.IndexOf(cImg)
                Dim iStep As Integer
                If iLast <= iCurrent Then
                    iStep = 1
                Else
                    iStep = -1
                End If
                ' The anchor is not moved, so each Shift-click extends from the same image.
                For i As Integer = iLast To iCurrent Step iStep
                    cImg = wpImages.Children(i)
                    If Not _SelectedImages.Contains(cImg) Then
                        _SelectedImages.Add(cImg)
                    End If
                    cImg.Selected = True
                Next
            Else
                'We clicked on other than a range selection so clear all selected
                ClearAllSelectedImages()
                If bMulitpleSelected OrElse Not bWasSelected Then
                    _SelectedImages.Add(cImg)
                    cImg.Selected = True
                    _LastSelectedImage = cImg
                Else
                    _LastSelectedImage = Nothing
                End If

            End If
            SetUpTagsToImage()
        End If

    End Sub
    ''' <summary>
    ''' Rejects a name that is already a key in the pack list. Otherwise it adds an empty pack under
    ''' that name and selects it in the combo.
    ''' </summary>
    Private Sub cmdCreateNew_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim fNewIM As New wpfNewImagePack()
        fNewIM.Owner = Helper.FindParentOf(Of wpfManageImagePacks)(Me)
        If fNewIM.ShowDialog Then
            If _ImagePacks.ImagePackList.ContainsKey(fNewIM.ImagePackName) Then
                RMessageBox.R.MessageBox.Show("Image Pack " & fNewIM.ImagePackName & " Already Exists", "Add Failed", eMessageBoxButtonType.OK, eMessageBoxImage.Exclaimation, True)
            Else
                Dim NewImagePack As New ImagePacks.CImagePack(fNewIM.ImagePackName)
                _ImagePacks.ImagePackList.Add(fNewIM.ImagePackName, NewImagePack)
                ' SetPackList replaces ItemsSource first, so the new pack is in the list when it
                ' is selected.
                SetPackList()
                ' The flag stops SetControlsToCurrentImagePack from loading images for the new,
                ' empty pack. Setting SelectedItem raises SelectionChanged synchronously, so the
                ' flag must wrap that assignment. The pack being left is still current there, so
                ' it is offered for saving and its images are unloaded.
                _bCreatingnewImagePack = True
                'this will cause the signal of old item delete and handled in the cmbSelectImagePack_SelectionChanged
                cmbSelectImagePack.SelectedItem = NewImagePack
                _bCreatingnewImagePack = False
            End If
        End If
    End Sub

    Private Sub cmdSaveImagePack_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        SaveImagePack(True)
    End Sub

    ''' <summary>
    ''' Asks first, then removes the pack's file from the image packs folder and the pack from the
    ''' program's pack list. Clearing the combo's list raises SelectionChanged with no pack, which
    ''' disables the editing buttons and empties the tag lists.
    ''' </summary>
    Private Sub cmdDeleteImagePack_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If _CurrentImagePack IsNot Nothing AndAlso RMessageBox.R.MessageBox.Show("Are you sure you wish to delete Image Pack " & _CurrentImagePack.Name & "?", "Confirm Deletion", eMessageBoxButtonType.YesNo, eMessageBoxImage.Warning, True) = MessageBoxResult.Yes Then
            ' The selection and the shown controls are cleared first, because both refer to the
            ' pack's images.
            ClearAllSelectedImages()
            UnloadImages()
            ' A pack that was never saved may have no file.
            If _CurrentImagePack.File IsNot Nothing Then _CurrentImagePack.File.Delete()
            ' Removed by name, the key it was added under in cmdCreateNew_Click.
            _ImagePacks.ImagePackList.Remove(_CurrentImagePack.Name)
            ' With the field at Nothing, a later selection skips the save prompt and the unload
            ' for the deleted pack.
            _CurrentImagePack = Nothing
            SetPackList()
        End If
    End Sub

    Private Sub chkRALRAREXImagepack_CheckedChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' Toggles the available-tags panel between visible and collapsed.
    ''' </summary>
    Private Sub cmdAddTag_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If lbAvailableTags.Visibility = Visibility.Collapsed Then
            SetAvailTagsVisibilty(Windows.Visibility.Visible)
        Else
            SetAvailTagsVisibilty(Windows.Visibility.Collapsed)
        End If
    End Sub

    ''' <summary>
    ''' Applies each selected available tag to every selected image, then rebuilds both lists.
    ''' </summary>
    Private Sub cmdAdd_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim Tags As List(Of Tags.CTag) = CurrentSelectedAvailableTags

        For Each Tag As Tags.CTag In Tags
            AddTagToAssigned(Tag)
        Next
        SetUpTagsToImage()
    End Sub

    ''' <summary>
    ''' Marks the pack dirty and adds the tag to each selected image.
    ''' </summary>
    Private Sub AddTagToAssigned(ByVal Tag As Tags.CTag)
        _CurrentImagePack.IsDirty = True
        For Each i As ctlImage In _SelectedImages
            i.SLMImage.AddTag(Tag)
        Next
        lbAvailableTags.Items.Remove(Tag)

        ' Listed as fully shared, since AddTag was just called on every selected image.
        AddTagToAssignTags(Tag, False)

    End Sub

    Private Sub cmdRemove_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim Tags As List(Of Tags.CTag) = CurrentSelectedAssignedTags

        For Each Tag As Tags.CTag In Tags
            RemoveTagFromCurrentImage(Tag)
        Next
        SetUpTagsToImage()
    End Sub

    ''' <summary>
    ''' Walks the assigned list backwards because entries are removed by position during the loop.
    ''' Only addable tags are stripped from the selected images.
    ''' </summary>
    Private Sub cmdRemoveAll_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        _CurrentImagePack.IsDirty = True
        For i As Integer = lbTags.Items.Count - 1 To 0 Step -1
            Dim textblock As TextBlock = lbTags.Items(i)
            Dim Tag As Tags.CTag = textblock.Tag
            If Tag.IsAddable Then
                lbTags.Items.Remove(textblock)
                For Each img As ctlImage In _SelectedImages
                    img.SLMImage.RemoveTag(Tag)
                Next
            End If
            lbAvailableTags.Items.Add(Tag)
        Next
        SetUpTagsToImage()
    End Sub

    Private Sub cmdDeleteImages_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        DeleteSelected()
    End Sub

    Private Sub cmdAddImages_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        AddImageToPack()
    End Sub

    ''' <summary>
    ''' Order of steps: save prompt, unload the old pack, adopt the new one, load its images, sync
    ''' the checkbox, then recompute CanModify and the button states. A Nothing selection, as after
    ''' a pack deletion, skips straight to the button states.
    ''' </summary>
    Private Sub cmbSelectImagePack_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If Not _bIgnoreSelectionChange Then
            If cmbSelectImagePack.SelectedItem IsNot Nothing Then
                If _CurrentImagePack IsNot Nothing Then
                    If _CurrentImagePack.IsDirty Then
                        Dim sb As Text.StringBuilder = New Text.StringBuilder
                        sb.AppendLine("Changes made to current image pack are not saved").Append("Changes will be lost. Do you wish to Save changes?")
                        Dim mbr As MessageBoxResult = RMessageBox.R.MessageBox.Show(sb.ToString, "Unsaved Changes", eMessageBoxButtonType.YesNoCancel, eMessageBoxImage.Error, True)
                        Select Case mbr
                            ' No is handled like Cancel: the combo is put back instead of the
                            ' edits being discarded.
                            Case MessageBoxResult.Cancel, MessageBoxResult.No
                                _bIgnoreSelectionChange = True
                                cmbSelectImagePack.SelectedItem = _CurrentImagePack
                                _bIgnoreSelectionChange = False
                                ' The current pack stays, with its unsaved edits.
                                Exit Sub
                            Case MessageBoxResult.Yes
                                ' Yes saves without the success message, and the switch goes on.
                                SaveImagePack(False)
                        End Select
                    End If
                    ' The selected images belong to the pack being unloaded.
                    ClearAllSelectedImages()
                    UnloadImages()
                End If
                grdTags.IsEnabled = True
                _CurrentImagePack = cmbSelectImagePack.SelectedItem
                If Not _bCreatingnewImagePack Then
                    SetControlsToCurrentImagePack()


                End If
                ' The checkbox follows the new pack's ECheckSum, which SetCanModify then reads
                ' through BSSIMagePackChecked.
                chkRALRAREXImagepack.IsChecked = _CurrentImagePack.ECheckSum
            End If
            ' Runs for every change, including a change to Nothing, so the buttons always match
            ' the current state.
            SetCanModify()
            SetUpTagsToImage()
            cmdAddImageFile.IsEnabled = CanModify
            cmdDeleteImageFile.IsEnabled = CanModify
            ' Toggling names needs only a selected pack, not permission to modify it.
            cmdShowImageName.IsEnabled = (cmbSelectImagePack.SelectedItem IsNot Nothing)
            cmdDeleteImagePack.IsEnabled = CanModify
            cmdSaveImagePack.IsEnabled = CanModify


        End If
    End Sub

    ''' <summary>
    ''' A pack not yet loaded whose manifest lists images is read from its file in the background.
    ''' Otherwise any images already in memory are shown directly. An empty pack shows nothing.
    ''' </summary>
    Private Sub SetControlsToCurrentImagePack()
        If Not _CurrentImagePack.IsFullyLoaded AndAlso _CurrentImagePack.Manifest.ImageList.Count > 0 Then
            LoadImagesFromPack()
        ElseIf _CurrentImagePack.ImageList.Count > 0 Then
            ShowImageFromPack()
        End If
    End Sub

    ''' <summary>
    ''' A double-click shortcut for Add. OriginalSource is the clicked TextBlock, whose Tag holds
    ''' the CTag. Clicks on the list's blank area fail the type checks and are ignored.
    ''' </summary>
    Private Sub lbAvailableTags_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If CanModify AndAlso e.OriginalSource IsNot Nothing AndAlso e.OriginalSource.GetType Is GetType(TextBlock) Then
            Dim tx As TextBlock = e.OriginalSource
            If tx.Tag IsNot Nothing AndAlso tx.Tag.GetType Is GetType(Tags.CTag) Then
                Dim Tag As Tags.CTag = tx.Tag
                AddTagToAssigned(Tag)
                SetUpTagsToImage()
            End If
        End If
    End Sub

    ''' <summary>
    ''' A double-click shortcut for Remove. Fixed, non-addable tags are left in place.
    ''' </summary>
    Private Sub lbTags_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If CanModify AndAlso e.OriginalSource IsNot Nothing AndAlso e.OriginalSource.GetType Is GetType(TextBlock) Then
            Dim tx As TextBlock = e.OriginalSource
            If tx.Tag IsNot Nothing AndAlso tx.Tag.GetType Is GetType(Tags.CTag) Then
                Dim Tag As Tags.CTag = tx.Tag
                If Tag.IsAddable Then
                    RemoveTagFromCurrentImage(Tag)
                    SetUpTagsToImage()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reuses the new-pack naming dialog to ask for the tag name. The name is checked against the
    ''' lowercased keys of the global tag list.
    ''' </summary>
    Private Sub cmdAddNewTag_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim frmName As New wpfNewImagePack
        frmName.Title = "Enter New Tag Name"
        frmName.Owner = Helper.FindParentOf(Of wpfManageImagePacks)(Me)

        If frmName.ShowDialog Then
            If Tags.CTags.TagList.ContainsKey(frmName.ImagePackName.ToLower) Then
                RMessageBox.R.MessageBox.Show("Can not add Tag " & frmName.ImagePackName & ", it already exists.", "Tag Add Failed", eMessageBoxButtonType.OK, eMessageBoxImage.Exclaimation, True)
            Else
                Tags.CTags.AddTag(frmName.ImagePackName, False)
                SetUpTagsToImage()
            End If
        End If
    End Sub

    ''' <summary>
    ''' For each selected tag, removes its lowercased name from every image shown in the panel, not
    ''' only the selected ones, then removes it from the global tag list.
    ''' </summary>
    Private Sub cmdDeleteTag_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim SelectedTags As List(Of Tags.CTag) = CurrentSelectedAvailableTags

        For Each Tag As Tags.CTag In SelectedTags
            Dim TagName As String = Tag.TagName.ToLower
            For Each Img As ctlImage In wpImages.Children
                If Img.SLMImage.Tags.Contains(TagName) Then
                    Img.SLMImage.Tags.Remove(TagName)
                End If
            Next

            Tags.CTags.TagList.Remove(TagName)
        Next
        SetUpTagsToImage()
    End Sub

    Private Sub lbAvailableTags_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        SetTagButtonEnables()
    End Sub

    Private Sub lbTags_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        SetTagButtonEnables()
    End Sub

    ''' <summary>
    ''' Ctrl+A selects all images. Only the left Ctrl key is checked.
    ''' </summary>
    Private Sub ScrollViewer_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.A AndAlso Keyboard.IsKeyDown(Key.LeftCtrl) Then
            SelectAllImages()
        End If
    End Sub

    ''' <summary>
    ''' Reapplies the display mode to every shown image when the ribbon toggle changes.
    ''' </summary>
    Private Sub cmdShowImageName_CheckedChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        For Each cImage As ctlImage In wpImages.Children
            SetImageDisplayType(cImage)
        Next
    End Sub

    Private Sub mnuSelectAll_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        SelectAllImages()
    End Sub

    Private Sub mnuUnselectAll_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ClearAllSelectedImages()
    End Sub

    Private Sub mnuDeleteImages_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        DeleteSelected()
    End Sub

#Region "Backgroundworker Events"

    ''' <summary>
    ''' Runs off the UI thread. For each file it waits for the previous image to be placed, checks
    ''' for cancellation, then builds a load object and reports it.
    ''' </summary>
    Private Sub _bwLoadImagesFromFile_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles _bwLoadImagesFromFile.DoWork

        'Load em all
        Dim sFiles As String() = e.Argument
        For i As Integer = 0 To sFiles.Length - 1
            ' Polls every 10 ms. On the first file the flag is already clear.
            Do While _bAddingImage
                Thread.Sleep(10)
            Loop
            ' CancelAnyWork stops the load before the next file.
            If _bwLoadImagesFromFile.CancellationPending Then
                e.Cancel = True
                Exit For
            End If
            Dim sName As String = sFiles(i)
            ' Progress is the 1-based file index, not a percentage. For 3 files it reports 1, 2,
            ' 3, matching the progress form Max set to the file count. The flag is raised here,
            ' before the image is queued, and AddImageToPackFromFile lowers it once placed.
            _bAddingImage = True
            _bwLoadImagesFromFile.ReportProgress(i + 1, CSLMImage.GetImageLoadObjectFromFile(sName))
        Next
        ' The final wait keeps the worker alive until the last image is placed, so
        ' RunWorkerCompleted and WorkComplete run only after all images are shown.
        Thread.Sleep(10)
        Do While _bAddingImage
            Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Shared by both workers. Each report carries a load object in UserState and its 1-based
    ''' count, and is queued to AddImageToPackFromFile at Render priority. BeginInvoke returns at
    ''' once, so the _bAddingImage flag does the throttling.
    ''' </summary>
    Private Sub _bwLoadImagesFromFile_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles _bwLoadImagesFromFile.ProgressChanged, _bwLoadImagesFromPack.ProgressChanged
        Dim bIMDel As LoadFileProgressChangedDelegate = New LoadFileProgressChangedDelegate(AddressOf Me.AddImageToPackFromFile)
        SyncLock Dispatcher
            Dispatcher.BeginInvoke(bIMDel, DispatcherPriority.Render, e.UserState, e.ProgressPercentage)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Also shared by both workers. Invoke blocks the worker's completion until WorkComplete has
    ''' run on the UI thread.
    ''' </summary>
    Private Sub _bwLoadImagesFromFile_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles _bwLoadImagesFromFile.RunWorkerCompleted, _bwLoadImagesFromPack.RunWorkerCompleted
        Dim bWorkDone As WorkCompleteDelegate = New WorkCompleteDelegate(AddressOf Me.WorkComplete)
        Dispatcher.Invoke(bWorkDone)
    End Sub

    ''' <summary>
    ''' Opens the pack's file read-only and walks the zip entries in order with a forward-only
    ''' reader. Every entry except the manifest becomes one image report. The manifest entry's data
    ''' is read and discarded so the reader can move on to the next header.
    ''' </summary>
    Private Sub _bwLoadImagesFromPack_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles _bwLoadImagesFromPack.DoWork
        Dim iCount As Integer
        SyncLock _CurrentImagePack 'This locks out any other use.
            Using fs As New FileStream(_CurrentImagePack.File.FullName, FileMode.Open, FileAccess.Read)
                Dim ZipReader As Xceed.Zip.ReaderWriter.ZipReader = New Xceed.Zip.ReaderWriter.ZipReader(fs)
                Dim zLocalHead As Xceed.Zip.ReaderWriter.ZipItemLocalHeader
                Do
                    ' The same handshake as the file worker, polling every 2 ms.
                    Do While _bAddingImage
                        Thread.Sleep(2)
                    Loop
                    ' CancelAnyWork stops the read before the next image.
                    If _bwLoadImagesFromPack.CancellationPending Then
                        e.Cancel = True
                        Exit Do
                    End If
                    zLocalHead = ZipReader.ReadItemLocalHeader()
                    ' The entry name is compared exactly against the manifest path, including
                    ' case.
                    If zLocalHead IsNot Nothing AndAlso zLocalHead.FileName <> "\Manifest.xml" Then
                        iCount += 1
                        _bAddingImage = True
                        ' The load object is built here on the worker, reading the entry's data
                        ' before the next header is read. The pack's ECheckSum setting is passed
                        ' along.
                        _bwLoadImagesFromPack.ReportProgress(iCount, CSLMImage.GetImageLoadObjectFromPack(ZipReader, _CurrentImagePack.ECheckSum))
                    Else
                        ' VB array bounds are inclusive, so the buffer holds iSize + 1 bytes while
                        ' each read asks for iSize.
                        Dim iSize As Integer = 50000
                        Dim buffer() As Byte = New Byte(iSize) {}
                        ' The loop body is empty: each call consumes data until the entry is
                        ' exhausted and the call returns 0.
                        While ZipReader.ReadItemData(buffer, 0, iSize) <> 0

                        End While

                    End If
                Loop Until zLocalHead Is Nothing

                ' Keeps the pack locked and the zip stream open until the UI thread has placed as
                ' many images as the manifest lists, because placement is queued through the
                ' Dispatcher and lags behind the reads. A cancelled read placed fewer and does not wait.
                Do While Not _iUpdateCounter = _CurrentImagePack.Manifest.ImageList.Count AndAlso Not e.Cancel
                    Thread.Sleep(10)
                Loop
                zLocalHead = Nothing
                ZipReader.Dispose()
            End Using
        End SyncLock

    End Sub

#End Region

#End Region
    Private disposedValue As Boolean

    ''' <summary>
    ''' Unloads the shown images, then drops this control's references to shared state. The pack
    ''' collection itself is left intact. disposedValue makes a second call do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                UnloadImages()
                _CurrentImagePack = Nothing
                _ImagePacks = Nothing
                _LastSelectedImage = Nothing
                _PackList.Clear()
                _PackList = Nothing
                _ParentWindow = Nothing
                _ProgressForm = Nothing
                _SelectedImages.Clear()
                _SelectedImages = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
