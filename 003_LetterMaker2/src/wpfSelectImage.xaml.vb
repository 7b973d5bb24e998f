' Window that hosts a ctlSelectImages control, stretched to fill the dpMain panel. It re-raises
' the control's ImageDoubleClicked event as its own, with the same sender and arguments. On
' closing, it unhooks that handler and disposes the control.
Imports System.ComponentModel
Imports System.Windows

Partial Public Class wpfSelectImage
    Inherits DevComponents.WpfRibbon.AdvWindow

    Dim _SelectImages As ctlSelectImages
    Public Event ImageDoubleClicked As EventHandler(Of ImageDoubleClickArgs)

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _SelectImages = New ctlSelectImages
        Me.dpMain.Children.Add(_SelectImages)
        Me._SelectImages.HorizontalAlignment = HorizontalAlignment.Stretch
        Me._SelectImages.VerticalAlignment = VerticalAlignment.Stretch

        AddHandler _SelectImages.ImageDoubleClicked, AddressOf ctlSelectImages_ImageDoubleClicked

    End Sub

    Private Sub ctlSelectImages_ImageDoubleClicked(ByVal sender As Object, ByVal e As ImageDoubleClickArgs)
        ' The sender passed on is the inner control, not this window.
        RaiseEvent ImageDoubleClicked(sender, e)
    End Sub

    Private Sub wpfSelectImage_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        RemoveHandler _SelectImages.ImageDoubleClicked, AddressOf ctlSelectImages_ImageDoubleClicked

        _SelectImages.Dispose()
    End Sub

End Class
