' Shows an exception's message and stack trace in a ribbon window given a red-tinted
' Office2007Black scheme, and keeps the exception so the Save to Clipboard button can copy a
' fuller error text. The constructor fills the window through SetByError, which can also be called
' later to show a different exception. On closing, the ribbon colour scheme is set back to
' Office2007Black without the red tint.
Imports DevComponents.WpfRibbon
Imports RMessageBox
Partial Public Class wpfError
    Inherits AdvWindow

    Private mException As Exception

    Public Sub New(ByVal ex As Exception, ByVal sHeaderMessage As String)

        ' This call is required by the designer.
        InitializeComponent()
        cmdOK.Image = My.Resources.Ok16
        cmdSaveToClipboard.Image = My.Resources.ToClip16
        SetByError(ex)
        tbHeader.Text = sHeaderMessage
        cmdOK.Focus()

        ' Add any initialization after the InitializeComponent() call.
        Resources.MergedDictionaries.Add(Ribbon.CreateColorSchemeResourceDictionary(eRibbonVisualStyle.Office2007Black, System.Windows.Media.Colors.Red))
    End Sub

    Public Sub SetByError(ByVal ex As Exception)
        txtMessage.Text = ex.Message
        txtStackTrace.Text = ex.StackTrace
        mException = ex
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

    Private Sub cmdSaveToClipboard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The copied text is built by CErrorLog.GetErrorText from the exception stored by
        ' SetByError, not from the text boxes.
        My.Computer.Clipboard.SetText(CErrorLog.GetErrorText(mException))
        R.MessageBox.Show("Error Information Sent to the clipboard", "Data Send to Clipboard", eMessageBoxButtonType.Ok, eMessageBoxImage.Information, True)
    End Sub

    Private Sub wpfError_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Ribbon.SetColorScheme(eRibbonVisualStyle.Office2007Black)
    End Sub
End Class
