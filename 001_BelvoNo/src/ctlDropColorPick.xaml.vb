''' <summary>
''' A colour button with a drop-down ctlColorPick. Choosing a swatch sets SelectedColor and raises
''' ColorClicked; pressing the button raises ColorClicked again with the same colour.
''' </summary>
Public Class ctlDropColorPick

    Public Event ColorClicked As RoutedEventHandler

    Public Property SelectedColor As Color
        Get
            Return CType(recColor.Fill, SolidColorBrush).Color
        End Get
        Set(ByVal value As Color)
            recColor.Fill = New SolidColorBrush(value)
        End Set
    End Property

    Private Sub cmdApply_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        RaiseEvent ColorClicked(Me, e)
    End Sub

    Private Sub ctlColorPick_ColorSelected(ByVal sender As Object, ByVal e As ColorSelectedEventArgs)
        SelectedColor = e.Color
        tglDrop.IsChecked = False
        RaiseEvent ColorClicked(Me, New RoutedEventArgs)
    End Sub
End Class
