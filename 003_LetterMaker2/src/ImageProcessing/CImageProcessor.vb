' Finds the box around a bitmap's visible pixels and crops to it, and lists a bitmap's visible
' pixels with their colours and positions. TrimBitMapWhiteSpace calls GetPixelsBounds for the
' rectangle, then crops and re-renders the image at that size. GetPixels fills a CPixelList of
' CPixColorLoc entries, each holding a PixelColor. Both scanners read the raw bytes as four bytes
' per pixel in blue, green, red, alpha order, and treat alpha above 5 as visible.
Imports System.Windows.Media.Imaging
Imports System.Runtime.InteropServices
Imports System.Windows.Media
Imports System.Windows

Namespace ImageProcessing
Public Class CImageProcessor


    ''' <summary>
    ''' Crops source bitmap to its non transparent content leaving a small margin
    ''' </summary>
    ''' <param name="source">Source bitmap</param>
    ''' <param name="backcolor">Optional background</param>
    ''' <returns>Cropped bitmap</returns>
    Friend Shared Function TrimBitMapWhiteSpace(ByVal source As RenderTargetBitmap, ByVal backcolor As Color?) As BitmapSource
        ' Bounds include a small transparent margin around the content, or cover the whole image
        ' when nothing is visible.
        Dim rcBounds As Int32Rect = GetPixelsBounds(source)
        Dim ImageCropped As New CroppedBitmap(source, rcBounds)
        ' The new target keeps the cropped image's size, DPI and pixel format so its pixels match
        ' the crop.
        Dim TrimmedBitmap As New RenderTargetBitmap(ImageCropped.PixelWidth, ImageCropped.PixelHeight, ImageCropped.DpiX, ImageCropped.DpiY, ImageCropped.Format)
        Dim dvVisual1 As New DrawingVisual()

        Dim dcVisual As DrawingContext = dvVisual1.RenderOpen()
        Dim rcSource As New Rect(0.0#, 0.0#, ImageCropped.PixelWidth, ImageCropped.PixelHeight)
        ' Filling first and then drawing the crop on top makes the transparent margin take the
        ' background colour. With no colour, the margin stays transparent.
        If backcolor.HasValue Then
            dcVisual.DrawRectangle(New SolidColorBrush(backcolor.Value), Nothing, rcSource)
        End If
        dcVisual.DrawImage(ImageCropped, rcSource)
        dcVisual.Close()
        ' Rendering flattens the crop into a standalone bitmap instead of returning a
        ' CroppedBitmap that still wraps the larger source.
        TrimmedBitmap.Render(dvVisual1)
        Return TrimmedBitmap
    End Function

    Friend Shared Function GetPixels(ByVal source As BitmapSource, OpacityOption As CConfigInfo.eOpacityOptions) As CPixelList
        Dim List As New CPixelList()
        ' The buffer size assumes four bytes per pixel, the same layout the indexing below reads.
        Dim iLen As Integer = source.PixelWidth * source.PixelHeight * 4

        Dim AllBytes(0 To iLen - 1) As Byte

        Dim iStride As Integer = (source.PixelWidth * source.Format.BitsPerPixel + 7) \ 8

        source.CopyPixels(AllBytes, iStride, 0)

        Dim Index As Integer = -1
        ' These are the last valid row and column indexes, so a zero-sized bitmap gives -1 and
        ' both loops are skipped.
        List.MaxRow = source.PixelHeight - 1
        List.MaxCol = source.PixelWidth - 1

        For Row As Integer = 0 To List.MaxRow
            For Col As Integer = 0 To List.MaxCol
                Index = (Row * source.PixelWidth + Col) * 4
                Dim B As Byte = AllBytes(Index)
                Dim G As Byte = AllBytes(Index + 1)
                Dim R As Byte = AllBytes(Index + 2)
                Dim A As Byte = AllBytes(Index + 3)
                ' Alpha 5 or less is never kept. When the option is not ON, the pixel must also
                ' have an alpha above the option's numeric value, so the option acts as a stricter
                ' threshold.
                If A > 5 Then
                    If OpacityOption = CConfigInfo.eOpacityOptions.ON Then
                        If A > 5 Then
                            ' The outer loop runs over rows, so PixList comes out in row-major
                            ' order: top row first, left to right.
                            List.PixList.Add(New CPixColorLoc(New PixelColor(A, R, G, B), Row, Col))
                        End If
                    Else
                        If A > OpacityOption Then
                            List.PixList.Add(New CPixColorLoc(New PixelColor(A, R, G, B), Row, Col))
                        End If
                    End If
                End If
            Next
        Next

        Return List
    End Function

    Friend Shared Function GetPixelsBounds(ByVal source As RenderTargetBitmap) As Int32Rect
        Dim iLen As Integer = source.PixelWidth * source.PixelHeight * 4

        Dim AllBytes(0 To iLen - 1) As Byte

        Dim iStride As Integer = (source.PixelWidth * source.Format.BitsPerPixel + 7) \ 8

        source.CopyPixels(AllBytes, iStride, 0)

        Dim Index As Integer = -1
        ' The minimums start at Int32.MaxValue so the first visible pixel replaces them. If no
        ' pixel is visible, they stay there and select the full-image branch below.
        Dim iMinRowIdx As Integer = Int32.MaxValue
        Dim iMinColIdx As Integer = Int32.MaxValue
        Dim iMaxRowIdx As Integer = 0
        Dim iMaxColIdx As Integer = 0
        Dim iMaxRow As Integer = source.PixelHeight - 1
        Dim iMaxCol As Integer = source.PixelWidth - 1

        For Row As Integer = 0 To iMaxRow
            For Col As Integer = 0 To iMaxCol
                Index = (Row * source.PixelWidth + Col) * 4
                Dim B As Byte = AllBytes(Index)
                Dim G As Byte = AllBytes(Index + 1)
                Dim R As Byte = AllBytes(Index + 2)
                Dim A As Byte = AllBytes(Index + 3)
                'A = 0 = transparent A=255 Opaque
                'Any A > 5 is partially transparent but not completely invisible
                'so we call it visible
                If A > 5 Then
                    If Row < iMinRowIdx Then
                        iMinRowIdx = Row
                    End If

                    If Col < iMinColIdx Then
                        iMinColIdx = Col
                    End If

                    If iMaxRowIdx < Row Then
                        iMaxRowIdx = Row
                    End If

                    If iMaxColIdx < Col Then
                        iMaxColIdx = Col
                    End If
                End If
            Next
        Next

        ' Example: visible columns 10 to 20 give left 8 and width 14, covering columns 8 to 21.
        ' That is two pixels of margin before the content and one after. Rows work the same way.
        If iMinColIdx < Int32.MaxValue AndAlso iMaxColIdx > -1 AndAlso iMinRowIdx < Int32.MaxValue AndAlso iMaxRowIdx > -1 Then
            Dim iLeft As Integer = iMinColIdx - 2
            ' Near the left or top edge, the margin is clipped at zero rather than going negative.
            If iLeft < 0 Then
                iLeft = 0
            End If
            Dim iTop As Integer = iMinRowIdx - 2
            If iTop < 0 Then
                iTop = 0
            End If

            Dim iWidth As Integer = iMaxColIdx - iMinColIdx + 4

            ' The width is trimmed so the rectangle never extends past the right edge.
            ' CroppedBitmap needs a rectangle inside the source.
            If iWidth + iLeft > source.PixelWidth Then
                iWidth = source.PixelWidth - iLeft
            End If
            Dim iHeight As Integer = iMaxRowIdx - iMinRowIdx + 4

            If iHeight + iTop > source.PixelHeight Then
                iHeight = source.PixelHeight - iTop
            End If
            Return New Int32Rect(iLeft, iTop, iWidth, iHeight)
        Else
            Return New Int32Rect(0, 0, source.PixelWidth, source.PixelHeight)
        End If

    End Function

End Class
''' <summary>
''' Result of GetPixels: only the visible pixels, plus the source's last row and column indexes so
''' callers know the full grid size.
''' </summary>
Public Class CPixelList
    Public PixList As New List(Of CPixColorLoc)
    Public MaxRow As Integer
    Public MaxCol As Integer
End Class
Public Class CPixColorLoc


    Public Pixel As PixelColor
    Public Row As Integer
    Public Col As Integer
    ''' <summary>
    ''' The constructor does not set this, so it stays 0 until a caller assigns it.
    ''' </summary>
    Public Opacity As Double
    Public Sub New(Pixel As PixelColor, iRow As Integer, iCol As Integer)
        Me.Pixel = Pixel
        Me.Row = iRow
        Me.Col = iCol
    End Sub
End Class

''' <summary>
''' The fields follow the blue, green, red, alpha byte order of the pixel buffer. The constructor
''' takes the values in alpha, red, green, blue order.
''' </summary>
Public Structure PixelColor
    Public Blue As Byte
    Public Green As Byte
    Public Red As Byte
    Public Alpha As Byte
    Public Sub New(Alpha As Byte, Red As Byte, Green As Byte, Blue As Byte)
        Me.Alpha = Alpha
        Me.Red = Red
        Me.Green = Green
        Me.Blue = Blue
    End Sub
End Structure
End Namespace
