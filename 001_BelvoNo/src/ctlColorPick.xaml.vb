' Turns a mouse press on a rectangle swatch into a ColorSelected event carrying that rectangle's
' fill color.
Imports System.Windows.Controls

Public Class ctlColorPick
    Public Event ColorSelected As EventHandler(Of ColorSelectedEventArgs)
    Private Sub Rectangle_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' The exact type match skips senders that merely derive from Rectangle.
        If sender.GetType Is GetType(System.Windows.Shapes.Rectangle) Then
            Dim recSel As System.Windows.Shapes.Rectangle = sender
            ' The swatch's Fill must be a SolidColorBrush for this assignment to succeed.
            Dim brshToReturn As System.Windows.Media.SolidColorBrush = recSel.Fill
            RaiseEvent ColorSelected(Me, New ColorSelectedEventArgs(brshToReturn.Color))
        End If
    End Sub
End Class
