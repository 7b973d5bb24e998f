Imports System.IO

Namespace Global.RALRAREXCommon
    Public NotInheritable Class Image
        ''' <summary>
        ''' Converts a GDI+ bitmap, such as one read from My.Resources, into a WPF image source.
        ''' </summary>
        Public Shared Function GetBitmapSource(ByVal bmp As System.Drawing.Bitmap) As BitmapSource
            Using ms As New MemoryStream
                bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                ms.Position = 0
                Return BitmapFrame.Create(ms, BitmapCreateOptions.None, BitmapCacheOption.OnLoad)
            End Using
        End Function
    End Class
End Namespace
