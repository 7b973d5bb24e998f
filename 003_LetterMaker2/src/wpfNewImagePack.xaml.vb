' Dialog that asks for a name for a new image pack and reports accept or cancel through
' DialogResult. The caller then reads the name back through ImagePackName. Accepting, by the OK
' button or the Return key, is possible only once the trimmed name is longer than two characters.
Imports DevComponents.WpfRibbon
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Public Class wpfNewImagePack

#Region "Class Variables"


#End Region
#Region "CodeFirstClass Properties"

    Public Property ImagePackName() As String
        Get
            Return Me.txtName.Text
        End Get
        Set(ByVal value As String)
            Me.txtName.Text = value
        End Set
    End Property



#End Region
#Region "Initialization"
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
#End Region

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.DialogResult = True

        Me.Close()

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()

    End Sub

    Private Sub RALRAREXTextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        ' Example: "  ab  " trims to 2 characters and leaves OK disabled, while "abc" gives 3 and
        ' enables it.
        Me.cmdOk.IsEnabled = (Me.txtName.Text.Trim.Length > 2)

    End Sub

    Private Sub wpfNewImagePack_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Me.txtName.Focus()
    End Sub

    Private Sub txtName_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If cmdOk.IsEnabled Then
            ' Return is checked only while OK is enabled, so the keyboard path obeys the same
            ' length rule.
            If e.Key = Key.Return Then
                Me.DialogResult = True
                Me.Close()
            End If
        End If
    End Sub
End Class
