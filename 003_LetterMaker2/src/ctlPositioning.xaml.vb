' Makes three toggle buttons behave as one left/center/right justification choice. SetJustify
' shows a given value on the buttons without touching the config, while each Checked handler
' stores the user's pick in the shared CConfig.Config.LineJustify and applies it to the current
' line of the entry control. The _bSettingJustification flag wraps each change made in code to
' IsChecked, so the Checked events that change raises return at once.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Class ctlPositioning
    Private _ParentMain As wpfMain
    Private _Entry As Text_Classes.ctlEntry
    Public Sub New(ParentMain As wpfMain)
        ' This call is required by the designer.
        _ParentMain = ParentMain
        ' The entry control is read from the parent before InitializeComponent runs, so the
        ' parent's ctlEntry1 must already exist when this control is built.
        _Entry = ParentMain.ctlEntry1
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        expLinePositioning.Style = Me.Resources("GroupBoxExpander")

    End Sub

    Private _bSettingJustification As Boolean = False
    ''' <summary>
    ''' All three buttons are cleared first, so a value other than Left, Center or Right leaves none
    ''' of them checked.
    ''' </summary>
    Friend Sub SetJustify(Justification As CConfigInfo.eLineJustify)
        _bSettingJustification = True

        tgLeftJustify.IsChecked = False
        tgRightJustify.IsChecked = False
        tgCenterJustify.IsChecked = False
        Select Case Justification
            Case CConfigInfo.eLineJustify.Left
                tgLeftJustify.IsChecked = True
            Case CConfigInfo.eLineJustify.Center
                tgCenterJustify.IsChecked = True
            Case CConfigInfo.eLineJustify.Right
                tgRightJustify.IsChecked = True
        End Select

        _bSettingJustification = False
    End Sub

    Private Sub tgLeftJustify_Checked(sender As Object, e As RoutedEventArgs)
        ' Handlers do nothing while the parent window is still initialising or while a change made
        ' in code is under way.
        If _ParentMain.Initing OrElse _bSettingJustification = True Then Exit Sub
        _bSettingJustification = True
        tgLeftJustify.IsChecked = True
        tgRightJustify.IsChecked = False
        tgCenterJustify.IsChecked = False
        CConfig.Config.LineJustify = CConfigInfo.eLineJustify.Left
        ' The config value is written first, so the line gets the same value that is now stored.
        _Entry.TextEntry.SetCurrentLineJustification(CConfig.Config.LineJustify)
        _bSettingJustification = False

    End Sub

    Private Sub tgCenterJustify_Checked(sender As Object, e As RoutedEventArgs)
        If _ParentMain.Initing OrElse _bSettingJustification = True Then Exit Sub
        _bSettingJustification = True
        tgCenterJustify.IsChecked = True
        tgRightJustify.IsChecked = False
        tgLeftJustify.IsChecked = False
        CConfig.Config.LineJustify = CConfigInfo.eLineJustify.Center
        _Entry.TextEntry.SetCurrentLineJustification(CConfig.Config.LineJustify)
        _bSettingJustification = False

    End Sub

    Private Sub tgRightJustify_Checked(sender As Object, e As RoutedEventArgs)
        If _ParentMain.Initing OrElse _bSettingJustification = True Then Exit Sub
        _bSettingJustification = True

        tgRightJustify.IsChecked = True
        tgLeftJustify.IsChecked = False
        tgCenterJustify.IsChecked = False
        CConfig.Config.LineJustify = CConfigInfo.eLineJustify.Right
        _Entry.TextEntry.SetCurrentLineJustification(CConfig.Config.LineJustify)
        _bSettingJustification = False

    End Sub

End Class
