''' <summary>
''' A button showing a small image followed by a text.
''' </summary>
Public Class ImageButton
    Inherits Button

    ''' <summary>
    ''' Keeps the GDI+ image exactly as it was set, for the getter to return; imgImage only shows a
    ''' converted WPF copy of it.
    ''' </summary>
    Private mImage As System.Drawing.Image
    Private ReadOnly imgImage As New System.Windows.Controls.Image With {.Width = 16, .Height = 16}
    Private ReadOnly tbText As New TextBlock With {.VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(4, 0, 0, 0)}

    Public Sub New()
        MyBase.New()
        Dim sp As New StackPanel With {.Orientation = Orientation.Horizontal}
        sp.Children.Add(imgImage)
        sp.Children.Add(tbText)
        Content = sp
        Padding = New Thickness(4, 2, 4, 2)
        MinWidth = 70
    End Sub

    Public Property Text As String
        Get
            Return tbText.Text
        End Get
        Set(ByVal value As String)
            tbText.Text = value
        End Set
    End Property

    Public Property Image As System.Drawing.Image
        Get
            Return mImage
        End Get
        Set(ByVal value As System.Drawing.Image)
            mImage = value
            ' Nothing clears the picture without being converted.
            If value Is Nothing Then
                imgImage.Source = Nothing
            Else
                ' The image is copied into a Bitmap and passed to GetBitmapSource, which writes it
                ' to memory as PNG and decodes that into a WPF source.
                imgImage.Source = RALRAREXCommon.Image.GetBitmapSource(New System.Drawing.Bitmap(value))
            End If
        End Set
    End Property
End Class
