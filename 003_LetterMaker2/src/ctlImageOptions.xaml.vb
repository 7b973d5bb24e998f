' Image panel for the letter output: it edits smoothing, opacity, background colours and letter
' outline settings. Each change is written into CConfig.Config and then either pushed to the
' entry's TextEntry or applied by asking the parent to re-render. Which controls are visible
' depends on the smoothing mode and the outline option. A short timer keeps an opacity choice from
' being handled twice when the selection change and the drop-down closing happen together.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading

Public Class ctlImageOptions : Implements IOutputOptionGroup
    ''' <summary>
    ''' Runs for about 2 ms after a selection change. While it is enabled, DropDownClosed knows the
    ''' choice was already handled.
    ''' </summary>
    Private WithEvents _DropDownIgnoreTimer As New DispatcherTimer
    Private _ParentMain As wpfMain
    Private _Entry As Text_Classes.ctlEntry

#Region "Constructors"
    Public Sub New(ParentMain As wpfMain)
        _ParentMain = ParentMain
        _Entry = ParentMain.ctlEntry1
        InitializeComponent()
        _DropDownIgnoreTimer.Interval = New TimeSpan(0, 0, 0, 0, 2)
        expImageOptions.Style = Me.Resources("GroupBoxExpander")
    End Sub
#End Region

