' Tracks a text selection over the letter images of a CTextEntry. SetSelection records two
' endpoints, each a line plus a letter image, and when they differ from the last call it walks
' every line. The walk flags the letters between the endpoints as Selected, collects them in
' SelectedImages and re-renders each letter whose flag flipped, then asks the entry to redraw.
' SelectAll and ClearSlection set or reset the same state, and the previous endpoints are kept
' only to skip walks that would change nothing.
Option Strict On
Option Explicit On

Imports System.Windows.Media.Imaging

Namespace Text_Classes
Friend Class CLetterSelection

    ''' <summary>
    ''' _Start and _End are the current endpoints, while _LastStart and _lastEnd hold those of the
    ''' last SetSelection call so SelectionChanged can compare against them.
    ''' </summary>
    Private _Start As CLetterSelectPoint
    Private _End As CLetterSelectPoint
    Private _LastStart As CLetterSelectPoint
    Private _lastEnd As CLetterSelectPoint
    Private _TextEntry As CTextEntry
    ''' <summary>
    ''' Filled in line order, then letter order, by SelectLineImages or SelectAll, and its count is
    ''' SelectionLength.
    ''' </summary>
    Private _SelectedImages As New List(Of CLetterImage)
    Private _Image As RenderTargetBitmap

    Private _iSelectionStart As Integer = 0
    Private _bSelectionRightToLeft As Boolean = False

    Friend Sub New(TextEntry As CTextEntry)
        _Start = Nothing
        _End = Nothing
        _TextEntry = TextEntry
    End Sub

    Public Property Image As RenderTargetBitmap
        Get
            Return _Image
        End Get
        Set(value As RenderTargetBitmap)
            _Image = value
        End Set
    End Property

    ''' <summary>
    ''' Written only by SelectAll and this setter; SetSelection leaves it unchanged.
    ''' </summary>
    Public Property SelectionStart() As Integer
        Get
            Return _iSelectionStart
        End Get
        Set(ByVal iValue As Integer)
            _iSelectionStart = iValue
        End Set
    End Property

    Public ReadOnly Property SelectionLength() As Integer
        Get
            Return _SelectedImages.Count
        End Get
    End Property

    Public Property SelectionRightToLeft As Boolean
        Get
            Return _bSelectionRightToLeft
        End Get
        Set(ByVal bValue As Boolean)
            _bSelectionRightToLeft = bValue
        End Set
    End Property

    Friend ReadOnly Property SelectionMade As Boolean
        Get
            If _Start Is Nothing OrElse _End Is Nothing Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Compares by reference: it returns False only when both lines and both letter images match
    ''' the recorded endpoints, so a new point object with the same contents counts as unchanged.
    ''' With no recorded endpoints it returns True.
    ''' </summary>
    Friend ReadOnly Property SelectionChanged As Boolean
        Get
            If _lastEnd IsNot Nothing Then
                If _LastStart IsNot Nothing Then
                    If _Start.Line Is _LastStart.Line Then
                        If _Start.LetterImage Is _LastStart.LetterImage Then
                            If _End.Line Is _lastEnd.Line Then
                                If _End.LetterImage Is _lastEnd.LetterImage Then Return False
                            End If
                        End If
                    End If
                End If
            End If
            Return True
        End Get
    End Property

    Friend ReadOnly Property SelectedImages() As List(Of CLetterImage)
        Get
            Return _SelectedImages
        End Get
    End Property

    ''' <summary>
    ''' Each letter's flag is cleared and the letter re-rendered before the list is emptied, because
    ''' afterwards the list no longer reaches them. Resetting the last endpoints makes the next
    ''' SetSelection walk the lines.
    ''' </summary>
    Friend Sub ClearSlection()

        _Start = Nothing
        _End = Nothing
        _LastStart = Nothing
        _lastEnd = Nothing

        For Each imgLetter As CLetterImage In SelectedImages
            imgLetter.Selected = False
            imgLetter.ReRenderImage()
        Next

        SelectedImages.Clear()

        _Image = Nothing

    End Sub

    ''' <summary>
    ''' Scans every line for the smallest letter key whose image is Selected. For selected keys 7
    ''' and 3 it returns 3, and with nothing selected it returns Integer.MaxValue.
    ''' </summary>
    Friend Function GetCalcSelectionStart() As Integer
        Dim iTmpStart As Integer = Integer.MaxValue

        For Each line As CTextLine In _TextEntry.TextLines.Values
			For Each iIndex As Integer In line.LetterImages.Keys
				If line.LetterImages(iIndex) IsNot Nothing Then
					If line.LetterImages(iIndex).Selected Then
						If iTmpStart > iIndex Then iTmpStart = iIndex
					End If
				End If
			Next
        Next

        Return iTmpStart
    End Function

    Friend Sub SelectAll()
		Dim iSelectStart As Integer = Integer.MaxValue
		Dim iSelectEnd As Integer = 0

		SelectedImages.Clear()
		_Start = Nothing

		' Every letter is flagged, so stale flags from an earlier selection need no reset. The
		' endpoints are the first and last letters, so SelectionMade is True once any is found.
		For Each line As CTextLine In _TextEntry.TextLines.Values
			For Each iIndex As Integer In line.LetterImages.Keys
				Dim imgLetter As CLetterImage = line.LetterImages(iIndex)

				imgLetter.Selected = True
				SelectedImages.Add(imgLetter)
				If _Start Is Nothing Then _Start = New CLetterSelectPoint(line, imgLetter)
				_End = New CLetterSelectPoint(line, imgLetter)

				If iSelectStart > iIndex Then iSelectStart = iIndex
				If iSelectEnd < iIndex Then iSelectEnd = iIndex
			Next
		Next

		' This is the smallest letter key over all lines, or Integer.MaxValue when there are no
		' letters.
		_iSelectionStart = iSelectStart

		_TextEntry.RenderImage(True, True)

    End Sub

    Friend Sub SetSelection(StartLine As CTextLine, StartImage As CLetterImage, EndLine As CTextLine, EndImage As CLetterImage)

        _Start = New CLetterSelectPoint(StartLine, StartImage)

        _End = New CLetterSelectPoint(EndLine, EndImage)

        If SelectionChanged Then

			SelectedImages.Clear()

			If StartLine Is EndLine Then
				' The other lines hold neither endpoint, so they get fully deselected.
				For Each Line As CTextLine In _TextEntry.TextLines.Values
					SelectLineImages(Line, StartImage, EndImage)
				Next
			Else
				' Assumes StartLine comes before EndLine in TextLines order. Lines before
				' StartLine and after EndLine hold neither endpoint, so they are cleared.
				' StartLine runs from StartImage to its last letter. Lines between the two start
				' at their first letter and, lacking EndImage, stay selected to the end, and
				' EndLine stops at EndImage.
				Dim bStarted As Boolean
                
                For Each Line As CTextLine In _TextEntry.TextLines.Values

                    If Line Is StartLine Then

                        SelectLineImages(Line, StartImage, EndImage)
                        bStarted = True

                    ElseIf bStarted Then

                        Dim imageStart As CLetterImage = Line.LetterImages.Values(0)
                        SelectLineImages(Line, imageStart, EndImage)

                    Else

                        SelectLineImages(Line, StartImage, EndImage)

                    End If

                    If Line Is EndLine Then bStarted = False
                Next

            End If

        End If

        ' Recorded even when nothing changed, so the next call compares against these endpoints.
        _LastStart = _Start
        _lastEnd = _End

		_TextEntry.RenderImage(True, True)

	End Sub

	''' <summary>
	''' Selects the run from StartImage through EndImage, both included. For letters A B C D with B
	''' and C, B and C are selected and A and D cleared. If neither letter appears, the whole line
	''' is cleared, and if only StartImage appears, the run reaches the line's end.
	''' </summary>
	Private Sub SelectLineImages(TextLine As CTextLine, StartImage As CLetterImage, EndImage As CLetterImage)
		Dim bStarted As Boolean = False
		Dim bOldSelected As Boolean

		For Each LetterImage As CLetterImage In TextLine.LetterImages.Values

			bOldSelected = LetterImage.Selected

			If LetterImage Is StartImage Then bStarted = True
			LetterImage.Selected = bStarted
			If LetterImage.Selected Then SelectedImages.Add(LetterImage)
			If LetterImage Is EndImage Then bStarted = False

			If bOldSelected <> LetterImage.Selected Then LetterImage.ReRenderImage()

		Next
	End Sub

End Class

''' <summary>
''' Pairs a line with one of its letter images to form a single selection endpoint.
''' </summary>
Friend Class CLetterSelectPoint

    Private _Line As CTextLine
    Private _LetterImage As CLetterImage

    Friend Property Line As CTextLine
        Get
            Return _Line
        End Get
        Set(ByVal value As CTextLine)
            _Line = value
        End Set
    End Property

    Friend Property LetterImage As CLetterImage
        Get
            Return _LetterImage
        End Get
        Set(ByVal value As CLetterImage)
            _LetterImage = value
        End Set
    End Property

    Friend Sub New(Line As CTextLine, LetterImage As CLetterImage)
        _Line = Line
        _LetterImage = LetterImage
    End Sub

End Class
End Namespace
