' Keeps one line of letter images, keyed by integer index, along with layout values such as size,
' drawn Y, baseline, tracking, justification and selection rectangle, which other code sets and
' reads. CalcLineDimensions derives height, width and maximum baseline from the letters that have
' a rendered bitmap. ReIndexImages renumbers the keys consecutively from the current lowest key
' after removals, then recomputes the dimensions. MinIndex stays -1 until SetMinIndex or
' ReIndexImages runs.
Imports System.Windows

Namespace Text_Classes
Friend Class CTextLine
    ''' <summary>
    ''' Enumeration follows ascending key order, and that is the left-to-right order the width sum,
    ''' MyLastIndex and SetMinIndex rely on.
    ''' </summary>
    Private _LetterImages As New SortedDictionary(Of Integer, CLetterImage)

    Private _iLineNumber As Integer = 0

    Private _dHeight As Double = 0
    Private _dWidth As Double = 0
    Private _dDrawnY As Double = 0
    Private _dMaxBaseLine As Double = 0
    Private _dLineSpacingOffset As Double = 0
    Private _dTracking As Double = 0
    Private _dJustifiedWidth As Double = 0
    ''' <summary>
    ''' Starts at -1, but SetMinIndex writes 0 for an empty line, so the two cases report different
    ''' values.
    ''' </summary>
    Private _iMinIndex As Integer = -1
    Private _SelectionRectangle As Rect
    Private _eJustify As CConfigInfo.eLineJustify = CConfigInfo.eLineJustify.Left
    Private _dJustificationAdd As Double = 0

    Public Property JustifiedWidth() As Double
        Get
            Return _dJustifiedWidth
        End Get
        Set(value As Double)
            _dJustifiedWidth = value
        End Set
    End Property

    Public Property JustificationAdd() As Double
        Get
            Return _dJustificationAdd
        End Get
        Set(value As Double)
            _dJustificationAdd = value
        End Set
    End Property

    Public Property LineJustify() As CConfigInfo.eLineJustify
        Get
            Return _eJustify
        End Get
        Set(value As CConfigInfo.eLineJustify)
            _eJustify = value
        End Set
    End Property

    Public Property SelectionRectangle() As Rect
        Get
            Return _SelectionRectangle
        End Get
        Set(value As Rect)
            _SelectionRectangle = value
        End Set
    End Property

    Public Property LineSpacingOffset() As Double
        Get
            Return _dLineSpacingOffset
        End Get
        Set(ByVal value As Double)
            _dLineSpacingOffset = value
        End Set
    End Property

    Public Property Tracking() As Double
        Get
            Return _dTracking
        End Get
        Set(ByVal value As Double)
            _dTracking = value
        End Set
    End Property

    ''' <summary>
    ''' Only CalcLineDimensions writes the backing field.
    ''' </summary>
    Public ReadOnly Property MaxBaseLine() As Double
        Get
            Return _dMaxBaseLine
        End Get
    End Property

    Public Property DrawnY() As Double
        Get
            Return _dDrawnY
        End Get
        Set(ByVal value As Double)
            _dDrawnY = value
        End Set
    End Property

    Public Property Height() As Double
        Get
            Return _dHeight
        End Get
        Set(ByVal value As Double)
            _dHeight = value
        End Set
    End Property

    Public Property Width() As Double
        Get
            Return _dWidth
        End Get
        Set(ByVal value As Double)
            _dWidth = value
        End Set
    End Property


    Friend Property LineNumber() As Integer
        Get
            Return _iLineNumber
        End Get
        Set(ByVal value As Integer)
            _iLineNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the live dictionary. ReIndexImages swaps in a new instance, so a reference a caller
    ''' took before reindexing no longer tracks this line.
    ''' </summary>
    Friend ReadOnly Property LetterImages() As SortedDictionary(Of Integer, CLetterImage)
        Get
            Return _LetterImages
        End Get
    End Property

    Friend ReadOnly Property MyLastIndex() As Integer
        Get
            If LetterImages.Count > 0 Then
                ' Keys are ascending, so the last position holds the highest key; keys 4, 5, 7
                ' give 7.
                Return LetterImages.Keys(LetterImages.Count - 1)
            Else
                Return -1
            End If
        End Get
    End Property

    Friend ReadOnly Property MinIndex() As Integer
        Get
            Return _iMinIndex
        End Get
    End Property


    ''' <summary>
    ''' Only letters with a rendered image count toward size. The baseline comes only from smooth
    ''' letters. Example: widths 10 and 12, global tracking 2, line tracking 1 gives 3+10+3+12 = 28,
    ''' minus 3 = 25.
    ''' </summary>
    Friend Sub CalcLineDimensions()

        ' All three are reset first, so a line without rendered letters ends with every value at
        ' 0.
        _dHeight = 0
        _dWidth = 0
        _dMaxBaseLine = 0
        Dim bmp As Windows.Media.Imaging.RenderTargetBitmap
        Dim imgLetter As CLetterImage
        Dim dTotalWidth As Double = 0

        For Each imgLetter In LetterImages.Values
            bmp = imgLetter.RenderedImage
            If (bmp IsNot Nothing) Then
                If (imgLetter.Config.UseSmoothLetters) Then
                    If (_dMaxBaseLine < imgLetter.Config.Baseline) Then _dMaxBaseLine = imgLetter.Config.Baseline
                End If
                If _dHeight < imgLetter.LetterHeight Then _dHeight = imgLetter.LetterHeight
            End If
            If (bmp IsNot Nothing) Then
                ' Spacing is the global tracking plus this line's own Tracking, added before each
                ' rendered letter's width.
                dTotalWidth += (CConfig.Config.Tracking + Tracking)
                dTotalWidth += imgLetter.LetterWidth
            End If
            ' Assigned on every pass, but only the value left after the last letter matters.
            _dWidth = dTotalWidth
        Next
        'this is because we add the tracking after the last character, which is not correct and we must subtract it out
        ' A line with no rendered letter added none, and stays 0 wide.
        If LetterImages.Values.Any(Function(l) l.RenderedImage IsNot Nothing) Then _dWidth -= (CConfig.Config.Tracking + Tracking)
    End Sub

    Friend Sub ReIndexImages()
        'if we have deleted a image, reindex the image list.
        If _LetterImages.Count > 0 Then
            Dim sdNewImages As New SortedDictionary(Of Integer, CLetterImage)
            Dim imgLetter As CLetterImage
            SetMinIndex()
            ' Numbering restarts at the lowest existing key, so the line's first index is kept;
            ' keys 3, 5, 8 become 3, 4, 5.
            Dim iCurIndex As Integer = _iMinIndex

            'need to reset the indexs.
            For Each imgLetter In _LetterImages.Values
                ' Values come out in old key order, so the letter order is preserved.
                sdNewImages.Add(iCurIndex, imgLetter)
                iCurIndex += 1
            Next

            _LetterImages = sdNewImages
            ' Sizes are recomputed so they match the letters that remain.
            CalcLineDimensions()
        End If
    End Sub

    Friend Sub SetMinIndex()
        _iMinIndex = 0
        If _LetterImages.Count > 0 Then
            ' The first key in sorted order is the smallest.
            _iMinIndex = _LetterImages.Keys(0)
        End If
    End Sub
End Class
End Namespace
