' A plain window whose code adds nothing beyond its designer-generated content.
Imports System.Windows
Partial Public Class wpfHidden
    Inherits Window

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
