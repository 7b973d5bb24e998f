' Lets the user narrow the images in the installed image packs by a breadcrumb path of tags, loads
' the matching images into a wrap panel on a background worker, and passes the chosen ones on
' through the ImageDoubleClicked event. On load, one checkbox per pack and an "All" root crumb are
' created. Any change to a pack checkbox or to the crumb rebuilds the next row of tags and the
' list of matching files (_ImageManList). Show Images starts a worker that groups those files by
' pack and has each pack load them. Each progress report is sent through the Dispatcher to insert
' one image control at its sorted position. The mouse handlers and the add button share the
' selection state in _SelectedImages and _LastSelectedImage.
Imports LetterMaker2.ImagePacks
Imports LetterMaker2.Tags
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Windows.Media.Effects
Imports System.ComponentModel
Imports DevComponents.WpfRibbon
Imports System.Windows.Input
Public Class ctlSelectImages
    Implements IDisposable
    ''' <summary>
    ''' Delegate types that let the worker's progress and completion handlers run
    ''' AddImageToPackFromFile and WorkComplete through the Dispatcher.
    ''' </summary>
    Public Delegate Sub LoadFileProgressChangedDelegate(ByVal ImageLoadObject As CImageLoadObject, ByVal iProgress As Integer)
    Public Delegate Sub LoadPackProgressChangedDelegate(ByVal SLMImage As CSLMImage, ByVal iProgress As Integer)
    Public Delegate Sub WorkCompleteDelegate()

    Friend Enum eSortDirection As Integer
        Up = 0
        Down = 1
    End Enum

    ''' <summary>
    ''' Chooses the order GetInsertIndex keeps in the panel; Size is the starting value.
    ''' </summary>
    Friend Enum eSortType As Integer
        ImageName = 0
        Size = 1
    End Enum

    ''' <summary>
    ''' The "All" crumb, created once and compared by reference. GetCrumItems stops at it, so it
    ''' adds no tag to the path, and CreateTagList treats it as matching every image.
    ''' </summary>
    Private _RootItem As CTagCrunItem
    ''' <summary>
    ''' WithEvents makes the Handles clauses attach to whichever instance is assigned here, so each
    ''' fresh worker made by LoadImagesFromPacks gets the DoWork, ProgressChanged and
    ''' RunWorkerCompleted handlers.
    ''' </summary>
    Private WithEvents _bwLoadImagesFromPack As BackgroundWorker
    Private _ProgressForm As wpfProgress
    Private _ParentWindow As DependencyObject = Nothing

    ''' <summary>
    ''' Keyed by manifest FileName, so a file name present in two checked packs is kept once, from
    ''' the first pack in checkbox order. The worker reads it under SyncLock.
    ''' </summary>
    Private _ImageManList As New SortedList(Of String, CImageToLoad)
    Private _SelectedImages As New List(Of ctlImage)
    Private _LastSelectedImage As ctlImage = Nothing
    ''' <summary>
    ''' Lower-cased tag names from the first crumb under the root down to the selected crumb; the
    ''' root itself is never included.
    ''' </summary>
    Private _SelectedCrumItems As New List(Of String)
    Private _eSortType As eSortType = eSortType.Size
    Private _eSortDirection As eSortDirection = eSortDirection.Down
    ''' <summary>
    ''' True while AddImageToPackFromFile inserts an image; its value is handed to each pack's
    ''' LoadSelectedImagesAsync.
    ''' </summary>
    Private _bAddingImage As Boolean = False
    Public Event ImageDoubleClicked As EventHandler(Of ImageDoubleClickArgs)

    ''' <summary>
    ''' Climbs the visual tree until GetParent returns Nothing, so oLast ends on the topmost visual
    ''' ancestor, which becomes the progress form's owner. If the control has no parent, the owner
    ''' is the control itself.
    ''' </summary>
    Private Sub SetParentWindow()
        Dim oLast As DependencyObject = Me
        Dim oDO As DependencyObject = Me
        Do While oDO IsNot Nothing
            oDO = VisualTreeHelper.GetParent(oLast)
            If oDO IsNot Nothing Then oLast = oDO
        Loop
        _ParentWindow = oLast
    End Sub

    ''' <summary>
    ''' Boxes start checked, and IsChecked is set before the handlers are attached, so filling the
    ''' list triggers no rebuild. The pack is kept in Tag, where CreateTagList and CreateImageList
    ''' read it back.
    ''' </summary>
    Private Sub FillImagePacks()

        For Each oImagePack In My.Application.ImagePacks.ImagePackList.Values
            Dim chImagePack As New CheckBox
            Dim oText As New TextBlock
            chImagePack.IsChecked = True
            oText.Text = oImagePack.Name
            chImagePack.Content = oText
            AddHandler chImagePack.Checked, AddressOf CheckBox_CheckedChanged
            AddHandler chImagePack.Unchecked, AddressOf CheckBox_CheckedChanged
            chImagePack.Tag = oImagePack
            lbImagePacksToUse.Items.Add(chImagePack)
        Next
    End Sub
    ''' <summary>
    ''' When the root is already selected, setting SelectedItem again would change nothing, so the
    ''' list is rebuilt directly. Otherwise the rebuild is left to the selection change, which
    ''' cbTags_SelectionChanged handles by calling CreateTagList.
    ''' </summary>
    Private Sub FillFirstRowTags()
        If _RootItem Is Nothing Then
            _RootItem = New CTagCrunItem(Nothing, Nothing)
            _RootItem.Header = "All"
            cbTags.Items.Add(_RootItem)
        End If
        If cbTags.SelectedItem Is _RootItem Then
            CreateTagList(_RootItem)
        Else
            cbTags.SelectedItem = _RootItem
        End If
    End Sub
    Private Sub CreateRootTagList()
        CreateTagList(_RootItem)
    End Sub

    ''' <summary>
    ''' Builds the child crumbs of SelectedCrumItem from every tag found on images that carry the
    ''' crumb's tag. Tags already on the path are left out. Below the top level, only tags also
    ''' listed among the parent crumb's children are kept. Example: with images tagged {dog, pet}
    ''' and {cat, pet} and the path All &gt; pet, the candidates are cat and dog, because pet is on
    ''' the path.
    ''' </summary>
    Private Sub CreateTagList(ByVal SelectedCrumItem As CTagCrunItem)
        SelectedCrumItem.Items.Clear()
        SelectedCrumItem.ChildTagList.Clear()
        Dim SupplimentalList As New List(Of String)
        ' Must run before the loop, because the filter below and CreateImageList both read
        ' _SelectedCrumItems.
        SetCrumSelectedList()

        For Each oCheck As CheckBox In lbImagePacksToUse.Items
            If oCheck.IsChecked Then
                Dim oImagePack As CImagePack = oCheck.Tag

                For Each oManifest In oImagePack.Manifest.ImageList
                    ' The root lets every manifest through. Other crumbs need an exact match with
                    ' the lower-cased tag name, so a manifest tag written with capitals is not
                    ' matched here.
                    If SelectedCrumItem Is _RootItem OrElse oManifest.TagList.Contains(SelectedCrumItem.ImageTag.TagName.ToLower) Then
                        For Each sTag As String In oManifest.TagList
                            If Not SupplimentalList.Contains(sTag) AndAlso Not _SelectedCrumItems.Contains(sTag.ToLower) Then
                                If SelectedCrumItem.ParentCrumItem Is Nothing Then
                                    SupplimentalList.Add(sTag)
                                Else
                                    Dim bFound As Boolean = False
                                    ' Comparison here ignores case, unlike the Contains checks
                                    ' above.
                                    For Each oCTag As CTag In SelectedCrumItem.ParentCrumItem.ChildTagList
                                        If oCTag.TagName.ToLower = sTag.ToLower Then
                                            bFound = True
                                            Exit For
                                        End If
                                    Next
                                    If bFound Then SupplimentalList.Add(sTag)
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        Next

        ' Candidates are added to the crumb in alphabetical order. Names that CTags.GetTag cannot
        ' resolve are dropped.
        SupplimentalList.Sort()
        For Each sTag As String In SupplimentalList
            Dim oCTag As CTag = CTags.GetTag(sTag)
            If oCTag IsNot Nothing Then
                SelectedCrumItem.ChildTagList.Add(oCTag)
            End If
        Next
        SelectedCrumItem.LoadChildList()
        If SelectedCrumItem IsNot Nothing Then
            CreateImageList(SelectedCrumItem)
        End If

    End Sub
    ''' <summary>
    ''' An image qualifies when the number of crumb names matching its known tags equals the path
    ''' length. Example: path pet &gt; dog gives ["pet","dog"]. Tags {dog, pet, brown} count 2 and
    ''' qualify; {pet, cat} counts 1 and does not. With an empty path, the count is 0 for every
    ''' image, so all images qualify.
    ''' </summary>
    Private Sub CreateImageList(ByVal SelectedCrumItem As CTagCrunItem)
        _ImageManList.Clear()
        For Each oCheck As CheckBox In lbImagePacksToUse.Items
            If oCheck.IsChecked Then
                Dim oImagePack As CImagePack = oCheck.Tag
                For Each oManifest In oImagePack.Manifest.ImageList
                    Dim iCount As Integer = 0
                    For Each sTag As String In oManifest.TagList
                        Dim oCTag As CTag = CTags.GetTag(sTag)
                        If oCTag IsNot Nothing Then
                            For Each sCrumItem As String In _SelectedCrumItems
                                If SelectedCrumItem.ImageTag Is Nothing OrElse (SelectedCrumItem.ImageTag IsNot Nothing AndAlso oCTag.TagName.ToLower = sCrumItem.ToLower) Then
                                    ' Once a file name is in the list from an earlier pack,
                                    ' matches in later packs no longer count, so the first pack
                                    ' keeps it.
                                    If Not _ImageManList.ContainsKey(oManifest.FileName) Then
                                        iCount += 1
                                    End If
                                End If
                            Next
                        End If
                    Next
                    If iCount = _SelectedCrumItems.Count Then
                        If Not _ImageManList.ContainsKey(oManifest.FileName) Then
                            _ImageManList.Add(oManifest.FileName, New CImageToLoad(oImagePack, oManifest))
                        End If
                    End If
                Next
            End If
        Next
        ' Shows how many images would load; nothing is loaded until Show Images.
        tbImagesFound.Text = _ImageManList.Count.ToString
    End Sub
    Private Sub SetCrumSelectedList()
        _SelectedCrumItems.Clear()
        If cbTags.SelectedItem IsNot Nothing Then
            GetCrumItems(_SelectedCrumItems, cbTags.SelectedItem)
        End If
    End Sub
    ''' <summary>
    ''' Recurses toward the root, inserting each tag at index 0, so the list reads from the top of
    ''' the path down to the selected crumb.
    ''' </summary>
    Private Sub GetCrumItems(ByVal CrumList As List(Of String), ByVal CrumItem As CTagCrunItem)
        If CrumItem IsNot _RootItem Then
            CrumList.Insert(0, CrumItem.ImageTag.TagName.ToLower)
            If CrumItem.ParentCrumItem IsNot Nothing Then
                GetCrumItems(CrumList, CrumItem.ParentCrumItem)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Disposes the displayed controls before asking each pack to release its images, and detaches
    ''' the MouseDown handler first.
    ''' </summary>
    Private Sub UnloadImages()
        For Each oImage As ctlImage In wpImages.Children
            RemoveHandler oImage.MouseDown, AddressOf ctlImage_MouseDown
            oImage.Dispose()
        Next
        wpImages.Children.Clear()
        For Each oPack In My.Application.ImagePacks.ImagePackList.Values
            oPack.UnloadImages()
        Next
    End Sub
    Private Sub LoadImagesFromPacks()
        ' A load still running keeps its worker and its images; a second press waits for it.
        If _bwLoadImagesFromPack IsNot Nothing AndAlso _bwLoadImagesFromPack.IsBusy Then Exit Sub
        UnloadImages()
        ' Blocks clicks while images are being inserted and indexes shift; WorkComplete turns hit
        ' testing back on.
        wpImages.IsHitTestVisible = False
        wpImages.Children.Clear()
        ' The progress form is created once and reused, so Max is reset on every run to the
        ' current number of matching files.
        If _ProgressForm Is Nothing Then
            _ProgressForm = New wpfProgress(0, _ImageManList.Count)
        End If
        _ProgressForm.Title = "Loading Images From Pack"
        _ProgressForm.Owner = _ParentWindow
        _ProgressForm.Value = 0
        _ProgressForm.Max = _ImageManList.Count
        _ProgressForm.Show()

        ' A new worker is made for each run; being WithEvents, it is wired up as soon as it is
        ' assigned.
        _bwLoadImagesFromPack = New BackgroundWorker
        _bwLoadImagesFromPack.WorkerReportsProgress = True
        _bwLoadImagesFromPack.WorkerSupportsCancellation = True
        _bwLoadImagesFromPack.RunWorkerAsync()
    End Sub
    ''' <summary>
    ''' Runs on the UI thread through Dispatcher.Invoke from RunWorkerCompleted.
    ''' </summary>
    Private Sub WorkComplete()
        _ProgressForm.Hide()
        svImages.ScrollToTop()
        wpImages.IsHitTestVisible = True
    End Sub
    ''' <summary>
    ''' Runs on the UI thread once per progress report, queued at Render priority. It shows the file
    ''' name on the progress form, builds the image, and inserts its control at the position
    ''' required by the current sort.
    ''' </summary>
    Private Sub AddImageToPackFromFile(ByVal ImageLoadObject As CImageLoadObject, ByVal iProgress As Integer)
        Dim SLMImage As CSLMImage
        _bAddingImage = True
        SyncLock _ProgressForm
            If _ProgressForm IsNot Nothing Then
                _ProgressForm.UpdateProgress(ImageLoadObject.FileName, iProgress)
            End If
        End SyncLock
        SLMImage = New CSLMImage(ImageLoadObject)
        ' When the load object carries tags, the name becomes the file name and the tags are
        ' replaced; otherwise the CSLMImage keeps its own values.
        If ImageLoadObject.Tags.Count > 0 Then
            SLMImage.Name = ImageLoadObject.FileName
            SLMImage.Tags.Clear()
            SLMImage.Tags.AddRange(ImageLoadObject.Tags)
        End If

        AddHandler SLMImage.ImageControl.MouseDown, AddressOf ctlImage_MouseDown
        AddHandler SLMImage.ImageControl.MouseDoubleClick, AddressOf ctlImage_MouseDoubleClick
        SetImageDisplayType(SLMImage.ImageControl)
        wpImages.Children.Insert(GetInsertIndex(SLMImage), SLMImage.ImageControl)
        svImages.ScrollToBottom()
        _bAddingImage = False
    End Sub

    ''' <summary>
    ''' Uses a linear scan over the panel. For Size, order is by area ascending, then by name within
    ''' equal areas; for ImageName, order is by name only. Any other sort type inserts at 0.
    ''' </summary>
    Private Function GetInsertIndex(ByVal NewSLMImage As CSLMImage) As Integer
        Dim iNewTagSize As Integer
        Dim iReturnValue As Integer = 0
        iNewTagSize = NewSLMImage.AreaSize
        Select Case _eSortType
            Case eSortType.ImageName
                Return GetNameInsertIndex(NewSLMImage, 0, wpImages.Children.Count, iNewTagSize, False)
            Case eSortType.Size
                Return GetSizeInsertIndex(NewSLMImage, 0, wpImages.Children.Count, iNewTagSize)
        End Select

        Return iReturnValue
    End Function

    ''' <summary>
    ''' Advances past smaller areas and stops at the first larger one. On an equal area, it hands
    ''' over to the name scan, limited to that run of equal areas. Example: areas [100,200,200,400]
    ''' with names at 200 "a","c" and a new 200 named "b". The scan reaches index 1, "b" follows "a"
    ''' so it moves to 2, then "b" precedes "c", so it returns 2.
    ''' </summary>
    Private Function GetSizeInsertIndex(ByVal NewSLMImage As CSLMImage, ByVal iStartIndex As Integer, ByVal iEndIndex As Integer, ByVal iNewTagSize As Integer) As Integer
        Dim bDoneChecking As Boolean
        Dim iNextIndex As Integer
        Dim iAreaSize As Integer
        Dim oCSLMImage As CSLMImage
        iNextIndex = iStartIndex
        bDoneChecking = False
        Do
            If iNextIndex >= iEndIndex Then
                bDoneChecking = True
            Else
                oCSLMImage = DirectCast(wpImages.Children.Item(iNextIndex), ctlImage).SLMImage
                iAreaSize = oCSLMImage.AreaSize
                If iAreaSize = iNewTagSize Then
                    iNextIndex = GetNameInsertIndex(NewSLMImage, iNextIndex, iEndIndex, iNewTagSize, True)
                    bDoneChecking = True
                ElseIf iAreaSize > iNewTagSize Then
                    bDoneChecking = True
                Else
                    iNextIndex += 1
                End If
            End If
        Loop Until bDoneChecking
        Return iNextIndex
    End Function
    ''' <summary>
    ''' Moves forward while the new name sorts after the existing one, using String.Compare. It
    ''' stops at an equal name, so the new image goes before an existing image with the same name.
    ''' With bCheckForSizeChange, it also stops where the area changes.
    ''' </summary>
    Private Function GetNameInsertIndex(ByVal NewSLMImage As CSLMImage, ByVal iStartIndex As Integer, ByVal iEndIndex As Integer, ByVal iNewTagSize As Integer, ByVal bCheckForSizeChange As Boolean) As Integer
        Dim bDoneChecking As Boolean
        Dim iNextIndex As Integer
        Dim iAreaSize As Integer
        Dim oCSLMImage As CSLMImage
        Dim iRet As Integer
        iNextIndex = iStartIndex
        bDoneChecking = False
        Do
            If iNextIndex >= iEndIndex Then
                bDoneChecking = True
            Else
                oCSLMImage = DirectCast(wpImages.Children.Item(iNextIndex), ctlImage).SLMImage
                iAreaSize = oCSLMImage.AreaSize
                If iAreaSize <> iNewTagSize AndAlso bCheckForSizeChange Then
                    bDoneChecking = True
                Else
                    iRet = String.Compare(NewSLMImage.Name, oCSLMImage.Name)
                    If iRet = 0 Then
                        bDoneChecking = True
                    ElseIf iRet > 0 Then
                        bDoneChecking = False
                        iNextIndex += 1
                    Else
                        bDoneChecking = True
                    End If
                End If
            End If
        Loop Until bDoneChecking
        Return iNextIndex
    End Function

    ''' <summary>
    ''' Avoids duplicates in the list and leaves the Shift anchor unchanged.
    ''' </summary>
    Private Sub SelectAllImages()
        For Each oImage As ctlImage In wpImages.Children
            oImage.Selected = True
            If Not _SelectedImages.Contains(oImage) Then _SelectedImages.Add(oImage)
        Next
    End Sub
    ''' <summary>
    ''' The exact type test means only ctlImage itself, not a subclass, raises ImageDoubleClicked.
    ''' </summary>
    Private Sub ctlImage_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        If sender.GetType Is GetType(ctlImage) Then
            Dim imgSender As ctlImage = CType(sender, ctlImage)
            Dim oArgs As New ImageDoubleClickArgs(imgSender)
            RaiseEvent ImageDoubleClicked(Me, oArgs)
            If oArgs.RemoveFromList Then
                MessageBox.Show("Hello")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Ctrl toggles one image and moves or clears the anchor. Shift selects everything between the
    ''' anchor and the clicked image, inclusive. A plain click selects only the clicked image.
    ''' Example: anchor at index 5, Shift-click on 2 gives step -1 and selects 5, 4, 3, 2.
    ''' </summary>
    Private Sub ctlImage_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        If sender.GetType Is GetType(ctlImage) AndAlso e.LeftButton = Input.MouseButtonState.Pressed Then
            Dim bMultiSelect As Boolean
            Dim bIsSelected As Boolean
            Dim imgSender As ctlImage = CType(sender, ctlImage)
            bIsSelected = _SelectedImages.Contains(imgSender)
            ' Read before any clearing, so the plain-click branch still knows whether several
            ' images were selected.
            bMultiSelect = _SelectedImages.Count > 1
            If (Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl)) Then
                If bIsSelected Then
                    _SelectedImages.Remove(imgSender)
                    imgSender.Selected = False
                    _LastSelectedImage = Nothing
                Else
                    _SelectedImages.Add(imgSender)
                    imgSender.Selected = True
                    _LastSelectedImage = imgSender
                End If
            ElseIf (Keyboard.IsKeyDown(Key.LeftShift) OrElse Keyboard.IsKeyDown(Key.RightShift)) Then
                ' Keeps the anchor, so further Shift clicks still pivot on the same image.
                ClearAllSelectedImages(False)
                ' An anchor no longer shown, after a reload or a new tag path, is replaced too.
                If _LastSelectedImage Is Nothing OrElse Not wpImages.Children.Contains(_LastSelectedImage) Then _LastSelectedImage = imgSender
                Dim iLastIndex As Integer = wpImages.Children.IndexOf(_LastSelectedImage)
                Dim iNewIndex As Integer = wpImages.Children.IndexOf(imgSender)
                Dim iStep As Integer
                If iLastIndex <= iNewIndex Then
                    iStep = 1
                Else
                    iStep = -1
                End If
                For iCounter As Integer = iLastIndex To iNewIndex Step iStep
                    imgSender = CType(wpImages.Children(iCounter), ctlImage)
                    If Not _SelectedImages.Contains(imgSender) Then _SelectedImages.Add(imgSender)
                    imgSender.Selected = True
                Next
            Else
                ClearAllSelectedImages()
                ' Clicking the only selected image deselects it and drops the anchor. If several
                ' were selected, the click narrows the selection to this image.
                If bMultiSelect OrElse Not bIsSelected Then
                    _SelectedImages.Add(imgSender)
                    imgSender.Selected = True
                    _LastSelectedImage = imgSender
                Else
                    _LastSelectedImage = Nothing
                End If
            End If

        End If
    End Sub
    ''' <summary>
    ''' Default overload clears the Shift anchor along with the selection.
    ''' </summary>
    Private Sub ClearAllSelectedImages()
        ClearAllSelectedImages(True)
    End Sub
    Private Sub ClearAllSelectedImages(bClearLastSelected As Boolean)
        For Each oImage As ctlImage In _SelectedImages
            oImage.Selected = False
        Next
        _SelectedImages.Clear()
        If bClearLastSelected Then
            _LastSelectedImage = Nothing
        End If
    End Sub


#Region "Event Handlers"
    ''' <summary>
    ''' Skipped during check all or uncheck all, which rebuild once at the end.
    ''' </summary>
    Private Sub CheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If _bIgnoreCheckChanged = False Then
            FillFirstRowTags()
        End If
    End Sub
    ''' <summary>
    ''' Images are removed and the child tags and match count rebuilt; images reappear only through
    ''' Show Images.
    ''' </summary>
    Private Sub cbTags_SelectionChanged(ByVal sender As System.Object, ByVal e As DevComponents.WpfRibbon.CrumbBarSelectionChangedEventArgs)
        wpImages.Children.Clear()
        CreateTagList(cbTags.SelectedItem)
    End Sub
    Private Sub cmdShowImages_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        LoadImagesFromPacks()
    End Sub
    ''' <summary>
    ''' Packs come from My.Application at run time, so nothing is filled in the designer. Packs must
    ''' be filled before the tags, because the tag list reads the checkboxes.
    ''' </summary>
    Private Sub ctlSelectImages_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        If DesignerProperties.GetIsInDesignMode(Me) = False Then
            FillImagePacks()
            FillFirstRowTags()
            SetParentWindow()
        End If

    End Sub
    Private Sub svImages_KeyUp(ByVal sender As System.Object, ByVal e As KeyEventArgs)

        ' Ctrl+A is tested on KeyUp using the live Ctrl key state.
        If e.Key = Key.A AndAlso (Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl)) Then
            SelectAllImages()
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
    ''' Raises ImageDoubleClicked for each selected image in panel order, then deselects it. The
    ''' anchor is kept.
    ''' </summary>
    Private Sub cmdAddImages_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim oArgs As ImageDoubleClickArgs
        For Each oImage As ctlImage In wpImages.Children
            If oImage.Selected Then
                oArgs = New ImageDoubleClickArgs(oImage)
                RaiseEvent ImageDoubleClicked(Me, oArgs)
                oImage.Selected = False
                _SelectedImages.Remove(oImage)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Set by the check all and uncheck all buttons to suppress CheckBox_CheckedChanged.
    ''' </summary>
    Private _bIgnoreCheckChanged As Boolean = False
    ''' <summary>
    ''' Setting each box would rebuild once per box, so changes are muted and a single rebuild
    ''' follows.
    ''' </summary>
    Private Sub cmdCheckAll_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        _bIgnoreCheckChanged = True
        For Each oCheckBox As CheckBox In lbImagePacksToUse.Items
            oCheckBox.IsChecked = True
        Next
        _bIgnoreCheckChanged = False
        FillFirstRowTags()
    End Sub

    Private Sub cmdUnCheckAll_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        _bIgnoreCheckChanged = True
        For Each oCheckBox As CheckBox In lbImagePacksToUse.Items
            oCheckBox.IsChecked = False
        Next
        _bIgnoreCheckChanged = False
        FillFirstRowTags()
    End Sub
    ''' <summary>
    ''' Runs on the worker thread. It groups the files into one load object per pack, ordered by
    ''' pack name and, within a pack, by file name from _ImageManList. Each pack then loads its
    ''' group, reporting through this worker. iCount starts at 1 and is passed to every pack.
    ''' _ImageManList stays locked for the whole load.
    ''' </summary>
    Private Sub _bwLoadImagesFromPack_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles _bwLoadImagesFromPack.DoWork
        Dim iCount As Integer
        Dim oManList As SortedList(Of String, CMainfestImageLoad)
        Dim oManListItem As CMainfestImageLoad

        SyncLock _ImageManList
            oManList = New SortedList(Of String, CMainfestImageLoad)
            For Each oImageMan As CImageToLoad In _ImageManList.Values
                If oManList.ContainsKey(oImageMan.ImagePack.Name) Then
                    oManListItem = oManList.Item(oImageMan.ImagePack.Name)
                Else
                    oManListItem = New CMainfestImageLoad(oImageMan.ImagePack)
                    oManListItem.ImagePack = oImageMan.ImagePack
                    oManList.Add(oImageMan.ImagePack.Name, oManListItem)
                End If
                oManListItem.ImageManifestList.Add(oImageMan.ImageMainfest)
            Next
            iCount = 1
            For Each oManListItem In oManList.Values
                oManListItem.ImagePack.LoadSelectedImagesAsync(oManListItem, _bwLoadImagesFromPack, _bAddingImage, iCount)
            Next
        End SyncLock
    End Sub
    ''' <summary>
    ''' Queues AddImageToPackFromFile on the Dispatcher instead of running it inline. UserState
    ''' carries the load object and ProgressPercentage the progress value.
    ''' </summary>
    Private Sub _bwLoadImagesFromFile_ProgressChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles _bwLoadImagesFromPack.ProgressChanged
        Dim oDelgate As New LoadFileProgressChangedDelegate(AddressOf AddImageToPackFromFile)
        SyncLock Dispatcher
            Dispatcher.BeginInvoke(oDelgate, DispatcherPriority.Render, e.UserState, e.ProgressPercentage)
        End SyncLock
    End Sub


    Private Sub _bwLoadImagesFromFile_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles _bwLoadImagesFromPack.RunWorkerCompleted
        Dim oDelgate As New WorkCompleteDelegate(AddressOf WorkComplete)
        ' Invoke blocks until WorkComplete has run on the UI thread, before any error is shown.
        Me.Dispatcher.Invoke(oDelgate)
        ' A load that failed part way shows why, with the images it did place.
        If e.Error IsNot Nothing Then
            RMessageBox.R.MessageBox.Show(e.Error.Message, "Can not load Images", RMessageBox.eMessageBoxButtonType.Ok, RMessageBox.eMessageBoxImage.Error, True)
        End If
    End Sub


    ''' <summary>
    ''' Reapplies the current display mode to every image already shown.
    ''' </summary>
    Private Sub cmdShowImageName_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        For Each oImage As ctlImage In wpImages.Children
            SetImageDisplayType(oImage)
        Next
    End Sub
#End Region
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Checkbox handlers are detached before the list is cleared, and images are unloaded
        ' before the packs' references are dropped. disposedValue is set even when disposing is
        ' False.
        If Not Me.disposedValue Then
            If disposing Then
                For Each oCheckBox As CheckBox In lbImagePacksToUse.Items
                    RemoveHandler oCheckBox.Checked, AddressOf CheckBox_CheckedChanged
                    RemoveHandler oCheckBox.Unchecked, AddressOf CheckBox_CheckedChanged
                Next
                lbImagePacksToUse.Items.Clear()
                UnloadImages()
                _RootItem = Nothing
                If _bwLoadImagesFromPack IsNot Nothing Then _bwLoadImagesFromPack.Dispose()
                _ProgressForm = Nothing
                _ParentWindow = Nothing
                _ImageManList.Clear()
                _ImageManList = Nothing
                _SelectedImages.Clear()
                _SelectedImages = Nothing
                _LastSelectedImage = Nothing
                _SelectedCrumItems.Clear()
                For Each oImage As ctlImage In wpImages.Children
                    oImage.Dispose()
                Next
                wpImages.Children.Clear()
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the garbage collector not to finalize this instance once it is disposed.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
