' Mirrors the text of a WPF TextBox as per-character letter images grouped into lines, and
' composes them into one bitmap with a translucent selection overlay. Each TextChanged event goes
' through ProcessText, which either adds letters one at a time (HandleAddedLength and
' HandleAddedChar) or re-files every letter from the full text (HandleComlexTextChange).
' RenderImage then lays out, draws and raises ImageRendered. Two sorted maps share the same letter
' objects: one keyed by character index, and one keyed by line index whose lines hold their own
' maps. The styling methods change only the selected letters and then re-render.
Imports LetterMaker2.CConfigInfo
Imports LetterMaker2.ImageGrouping
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media

Namespace Text_Classes
Public Class CTextEntry
    Private _NudFontSize As DevComponents.WpfEditors.IntegerInput
    Private _RenderedImage As System.Windows.Media.ImageSource
    Private _ImageGroups As CImageGroups

    Private _bUseSmoothLetters As Boolean = True
    ''' <summary>
    ''' Lines keyed by the TextBox line index; each line holds its own map from character index to
    ''' the same letter objects kept in _LetterImages.
    ''' </summary>
    Private _TextLines As New SortedList(Of Integer, CTextLine)
    ''' <summary>
    ''' Every letter image, keyed by its character index in the TextBox text, with one entry per
    ''' character including line breaks; ReIndexLetterImages shifts these keys after edits.
    ''' </summary>
    Private _LetterImages As New SortedList(Of Integer, CLetterImage)

    Private _HiddenWindow As wpfHidden

    ''' <summary>
    ''' Character indices added through the single-character-at-end path. A non-empty list makes
    ''' txtCreate_TextChanged pass False as RenderImage's first argument, and the list is emptied
    ''' after each change.
    ''' </summary>
    Private _RenderItems As New List(Of Integer)
    ''' <summary>
    ''' Declared WithEvents, but the TextChanged handler is attached explicitly in the constructor
    ''' through AddHandler.
    ''' </summary>
    Private WithEvents _EntryControl As TextBox

    Private _Selection As CLetterSelection
    Private _CurrentLine As CTextLine

    Private _SelectionBrush As System.Windows.Media.SolidColorBrush

    Private _dTextExtentHeight As Double = 0
    ''' <summary>
    ''' Left margin added to every line's starting x in CalcImageDrawRects; for example, a centered
    ''' line with JustificationAdd 40 starts at x 90.
    ''' </summary>
    Friend Const CDRAWSTART As Double = 50

    Friend Event ImageRendered As EventHandler(Of EventArgs)
    Friend Event TrimmedChanged As EventHandler(Of EventArgs)

    Private _bSettingOutputFontSizeNud As Boolean = False
    Private _bTrimmed As Boolean = False
    ''' <summary>
    ''' When set, ProcessText leaves the letter model untouched, though txtCreate_TextChanged still
    ''' re-renders and records the text.
    ''' </summary>
    Private _bSupressProcessText As Boolean = False
    ''' <summary>
    ''' Text as of the last handled change. ProcessText compares a change's removed length with this
    ''' text's length to detect that the whole text was replaced or deleted.
    ''' </summary>
    Private _LastText As String = String.Empty

    ''' <summary>
    ''' Subscribes to the TextBox's routed TextChanged event, so every later edit reaches
    ''' ProcessText, and creates the selection with a reference back to this entry.
    ''' </summary>
    Friend Sub New(ByVal EntryControl As TextBox)
        _EntryControl = EntryControl
        _EntryControl.AddHandler(TextBoxBase.TextChangedEvent, New TextChangedEventHandler(AddressOf txtCreate_TextChanged))
        _Selection = New CLetterSelection(Me)

    End Sub
    Friend Property SupressProcessText() As Boolean
        Get
            Return _bSupressProcessText
        End Get
        Set(ByVal value As Boolean)
            _bSupressProcessText = value
        End Set
    End Property
    Private ReadOnly Property SelectionBrush() As System.Windows.Media.SolidColorBrush
        Get
            ' Built once on first use and reused afterwards. It is SteelBlue with alpha 100 of
            ' 255, about 39% opaque, so letters stay visible under the overlay.
            If _SelectionBrush Is Nothing Then
                Dim Color As Color = Windows.Media.Colors.SteelBlue
                _SelectionBrush = New Windows.Media.SolidColorBrush(Color.FromArgb(100, Color.R, Color.G, Color.B))
            End If
            Return _SelectionBrush
        End Get
    End Property
    Public Property Trimmed() As Boolean
        Get
            Return _bTrimmed
        End Get
        Set(ByVal value As Boolean)
            _bTrimmed = value
        End Set
    End Property
    Friend Property CurrentLine() As CTextLine
        Get
            Return _CurrentLine
        End Get
        Set(ByVal value As CTextLine)
            _CurrentLine = value
        End Set
    End Property
    Friend ReadOnly Property TextLines() As SortedList(Of Integer, CTextLine)
        Get
            Return _TextLines
        End Get
    End Property
    Public Property ImageGroups() As CImageGroups
        Get
            Return _ImageGroups
        End Get
        Set(ByVal value As CImageGroups)
            _ImageGroups = value
        End Set
    End Property
    Public Property SettingOutputFontSizeNud() As Boolean
        Get
            Return _bSettingOutputFontSizeNud
        End Get
        Set(ByVal value As Boolean)
            _bSettingOutputFontSizeNud = value
        End Set
    End Property

    Public Property UseSmoothLetters() As Boolean
        Get
            Return _bUseSmoothLetters
        End Get
        Set(ByVal value As Boolean)
            _bUseSmoothLetters = value
        End Set
    End Property

    Public Property RenderedImage() As System.Windows.Media.ImageSource
        Get
            Return _RenderedImage
        End Get
        Set(ByVal Image As ImageSource)
            _RenderedImage = Image
        End Set
    End Property
    Friend ReadOnly Property Selection() As CLetterSelection
        Get
            Return _Selection
        End Get
    End Property
    Friend Enum ePropertyChange
        FontSize
        FontFamily
        ImageGroup
        OutlineSize
        OutlineColor
        LetterBackColor
        OpacityOption
    End Enum

    Friend Sub SetCurrentLineJustification(ByVal eJustify As CConfigInfo.eLineJustify)
        Dim bChanged As Boolean = False

        Dim iEnd As Integer
        Dim iStart As Integer
        ' Without a selection, only the caret's line changes. With one, every line from the first
        ' to the last selected character changes; for example, a start of 5 and a length of 3
        ' cover characters 5 to 7.
        If _Selection.SelectionLength = 0 Then
            iStart = _EntryControl.GetLineIndexFromCharacterIndex(_EntryControl.SelectionStart)
            iEnd = iStart
        Else
            iStart = _EntryControl.GetLineIndexFromCharacterIndex(_Selection.GetCalcSelectionStart)
            iEnd = _EntryControl.GetLineIndexFromCharacterIndex(_Selection.GetCalcSelectionStart + _Selection.SelectionLength - 1)
        End If
        Dim i As Integer
        For i = iStart To iEnd
            ' Line numbers missing from _TextLines are skipped, and a render happens only when at
            ' least one line actually changed its justification.
            If _TextLines.ContainsKey(i) AndAlso _TextLines(i).LineJustify <> eJustify Then
                _TextLines(i).LineJustify = eJustify
                bChanged = True
            End If
        Next
        If bChanged Then
            RenderImage(False, True)
        End If

    End Sub
    ''' <summary>
    ''' Kerning and baseline only move the selected letters' offsets and redraw the overlay.
    ''' RenderSelection reads LetterDrawnRect as stored by the last layout pass, and this method
    ''' does not rerun that pass.
    ''' </summary>
    Friend Sub SetSelectionKerning(ByVal dKerning As Double)
        Dim LetterImage As CLetterImage
        For Each LetterImage In _Selection.SelectedImages
            LetterImage.Xoffset = dKerning
        Next
        RenderSelection()
    End Sub
    Friend Sub SetSelectionBaseLine(ByVal dBasline As Double)
        Dim LetterImage As CLetterImage
        For Each LetterImage In _Selection.SelectedImages
            LetterImage.YOffset = dBasline
        Next
        RenderSelection()
    End Sub
    ''' <summary>
    ''' Rotation, skew, glow and blur are applied per letter through DoTransform. These setters call
    ''' neither ReRenderImage nor RenderImage, so the composed bitmap is not rebuilt here.
    ''' </summary>
    Friend Sub SetSelectionRotation(ByVal dRotation As Double)
        Dim LetterImage As CLetterImage
        For Each LetterImage In _Selection.SelectedImages
            LetterImage.Config.Rotation = dRotation
            LetterImage.DoTransform()
        Next
    End Sub
    Friend Sub SetSelectionSkewX(ByVal dSkewX As Double)
        Dim LetterImage As CLetterImage
        For Each LetterImage In _Selection.SelectedImages
            LetterImage.Config.SkewXAngle = dSkewX
            LetterImage.DoTransform()
        Next

    End Sub
    Friend Sub SetSelectionSkewY(ByVal dSkewY As Double)
        Dim LetterImage As CLetterImage
        For Each LetterImage In _Selection.SelectedImages
            LetterImage.Config.SkewYAngle = dSkewY
            LetterImage.DoTransform()
        Next

    End Sub
    Friend Sub SetGlowRadius(ByVal dGlowRadius As Double)
        Dim LetterImage As CLetterImage
        For Each LetterImage In _Selection.SelectedImages
            LetterImage.Config.GlowRadius = dGlowRadius
            LetterImage.DoTransform()
        Next

    End Sub
    Friend Sub SetBlurRadius(ByVal dBlurRadius As Double)
        Dim LetterImage As CLetterImage
        For Each LetterImage In _Selection.SelectedImages
            LetterImage.Config.BlurRadius = dBlurRadius
            LetterImage.DoTransform()
        Next

    End Sub
    Friend Sub SetGlowColor(ByVal cGlowColor As System.Windows.Media.Color)
        Dim LetterImage As CLetterImage
        For Each LetterImage In _Selection.SelectedImages
            LetterImage.Config.GlowColor = cGlowColor
            LetterImage.DoTransform()
        Next
    End Sub
    Friend Sub SetGlowBlurOptions(ByVal bUseBlur As Boolean, ByVal bUseGlow As Boolean)
        Dim LetterImage As CLetterImage
        For Each LetterImage In _Selection.SelectedImages
            LetterImage.Config.UseGlow = bUseGlow
            LetterImage.Config.UseBlur = bUseBlur
            LetterImage.DoTransform()
        Next

    End Sub

    Friend Sub SelectAll()
        _Selection.SelectAll()
    End Sub

    ''' <summary>
    ''' The size goes into the smooth or the classic size field according to the flag, not according
    ''' to each letter's own UseSmoothLetters. Every line is then recalculated because a size change
    ''' alters line widths and heights used for justification and spacing.
    ''' </summary>
    Friend Sub ChangeFontSize(ByVal iFontSize As Integer, ByVal bUseSmoothImage As Boolean)
        Dim LetterImage As CLetterImage
        Dim TextLine As CTextLine

        For Each LetterImage In _Selection.SelectedImages
            If bUseSmoothImage Then
                LetterImage.Config.SmoothImageFontSize = iFontSize
            Else
                LetterImage.Config.ClassicImageFontSize = iFontSize
            End If
            LetterImage.ReRenderImage()
        Next
        For Each TextLine In _TextLines.Values
            TextLine.CalcLineDimensions()
        Next
        RenderImage(False, True)
    End Sub

    ''' <summary>
    ''' Copies only the five style flags from the given config and leaves the letters' other
    ''' settings as they were.
    ''' </summary>
    Friend Sub ChangeFontOptions(ByVal Config As CConfigInfo)
        Dim LetterImage As CLetterImage
        Dim TextLine As CTextLine
        For Each LetterImage In _Selection.SelectedImages
            LetterImage.Config.Bold = Config.Bold
            LetterImage.Config.Italic = Config.Italic
            LetterImage.Config.Underline = Config.Underline
            LetterImage.Config.StrikeThrough = Config.StrikeThrough
            LetterImage.Config.OverLine = Config.OverLine
            LetterImage.ReRenderImage()
        Next
        For Each TextLine In _TextLines.Values
            TextLine.CalcLineDimensions()
        Next
        RenderImage(True, True)
    End Sub

    Friend Sub ChangeFontFamily(ByVal sFontFamily As String)
        Dim LetterImage As CLetterImage
        Dim TextLine As CTextLine
        For Each LetterImage In _Selection.SelectedImages
            LetterImage.Config.TextFont = sFontFamily
            ' ClearBackImage comes before ReRenderImage here and in ChangeLetterBackColor;
            ' SetUserImageOffset clears it only for single back images.
            LetterImage.ClearBackImage()
            LetterImage.ReRenderImage()
        Next
        For Each TextLine In _TextLines.Values
            TextLine.CalcLineDimensions()
        Next
        RenderImage(True, True)
    End Sub

    Friend Sub ChangeImageGroup(ByVal ImageGroup As ImageGrouping.CImageGroup)
        Dim LetterImage As CLetterImage
        Dim TextLine As CTextLine
        For Each LetterImage In _Selection.SelectedImages
            ' Letters take the group object itself, so ResetRandomOnImageGroup can later match
            ' them by reference.
            LetterImage.ImageGroup = ImageGroup
            LetterImage.ReRenderImage()
        Next
        For Each TextLine In _TextLines.Values
            TextLine.CalcLineDimensions()
        Next
        RenderImage(False, False)
    End Sub
    Friend Sub ChangeLetterBackColor(ByVal BackColor As System.Windows.Media.Color)
        Dim LetterImage As CLetterImage
        For Each LetterImage In _Selection.SelectedImages
            LetterImage.Config.LetterBackColor = BackColor
            LetterImage.ClearBackImage()
            LetterImage.ReRenderImage()
        Next
        RenderImage(False, False)
    End Sub
    ''' <summary>
    ''' Only sets the flag and re-renders; ClearRandom is not called here, unlike ReRandomize.
    ''' </summary>
    Friend Sub ChangeRandomize(ByVal Randomize As Boolean)
        Dim LetterImage As CLetterImage
        For Each LetterImage In _Selection.SelectedImages
            LetterImage.Config.Randomize = Randomize
            LetterImage.ReRenderImage()
        Next
        RenderImage(False, False)
    End Sub


    Friend Sub ChangeUserOffset(ByVal iX As Integer, ByVal iY As Integer)

    End Sub
    ''' <summary>
    ''' Outline size and color are set on the letter itself rather than on its Config.
    ''' </summary>
    Friend Sub ChangeOutlineSize(ByVal dSize As Double)
        Dim LetterImage As CLetterImage
        For Each LetterImage In _Selection.SelectedImages
            LetterImage.OutlineSize = dSize
            LetterImage.ReRenderImage()
        Next
        RenderImage(False, False)

    End Sub
    Friend Sub ChangeOutlineColor(ByVal OutlineColor As System.Windows.Media.Color)
        Dim LetterImage As CLetterImage
        For Each LetterImage In _Selection.SelectedImages
            LetterImage.OutlineColor = OutlineColor
            LetterImage.ReRenderImage()
        Next
        RenderImage(False, False)
    End Sub
    ''' <summary>
    ''' Each letter stores its own smoothing flag, and CalcImageDrawRects reads that flag per
    ''' letter.
    ''' </summary>
    Friend Sub ChangeSmoothing(ByVal bUseSmoothing As Boolean)
        Dim LetterImage As CLetterImage
        For Each LetterImage In _Selection.SelectedImages
            LetterImage.Config.UseSmoothLetters = bUseSmoothing
            LetterImage.ReRenderImage()
        Next
        RenderImage(False, True)
    End Sub
    Friend Sub ChangeOpacityOption(ByVal OpacityOption As CConfigInfo.eOpacityOptions)
        Dim LetterImage As CLetterImage
        For Each LetterImage In _Selection.SelectedImages
            LetterImage.Config.OpacityOptions = OpacityOption
            LetterImage.ReRenderImage()
        Next
        RenderImage(False, False)
    End Sub
    ''' <summary>
    ''' Only letters reachable through a line are visited. Selected ones drop their random state and
    ''' are re-rendered from the current image group and global config via the private overload. The
    ''' others are re-rendered as they are, and only when bRerenderNonSelected is True.
    ''' </summary>
    Friend Sub ResetLetterOptions(ByVal bRerenderNonSelected As Boolean)
        Dim LetterImage As CLetterImage
        For Each TextLine As CTextLine In _TextLines.Values
            For Each LetterImage In TextLine.LetterImages.Values
                If _Selection.SelectedImages.Contains(LetterImage) Then
                    LetterImage.ClearRandom()
                    ResetLetterOptions(LetterImage)
                Else
                    If bRerenderNonSelected Then
                        LetterImage.ReRenderImage()
                    End If
                End If
            Next
        Next
        RenderImage(True, True)
    End Sub

    ''' <summary>
    ''' User offsets are stored per letter, and the back image is cleared first only when
    ''' IsSingleBackImage is True.
    ''' </summary>
    Friend Sub SetUserImageOffset(ByVal iXOffset As Integer, ByVal iYOffset As Integer)
        Dim LetterImage As CLetterImage

        For Each LetterImage In _Selection.SelectedImages
            LetterImage.Config.XUserOffset = iXOffset
            LetterImage.Config.YUserOffset = iYOffset
            If LetterImage.IsSingleBackImage Then
                LetterImage.ClearBackImage()
            End If
            LetterImage.ReRenderImage()
        Next
        RenderImage(False, False)
    End Sub
    ''' <summary>
    ''' Matches by object identity (Is), not by equal content, and only clears the random state;
    ''' nothing is re-rendered or redrawn here.
    ''' </summary>
    Friend Sub ResetRandomOnImageGroup(ByVal ImageGroup As CImageGroup)
        For Each TextLine As CTextLine In _TextLines.Values
            For Each LetterImage As CLetterImage In TextLine.LetterImages.Values
                If LetterImage.ImageGroup Is ImageGroup Then
                    LetterImage.ClearRandom()
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Re-renders the letter from the current image group and the global config instead of the
    ''' letter's own settings.
    ''' </summary>
    Private Sub ResetLetterOptions(ByVal LetterImage As CLetterImage)

        LetterImage.ReRenderImage(_ImageGroups.CurrentImageGroup, CConfig.Config)

    End Sub
    ''' <summary>
    ''' Recomputes each line's dimensions from its current letters, as needed after the
    ''' letter-to-line mapping changes and before layout.
    ''' </summary>
    Friend Sub ReCalcLetterLinesDimensions()
        For Each Line As CTextLine In _TextLines.Values
            Line.CalcLineDimensions()
        Next
    End Sub

    ''' <summary>
    ''' With no lines at all, as after deleting all the text, or an empty first line, the image and
    ''' the selection overlay are cleared and the event still fires.
    ''' </summary>
    Friend Sub RenderImage(ByVal bRenderAll As Boolean, ByVal bRenderSelection As Boolean)
        ' Values(0) is the line with the lowest key, so only that line's letters decide whether
        ' anything is drawn.
        If _TextLines.Count = 0 OrElse _TextLines.Values(0).LetterImages.Count = 0 Then
            _RenderedImage = Nothing
        Else
            _RenderedImage = RenderLines()
        End If
        ' Runs after the bitmap is replaced because the overlay takes its pixel size from the new
        ' image and its position from the new layout.
        RenderSelection()
        RaiseEvent ImageRendered(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Selected letters drop their random state before ReRenderImage, so the re-render starts
    ''' without it; unselected letters keep their images.
    ''' </summary>
    Friend Sub ReRandomize()
        For Each Line As CTextLine In _TextLines.Values
            For Each LetterImage As CLetterImage In Line.LetterImages.Values
                If _Selection.SelectedImages.Contains(LetterImage) Then
                    LetterImage.ClearRandom()
                    LetterImage.ReRenderImage()
                End If
            Next
        Next
        RenderImage(True, False)
    End Sub

    ''' <summary>
    ''' Lays out lines top to bottom and letters left to right, storing each letter's DrawRectangle
    ''' and LetterDrawnRect. It fills RenderList with the letters that have an image and returns an
    ''' empty bitmap just large enough to hold them.
    ''' </summary>
    Private Function CalcImageDrawRects(ByVal RenderList As List(Of CLetterImage)) As Windows.Media.Imaging.RenderTargetBitmap
        Dim dHeight As Double = 0
        Dim dWidth As Double = 0
        Dim dY As Double = 0
        Dim dX As Double = 0
        For Each TextLine As CTextLine In _TextLines.Values
            ' Each line starts at its justification shift plus the margin, for example 40 + 50 =
            ' 90; DrawnY records the line's top.
            dX = TextLine.JustificationAdd + CDRAWSTART
            TextLine.DrawnY = dY

            Dim TextLineDrawnRect As Windows.Rect = New Windows.Rect(Double.MaxValue, Double.MaxValue, 0, 0)
            For Each Letter As CLetterImage In TextLine.LetterImages.Values
                Dim LetterImage As Windows.Media.Imaging.RenderTargetBitmap
                LetterImage = Letter.RenderedImage
                ' A letter with no rendered image is left out of RenderList and does not advance
                ' x, so the following letter takes its place.
                If LetterImage IsNot Nothing Then

                    Dim RenderRect As Windows.Rect

                    If Letter.Config.UseSmoothLetters Then
                        ' In either branch, CInt rounds the position to the nearest integer
                        ' (halves go to the even one) so letters land on whole pixels; the size is
                        ' the letter bitmap's pixel size.
                        RenderRect = New Windows.Rect(CInt(dX + Letter.DrawX), CInt(dY + Letter.DrawY), LetterImage.PixelWidth, LetterImage.PixelHeight)
                    Else
                        RenderRect = New Windows.Rect(CInt(dX + Letter.DrawX), CInt(dY + Letter.DrawY), LetterImage.PixelWidth, LetterImage.PixelHeight)
                    End If
                    RenderList.Add(Letter)
                    If RenderRect.Right > dWidth Then
                        dWidth = RenderRect.Right
                    End If

                    If RenderRect.Bottom > dHeight Then
                        dHeight = RenderRect.Bottom
                    End If
                    Letter.DrawRectangle = RenderRect

                    ' LetterDrawnRect uses the letter's own offsets and size instead of the
                    ' bitmap's rectangle, and RenderSelection builds the overlay from it.
                    Letter.LetterDrawnRect = New Windows.Rect(CInt(dX + Letter.Xoffset), CInt(dY + Letter.YOffset), CInt(Letter.LetterWidth), CInt(Letter.LetterHeight))
                    ' The advance is global tracking plus line tracking plus letter width; for
                    ' example, 2 + 1 + 30 places the next letter 33 units to the right.
                    dX += CConfig.Config.Tracking + TextLine.Tracking
                    dX += Letter.LetterWidth
                End If
            Next
            ' The next line's top is this line's height, plus its spacing offset, plus the global
            ' line spacing; for example, 40 + 0 + 10 = 50.
            dY += TextLine.Height + TextLine.LineSpacingOffset + CConfig.Config.LineSpacing
        Next

        ' The bitmap reaches only to the furthest right and bottom edges, so the CDRAWSTART margin
        ' appears on the left only. At 96 DPI, pixels equal device-independent units. With no
        ' letter image there is no bitmap.
        If RenderList.Count = 0 Then Return Nothing
        Return New Windows.Media.Imaging.RenderTargetBitmap(CInt(dWidth), CInt(dHeight), 96, 96, Windows.Media.PixelFormats.Pbgra32)
    End Function
    ''' <summary>
    ''' Justification is computed first because CalcImageDrawRects reads JustificationAdd. The
    ''' letters are then drawn into one DrawingVisual at their stored rectangles, and that visual is
    ''' rendered into the sized bitmap in a single pass.
    ''' </summary>
    Private Function RenderLines() As System.Windows.Media.Imaging.RenderTargetBitmap
        CalcLineJustificationAdds()

        Dim DrawingContext As Windows.Media.DrawingContext
        Dim RT As Windows.Media.Imaging.RenderTargetBitmap
        Dim RenderList As New List(Of CLetterImage)
        ' CalcImageDrawRects fills RenderList as a side effect; a Nothing result means no letter
        ' had an image, so no bitmap is produced.
        RT = CalcImageDrawRects(RenderList)
        If RT Is Nothing Then Return Nothing

        Dim DV As New DrawingVisual
        DrawingContext = DV.RenderOpen
        For Each Letter As CLetterImage In RenderList
            Dim RTLetter As Windows.Media.Imaging.RenderTargetBitmap
            RTLetter = Letter.RenderedImage
            If RTLetter IsNot Nothing Then
                DrawingContext.DrawImage(Letter.RenderedImage, Letter.DrawRectangle)
            End If
        Next
        ' The drawing context is closed before Render so the visual's content is committed.
        DrawingContext.Close()
        RT.Render(DV)
        Return RT

    End Function
    ''' <summary>
    ''' Recalculates every line, finds the widest, and offsets narrower lines against it. With a
    ''' widest width of 200, a 120-wide line gets 0 for Left, 100 - 60 = 40 for Center and 80 for
    ''' Right. A value matching none of the three cases keeps its previous JustificationAdd.
    ''' </summary>
    Private Sub CalcLineJustificationAdds()
        Dim Line As CTextLine
        Dim BiggestWidth As Double = 0
        Dim Midpoint As Double

        For Each Line In _TextLines.Values
            Line.CalcLineDimensions()
            If Line.Width > BiggestWidth Then
                BiggestWidth = Line.Width
            End If
        Next

        Midpoint = BiggestWidth / 2

        For Each Line In _TextLines.Values
            Select Case Line.LineJustify
                Case eLineJustify.Left
                    Line.JustificationAdd = 0
                Case eLineJustify.Center
                    Line.JustificationAdd = Midpoint - Line.Width / 2
                Case eLineJustify.Right
                    Line.JustificationAdd = BiggestWidth - Line.Width
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Draws the bounding box of all selected letters' LetterDrawnRect as one translucent
    ''' rectangle. It uses a bitmap of the same pixel size and DPI as the rendered image, so the two
    ''' line up when stacked.
    ''' </summary>
    Friend Sub RenderSelection()
        If _RenderedImage IsNot Nothing Then


            Dim SelBrush As System.Windows.Media.SolidColorBrush = SelectionBrush

            ' Bounds start at the extremes so the first selected letter sets all four. With
            ' nothing selected the width stays negative and the overlay is cleared.
            Dim dMinX As Double = Double.MaxValue
            Dim dMinY As Double = Double.MaxValue
            Dim dMaxX As Double = Double.MinValue
            Dim dMaxY As Double = Double.MinValue

            Dim Line As CTextLine

            For Each Line In _TextLines.Values
                Dim Letter As CLetterImage

                For Each Letter In Line.LetterImages.Values
                    If Letter.Selected Then
                        If Letter.LetterDrawnRect.Left < dMinX Then
                            dMinX = Letter.LetterDrawnRect.Left
                        End If
                        If Letter.LetterDrawnRect.Right > dMaxX Then
                            dMaxX = Letter.LetterDrawnRect.Right
                        End If
                        If Letter.LetterDrawnRect.Top < dMinY Then
                            dMinY = Letter.LetterDrawnRect.Top
                        End If
                        If Letter.LetterDrawnRect.Bottom > dMaxY Then
                            dMaxY = Letter.LetterDrawnRect.Bottom
                        End If
                    End If
                Next

            Next
            Dim dWidth As Double = dMaxX - dMinX
            Dim dHeight As Double = dMaxY - dMinY
            ' Both extents must be positive, so selected letters whose drawn rectangles have no
            ' area produce no overlay.
            If dWidth > 0 AndAlso dHeight > 0 Then
                Dim DV As System.Windows.Media.DrawingVisual
                DV = New Windows.Media.DrawingVisual
                Dim dc As Windows.Media.DrawingContext = DV.RenderOpen

                Dim rcSelection As Windows.Rect = New Windows.Rect(dMinX, dMinY, dWidth, dHeight)
                dc.DrawRectangle(SelBrush, Nothing, rcSelection)
                dc.Close()

                ' RenderLines produced this image as a RenderTargetBitmap, and it supplies the
                ' overlay's size and DPI.
                Dim RT As Windows.Media.Imaging.RenderTargetBitmap = _RenderedImage


                Dim BT As New Windows.Media.Imaging.RenderTargetBitmap(RT.PixelWidth, RT.PixelHeight, RT.DpiX, RT.DpiY, System.Windows.Media.PixelFormats.Pbgra32)

                BT.Render(DV)

                ' The overlay is handed to the selection object, separate from the letter bitmap.
                _Selection.Image = BT


            Else
                _Selection.Image = Nothing

            End If
        Else
            _Selection.Image = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Chooses between two update strategies. A single character typed at the end, or an edit that
    ''' removed the whole previous text, is added letter by letter. Any other edit re-files all
    ''' letters once per reported change.
    ''' </summary>
    Private Sub ProcessText(ByVal e As TextChangedEventArgs)

        If Not _bSupressProcessText Then
            Dim bCurserAtEnd As Boolean
            Dim bAllClear As Boolean
            ' The fast path needs exactly one change that adds one character at the very end and
            ' removes nothing. For example, "ab" becoming "abc" gives Offset 2 = 3 - 1. Typing in
            ' the middle or over a selection, pasting or deleting all take the other branches.
            If e.Changes.Count = 1 AndAlso e.Changes(0).AddedLength = 1 AndAlso e.Changes(0).RemovedLength = 0 AndAlso e.Changes(0).Offset = _EntryControl.Text.Length - 1 Then
                bCurserAtEnd = True
            Else
                bCurserAtEnd = False
            End If
            ' This is True when the first change removed as many characters as the previous text
            ' had; for example, selecting all of "ab" and pasting "xyz" removes 2 of 2. It is also
            ' True for the first keystroke into an empty box, where 0 equals 0. The model is
            ' emptied so HandleAddedLength rebuilds it.
            bAllClear = (e.Changes(0).RemovedLength = _LastText.Length)
            If bAllClear Then
                _TextLines.Clear()
                _LetterImages.Clear()
                _RenderItems.Clear()
                _RenderedImage = Nothing
            End If


            If bCurserAtEnd OrElse bAllClear Then
                HandleAddedLength(e.Changes(0), bCurserAtEnd)
            Else
                ' Each reported change is applied in order against the current text.
                For Each Change As TextChange In e.Changes
                    HandleComlexTextChange(Change.Offset, Change.RemovedLength, Change.AddedLength)
                Next
            End If
            _LastText = _EntryControl.Text
        End If
    End Sub
    ''' <summary>
    ''' Order matters. Line maps are emptied first so AddNewLetters can re-add every key without a
    ''' duplicate-key error. _LetterImages is shifted before new images are created so existing
    ''' letters keep their images. Blank lines are dropped only after all letters are placed.
    ''' </summary>
    Friend Sub HandleComlexTextChange(ByVal iStart As Integer, ByVal iRemovedLength As Integer, ByVal iAddedLength As Integer)
        Dim iOffset As Integer = iAddedLength - iRemovedLength
        PurgeLinesOfRemovedText(iStart, iStart + iRemovedLength - 1, iOffset)
        ReIndexLetterImages(iStart, iOffset, iRemovedLength)
        AddNewLetters(iStart, iAddedLength)
        ReCalcLetterLinesDimensions()
        RemoveAnyBlankLines()
    End Sub
    ''' <summary>
    ''' Walks the whole current text, not only the added range. Indices without an image get a new
    ''' one from the global config and current image group, then every letter is filed under the
    ''' line the TextBox reports for its index.
    ''' </summary>
    Private Sub AddNewLetters(ByVal iStart As Integer, ByVal iAddlength As Integer)
        Dim TextArray() As Char = _EntryControl.Text.ToArray()
        Dim iBuffer = TextArray.Length - 1

        For i = 0 To iBuffer
            Dim iLineNumber As Integer
            Dim LetterImage As CLetterImage
            Dim Line As CTextLine
            If Not _LetterImages.ContainsKey(i) Then
                LetterImage = New CLetterImage(TextArray(i), CConfig.Config, _ImageGroups.CurrentImageGroup, False)
                _LetterImages.Add(i, LetterImage)
            Else
                LetterImage = _LetterImages(i)
            End If

            iLineNumber = _EntryControl.GetLineIndexFromCharacterIndex(i)
            If _TextLines.ContainsKey(iLineNumber) Then
                Line = _TextLines(iLineNumber)
            Else
                Line = New CTextLine
                _TextLines.Add(iLineNumber, Line)

            End If
            Line.LetterImages.Add(i, LetterImage)
        Next
    End Sub
    ''' <summary>
    ''' Empties every line's letter map without using the range arguments, since AddNewLetters
    ''' re-files every letter afterwards; the letters stay in _LetterImages.
    ''' </summary>
    Private Sub PurgeLinesOfRemovedText(ByVal iStart As Integer, ByVal iEnd As Integer, ByVal iOffset As Integer)
        For Each Line In _TextLines.Values
            Line.LetterImages.Clear()
        Next
    End Sub
    ''' <summary>
    ''' Keys in the removed span are removed and their images disposed; later keys move by iOffset.
    ''' Deleting "b" from "abcd" (start 1, length 1, offset -1): key 3 maps to 2 and key 2 to 1,
    ''' both parked because those keys still exist; key 1 is disposed. The parked 1 and 2 are then
    ''' added, leaving 0, 1 and 2 for a, c and d.
    ''' </summary>
    Private Sub ReIndexLetterImages(ByVal iStart As Integer, ByVal iOffset As Integer, ByVal iRemovedLength As Integer)
        Dim iOldIndex As Integer

        Dim iBuffer As Integer = _LetterImages.Count - 1

        Dim LetterImages As New SortedList(Of Integer, CLetterImage)
        Dim iEnd As Integer = iStart + iRemovedLength - 1

        For i = iBuffer To 0 Step -1
            Dim iNewIndex As Integer
            Dim LetterImage As CLetterImage
            iOldIndex = _LetterImages.Keys(i)
            LetterImage = _LetterImages(iOldIndex)
            ' Walking from the highest key down and stopping below iStart leaves earlier letters
            ' untouched. For one character inserted at 1 in "abcd" (offset +1, empty span), keys
            ' 3, 2 and 1 become 4, 3 and 2 in that order. Each new key is then free, and 1 stays
            ' open for AddNewLetters.
            If iOldIndex < iStart Then Exit For
            If iOldIndex <= iEnd Then
                _LetterImages.Remove(iOldIndex)
                LetterImage.Dispose()
            Else
                _LetterImages.Remove(iOldIndex)
                iNewIndex = iOldIndex + iOffset
                If _LetterImages.ContainsKey(iNewIndex) Then
                    LetterImages.Add(iNewIndex, LetterImage)
                Else
                    _LetterImages.Add(iNewIndex, LetterImage)
                End If


            End If
        Next
        Dim iKey As Integer
        For Each iKey In LetterImages.Keys
            _LetterImages.Add(iKey, LetterImages(iKey))
        Next

    End Sub
    ''' <summary>
    ''' Walks positions from last to first so removing a line does not shift the ones still to be
    ''' checked; with no line left, the rendered image is dropped.
    ''' </summary>
    Private Sub RemoveAnyBlankLines()
        Dim iBuffer As Integer = _TextLines.Count - 1
        Dim iIndex As Integer
        Dim Line As CTextLine
        For i = iBuffer To 0 Step -1
            iIndex = _TextLines.Keys(i)
            Line = _TextLines(iIndex)
            If Line.LetterImages.Count = 0 Then
                _TextLines.Remove(iIndex)
            End If
        Next
        If _TextLines.Count = 0 Then
            _RenderedImage = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Scans the removed span of the previous text, skipping a CR and any LF that follows a CR, and
    ''' keeps the lowest line number of the other characters. Once a CR LF pair has been passed, the
    ''' next ordinary character ends the scan. With no ordinary character it returns 0.
    ''' </summary>
    Private Function GetRemovedLineStart(ByVal TChange As TextChange) As Integer
        Dim bCRFound As Boolean = False
        Dim bLFFound As Boolean = False
        Dim iChar As Integer
        Dim iLineStart As Integer = Integer.MaxValue
        Dim Old() As Char = _LastText.ToArray
        Dim iEnd As Integer = TChange.Offset - 1 + TChange.RemovedLength

        'To get the minumum line number of a removed selection
        For i = TChange.Offset To iEnd
            iChar = Asc(Old(i))
            If iChar = 13 Then
                bCRFound = True
            ElseIf iChar = 10 AndAlso bCRFound Then
                bLFFound = True
            Else
                Dim iLineNumber As Integer = GetCharTextLineNumber(i)
                If iLineNumber < iLineStart Then
                    iLineStart = iLineNumber
                End If
                If bLFFound AndAlso bCRFound Then Exit For
            End If
        Next

        If iLineStart < Integer.MaxValue Then
            Return iLineStart
        Else
            Return 0
        End If


    End Function
    ''' <summary>
    ''' Scans the removed span backwards from its end, keeping the highest line number. Here an LF
    ''' counts first, and a CR only after an LF. Returns 0 when no ordinary character is found.
    ''' </summary>
    Private Function GetRemovedLineEnd(ByVal TChange As TextChange) As Integer
        Dim bCRFound As Boolean = False
        Dim bLFFound As Boolean = False
        Dim iChar As Integer
        Dim iLinEnd As Integer = Integer.MinValue
        Dim Old() As Char = _LastText.ToArray
        Dim iEnd As Integer = TChange.Offset - 1 + TChange.RemovedLength

        For i = iEnd To TChange.Offset Step -1
            iChar = Asc(Old(i))
            If iChar = 13 AndAlso bLFFound Then
                bCRFound = True
            ElseIf iChar = 10 Then
                bLFFound = True
            Else
                Dim iLineNumber As Integer = GetCharTextLineNumber(i)

                If iLineNumber > iLinEnd Then
                    iLinEnd = iLineNumber
                End If
                If bLFFound AndAlso bCRFound Then Exit For
            End If
        Next
        If iLinEnd > Integer.MinValue Then
            Return iLinEnd
        Else
            Return 0
        End If
    End Function
    Private Sub HandleRemovedLength(ByVal TChange As TextChange, ByVal bSingleChange As Boolean)
        Dim bCursorAtEnd As Boolean = _EntryControl.SelectionStart = _EntryControl.Text.Length AndAlso _
        bSingleChange

        Dim iEnd As Integer = TChange.Offset - 1 + TChange.RemovedLength
        Dim iLineEnd As Integer
        Dim iLineStart As Integer = GetRemovedLineStart(TChange)
        iLineEnd = GetRemovedLineEnd(TChange)
        Dim RemovedLines As New List(Of Integer)
        For i = TChange.Offset To iEnd
            Dim iLineIndex As Integer
            Dim Line As CTextLine
            iLineIndex = GetCharTextLineNumber(i)
            If iLineIndex > 0 Then
                Line = _TextLines(iLineIndex)
                If TChange.Offset = Line.LetterImages.Keys(Line.LetterImages.Count - 1) Then
                End If
            End If
            If _TextLines(iLineIndex).LetterImages.ContainsKey(i) Then
                Line = _TextLines(iLineIndex)
                Line.SetMinIndex()
                Dim iOldMinIndex As Integer = Line.MinIndex

                Line.LetterImages.Remove(i)

                If Not RemovedLines.Contains(iLineIndex) Then
                    RemovedLines.Add(iLineIndex)
                End If
            End If
        Next

        'ReCalc the min indexes for the lines
        Dim d As Integer
        For Each d In RemovedLines
            _TextLines(d).ReIndexImages()
        Next


    End Sub
    Private Sub ReindexImagesForRemoval(ByVal iLineNumberStart As Integer, ByVal iLetterIndex As Integer)
        For Each iLineNumber As Integer In _TextLines.Keys
            If iLineNumberStart >= iLineNumber Then
                Dim Line As CTextLine = _TextLines(iLineNumber)
                Dim iBuffer As Integer = Line.LetterImages.Count - 1
                For i = 0 To iBuffer
                    If i >= iLetterIndex Then
                        Dim iOldIndex As Integer = Line.LetterImages.Keys(i)
                        Dim SavedLetter As CLetterImage = Line.LetterImages(iOldIndex)
                        Line.LetterImages.Remove(iOldIndex)
                        Line.LetterImages.Add(iOldIndex - 1, SavedLetter)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the key of the first line whose letter map holds iIndex; when no line holds it, the
    ''' function falls through and returns 0, the Integer default.
    ''' </summary>
    Private Function GetCharTextLineNumber(ByVal iIndex As Integer) As Integer
        For Each LineNumber In _TextLines.Keys
            Dim TextLine As CTextLine = _TextLines(LineNumber)
            For Each LetterIndex In TextLine.LetterImages.Keys
                If LetterIndex = iIndex Then
                    Return LineNumber
                End If
            Next
        Next
    End Function

    ''' <summary>
    ''' Adds each inserted character through HandleAddedChar in text order, then recalculates all
    ''' line dimensions. bCursorAtEnd additionally requires the caret to sit at the end of the text.
    ''' </summary>
    Private Sub HandleAddedLength(ByVal TChange As TextChange, ByVal bSingleChange As Boolean)

        Dim bCursorAtEnd As Boolean = _EntryControl.SelectionStart = _EntryControl.Text.Length AndAlso _
        bSingleChange

        ' The added characters are read from the new text at the change's offset; for a pure
        ' deletion the length is 0, and the loop below does not run.
        Dim TextArray() As Char = _EntryControl.Text.ToCharArray(TChange.Offset, TChange.AddedLength)
        Dim iOffset As Integer = 0
        Dim Config As CConfigInfo = CConfig.Config
        Dim iAddLength As Integer = TChange.AddedLength
        Dim iEndIndex As Integer = TChange.Offset + iAddLength - 1
        Dim LinesAdjusted As New List(Of CTextLine)

        For i = TChange.Offset To iEndIndex
            HandleAddedChar(i, TextArray(iOffset), bCursorAtEnd, Config, LinesAdjusted)
            iOffset += 1
        Next
        If bSingleChange AndAlso Not bCursorAtEnd AndAlso Asc(TextArray(0)) = 13 Then
            Dim LettersToPutBack As New List(Of CLetterImage)

            For Each LineIndex As Integer In _TextLines.Keys
                Dim CLine As CTextLine = _TextLines(LineIndex)
                For Each CPos As Integer In CLine.LetterImages.Keys
                    Dim LetterAscii As Integer = Asc(CLine.LetterImages(CPos).Letter)
                    If LetterAscii >= 20 Then
                    End If
                Next
            Next
            Dim TArray() As Char = _EntryControl.Text.ToCharArray
            For Each tChar As Char In TArray
                Dim lChar As Integer = Asc(tChar)
                If lChar >= 20 Then

                End If
            Next

        End If
        ReCalcLetterLinesDimensions()
    End Sub
    ''' <summary>
    ''' Places one new character into the line model, creating its line if needed and splitting the
    ''' line when a CR is inserted before existing letters.
    ''' </summary>
    Private Sub HandleAddedChar(ByVal iIndex As Integer, ByVal sChar As String, ByVal bCursorAtEnd As Boolean, ByVal Config As CConfigInfo, ByVal LinesAdjusted As List(Of CTextLine))

        Dim bIsCR As Boolean
        Dim iAsc As Integer = Asc(sChar)
        bIsCR = iAsc = 13

        Dim LetterImage As CLetterImage
        Dim TextLineNumber As Integer = _EntryControl.GetLineIndexFromCharacterIndex(iIndex)
        Dim TextLine As CTextLine = Nothing


        If _TextLines.ContainsKey(TextLineNumber) Then
            TextLine = _TextLines(TextLineNumber)
            ' A CR away from the end splits the line: letters at or after iIndex move to a new
            ' line inserted right after it. Moved letters get their key plus 1, or plus 2 when an
            ' LF follows; for example, keys 2 and 3 become 4 and 5.
            If bIsCR AndAlso Not bCursorAtEnd Then
                Dim NewLine As CTextLine = Nothing
                Dim IndexesToDelete As New List(Of Integer)
                Dim OffSet As Integer = 1
                Dim sText As String = _EntryControl.Text
                ' The length check keeps Substring from reading past the text when the CR is the
                ' last character.
                If sText.Length > iIndex + 1 AndAlso Asc(sText.Substring(iIndex + 1, 1)) = 10 Then
                    OffSet += 1
                End If
                For Each LetterIndex As Integer In TextLine.LetterImages.Keys
                    If LetterIndex >= iIndex Then
                        If NewLine Is Nothing Then
                            NewLine = New CTextLine
                            ' Moves line keys from the highest down to the one after the current
                            ' line, each up by one, so no key collides and the slot after the
                            ' current line becomes free.
                            For iDelLineNumIndex As Integer = _TextLines.Keys(_TextLines.Count - 1) To TextLineNumber + 1 Step -1
                                Dim Itm As CTextLine = _TextLines(iDelLineNumIndex)
                                _TextLines.Remove(iDelLineNumIndex)
                                _TextLines.Add(iDelLineNumIndex + 1, Itm)
                            Next
                            _TextLines.Add(TextLineNumber + 1, NewLine)
                        End If
                        NewLine.LetterImages.Add(LetterIndex + OffSet, TextLine.LetterImages(LetterIndex))
                        IndexesToDelete.Add(LetterIndex)
                    End If
                Next
                For Each LetterIndex As Integer In IndexesToDelete
                    TextLine.LetterImages.Remove(LetterIndex)
                Next
            End If
        Else
            ' An unseen line number gets a new line that also records its number.
            TextLine = New CTextLine
            TextLine.LineNumber = TextLineNumber
            _TextLines.Add(TextLineNumber, TextLine)
        End If

        LetterImage = New CLetterImage(sChar, Config, _ImageGroups.CurrentImageGroup, False)


        ' Later letters on this and earlier lines are shifted up by one before the new letter
        ' takes iIndex; _LetterImages.Add throws if iIndex is already a key there.
        ReindexImagesForAdd(TextLineNumber, iIndex)
        TextLine.LetterImages.Add(iIndex, LetterImage)
        _LetterImages.Add(iIndex, LetterImage)
        If Not LinesAdjusted.Contains(TextLine) Then
            LinesAdjusted.Add(TextLine)
        End If
        ' Marks the index for the at-end path; txtCreate_TextChanged then passes False to
        ' RenderImage.
        If bCursorAtEnd Then
            _RenderItems.Add(iIndex)
        End If
    End Sub

    ''' <summary>
    ''' For each line whose key is at most iLineNumberStart, letters whose position in the line's
    ''' map is at least iLetterIndex get their key raised by one. The position, not the key, is
    ''' compared, and walking from the last position down keeps each raised key from hitting one not
    ''' yet moved.
    ''' </summary>
    Private Sub ReindexImagesForAdd(ByVal iLineNumberStart As Integer, ByVal iLetterIndex As Integer)
        For Each iLineNumber As Integer In _TextLines.Keys
            If iLineNumberStart >= iLineNumber Then
                Dim Line As CTextLine = _TextLines(iLineNumber)
                Dim iBuffer As Integer = Line.LetterImages.Count - 1
                For i = iBuffer To 0 Step -1
                    If i >= iLetterIndex Then
                        Dim iOldIndex As Integer = Line.LetterImages.Keys(i)
                        Dim SavedLetter As CLetterImage = Line.LetterImages(iOldIndex)
                        Line.LetterImages.Remove(iOldIndex)
                        Line.LetterImages.Add(iOldIndex + 1, SavedLetter)
                    End If
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Handles every TextBox edit in a fixed order: update the model, render, then clear the at-end
    ''' markers.
    ''' </summary>
    Private Sub txtCreate_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        ' The selected positions no longer match the new text.
        _Selection.ClearSlection()
        ProcessText(e)
        RenderImage((_RenderItems.Count = 0), True)
        _RenderItems.Clear()
        ' Any edit clears Trimmed, and TrimmedChanged fires only when the flag had been set.
        If _bTrimmed Then
            _bTrimmed = False
            RaiseEvent TrimmedChanged(Me, EventArgs.Empty)
        End If
        ' Recorded here as well, so _LastText follows the text even when ProcessText is
        ' suppressed.
        _LastText = _EntryControl.Text

    End Sub

    Private Sub NudFontSize_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not _bSettingOutputFontSizeNud Then

            If _NudFontSize.Value IsNot Nothing Then
                If My.Settings.UseSmoothLetters Then
                    My.Settings.SmoothImageFontSize = _NudFontSize.Value
                Else
                    My.Settings.ClassicImageFontSize = _NudFontSize.Value

                End If
                RenderImage(True, True)
            End If
        End If
    End Sub
End Class
End Namespace
