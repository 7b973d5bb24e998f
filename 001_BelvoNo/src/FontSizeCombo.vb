''' <summary>
''' An editable list of font sizes; Text holds the size. FontSizeChanged is raised when a size is
''' picked from the list or typed and confirmed with Enter.
''' </summary>
Public Class FontSizeCombo
    Inherits ComboBox

    Public Event FontSizeChanged As RoutedEventHandler

    Public Sub New()
        MyBase.New()
        IsEditable = True
        For Each iSize As Integer In New Integer() {8, 9, 10, 11, 12, 14, 16, 18, 20, 24, 28, 36, 48, 72}
            Items.Add(iSize.ToString)
        Next
    End Sub

    Protected Overrides Sub OnSelectionChanged(ByVal e As SelectionChangedEventArgs)
        ' The base call updates Text, so the handlers read the new size.
        MyBase.OnSelectionChanged(e)
        If SelectedItem IsNot Nothing Then RaiseEvent FontSizeChanged(Me, New RoutedEventArgs)
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If e.Key = Key.Enter Then RaiseEvent FontSizeChanged(Me, New RoutedEventArgs)
    End Sub
End Class
