' Lets the user choose, build and save the image group used to fill the entry's letters, and set
' random choice and X/Y image offsets. Groups are loaded into a CImageGroups collection when the
' control is built and bound to a combo box. Choosing a group runs HandleImageGroupingSelection,
' which may first offer to save unsaved changes. It then refreshes the wrap panel of images, the
' randomize box, the entry's text, the stored config name and the main window's dot size fields.
' Each Image in the wrap panel carries its CSLMImage in Tag, and its position is the index it has
' in the current group. The flags _bIgnoreSelection, _bSettingXOffset and _bSettingYOffset keep
' changes made from code from re-entering the handlers.
Imports LetterMaker2.ImageGrouping
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Public Class ctlFillOptions
    Inherits System.Windows.Controls.UserControl
    Implements IOutputOptionGroup

    ''' <summary>
    ''' Main window: owner for dialogs, source of the Initing flag, and holder of the dot height and
    ''' width text boxes updated on each group change.
    ''' </summary>
    Private _ParentMain As wpfMain
    Private _Entry As Text_Classes.ctlEntry
    Private _ImageGroups As CImageGroups
    ''' <summary>
    ''' Image under the last right-button press in the wrap panel, or Nothing; the context menu
    ''' reads it to enable and perform removal.
    ''' </summary>
    Private _MouseDownImage As Image
    ''' <summary>
    ''' The one open predefined-image window; it is cleared when that window closes, so the next
    ''' click creates a fresh one.
    ''' </summary>
    Private WithEvents _wpfSelectImage As wpfSelectImage
    ''' <summary>
    ''' While True, selection changes made from code are not treated as user choices by
    ''' SelectionChanged or DropDownClosed.
    ''' </summary>
    Private _bIgnoreSelection As Boolean = False
    ''' <summary>
    ''' Set while the X numeric box pushes its value into the slider, so the slider's handler does
    ''' not write back and loop.
    ''' </summary>
    Private _bSettingXOffset As Boolean = False
    Private _bSettingYOffset As Boolean = False
    ''' <summary>
    ''' Index of the last group selection that was fully handled; -1 means none yet, and then a
    ''' cancelled switch cannot be reverted.
    ''' </summary>
    Private _iLastSelecetedImageGroupIndex As Integer = -1
    ''' <summary>
    ''' Started after a handled SelectionChanged; while it runs, DropDownClosed skips its own
    ''' handling so one pick is not handled twice.
    ''' </summary>
    Private WithEvents _DropDownIgnoreTimer As New DispatcherTimer


    ''' <summary>
    ''' _Entry is taken from the parent before InitializeComponent, and the groups are loaded and
    ''' bound before the timer is set up.
    ''' </summary>
    Public Sub New(ParentMain As wpfMain)
        _ParentMain = ParentMain
        _Entry = ParentMain.ctlEntry1

        ' This call is required by the designer.
        InitializeComponent()


        ' Add any initialization after the InitializeComponent() call.
        expDotOptions.Style = Me.Resources("GroupBoxExpander")
        InitImageGroups()

        ' TimeSpan(days, hours, minutes, seconds, milliseconds), so the ignore window is 2 ms.
        _DropDownIgnoreTimer.Interval = New TimeSpan(0, 0, 0, 0, 2)

    End Sub

    ''' <summary>
    ''' Selection is made by SetImageGroupFromConfig, which matches group names against
    ''' CConfig.Config rather than the passed config.
    ''' </summary>
    Public Sub LoadUserSettings(config As CConfigInfo) Implements IOutputOptionGroup.LoadUserSettings
        chkRandomize.IsChecked = config.Randomize
        cmbImageGrouping.Text = config.SelectionImageGroup
        SetImageGroupFromConfig()
    End Sub

    Public Sub Init() Implements IOutputOptionGroup.Init

    End Sub

    ''' <summary>
    ''' Replaces the whole collection, so the entry keeps any earlier collection until
    ''' SetEntryImageGroup hands it the new one.
    ''' </summary>
    Friend Sub InitImageGroups()
        _ImageGroups = New CImageGroups
        _ImageGroups.LoadGroups()
        FillImageGroupCombo()

    End Sub

    ''' <summary>
    ''' Assigning SelectedItem raises SelectionChanged when the default differs from the current
    ''' item, so the full selection handling usually runs from here.
    ''' </summary>
    Friend Sub SetEntryImageGroup()
        If _ImageGroups IsNot Nothing Then
            _Entry.ImageGroups = _ImageGroups
            If _ImageGroups.DefaultImageGroup IsNot Nothing Then

                cmbImageGrouping.SelectedItem = _ImageGroups.DefaultImageGroup
            End If
            If _Entry Is Nothing = False Then
                _Entry.ResetSize()
                _Entry.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Compares by name; if no group matches, the current selection is left unchanged.
    ''' </summary>
    Friend Sub SetImageGroupFromConfig()
        Dim config As CConfigInfo = CConfig.Config

        For Each group As CImageGroup In cmbImageGrouping.Items
            If group.Name = config.SelectionImageGroup Then
                cmbImageGrouping.SelectedItem = group
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Example: a single 800x600 image gives X 0..800 and Y 0..600. A single image that is not over
    ''' 512 in both dimensions leaves the ranges as they were. Zero or several images reset both
    ''' axes to -200..200.
    ''' </summary>
    Private Sub CheckForSingleLargeImage()
        ' changes increment buttons based on if the only image in the group is really big
        Dim CurrentGroup As CImageGroup = _ImageGroups.CurrentImageGroup
        If CurrentGroup.SLMImageList.Count = 1 Then
            ' if its only 1 image, dissallow x scroll
            Dim SLMImage As CSLMImage
            SLMImage = CurrentGroup.SLMImageList(0)
            If SLMImage.Image.PixelWidth > 512 AndAlso SLMImage.Image.PixelHeight > 512 Then
                SetXOffsetsMinAndMax(0, SLMImage.Image.PixelWidth)
                SetYOffsetsMinAndMax(0, SLMImage.Image.PixelHeight)
            End If
        Else
            SetXOffsetsMinAndMax(-200, 200)
            SetYOffsetsMinAndMax(-200, 200)
        End If
    End Sub

    ''' <summary>
    ''' The numeric box and slider share one range, so values copied between them stay in bounds.
    ''' </summary>
    Private Sub SetXOffsetsMinAndMax(iMin As Integer, iMax As Integer)
        nudXOffset.MinValue = iMin
        nudXOffset.MaxValue = iMax
        sldXOffset.Minimum = iMin
        sldXOffset.Maximum = iMax
    End Sub

    Private Sub SetYOffsetsMinAndMax(iMin As Integer, iMax As Integer)
        nudYOffset.MinValue = iMin
        nudYOffset.MaxValue = iMax
        sldYOffset.Minimum = iMin
        sldYOffset.Maximum = iMax


    End Sub

    ''' <summary>
    ''' The unsaved-change check runs against the group that is still current, before it is replaced
    ''' by the combo's item. If the user cancels or the naming dialog is dismissed, the method
    ''' returns without switching.
    ''' </summary>
    Private Sub HandleImageGroupingSelection()
        If _ImageGroups.CurrentImageGroup.GroupStatus = CImageGroup.eGroupStatus.FileRequireUpdate Then
            If Not HandleImageGroupFileUpdateRequired() Then Exit Sub
        End If
        Dim ImgGroup As CImageGroup = cmbImageGrouping.SelectedItem
        _ImageGroups.CurrentImageGroup = ImgGroup
        LoadwpDotsToUseFromImageGroup()
        _iLastSelecetedImageGroupIndex = cmbImageGrouping.SelectedIndex
        chkRandomize.IsChecked = _ImageGroups.CurrentImageGroup.IsRandom
        _Entry.TextEntry.ChangeImageGroup(_ImageGroups.CurrentImageGroup)
        If _ImageGroups.CurrentImageGroup IsNot Nothing Then
            CConfig.Config.SelectionImageGroup = _ImageGroups.CurrentImageGroup.Name
            _ParentMain.tbDotHeight.Text = _ImageGroups.CurrentImageGroup.MaxImageHeight.ToString()
            _ParentMain.tbDotWidth.Text = _ImageGroups.CurrentImageGroup.MaxImageWidth.ToString()
        Else
            _ParentMain.tbDotHeight.Text = "0"
            _ParentMain.tbDotWidth.Text = "0"
        End If

        CheckForSingleLargeImage()
    End Sub

    ''' <summary>
    ''' Saving is offered only while the panel holds at least one image.
    ''' </summary>
    Private Sub CheckForImageGroupSave()
        cmdSaveImageGroup.IsEnabled = wpDotsToUse.Children.Count > 0
    End Sub

    ''' <summary>
    ''' Loads the group lazily, then rebuilds the panel with bForAdd False so the group's own list
    ''' is not added to again.
    ''' </summary>
    Private Sub LoadwpDotsToUseFromImageGroup()

        If _ImageGroups.CurrentImageGroup.IsLoaded = False Then
            _ImageGroups.CurrentImageGroup.Load()
        End If
        wpDotsToUse.Children.Clear()
        For Each SLMImage As CSLMImage In _ImageGroups.CurrentImageGroup.SLMImageList.Values
            AddImageToGroupWrapPanel(SLMImage, False)
        Next

    End Sub

    ''' <summary>
    ''' Returns True when the switch may go ahead. Yes returns the save result, Cancel reverts the
    ''' combo and returns False, and any other answer proceeds without saving. The ignore flag is
    ''' raised while the box is shown.
    ''' </summary>
    Private Function HandleImageGroupFileUpdateRequired() As Boolean
        _bIgnoreSelection = True
        Dim result As System.Windows.MessageBoxResult = RMessageBox.R.MessageBox.Show("Save changes to current Image Group?", "Unsaved Changes", RMessageBox.eMessageBoxButtonType.YesNoCancel, RMessageBox.eMessageBoxImage.Question, True)
        _bIgnoreSelection = False

        Select Case result
            Case System.Windows.MessageBoxResult.Yes
                Return (SaveCurrentImageGroup(False))
            Case System.Windows.MessageBoxResult.Cancel
                CancelImageGroupSelectionChange()
                Return False

            Case System.Windows.MessageBoxResult.No
                ' eh, screw it
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Reselecting the previous index is done under _bIgnoreSelection, so the revert is not handled
    ''' as a new choice.
    ''' </summary>
    Private Sub CancelImageGroupSelectionChange()
        ' don't want to reselect the same item to revert it without ignoring triggering again
        If _iLastSelecetedImageGroupIndex > -1 Then
            _bIgnoreSelection = True
            cmbImageGrouping.SelectedIndex = _iLastSelecetedImageGroupIndex
            _bIgnoreSelection = False
        End If
    End Sub

    ''' <summary>
    ''' Returns False only when an unnamed group's naming dialog is not confirmed. A Nothing dialog
    ''' result counts as not confirmed. The new name becomes the group's key in GroupList.
    ''' </summary>
    Private Function SaveCurrentImageGroup(bForSaveClick As Boolean) As Boolean
        ' Save the info from the wrapPanel to the SLMImage directory
        Dim bSuccess As Boolean?
        If _ImageGroups.CurrentImageGroup.Name = String.Empty Then
            ' if they're saving the first time, get a group name
            Dim IPack As New wpfNewImagePack
            IPack.Owner = _ParentMain
            IPack.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
            IPack.Title = "Enter new image group name"
            bSuccess = IPack.ShowDialog()
            If bSuccess Then

                _ImageGroups.CurrentImageGroup.Name = IPack.ImagePackName
                _ImageGroups.GroupList.Add(IPack.ImagePackName, _ImageGroups.CurrentImageGroup)
                ' Setting the source to Nothing first makes the combo re-read the list, so the
                ' newly named group shows up. That clears the selection, so the group being
                ' switched to is put back, without starting a second switch.
                Dim SelectedGroup As Object = cmbImageGrouping.SelectedItem
                cmbImageGrouping.ItemsSource = Nothing ' this resets it so it takes the added SLMImages
                cmbImageGrouping.ItemsSource = _ImageGroups.GroupList.Values
                _bIgnoreSelection = True
                cmbImageGrouping.SelectedItem = SelectedGroup
                _bIgnoreSelection = False
                CConfig.Config.SelectionImageGroup = _ImageGroups.CurrentImageGroup.Name

            Else
                CancelImageGroupSelectionChange()
                Return False
            End If
        End If

        _ImageGroups.SaveCurrentGroup()
        ' From the save button, the saved group is put back into the combo, which runs the normal
        ' selection handling if it was not already selected.
        If bForSaveClick Then cmbImageGrouping.SelectedItem = _ImageGroups.CurrentImageGroup

        Return True

    End Function

    ''' <summary>
    ''' Marks the image in use and sizes the control to the image's own size. With bForAdd, the
    ''' image is registered at its panel position and the main image is re-rendered; e.g. a panel
    ''' that held 3 images adds the new one at index 3.
    ''' </summary>
    Private Sub AddImageToGroupWrapPanel(SLMImage As CSLMImage, bForAdd As Boolean)

        Dim DotImage As Image = New Image
        SLMImage.InUse = True
        DotImage.Source = SLMImage.Image
        DotImage.Width = SLMImage.Image.Width
        DotImage.Height = SLMImage.Image.Height
        DotImage.Margin = New Thickness(2)
        DotImage.Tag = SLMImage
        wpDotsToUse.Children.Add(DotImage)
        If bForAdd Then
            ' This is if it is called from cmbAddImageToGroup. otherwise called form the set current image group/ItemChanged 
            _ImageGroups.CurrentImageGroup.AddFromSLMIMage(SLMImage, wpDotsToUse.Children.Count - 1)
        End If

        If bForAdd Then _ParentMain.RenderImage(True, False)
        CheckForImageGroupSave()
    End Sub

    ''' <summary>
    ''' Example: removing the second of four images (indices 0-3) clears the group and re-adds the
    ''' remaining three as 0, 1 and 2. A Tag that is not a CSLMImage leaves both group and panel
    ''' untouched.
    ''' </summary>
    Private Sub RemoveImageFromGroupAndWrapPanel(Image As Image)
        ' Image is the image stored in the wrap panel's Tag
        ' Remove the reference from CurrentImageGroup and wrappanel
        ' After the removal, readd all the images (easier logic - dont have to decrease the index of later images)
        If Image.Tag.GetType() Is GetType(CSLMImage) Then
            Dim SLMImage As CSLMImage = Image.Tag
            _ImageGroups.CurrentImageGroup.ClearAll()
            wpDotsToUse.Children.Remove(Image)
            Dim iLastIndex As Integer = wpDotsToUse.Children.Count - 1
            Dim ImageInEntry As CSLMImage
            For i As Integer = 0 To iLastIndex
                ImageInEntry = CType(CType(wpDotsToUse.Children(i), Image).Tag, CSLMImage)
                _ImageGroups.CurrentImageGroup.AddFromSLMIMage(ImageInEntry, i)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each chosen file is loaded on its own. A file that fails to load is skipped silently while
    ''' the others are still added, and cancelling the dialog adds nothing.
    ''' </summary>
    Private Sub AddImageToList()
        Dim FileDialog As New OpenFileDialog
        FileDialog.Multiselect = True
        FileDialog.Filter = "Image Files (*.bmp, *.jpg, *.png)|*.bmp;*.jpg;*.png"
        Dim iIndex As Integer
        If FileDialog.ShowDialog() = True AndAlso FileDialog.FileNames.Length > 0 Then
            For iIndex = 0 To FileDialog.FileNames.Length - 1
                Try
                    Dim FileName As String = FileDialog.FileNames(iIndex)
                    Dim SLMLoadObject As ImagePacks.CImageLoadObject = CSLMImage.GetImageLoadObjectFromFile(FileName)
                    Dim SLMImage As New CSLMImage(SLMLoadObject)
                    AddImageToGroupWrapPanel(SLMImage, True)


                Catch

                End Try

            Next 'iIndex
        End If
    End Sub

    ''' <summary>
    ''' Stops on its first tick, about 2 ms after a handled selection change, reopening
    ''' DropDownClosed's handling.
    ''' </summary>
    Private Sub _DropDownIgnoreTimer_Tick(sender As Object, e As EventArgs) Handles _DropDownIgnoreTimer.Tick
        ' the timer is enabled when the selection changes
        ' it will automatically wait before disabling.
        ' if the dropdown closes while the timer is not enabled, then the image group add section will execute
        _DropDownIgnoreTimer.Stop()
    End Sub

    ''' <summary>
    ''' A double-click in the predefined-image window adds that image to the current group, the same
    ''' way as adding from a file.
    ''' </summary>
    Private Sub SelectImageDoubleClicked(sender As Object, e As ImageDoubleClickArgs)
        AddImageToGroupWrapPanel(e.Image.SLMImage, True)
    End Sub