#Region "Public Methods"
    Public Sub LoadUserSettings(config As CConfigInfo) Implements IOutputOptionGroup.LoadUserSettings
        chkUseSmooth.IsChecked = config.UseSmoothLetters
        ' A transparent colour is shown as an empty picker. The ValueChanged handlers turn an
        ' empty picker back into Transparent, so the value survives the round trip.
        If config.ImageBackColor = Colors.Transparent Then
            ciImageBackColor.Value = Nothing
        Else
            ciImageBackColor.Value = config.ImageBackColor
        End If
        If config.LetterBackColor = Colors.Transparent Then
            ciLetterBackColor.Value = Nothing
        Else
            ciLetterBackColor.Value = config.LetterBackColor

        End If
        If config.OutlineColor = Colors.Transparent Then
            ciOutlineColor.Value = Nothing
        Else
            ciOutlineColor.Value = config.OutlineColor
        End If
        chkOutLineLetters.IsChecked = config.UseLetterOutline
        diOutlineThickness.Value = config.OutlineSize
    End Sub
    Public Sub Init() Implements IOutputOptionGroup.Init
        SetSmoothingEnables()
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Outline size and colour are shown only when smoothing and outlining are both on; otherwise
    ''' they are collapsed so they take no layout space.
    ''' </summary>
    Private Sub SetOutlineEnables()
        If _ParentMain.Initing Then Exit Sub

        Dim OutlineEnables As Boolean = CConfig.Config.UseSmoothLetters AndAlso CConfig.Config.UseLetterOutline
        Dim Viz As Visibility = Visibility.Visible
        If OutlineEnables Then
            Viz = Visibility.Visible
        Else
            Viz = Visibility.Collapsed
        End If
        diOutlineThickness.Visibility = Viz
        ciOutlineColor.Visibility = Viz
        tbOutlineColor.Visibility = Viz
        tbOutlineThickness.Visibility = Viz

    End Sub
    ''' <summary>
    ''' Shows exactly one set of controls at a time: opacity options in classic mode, and outline
    ''' and letter back colour controls in smooth mode. It does nothing while the parent is
    ''' initialising.
    ''' </summary>
    Private Sub SetSmoothingEnables()
        If _ParentMain.Initing Then Exit Sub

        Dim UseSmooth As Boolean = CConfig.Config.UseSmoothLetters
        ' Outline visibility depends on smoothing too, so it is recomputed whenever smoothing
        ' changes.
        SetOutlineEnables()

        Dim SmoothVisibility As Visibility
        Dim nonSmoothVisibility As Visibility
        If UseSmooth Then
            SmoothVisibility = Visibility.Visible
            nonSmoothVisibility = Visibility.Collapsed
        Else
            SmoothVisibility = Visibility.Collapsed
            nonSmoothVisibility = Visibility.Visible
        End If

        cmbOpacityOptions.Visibility = nonSmoothVisibility
        tbOpacityOptions.Visibility = nonSmoothVisibility

        chkOutLineLetters.Visibility = SmoothVisibility
        tbLettersBackColor.Visibility = SmoothVisibility
        ciLetterBackColor.Visibility = SmoothVisibility

    End Sub
    Private Sub HandleOpacityOptionsChange()
        ' The item text, e.g. "Off No Fill", is passed as is to SetOpacityByText.
        Dim value As String = CType(cmbOpacityOptions.SelectedItem, ComboBoxItem).Content

        ' The settings folder is not created when the designer hosts the control.
        If ComponentModel.DesignerProperties.GetIsInDesignMode(Me) = False Then
            CConfig.CheckCreateSettingsFolder()
        End If

        CConfig.Config.SetOpacityByText(value)
        If Not _ParentMain.Initing Then _Entry.TextEntry.ChangeOpacityOption(CConfig.Config.OpacityOptions)

        ' The parent re-renders even during start-up, when the entry is not updated.
        _ParentMain.RenderImage(True, True)
    End Sub
#End Region

#Region "Control Events"
    Private Sub chkUseSmooth_Checked(sender As Object, e As System.Windows.RoutedEventArgs)
        If _ParentMain.Initing = False Then
            ' Config is updated first because SetOutputFontSize and SetSmoothingEnables both read
            ' UseSmoothLetters.
            CConfig.Config.UseSmoothLetters = chkUseSmooth.IsChecked.HasValue AndAlso chkUseSmooth.IsChecked.Value

            _ParentMain.SetOutputFontSize(True)

            SetSmoothingEnables()
            If _Entry IsNot Nothing Then _Entry.ResetSize()
            If _ParentMain.Initing = False Then
                _Entry.TextEntry.ChangeSmoothing(CConfig.Config.UseSmoothLetters)
            End If
        End If
    End Sub
    Private Sub cmbOpacityOptions_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        HandleOpacityOptionsChange()

        _DropDownIgnoreTimer.Start()
    End Sub
    Private Sub _DropDownIgnoreTimer_Tick(sender As Object, e As EventArgs) Handles _DropDownIgnoreTimer.Tick
        _DropDownIgnoreTimer.Stop()
    End Sub
    ''' <summary>
    ''' Closing the list without a new selection still reapplies the current choice. Right after a
    ''' SelectionChanged the timer is running, so the change is not processed twice.
    ''' </summary>
    Private Sub cmbOpacityOptions_DropDownClosed(sender As Object, e As EventArgs)
        'fix a significant lag 
        If _DropDownIgnoreTimer.IsEnabled = False Then
            ' A null item is ignored, since HandleOpacityOptionsChange casts the selected item.
            If cmbOpacityOptions.SelectedItem Is Nothing Then Exit Sub
            HandleOpacityOptionsChange()
        End If
    End Sub
    Private Sub chkOutLineLetters_Checked(sender As Object, e As RoutedEventArgs)
        If Not _ParentMain.Initing Then
            CConfig.Config.UseLetterOutline = chkOutLineLetters.IsChecked.HasValue AndAlso chkOutLineLetters.IsChecked.Value
            ' Calling SetSmoothingEnables also refreshes the outline controls through
            ' SetOutlineEnables.
            SetSmoothingEnables()
            _ParentMain.RenderImage(True, True)
        End If
    End Sub

    Private Sub diOutlineThickness_ValueChanged(sender As Object, e As RoutedEventArgs)
        ' An empty thickness box leaves the stored outline size unchanged.
        If diOutlineThickness.Value.HasValue Then
            CConfig.Config.OutlineSize = diOutlineThickness.Value.Value
            If _ParentMain.Initing = False Then
                _Entry.TextEntry.ChangeOutlineSize(CConfig.Config.OutlineSize)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Clearing the picker stores Transparent, which LoadUserSettings shows again as empty.
    ''' </summary>
    Private Sub ciImageBackColor_ValueChanged(sender As Object, e As RoutedEventArgs)
        If ciImageBackColor.Value.HasValue Then
            CConfig.Config.ImageBackColor = ciImageBackColor.Value.Value
        Else
            CConfig.Config.ImageBackColor = Colors.Transparent
        End If

        ' The image background is not sent to the entry; the parent re-renders instead, also
        ' during start-up.
        _ParentMain.RenderImage(True, False)
    End Sub
    Private Sub ciLetterBackColor_ValueChanged(sender As Object, e As RoutedEventArgs)
        If ciLetterBackColor.Value.HasValue Then
            CConfig.Config.LetterBackColor = ciLetterBackColor.Value.Value
        Else
            CConfig.Config.LetterBackColor = Colors.Transparent
        End If
        ' The letter background reaches the entry only after start-up, but the config is updated
        ' in either case.
        If _ParentMain.Initing = False Then
            _Entry.TextEntry.ChangeLetterBackColor(CConfig.Config.LetterBackColor)
        End If
    End Sub
    Private Sub ciOutlineColor_ValueChanged(sender As Object, e As RoutedEventArgs)
        If ciOutlineColor.Value.HasValue Then
            CConfig.Config.OutlineColor = ciOutlineColor.Value.Value
        Else
            CConfig.Config.OutlineColor = Colors.Transparent
        End If
        If _ParentMain.Initing = False Then
            _Entry.TextEntry.ChangeOutlineColor(CConfig.Config.OutlineColor)
        End If
    End Sub
#End Region
End Class
