' Builds the bitmap for one character whose strokes are made from pictures of a CImageGroup, in
' one of two modes chosen by UseSmoothLetters. In smooth mode GetSmoothImage fills a back image
' with pictures (tiled, or cropped from one large picture), masks it with the character's outline
' geometry, and adds transforms, outline and effects. In classic mode GetClassicLetters renders
' the character at a small font size, reads its pixels and draws one picture per lit pixel.
' CreateImage dispatches between the modes and records the config, group hash and flags that
' ReRenderImage compares to skip needless rebuilds. Picture choice per position is kept in
' _RandomList under a running index, so re-renders keep the same random pictures until
' ClearRandom. Callers read the result through RenderedImage and place it with DrawX and DrawY.
Imports System.Windows.Media.Imaging
Imports System.Windows
Imports LetterMaker2.ImageProcessing
Imports LetterMaker2.ImageGrouping
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Globalization

Namespace Text_Classes
''' <summary>
''' Holds its own clones of the config; Dispose here only drops references.
''' </summary>
Friend Class CLetterImage
    Implements IDisposable

    ''' <summary>
    ''' Last finished letter image; Nothing for a carriage return or line feed letter, and when the
    ''' smooth path computes zero width.
    ''' </summary>
    Private _RenderImage As RenderTargetBitmap

    Private _DrawRect As Rect
    Private _LetterDrawRect As Rect
    Private _ImageGroup As CImageGroup
    ''' <summary>
    ''' Culture for every FormattedText, captured when the instance is created.
    ''' </summary>
    Private _Culture As CultureInfo = CultureInfo.CurrentCulture
    Private _FormattedText As FormattedText
    ''' <summary>
    ''' Maps a drawing position (the running _iRandIndex) to the picture index chosen for it, so
    ''' random pictures stay put across re-renders; the classic pixel loop and the tiled back image
    ''' share this key space.
    ''' </summary>
    Private _RandomList As New SortedList(Of Integer, Integer)
    ''' <summary>
    ''' Cached smooth-mode back image; only GetSmoothImage fills it, so in classic mode it stays
    ''' Nothing.
    ''' </summary>
    Private _BackImage As RenderTargetBitmap
    ''' <summary>
    ''' Copy of _BackImage moved by the user offsets, built by CreateOffsetImage.
    ''' </summary>
    Private _BackOffSetImage As RenderTargetBitmap
    Private _Config As CConfigInfo
    ''' <summary>
    ''' Clone of the config as it was at the last render; ReRenderImage compares it with _Config.
    ''' </summary>
    Private _DrawnConfig As CConfigInfo
    Private Shared _RedPen As Pen
    Private _OutlinePen As Pen
    Private _sLetter As String = Nothing
    ''' <summary>
    ''' Hash of the group at the last render; a different hash forces a rebuild.
    ''' </summary>
    Private _iImageGroupHash As Integer = 0
    ''' <summary>
    ''' Round-robin position for non-random picture choice; ClearRandom does not reset it, so the
    ''' sequence carries on across renders.
    ''' </summary>
    Private _iLastImageGroupIndexDrawn As Integer = -1
    ''' <summary>
    ''' Running position counter used as the key into _RandomList.
    ''' </summary>
    Private _iRandIndex As Integer = -1
    ''' <summary>
    ''' GetBackImageToUse rebuilds the shifted back image when the user offsets differ from these.
    ''' </summary>
    Private _iLastUserXOffsetDraw As Integer = 0
    Private _iLastUserYOffsetDraw As Integer = 0
    Private _eDrawnOpacityOption As CConfigInfo.eOpacityOptions = CConfigInfo.eOpacityOptions.ON
    Private _bHasBeenDrawn As Boolean = False
    Private _bIsCursor As Boolean = False
    Private _bSelected As Boolean = False
    Private _bDrawnSelected As Boolean = False
    ''' <summary>
    ''' True when the back image was cropped from one large picture rather than tiled; decides
    ''' whether the user offset is applied by the crop or by shifting.
    ''' </summary>
    Private _bIsSingleBackImage As Boolean = False
    Private _dBaseLineOffset As Double = 0
    Private _dLetterStartX As Double = 0
    Private _dTop As Double = 0
    Private _dLetterWidth As Double = 0
    Private _dLetterHeight As Double = 0
    Private _dXoffset As Double = 0
    Private _dYOffset As Double = 0
    ''' <summary>
    ''' Margins around a smooth letter inside its rendered image; zero for the cursor, and the
    ''' classic path leaves them unchanged.
    ''' </summary>
    Private _dXDrawPadding As Double = 0
    Private _dYDrawPadding As Double = 0
    ''' <summary>
    ''' The shared pen is built once for the type, before any instance exists.
    ''' </summary>
    Shared Sub New()
        SetRedPen()
    End Sub

    ''' <summary>
    ''' Clones the config twice so later edits by the caller do not reach this letter, and the first
    ''' ReRenderImage has a drawn config to compare. The pen is made before CreateImage because the
    ''' smooth path draws with it; CreateImage reads _ImageGroup directly, so a group must be
    ''' passed.
    ''' </summary>
    Friend Sub New(ByVal Letter As String, ByVal Config As CConfigInfo, ByVal ImageGroup As CImageGroup, ByVal IsCursor As Boolean)
        _Config = Config.Clone
        _DrawnConfig = Config.Clone

        _sLetter = Letter
        _ImageGroup = ImageGroup
        _bIsCursor = IsCursor
        CreateOutLinePen()
        CreateImage()
        NewCommon()
    End Sub
    Public ReadOnly Property IsSingleBackImage As Boolean
        Get
            Return _bIsSingleBackImage
        End Get
    End Property

    ''' <summary>
    ''' Returns the live internal clone; the setter stores the given object as is, without cloning
    ''' or rebuilding the outline pen, and changes show only on the next render.
    ''' </summary>
    Public Property Config As CConfigInfo
        Get
            Return _Config
        End Get
        Set(value As CConfigInfo)
            _Config = value
        End Set
    End Property
    Public Property LetterDrawnRect As Rect
        Get
            Return _LetterDrawRect
        End Get
        Set(value As Rect)
            _LetterDrawRect = value
        End Set
    End Property
    Public Property Selected As Boolean
        Get
            Return _bSelected
        End Get
        Set(value As Boolean)
            _bSelected = value

        End Set
    End Property
    Public Property LetterWidth As Double
        Get
            Return _dLetterWidth
        End Get
        Set(ByVal Val As Double)
            _dLetterWidth = Val
        End Set
    End Property
    Public Property LetterHeight As Double
        Get
            Return _dLetterHeight
        End Get
        Set(ByVal Val As Double)
            _dLetterHeight = Val
        End Set
    End Property
    ''' <summary>
    ''' Both outline setters rebuild the pen at once but do not re-render the image.
    ''' </summary>
    Public Property OutlineSize As Double
        Get
            Return _Config.OutlineSize
        End Get
        Set(ByVal Val As Double)
            _Config.OutlineSize = Val
            CreateOutLinePen()
        End Set
    End Property
    Public Property OutlineColor As Color
        Get
            Return _Config.OutlineColor
        End Get
        Set(ByVal Val As Color)
            _Config.OutlineColor = Val
            CreateOutLinePen()
        End Set
    End Property
    Public Property IsCursor As Boolean
        Get
            Return _bIsCursor
        End Get
        Set(ByVal value As Boolean)
            _bIsCursor = value
        End Set
    End Property
    ''' <summary>
    ''' In smooth mode the rendered image carries padding, so it is subtracted to keep the letter
    ''' itself at Xoffset. Example: offset 100 with padding 30 gives 70.
    ''' </summary>
    Public ReadOnly Property DrawX As Double
        Get
            If _Config.UseSmoothLetters

                Return _dXoffset - _dXDrawPadding
            End If

            Return _dXoffset
        End Get
    End Property
    ''' <summary>
    ''' Same padding correction as DrawX, with BaseLineOffset added in both modes.
    ''' </summary>
    Public ReadOnly Property DrawY As Double
        Get
            If _Config.UseSmoothLetters

                Return _dYOffset - _dYDrawPadding + BaseLineOffset
            End If
            Return _dYOffset + BaseLineOffset
        End Get
    End Property
    Public Property BaseLineOffset As Double
        Get
            Return _dBaseLineOffset
        End Get
        Set(ByVal Val As Double)
            _dBaseLineOffset = Val
        End Set
    End Property
    Public Property Xoffset As Double
        Get
            Return _dXoffset
        End Get
        Set(ByVal Val As Double)
            _dXoffset = Val
        End Set
    End Property
    Public Property YOffset As Double
        Get
            Return _dYOffset
        End Get
        Set(ByVal Val As Double)
            _dYOffset = Val
        End Set
    End Property

    Friend Property Letter As String
        Get
            Return _sLetter
        End Get
        Set(ByVal value As String)
            _sLetter = value
        End Set
    End Property
    Friend Property DrawRectangle As Rect
        Get
            Return _DrawRect
        End Get
        Set(ByVal value As Rect)
            _DrawRect = value
        End Set
    End Property
    ''' <summary>
    ''' Assigning a different group clears the random picks, back image and drawn flag so the next
    ''' ReRenderImage rebuilds with that group's pictures; assigning the same group changes nothing.
    ''' </summary>
    Friend Property ImageGroup As CImageGroup
        Get
            Return _ImageGroup
        End Get
        Set(ByVal value As CImageGroup)
            If value IsNot _ImageGroup Then
                ClearRandom()
                _ImageGroup = value
            End If
        End Set
    End Property
    Friend ReadOnly Property RenderedImage As RenderTargetBitmap
        Get
            Return _RenderImage
        End Get
    End Property
    ''' <summary>
    ''' Makes the next ReRenderImage rebuild; the current image stays until then.
    ''' </summary>
    Friend Sub ClearBackImage()
        _BackImage = Nothing
    End Sub
    ''' <summary>
    ''' Skips the rebuild only when the letter has been drawn, the config equals the drawn one by
    ''' CConfigInfo's = operator, the group hash matches and a back image is cached. Classic letters
    ''' never cache a back image, so for them this always rebuilds; with no group nothing happens.
    ''' </summary>
    Friend Sub ReRenderImage()

        If _ImageGroup IsNot Nothing Then
            If _bHasBeenDrawn Then
                If _Config = _DrawnConfig AndAlso _iImageGroupHash = _ImageGroup.GetHashCode AndAlso _BackImage IsNot Nothing Then

                    Exit Sub
                End If

            End If
            CreateImage()

        End If
    End Sub
    ''' <summary>
    ''' Dropping the back image defeats the skip test in ReRenderImage, so a full rebuild follows
    ''' with the new config and pen.
    ''' </summary>
    Friend Sub ReRenderImage(ByVal ImageGroup As CImageGroup, ByVal Config As CConfigInfo)
        _Config = Config.Clone
        CreateOutLinePen()
        _BackImage = Nothing
        ' Random picks index the old group's pictures, which another group may not have.
        If ImageGroup IsNot _ImageGroup Then _RandomList.Clear()
        _ImageGroup = ImageGroup
        ReRenderImage()
    End Sub
    ''' <summary>
    ''' Resets the picks and position counter and marks the letter undrawn, so the next render
    ''' chooses new random pictures; the round-robin index is left as is.
    ''' </summary>
    Friend Sub ClearRandom()
        _iRandIndex = 0
        _RandomList.Clear()
        _BackImage = Nothing
        _bHasBeenDrawn = False
    End Sub
    Private Sub NewCommon()
        CreateOutLinePen()
    End Sub

    Private Sub CreateOutLinePen()
        _OutlinePen = New Pen(New SolidColorBrush(_Config.OutlineColor), _Config.OutlineSize)
    End Sub
    ''' <summary>
    ''' Does nothing, keeping the previous image, while the group has no positive maximum picture
    ''' size. A one-character carriage return or line feed gets no image and leaves the drawn state
    ''' unchanged. After a render it records the config, global opacity option, selection and group
    ''' hash that ReRenderImage checks.
    ''' </summary>
    Private Sub CreateImage()
        If _ImageGroup.MaxImageWidth > 0 AndAlso _ImageGroup.MaxImageHeight > 0 Then
            Dim iAsc As Integer = -1
            If _sLetter.Length = 1 Then
                iAsc = Asc(_sLetter)
            End If
            If iAsc = 13 OrElse iAsc = 10 Then
                _RenderImage = Nothing
                Exit Sub
            End If
            If _Config.UseSmoothLetters Then
                _RenderImage = GetSmoothImage()
            Else
                _RenderImage = GetClassicLetters()
            End If

            _DrawnConfig = _Config.Clone

            _bHasBeenDrawn = True
            _eDrawnOpacityOption = CConfig.Config.OpacityOptions
            _bDrawnSelected = Selected
            _iImageGroupHash = _ImageGroup.GetHashCode
        End If
    End Sub
    ''' <summary>
    ''' Same as ReRenderImage; the transforms are applied inside the render.
    ''' </summary>
    Friend Sub DoTransform()
        ReRenderImage()
    End Sub
    ''' <summary>
    ''' The centre is rounded with CInt, which rounds halves to even: width 45 gives 22. Transforms
    ''' are pushed and never popped, so they hold for everything drawn afterwards on this context;
    ''' rotation is pushed first, so content is skewed and then rotated.
    ''' </summary>
    Friend Sub DoTransform(ByVal Context As DrawingContext, ByVal dWidth As Double, ByVal dHeight As Double)
        Dim dCenterX As Double = CInt(dWidth / 2)
        Dim dCenterY As Double = CInt(dHeight / 2)
        If _Config.Rotation <> 0 Then
            Dim RotTran As RotateTransform = New RotateTransform(_Config.Rotation, dCenterX, dCenterY)
            Context.PushTransform(RotTran)
        End If
        If _Config.SkewYAngle <> 0 OrElse _Config.SkewXAngle <> 0 Then
            Dim SkewTran As SkewTransform = New SkewTransform(_Config.SkewXAngle, _Config.SkewYAngle, dCenterX, dCenterY)
            Context.PushTransform(SkewTran)
        End If
    End Sub
    ''' <summary>
    ''' A visual holds one Effect, so with glow and blur both on, the blur set last is the one
    ''' rendered. The glow is a drop shadow with zero depth, so it surrounds the letter evenly.
    ''' </summary>
    Friend Sub DoEffects(ByVal Visual As DrawingVisual)
        If _Config.UseGlow Then
            Dim shadow As New DropShadowEffect
            shadow.ShadowDepth = 0
            shadow.Color = _Config.GlowColor
            shadow.BlurRadius = _Config.GlowRadius
            Visual.Effect = shadow
        End If
        If _Config.UseBlur Then
            Dim Blur As New BlurEffect
            Blur.Radius = _Config.BlurRadius
            Blur.RenderingBias = RenderingBias.Quality
            Visual.Effect = Blur
        End If

    End Sub
    ''' <summary>
    ''' FormattedText.Width leaves out trailing whitespace, so a space is measured as the width of "
    ''' _" minus that of "_". Either result becomes picture columns through GetImageWidth. Example:
    ''' a space 8 wide with 40-pixel pictures gives (8 + 1) * 40 = 360.
    ''' </summary>
    Private Function GetFormattedTextWidthClassic(ByVal Pixels As CPixelList) As Integer
        If _sLetter = " " Then
            Dim Text1 As FormattedText = GetFormattedText("_", _Config.ClassicImageFontSize, Brushes.Black)
            Dim Text2 As FormattedText = GetFormattedText(" _", _Config.ClassicImageFontSize, Brushes.Black)
            Return GetImageWidth(CInt(Text2.Width - Text1.Width))
        Else
            Return GetImageWidth(Pixels.MaxCol)
        End If
    End Function
    ''' <summary>
    ''' Weight, style and decorations apply to the whole string; decorations are set only when at
    ''' least one is chosen.
    ''' </summary>
    Private Function GetFormattedText(ByVal sText As String, ByVal iFontSize As Integer, ByVal FillBrush As Brush) As FormattedText


        Dim FT As New FormattedText(sText, _Culture, FlowDirection.LeftToRight, New Typeface(_Config.TextFont), iFontSize, FillBrush)
        If _Config.Bold Then
            FT.SetFontWeight(FontWeights.Bold)
        End If
        If _Config.Italic Then
            FT.SetFontStyle(FontStyles.Italic)
        End If
        Dim td As TextDecorationCollection = New TextDecorationCollection
        If _Config.Underline Then
            td.Add(TextDecorations.Underline)
        End If
        If _Config.StrikeThrough Then
            td.Add(TextDecorations.Strikethrough)
        End If
        If _Config.OverLine Then
            td.Add(TextDecorations.OverLine)
        End If
        If td.Count > 0 Then
            FT.SetTextDecorations(td)
        End If
        Return FT
    End Function
    ''' <summary>
    ''' A cursor is one column wide, which GetImageWidth turns into two picture widths. Rows are
    ''' passed as Row - 2 and GetDrawRectangle subtracts one more, so pixel row 3 lands at the top.
    ''' _iRandIndex restarts at zero so each pixel gets the same key as last time.
    ''' </summary>
    Private Function GetClassicLetters() As RenderTargetBitmap
        Dim iWidth As Integer
        Dim Pixels As CPixelList = GetPixelsArray()
        If _bIsCursor Then
            iWidth = GetImageWidth(1)
        Else
            iWidth = GetFormattedTextWidthClassic(Pixels)
        End If
        Dim RendBmp As RenderTargetBitmap = New RenderTargetBitmap(iWidth, GetImageHeight(Pixels.MaxRow - 1), 96, 96, PixelFormats.Pbgra32)
        _iRandIndex = 0
        Dim dc As DrawingContext
        ' With opacity on, each pixel gets its own visual so its alpha scales that picture alone;
        ' alpha 128 gives about 0.5. Otherwise all pictures go into one visual and one render.
        If _Config.OpacityOptions = CConfigInfo.eOpacityOptions.ON Then
            For Each Pixel As CPixColorLoc In Pixels.PixList
                _iRandIndex += 1
                Dim DrawVis As DrawingVisual = New DrawingVisual
                dc = DrawVis.RenderOpen
                Dim SLMImage As CSLMImage = GetSLMImageToDraw()
                Dim dOpacity As Double
                If _Config.OpacityOptions = CConfigInfo.eOpacityOptions.ON Then
                    dOpacity = Pixel.Pixel.Alpha / 255
                    dc.PushOpacity(dOpacity)
                End If
                dc.DrawImage(SLMImage.Image, GetDrawRectangle(SLMImage, Pixel.Row - 2, Pixel.Col))

                dc.Close()
                RendBmp.Render(DrawVis)
            Next
        Else

            Dim DrawVis As DrawingVisual = New DrawingVisual
            dc = DrawVis.RenderOpen
            For Each Pixel As CPixColorLoc In Pixels.PixList
                _iRandIndex += 1
                Dim SLMImage As CSLMImage = GetSLMImageToDraw()
                dc.DrawImage(SLMImage.Image, GetDrawRectangle(SLMImage, Pixel.Row - 2, Pixel.Col))
            Next
            dc.Close()
            RendBmp.Render(DrawVis)
        End If
        ' Letter size is taken from the bitmap's pixel size, not from the text measurement.
        _dLetterHeight = RendBmp.PixelHeight
        _dLetterWidth = RendBmp.PixelWidth

        Return RendBmp
    End Function
    ''' <summary>
    ''' Same space measurement as the classic path, but the width stays in device-independent units
    ''' rather than picture columns.
    ''' </summary>
    Private Function GetSmoothFormattedTextWidth(ByVal BaseFormatedText As FormattedText) As Double
        If _sLetter = " " Then
            Dim Text1 As FormattedText = GetFormattedText("_", _Config.SmoothImageFontSize, Brushes.Black)
            Dim Text2 As FormattedText = GetFormattedText(" _", _Config.SmoothImageFontSize, Brushes.Black)
            Return Text2.Width - Text1.Width
        Else
            Return BaseFormatedText.Width
        End If

    End Function
    ''' <summary>
    ''' With non-zero user offsets on a tiled smooth back image the shifted copy is used, rebuilt
    ''' when the offsets differ from the stored last-drawn ones. A cropped single picture already
    ''' carries the offset in its crop, and zero offsets use _BackImage as is.
    ''' </summary>
    Private Function GetBackImageToUse() As RenderTargetBitmap
        If Config.XUserOffset <> _iLastUserXOffsetDraw OrElse Config.YUserOffset <> _iLastUserYOffsetDraw Then

            If Config.XUserOffset <> 0 OrElse Config.YUserOffset <> 0 Then
                If _bIsSingleBackImage = False AndAlso _Config.UseSmoothLetters = True Then
                    CreateOffsetImage()
                    Return _BackOffSetImage
                End If
            End If
        End If
        If Config.XUserOffset <> 0 OrElse Config.YUserOffset <> 0 Then
            If Not _bIsSingleBackImage AndAlso _Config.UseSmoothLetters Then
                Return _BackOffSetImage
            End If
        End If
        Return _BackImage
    End Function
    ''' <summary>
    ''' Draws _BackImage into a same-sized bitmap moved by the user offsets; what moves past an edge
    ''' is clipped and the band left behind stays empty. Example: an X offset of 10 leaves the left
    ''' 10 columns empty.
    ''' </summary>
    Private Sub CreateOffsetImage()
        If _BackImage IsNot Nothing AndAlso _bIsSingleBackImage = False Then
            ' Create an image the same Size as the BackImage
            Dim DrawVis As DrawingVisual = New DrawingVisual
            Dim dc As DrawingContext = DrawVis.RenderOpen
            Dim RendBmp As RenderTargetBitmap = New RenderTargetBitmap(_BackImage.Width, _BackImage.Height, _BackImage.DpiX, _BackImage.DpiY, _BackImage.Format)
            dc.DrawImage(_BackImage, New Rect(_Config.XUserOffset, _Config.YUserOffset, _BackImage.Width, _BackImage.Height))
            dc.Close()
            RendBmp.Render(DrawVis)
            _BackOffSetImage = RendBmp

        End If
    End Sub

    ''' <summary>
    ''' The back image is built once and reused until cleared; for letters it is three times the
    ''' text size, leaving one letter size of margin on every side. Example: text 30 by 40 gives a
    ''' 90 by 120 back image, padding 30 and 40, and a 90 by 120 result.
    ''' </summary>
    Private Function GetSmoothImage() As RenderTargetBitmap
        Dim BaseFormattedText As FormattedText
        If _bIsCursor Then
            BaseFormattedText = GetFormattedText("A", _Config.SmoothImageFontSize, Brushes.Black)
        Else
            BaseFormattedText = GetFormattedText(_sLetter, _Config.SmoothImageFontSize, Brushes.Black)
        End If
        If _BackImage Is Nothing Then
            If _bIsCursor Then
                _BackImage = GetBackImage(CInt(GetSmoothFormattedTextWidth(BaseFormattedText)), CInt(BaseFormattedText.Height))
            Else
                _BackImage = GetBackImage(CInt(GetSmoothFormattedTextWidth(BaseFormattedText) * 3), CInt(BaseFormattedText.Height * 3))
            End If
        End If
        Dim BackImageToUse As RenderTargetBitmap = GetBackImageToUse()
        Dim ActualImage As DrawingVisual = New DrawingVisual
        Dim ActualDC As DrawingContext = ActualImage.RenderOpen
        Dim brushBefore As ImageBrush = New ImageBrush(BackImageToUse)
        brushBefore.TileMode = TileMode.None
        brushBefore.Stretch = Stretch.None
        ' For the cursor the back image is the text brush; for a letter the brush colour does not
        ' matter because only the text geometry is used below.
        If _bIsCursor Then
            _FormattedText = GetFormattedText("A", _Config.SmoothImageFontSize, brushBefore)
        Else
            _FormattedText = GetFormattedText(_sLetter, _Config.SmoothImageFontSize, Brushes.Black)
        End If
        ' The cursor's height is cut to 65 percent of the text height and its bitmap is one letter
        ' A wide, so the rectangle drawn below is clipped to that size.
        If _bIsCursor Then
            _dLetterHeight = _FormattedText.Height * 0.65
        Else
            _dLetterHeight = _FormattedText.Height
        End If
        _dLetterWidth = GetSmoothFormattedTextWidth(_FormattedText)
        Dim IImageWidth As Integer
        Dim IImageHeight As Integer
        Dim dXPad As Double
        Dim dYPad As Double
        Dim DrawPoint As Point
        If _bIsCursor Then
            Dim ViewRect As Rect = New Rect(0, 0, CInt(_ImageGroup.MaxImageWidth), CInt(BaseFormattedText.Height))
            ActualDC.DrawRectangle(brushBefore, Nothing, ViewRect)
            ActualDC.DrawRectangle(Nothing, _OutlinePen, ViewRect)
            _dXDrawPadding = 0
            _dYDrawPadding = 0
        Else
            _dXDrawPadding = CInt((_BackImage.Width - _dLetterWidth) / 2)
            _dYDrawPadding = CInt((_BackImage.Height - _dLetterHeight) / 2)
            DrawPoint = New Point(CInt(_dXDrawPadding), CInt(_dYDrawPadding))
        End If

        dXPad = _dXDrawPadding * 2
        dYPad = _dYDrawPadding * 2
        IImageWidth = CInt(_dLetterWidth + dXPad)
        IImageHeight = CInt(_dLetterHeight + dYPad)

        ' The mask is the text geometry filled and stroked with the outline pen, so the back image
        ' shows through the letter and its outline width. The transforms pushed just before shape
        ' the mask, the pictures and the outline alike.
        If _bIsCursor = False Then
            DoTransform(ActualDC, IImageWidth, IImageHeight)
            Dim OutlineImage As DrawingVisual = New DrawingVisual
            Dim OutlineDC As DrawingContext = OutlineImage.RenderOpen
            Dim TextImage As RenderTargetBitmap = New RenderTargetBitmap(IImageWidth, IImageHeight, BackImageToUse.DpiX, BackImageToUse.DpiY, BackImageToUse.Format)
            Dim TextGeometry As Media.Geometry = _FormattedText.BuildGeometry(DrawPoint)
            OutlineDC.DrawGeometry(_OutlinePen.Brush, _OutlinePen, TextGeometry)
            OutlineDC.Close()
            TextImage.Render(OutlineImage)

            Dim MaskBrush As ImageBrush = New ImageBrush(TextImage)
            MaskBrush.Stretch = Stretch.None
            MaskBrush.Viewbox = New Rect(0, 0, IImageWidth, IImageHeight)
            MaskBrush.AlignmentX = Media.AlignmentX.Left
            MaskBrush.AlignmentY = Media.AlignmentY.Top
            ActualDC.PushOpacityMask(MaskBrush)
            Dim BackDrawRect As Rect = New Rect(0, 0, BackImageToUse.PixelWidth, BackImageToUse.PixelHeight)

            ' The back image is drawn from the origin at its pixel size, in the same padded
            ' coordinates the mask was built in, so the mask selects from it directly.
            ActualDC.DrawImage(BackImageToUse, BackDrawRect)
            TextGeometry = _FormattedText.BuildGeometry(DrawPoint)

            If _Config.UseLetterOutline Then
                ActualDC.DrawGeometry(Nothing, _OutlinePen, TextGeometry)
            End If
        End If
        ActualDC.Close()
        ' The effect is set after the context closes and takes hold when the visual is rendered
        ' into the bitmap.
        DoEffects(ActualImage)
        ' A zero width yields Nothing. The text baseline is written into this letter's own config
        ' clone.
        If IImageWidth > 0 Then
            Dim RenderImage As RenderTargetBitmap = New RenderTargetBitmap(IImageWidth, IImageHeight, BackImageToUse.DpiX, BackImageToUse.DpiY, BackImageToUse.Format)
            BaseFormattedText = Nothing
            RenderImage.Render(ActualImage)
            _Config.Baseline = _FormattedText.Baseline


            Return RenderImage
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Encodes the bitmap as PNG and writes it to a file named from sFileName in a fixed folder;
    ''' File.Create overwrites an existing file.
    ''' </summary>
    Private Sub SaveDebugImage(ByVal rb As RenderTargetBitmap, ByVal sFileName As String)
        Dim pngEncoder As PngBitmapEncoder = New PngBitmapEncoder()
        pngEncoder.Frames.Add(BitmapFrame.Create(rb))
        Dim fs As System.IO.FileStream = System.IO.File.Create("c:\temp\" & sFileName & ".png")
        pngEncoder.Save(fs)
        fs.Close()
        fs.Dispose()
    End Sub
    ''' <summary>
    ''' One picture is cropped only when it is strictly larger than the needed size both ways and
    ''' the letter is not the cursor; otherwise pictures are tiled.
    ''' </summary>
    Private Function GetBackImage(ByVal iWidth As Integer, ByVal iHeight As Integer) As RenderTargetBitmap
        If Not _bIsCursor AndAlso _ImageGroup.SLMImageList.Count = 1 AndAlso _ImageGroup.SLMImageList(0).Image.PixelWidth > iWidth AndAlso _ImageGroup.SLMImageList(0).Image.PixelHeight > iHeight Then
            Return GetSingleBackImage(iWidth, iHeight)
        End If
        Return GetBackImageTiled(iWidth, iHeight)
    End Function
    Private Function GetSingleBackImage(ByVal iWidth As Integer, ByVal iHeight As Integer) As RenderTargetBitmap
        ' When set, the user offset is applied through the crop origin, and GetBackImageToUse does
        ' not shift by it.
        _bIsSingleBackImage = True
        Dim ImageToTile As BitmapImage = _ImageGroup.SLMImageList(0).Image

        Dim TileVisual As DrawingVisual = New DrawingVisual
        Dim tileDC As DrawingContext = TileVisual.RenderOpen
        ' The background colour comes from the global CConfig.Config, not from this letter's
        ' config.
        If CConfig.Config.LetterBackColor <> Colors.Transparent Then
            tileDC.DrawRectangle(New SolidColorBrush(CConfig.Config.LetterBackColor), Nothing, New Rect(0, 0, iWidth, iHeight))
        End If
        Dim iX As Integer = _Config.XUserOffset
        Dim iY As Integer = _Config.YUserOffset
        ' A crop origin cannot be negative, so negative offsets start the crop at the picture's
        ' edge, and the crop cannot pass the far edge, so large offsets stop there.
        If iX < 0 Then
            iX = 0
        End If
        If iY < 0 Then
            iY = 0
        End If
        ' Example: picture 200 wide, 90 needed, offset 150 gives a crop start of 110, the largest
        ' that still fits.
        If iX > ImageToTile.PixelWidth - iWidth Then iX = ImageToTile.PixelWidth - iWidth
        If iY > ImageToTile.PixelHeight - iHeight Then iY = ImageToTile.PixelHeight - iHeight
        Dim cb As CroppedBitmap = New CroppedBitmap(ImageToTile, New Int32Rect(iX, iY, iWidth, iHeight))
        Dim TileImage As RenderTargetBitmap = New RenderTargetBitmap(iWidth, iHeight, 96, 96, PixelFormats.Pbgra32)
        tileDC.DrawImage(cb, New Rect(0, 0, iWidth, iHeight))
        tileDC.Close()
        TileImage.Render(TileVisual)
        Return TileImage
    End Function
   
    ''' <summary>
    ''' Loop bounds are inclusive, so one row and one column beyond the rounded count are drawn to
    ''' cover the remainder. Example: height 120 with 50-pixel pictures gives CInt(2.4) = 2, rows 0
    ''' to 2, covering 150.
    ''' </summary>
    Private Function GetBackImageTiled(ByVal iWidth As Integer, ByVal iHeight As Integer) As RenderTargetBitmap
        _bIsSingleBackImage = False
        Dim TileVisual As DrawingVisual = New DrawingVisual
        Dim tileDC As DrawingContext = TileVisual.RenderOpen
        If CConfig.Config.LetterBackColor <> Colors.Transparent Then
            tileDC.DrawRectangle(New SolidColorBrush(CConfig.Config.LetterBackColor), Nothing, New Rect(0, 0, iWidth, iHeight))
        End If
        Dim iRows As Integer = CInt(iHeight / _ImageGroup.MaxImageHeight)
        Dim iCols As Integer
        ' The cursor tile is one picture wide plus the outline on both sides; with iCols = 1 the
        ' inclusive loop still draws two columns.
        If _bIsCursor Then
            iWidth = CInt(_ImageGroup.MaxImageWidth + _Config.OutlineSize * 2)
            iCols = 1
        Else
            iCols = CInt(iWidth / _ImageGroup.MaxImageWidth)
        End If
        Dim TileImage As RenderTargetBitmap = New RenderTargetBitmap(iWidth, iHeight, 96, 96, PixelFormats.Pbgra32)
        ' Restarting the index makes each cell reuse its remembered random picture.
        _iRandIndex = 0
        For x As Integer = 0 To iRows
            For y As Integer = 0 To iCols
                _iRandIndex += 1
                Dim ImageToTile As CSLMImage = GetSLMImageToDraw()
                tileDC.DrawImage(ImageToTile.Image, GetDrawRectangle(ImageToTile, x, y))
            Next
        Next
        tileDC.Close()

        TileImage.Render(TileVisual)
        Return TileImage
    End Function
    Private Function GetDrawRectangle(ByVal Image As CSLMImage, ByVal iRow As Integer, ByVal iCol As Integer) As Rect
        Dim iX As Double
        ' Smaller pictures are centred in a MaxImageWidth by MaxImageHeight cell. Example: cell
        ' 40, picture 30 gives an offset of 5. The smooth path counts cells from 0; the classic
        ' path counts them from 1. A smooth letter's user offset is not added here: the shifted
        ' copy that GetBackImageToUse makes of the tiled back image applies it once.
        Dim iXImageOffset As Double = Math.Truncate((_ImageGroup.MaxImageWidth - Image.Image.Width) / 2)
        Dim iY As Double
        Dim iYImageOffset As Double = Math.Truncate((_ImageGroup.MaxImageHeight - Image.Image.Height) / 2)
        If _Config.UseSmoothLetters Then
            iX = iCol * _ImageGroup.MaxImageWidth + iXImageOffset
            iY = iRow * _ImageGroup.MaxImageHeight + iYImageOffset
        Else
            iX = ((iCol - 1) * _ImageGroup.MaxImageWidth) + iXImageOffset
            iY = ((iRow - 1) * _ImageGroup.MaxImageHeight) + iYImageOffset
        End If
        ' The rectangle keeps the picture's own size; nothing is scaled.
        Return New Rect(iX, iY, Image.Image.Width, Image.Image.Height)
    End Function

    ''' <summary>
    ''' Random mode reads the pick stored for _iRandIndex or draws a new one and stores it; Next
    ''' excludes its upper bound, so picks fall in 0 to Count - 1. Otherwise pictures are taken in
    ''' turn, wrapping to 0 after the last. With one picture it is always used.
    ''' </summary>
    Private Function GetSLMImageToDraw() As CSLMImage

        If _ImageGroup.SLMImageList.Count > 1 Then
            If _Config.Randomize Then
                Dim iVal As Integer
                If _RandomList.ContainsKey(_iRandIndex) Then
                    iVal = _RandomList(_iRandIndex)
                Else
                    iVal = _ImageGroup.RandomGen.Next(0, _ImageGroup.SLMImageList.Count)
                    _RandomList.Add(_iRandIndex, iVal)
                End If
                If iVal = _ImageGroup.SLMImageList.Count Then
                    iVal -= 1
                End If
                Return _ImageGroup.SLMImageList(iVal)
            Else
                _iLastImageGroupIndexDrawn += 1
                If _iLastImageGroupIndexDrawn >= _ImageGroup.SLMImageList.Count Then
                    _iLastImageGroupIndexDrawn = 0
                End If
                Return _ImageGroup.SLMImageList(_iLastImageGroupIndexDrawn)
            End If
        Else
            Return _ImageGroup.SLMImageList(0)
        End If
    End Function
    ''' <summary>
    ''' Cols + 1 columns of the widest picture. Example: 10 columns with 40-pixel pictures give 440.
    ''' </summary>
    Private Function GetImageWidth(ByVal Cols As Integer) As Integer
        Return CInt((Cols + 1) * _ImageGroup.MaxImageWidth)

    End Function
    ''' <summary>
    ''' Rows times the tallest picture, with no extra row.
    ''' </summary>
    Private Function GetImageHeight(ByVal Rows As Integer) As Integer
        Return CInt(Rows * _ImageGroup.MaxImageHeight)

    End Function
    Private Shared Sub SetRedPen()
        Dim red As SolidColorBrush = New SolidColorBrush(Color.FromArgb(1, 0, 0, 0))
        _RedPen = New Pen(red, 1)
    End Sub

    ''' <summary>
    ''' Draws the text in white one pixel in from the left, into a bitmap one pixel wider than the
    ''' text, so the glyph's left edge has a spare column; GetPixels then turns it into the pixel
    ''' list under the opacity option.
    ''' </summary>
    Private Function GetPixelsArray() As CPixelList
        If _bIsCursor Then
            _FormattedText = GetFormattedText("|", _Config.ClassicImageFontSize, Brushes.White)
        Else
            _FormattedText = GetFormattedText(_sLetter, _Config.ClassicImageFontSize, Brushes.White)
        End If
        Dim rtb As RenderTargetBitmap = New RenderTargetBitmap(CInt(_FormattedText.Width + 1), CInt(_FormattedText.Height), 96, 96, PixelFormats.Pbgra32)
        Dim dv As DrawingVisual = New DrawingVisual
        Dim dc As DrawingContext = dv.RenderOpen
        dc.DrawText(_FormattedText, New Point(1, 0))

        dc.Close()
        rtb.Render(dv)

        Return CImageProcessor.GetPixels(rtb, _Config.OpacityOptions)

    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only references are dropped. _RedPen is shared, so disposing any instance clears it for
        ' all instances, and the shared constructor does not run again to rebuild it.
        If Not Me.disposedValue Then
            If disposing Then
                Me._RenderImage = Nothing
                Me._ImageGroup = Nothing
                _RedPen = Nothing
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