#Region "Combobox Selection"

    Private Sub FillImageGroupCombo()
        cmbImageGrouping.ItemsSource = _ImageGroups.GroupList.Values
    End Sub

    ''' <summary>
    ''' A null selection is skipped; it occurs after Clear List or while ItemsSource is being reset.
    ''' </summary>
    Private Sub cmbImageGrouping_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        'is null fired by focus
        If Not cmbImageGrouping.SelectedItem Is Nothing Then
            If _bIgnoreSelection = False Then
                HandleImageGroupingSelection()

                _DropDownIgnoreTimer.Start()

            End If
        End If
    End Sub

    ''' <summary>
    ''' Ignored while the main window is initialising. Otherwise the choice goes to the config, the
    ''' current group and the entry's text.
    ''' </summary>
    Private Sub chkRandomize_Checked(sender As Object, e As RoutedEventArgs)
        If _ParentMain.Initing Then Exit Sub
        If cmdReRandomize IsNot Nothing Then
            cmdReRandomize.IsEnabled = chkRandomize.IsChecked
        End If
        CConfig.Config.Randomize = chkRandomize.IsChecked
        ' The group keeps its own setting, which the box shows again when the group is chosen.
        _ImageGroups.CurrentImageGroup.IsRandom = CConfig.Config.Randomize

        _Entry.TextEntry.ChangeRandomize(CConfig.Config.Randomize)
    End Sub

    Private Sub cmdSaveImageGroup_Click(sender As Object, e As RoutedEventArgs)
        SaveCurrentImageGroup(True)
    End Sub

    ''' <summary>
    ''' The panel and combo selection are cleared and a new unnamed CImageGroup becomes current, so
    ''' a later save asks for a name. The previous group object is left as it was.
    ''' </summary>
    Private Sub cmdClearList_Click(sender As Object, e As RoutedEventArgs)
        wpDotsToUse.Children.Clear()
        CheckForImageGroupSave()
        cmbImageGrouping.SelectedIndex = -1
        _ImageGroups.CurrentImageGroup = New CImageGroup
        If _Entry Is Nothing = False Then
            _Entry.ResetSize()
        End If
        CheckForSingleLargeImage()
    End Sub

    ''' <summary>
    ''' Assigning SelectedItem lets the combo's selection handlers run for the new group; rendering
    ''' is skipped during main initialisation.
    ''' </summary>
    Private Sub cmdAddImageGroup_Click(sender As Object, e As RoutedEventArgs)
        _ImageGroups.SetCurrentToNew()
        cmbImageGrouping.SelectedItem = _ImageGroups.CurrentImageGroup

        If _Entry Is Nothing = False Then
            _Entry.ResetSize()
        End If
        If _ParentMain.Initing = False Then
            _Entry.TextEntry.RenderImage(True, False)
        End If
        CheckForSingleLargeImage()
    End Sub

    ''' <summary>
    ''' After removal, the entry's letter options and random choices are reset against the smaller
    ''' group and the selection is re-rendered.
    ''' </summary>
    Private Sub mnuRemoveImage_Click(sender As Object, e As RoutedEventArgs)
        RemoveImageFromGroupAndWrapPanel(_MouseDownImage)
        _Entry.TextEntry.ResetLetterOptions(True)
        _Entry.TextEntry.ResetRandomOnImageGroup(_ImageGroups.CurrentImageGroup)
        _Entry.TextEntry.RenderSelection()
        CheckForSingleLargeImage()
    End Sub

    Private Sub mnuRemoveAll_Click(sender As Object, e As RoutedEventArgs)
        cmdClearList_Click(sender, e)
        CheckForSingleLargeImage()


    End Sub

    ''' <summary>
    ''' Only right-button presses count. The image is recorded only when the press lands directly on
    ''' an Image, so removal always targets what was clicked.
    ''' </summary>
    Private Sub wpDotsToUse_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
        If e.RightButton = MouseButtonState.Pressed Then
            If e.OriginalSource.GetType Is GetType(Image) Then
                _MouseDownImage = e.OriginalSource
            Else ' When iterating left/right without deselecting - Original source is ContentPresenter
                _MouseDownImage = Nothing
            End If
            ' This determines that the mouse down is directly over an image
        End If
    End Sub

    ''' <summary>
    ''' Remove is enabled only when the right-click was over an image.
    ''' </summary>
    Private Sub ContextMenu_Opened(sender As Object, e As RoutedEventArgs)
        mnuRemoveImage.IsEnabled = _MouseDownImage Is Nothing = False
    End Sub

    ''' <summary>
    ''' Covers choosing the already selected group, which raises no SelectionChanged, so its
    ''' handling and any save prompt still run. The timer check keeps a pick already handled by
    ''' SelectionChanged from running again.
    ''' </summary>
    Private Sub cmbImageGrouping_DropDownClosed(sender As Object, e As EventArgs)
        ' can be closed due to selection in the drop down or due to clicking another selection button
        If _DropDownIgnoreTimer.IsEnabled = False Then
            If cmbImageGrouping.SelectedItem IsNot Nothing Then
                If _bIgnoreSelection = False Then
                    HandleImageGroupingSelection()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only one predefined-image window exists at a time. Focus is returned to the main window
    ''' afterwards.
    ''' </summary>
    Private Sub cmdAddPreDefined_Click(sender As Object, e As RoutedEventArgs)
        ' does the window exist?
        If _wpfSelectImage Is Nothing Then

            _wpfSelectImage = New wpfSelectImage
            AddHandler _wpfSelectImage.ImageDoubleClicked, AddressOf SelectImageDoubleClicked
            _wpfSelectImage.Owner = _ParentMain
            _wpfSelectImage.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
            _wpfSelectImage.Show()
        Else
            'doesnt actually bring it to the top
            _wpfSelectImage.Focus()
        End If
        CheckForSingleLargeImage()
        _ParentMain.Focus()

    End Sub

    Private Sub chkUseList_Checked(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub chkUseList_Unchecked(sender As Object, e As RoutedEventArgs)

    End Sub

    ''' <summary>
    ''' Clearing the reference on Closing lets the next click create a new window.
    ''' </summary>
    Private Sub _wpfSelectImage_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles _wpfSelectImage.Closing
        _wpfSelectImage = Nothing
    End Sub

