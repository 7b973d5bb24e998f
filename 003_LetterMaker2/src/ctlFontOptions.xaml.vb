' Font panel for the letter entry: it shows and edits the output font family, font size and style
' toggles. Each edit is written into the shared CConfig.Config object and then pushed to the
' entry's TextEntry. A font choice is not applied inside the combo's selection event; it starts a
' short timer, and the tick reads the combo and applies the family. Handlers do nothing while the
' parent's Initing flag is set, so values loaded at start are not echoed back.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Threading

Public Class ctlFontOptions
    Implements IOutputOptionGroup
   

#Region "Variables"
    Private _ParentMain As wpfMain
    ''' <summary>
    ''' One-shot timer that defers applying a font family until after the combo's selection event
    ''' has finished.
    ''' </summary>
    Private WithEvents _Timer As New DispatcherTimer
    Private _Entry As Text_Classes.ctlEntry
#End Region

#Region "Constructors"
    Public Sub New(ParentMain As wpfMain)
        _ParentMain = ParentMain
        _Entry = ParentMain.ctlEntry1

        InitializeComponent()
        ' The style lookup has to follow InitializeComponent, because the control's resources are
        ' loaded there.
        expFontOptions.Style = Me.Resources("GroupBoxExpander")
        _Timer.Interval = New TimeSpan(0, 0, 0, 0, 2)
        ' The handler is attached directly to the inner combo's routed SelectionChanged event.
        cmbOutputFont.cmbFontCombo.AddHandler(Selector.SelectionChangedEvent, New SelectionChangedEventHandler(AddressOf cmbOutputFont_SelectionChanged))
    End Sub

#End Region

#Region "Public Methods"
    Public Sub LoadUserSettings(config As CConfigInfo) Implements IOutputOptionGroup.LoadUserSettings
        cmbOutputFont.SetByFamilyName(config.TextFont)
        ' Smooth and classic rendering keep separate stored sizes, so the box shows the size for
        ' the current mode.
        nudOutputFontSize.Value = If(config.UseSmoothLetters, config.SmoothImageFontSize, config.ClassicImageFontSize)
    End Sub
    Public Sub Init() Implements IOutputOptionGroup.Init

    End Sub
#End Region

#Region "Private Methods"
    Private Sub cmbOutputFont_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        If Not _ParentMain.Initing Then
            _Timer.Start()
        End If
    End Sub
    Private Sub nudOutputFontSize_ValueChanged(sender As Object, e As RoutedEventArgs)
        ' The parent sets this flag while it writes the box itself, so that write does not run
        ' back through this handler.
        If _ParentMain.SettingOutputFontSizeNud Then Exit Sub
        _ParentMain.SetOutputFontSize(False)
        If _Entry IsNot Nothing Then _Entry.ResetSize()
        ' The size is sent to the entry only after start-up, using the stored size for the active
        ' mode.
        If _ParentMain.Initing = False Then
            If CConfig.Config.UseSmoothLetters Then
                _Entry.TextEntry.ChangeFontSize(CConfig.Config.SmoothImageFontSize, CConfig.Config.UseSmoothLetters)
            Else
                _Entry.TextEntry.ChangeFontSize(CConfig.Config.ClassicImageFontSize, CConfig.Config.UseSmoothLetters)
            End If

        End If

    End Sub
    Private Sub _Timer_Tick(sender As Object, e As EventArgs) Handles _Timer.Tick
        ' Stopping first makes each Start produce exactly one tick.
        _Timer.Stop()

        ' With no font item selected, Arial is stored as the default family.
        If Me.cmbOutputFont.FontComboItem Is Nothing Then
            CConfig.Config.TextFont = "Arial"
        Else
            CConfig.Config.TextFont = Me.cmbOutputFont.FontComboItem.FontFamily.Source
        End If

        _Entry.TextEntry.ChangeFontFamily(CConfig.Config.TextFont)
        ' Focus goes back to the entry so typing can go on after picking a font.
        If _Entry IsNot Nothing Then _Entry.Focus()
    End Sub

    Private Sub tbBold_Checked(sender As Object, e As RoutedEventArgs)
        If Not _ParentMain.Initing Then
            ' IsChecked is nullable, so an indeterminate state counts as off; the whole config is
            ' passed so the entry applies all style flags together.
            CConfig.Config.Bold = tbBold.IsChecked.HasValue AndAlso tbBold.IsChecked.Value
            _Entry.TextEntry.ChangeFontOptions(CConfig.Config)
        End If
    End Sub
    Private Sub tbItalic_Checked(sender As Object, e As RoutedEventArgs)
        If Not _ParentMain.Initing Then
            CConfig.Config.Italic = tbItalic.IsChecked.HasValue AndAlso tbItalic.IsChecked.Value
            _Entry.TextEntry.ChangeFontOptions(CConfig.Config)
        End If
    End Sub

    Private Sub tbUnderline_Checked(sender As Object, e As RoutedEventArgs)
        If Not _ParentMain.Initing Then
            CConfig.Config.Underline = tbUnderline.IsChecked.HasValue AndAlso tbUnderline.IsChecked.Value
            _Entry.TextEntry.ChangeFontOptions(CConfig.Config)
        End If
    End Sub

    Private Sub tbStrikeThrough_Checked(sender As Object, e As RoutedEventArgs)
        If Not _ParentMain.Initing Then
            CConfig.Config.StrikeThrough = tbStrikeThrough.IsChecked.HasValue AndAlso tbStrikeThrough.IsChecked.Value
            _Entry.TextEntry.ChangeFontOptions(CConfig.Config)
        End If
    End Sub

    Private Sub tbOverline_Checked(sender As Object, e As RoutedEventArgs)
        If Not _ParentMain.Initing Then
            CConfig.Config.OverLine = tbOverline.IsChecked.HasValue AndAlso tbOverline.IsChecked.Value
            _Entry.TextEntry.ChangeFontOptions(CConfig.Config)
        End If
    End Sub
#End Region
End Class
