' Converts between encoded image bytes and a WPF BitmapImage: bytes are decoded from a
' MemoryStream, and a bitmap is drawn through an Image element into a render target, then saved as
' PNG bytes.
Imports System
Imports System.IO
Imports System.Windows.Media.Imaging
Imports System.Windows.Media
Imports System.Windows.Controls

Public Class ImageConverter

  Public Shared Function BytesToBitmapImage(ByVal value As Byte()) As BitmapImage
    ' Null input gives Nothing, not an empty image.
    If value Is Nothing Then Return Nothing

    Dim bmImage As BitmapImage = New BitmapImage()

    bmImage.BeginInit()
    ' The stream is left open because the bitmap keeps it as its source.
    Dim ms As Stream = New MemoryStream(value)
    bmImage.StreamSource = ms
    bmImage.EndInit()

    Return bmImage
  End Function

  Public Shared Function BitmapImageToBytes(ByVal bm As BitmapImage) As Byte()
    Dim Img As New Image()
    Img.Source = bm
    ' Laid out at the bitmap's own size, so the render below draws the picture.
    Img.Measure(New Size(bm.Width, bm.Height))
    Img.Arrange(New Rect(New Size(bm.Width, bm.Height)))

    'Convert to bitmapSource via rendertarget 
    Dim renderTarget As New RenderTargetBitmap(bm.PixelWidth, bm.PixelHeight, _
                                               bm.DpiX, bm.DpiY, PixelFormats.Pbgra32)
    ' The render target uses the source's pixel size and DPI, so the PNG keeps the original pixel
    ' dimensions.
    renderTarget.Render(Img)
    Dim encoder As New PngBitmapEncoder()
    encoder.Frames.Add(BitmapFrame.Create(renderTarget))

    Dim bytes As Byte() = Nothing
    Using ms As New MemoryStream()
      encoder.Save(ms)
      ' ToArray copies the encoded bytes out before the stream is disposed.
      bytes = ms.ToArray()
    End Using

    Return bytes

  End Function

End Class