#End Region

    Private Sub cmdReRandomize_Click(sender As Object, e As RoutedEventArgs)
        _Entry.ReRandomize()
    End Sub

    Private Sub cmdSetSelectedToGroup_Click(sender As Object, e As RoutedEventArgs)
        _ParentMain.RenderImage(True, False)
    End Sub

    ''' <summary>
    ''' The slider only feeds the numeric box; the box's handler applies the offset and renders. The
    ''' flag check stops the box's own write to the slider from coming back.
    ''' </summary>
    Private Sub sldXOffset_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        If _ParentMain.Initing = False Then
            If _bSettingXOffset = False Then
                nudXOffset.Value = sldXOffset.Value
            End If
        End If
    End Sub

    ''' <summary>
    ''' An empty X box counts as 0 for both offset and slider. Example: X cleared while Y is 15
    ''' gives offset (0, 15) and slider 0.
    ''' </summary>
    Private Sub nudXOffset_ValueChanged(sender As Object, e As RoutedEventArgs)
        If _ParentMain.Initing = False Then
            If Not _bSettingXOffset Then
                _bSettingXOffset = True
                If nudXOffset.Value Is Nothing = False Then
                    _Entry.TextEntry.SetUserImageOffset(nudXOffset.Value, nudYOffset.Value)
                    sldXOffset.Value = nudXOffset.Value
                Else
                    _Entry.TextEntry.SetUserImageOffset(0, If(nudYOffset.Value, 0))
                    sldXOffset.Value = 0
                End If
                _Entry.TextEntry.RenderImage(True, True)
                _bSettingXOffset = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Mirrors the X handler. An empty Y box counts as 0; e.g. Y cleared while X is 40 gives offset
    ''' (40, 0) and the Y slider moves to 0.
    ''' </summary>
    Private Sub nudYOffset_ValueChanged(sender As Object, e As RoutedEventArgs)
        If _ParentMain.Initing = False Then
            If Not _bSettingYOffset Then
                _bSettingYOffset = True
                If nudYOffset.Value Is Nothing = False Then
                    _Entry.TextEntry.SetUserImageOffset(nudXOffset.Value, nudYOffset.Value)
                    sldYOffset.Value = nudYOffset.Value
                Else
                    _Entry.TextEntry.SetUserImageOffset(If(nudXOffset.Value, 0), 0)
                    sldYOffset.Value = 0
                End If
                _Entry.TextEntry.RenderImage(True, True)
                _bSettingYOffset = False
            End If
        End If

    End Sub

    Private Sub sldYOffset_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        If _ParentMain.Initing = False Then
            If _bSettingYOffset = False Then
                nudYOffset.Value = sldYOffset.Value
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ranges are rechecked because the added files may start or end the single-large-image case.
    ''' </summary>
    Private Sub cmdAddImageFile_Click(sender As Object, e As RoutedEventArgs)
        AddImageToList()
        CheckForSingleLargeImage()
    End Sub

End Class
