Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports LetterMaker2.ImageGrouping

Namespace Text_Classes

  ''' <summary>
  ''' Text box that paints its text as rendered letter images from the text entry, with its own
  ''' blinking cursor and selection drawing. Cut, copy and paste go through this class's own
  ''' commands and key handling, not the TextBox ones.
  ''' </summary>
  Friend Class ctlEntry
    Inherits TextBox

#Region "Member Variables"

    Private WithEvents _TextEntry As CTextEntry

    Friend _CursorTimer As DispatcherTimer
    Private _ImageGroups As CImageGroups
    Private _Cursor As CLetterImage

    Public Shared CutRoutedCommand As New RoutedCommand
    Public Shared CopyRoutedCommand As New RoutedCommand
    Public Shared PasteRoutedCommand As New RoutedCommand
    Private _CutMenuItem As MenuItem
    Private _CopyMenuItem As MenuItem
    Private _PasteMenuItem As MenuItem

    Private _BackBrushColor As Color
    Private _BackBrush As SolidColorBrush

#Region "Current Finger Print Vars"

    'These variables used in finger print scheme to see if letters have changed
    Private _iCurrentX As Integer
    Private _iCurrentY As Integer
    Private _iLastSelectionStart As Integer
    Private _iLastSelectionLength As Integer
    Private _iLastLine As Integer

#End Region

    Private _dPlotStartX As Double
    Private _dPlotStartY As Double

    Private _bCursorShown As Boolean
    Private _bHideCursor As Boolean

    Private _sText As String

    Private _MouseDown As Point
    Private _MouseCurent As Point

    Private _GroupChangedDelegate As EventHandler(Of EventArgs)

    Friend _bSupressLostKeyboardFocus As Boolean

#End Region

#Region "Events"

    Public Event ImageRendered As EventHandler(Of EventArgs)
    Friend Event TrimmedChanged As EventHandler(Of EventArgs)
    Friend Event LineChanged As EventHandler(Of EventArgs)

#End Region

#Region "Constructors"

    Shared Sub New()
      DefaultStyleKeyProperty.OverrideMetadata(GetType(ctlEntry), New FrameworkPropertyMetadata(GetType(ctlEntry)))
    End Sub

    Public Sub New()
      Me._TextEntry = New CTextEntry(Me)

      Me._CursorTimer = New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 0, 0, 500)}
      AddHandler Me._CursorTimer.Tick, AddressOf _CursorTimer_Tick

      SetUpContextMenu()
      ' The TextBox's own Cut, Copy and Paste are stopped here; the control's commands and keys
      ' do that work.
      For Each ClipCommand As RoutedUICommand In New RoutedUICommand() {ApplicationCommands.Cut, ApplicationCommands.Copy, ApplicationCommands.Paste}
        Dim ClipBinding As New CommandBinding(ClipCommand)
        AddHandler ClipBinding.PreviewExecuted, AddressOf me_PreviewExecuted
        Me.CommandBindings.Add(ClipBinding)
      Next

      AddHandler Me.GotKeyboardFocus, AddressOf Me_GotKeyboardFocus
      AddHandler Me.LostKeyboardFocus, AddressOf Me_LostKeyboardFocus
      AddHandler Me.SelectionChanged, AddressOf ctlEntry_SelectionChanged
    End Sub


#End Region

#Region "Public Properites"

    ''' <summary>
    ''' The line index of the cursor, not a character index.
    ''' </summary>
    Friend ReadOnly Property CursorLineIndex As Integer
      Get
        'This gets the current line that we are on
        Dim iSel As Integer = GetCursorTextIndex()
        Dim iLine As Integer = GetLineIndexFromCharacterIndex(iSel)

        Return iLine
      End Get
    End Property

    Friend ReadOnly Property CurrentLine As CTextLine
      Get
        Dim iLine As Integer = Me.CursorLineIndex
        ' Returns Nothing when the cursor's line has no entry in TextLines.
        If Me._TextEntry.TextLines.ContainsKey(iLine) Then
          Return Me._TextEntry.TextLines(iLine)
        End If
        Return Nothing
      End Get
    End Property

    Friend ReadOnly Property TextEntry As CTextEntry
      Get
        Return Me._TextEntry
      End Get
    End Property


    Private ReadOnly Property MouseDragged As Boolean
      Get

        ' A move of more than 10 pixels on either axis counts as a drag. Smaller moves are treated
        ' as a click.
        If Math.Abs(Me._MouseDown.X - Me._MouseCurent.X) > 10 Then Return True
        If Math.Abs(Me._MouseDown.Y - Me._MouseCurent.Y) > 10 Then Return True

        Return False
      End Get
    End Property

    Private ReadOnly Property MouseDownSet As Boolean
      Get
        ' OnMouseDown sets X to Double.MinValue for any press that is not the left button, so this
        ' is False until the next left press.
        Return Me._MouseDown.X > Double.MinValue
      End Get
    End Property

    Public Property CurrentX As Integer
      Get
        Return Me._iCurrentX
      End Get
      Set(ByVal value As Integer)
        Me._iCurrentX = value
      End Set
    End Property

    Public Property CurrentY As Integer
      Get
        Return Me._iCurrentY
      End Get
      Set(ByVal value As Integer)
        Me._iCurrentY = value
      End Set
    End Property

    Public Property ImageGroups As CImageGroups
      Get
        Return Me._ImageGroups
      End Get
      Set(ByVal value As CImageGroups)
        ' The old handler is removed from the groups the text entry holds, which this setter keeps
        ' equal to _ImageGroups. value must not be Nothing, or AddHandler fails.
        If Me._GroupChangedDelegate IsNot Nothing Then
          RemoveHandler Me._TextEntry.ImageGroups.CurrentGroupChanged, Me._GroupChangedDelegate
          Me._GroupChangedDelegate = Nothing
        End If

        Me._GroupChangedDelegate = AddressOf _ImageGroups_CurrentGroupChanged
        Me._TextEntry.ImageGroups = value

        Me._ImageGroups = value
        AddHandler Me._ImageGroups.CurrentGroupChanged, Me._GroupChangedDelegate
      End Set
    End Property

    Friend Sub ResetSize()
      ' Rebuild the cursor when it is missing or has an empty image, because the height below
      ' depends on its pixel height.
      If Me._Cursor Is Nothing OrElse Me._Cursor.RenderedImage Is Nothing OrElse Me._Cursor.RenderedImage.PixelHeight = 0 Then
        CreateCursor()
      End If

      If Me._Cursor.RenderedImage IsNot Nothing Then
        ' Height is the cursor's top plus its height plus 2. For example, plot Y 48 and cursor
        ' height 24 give 74. A taller text image then raises this height, and the width always
        ' follows the text image.
        Me.Height = Me._dPlotStartY + Me._Cursor.RenderedImage.PixelHeight + 2
      End If

      If Me._TextEntry.RenderedImage IsNot Nothing Then
        Dim RenderedImage As Imaging.RenderTargetBitmap = CType(Me._TextEntry.RenderedImage, Imaging.RenderTargetBitmap)

        Dim iNewWidth As Integer = RenderedImage.PixelWidth
        Dim iNewHeight As Integer = RenderedImage.PixelHeight

        If iNewHeight + 2 > Me.Height Then
          Me.Height = iNewHeight + 2
        End If
        Me.Width = iNewWidth
      End If
    End Sub

    Friend Sub ReRandomize()
      Me._TextEntry.ReRandomize()
    End Sub

#End Region

#Region "Private Functions"

    Private Sub SetUpContextMenu()


      Dim cm As New ContextMenu
      Me._CutMenuItem = New MenuItem
      Me._CopyMenuItem = New MenuItem
      Me._PasteMenuItem = New MenuItem

      Dim CutTextBlock As New TextBlock With {.Text = "Cut"}
      Me._CutMenuItem.Header = CutTextBlock
      Dim CutBinding As New CommandBinding(CutRoutedCommand, AddressOf ExecutedCutCommand, _
                                           AddressOf CanExecuteCutCommand)
      Me._CutMenuItem.Command = CutRoutedCommand
      Me.CommandBindings.Add(CutBinding)


      Dim CopyTextBlock As New TextBlock With {.Text = "Copy"}
      Me._CopyMenuItem.Header = CopyTextBlock
      Dim CopyBinding As New CommandBinding(CopyRoutedCommand, AddressOf ExecutedCopyCommand, _
                                           AddressOf CanExecuteCopyCommand)
      Me._CopyMenuItem.Command = CopyRoutedCommand
      Me.CommandBindings.Add(CopyBinding)


      Dim PasteTextBlock As New TextBlock With {.Text = "Paste"}
      Me._PasteMenuItem.Header = PasteTextBlock
      Dim PasteBinding As New CommandBinding(PasteRoutedCommand, AddressOf ExecutedPasteCommand, _
                                             AddressOf CanExecutePasteCommand)
      Me._PasteMenuItem.Command = PasteRoutedCommand
      Me.CommandBindings.Add(PasteBinding)

      cm.Items.Add(Me._CutMenuItem)
      cm.Items.Add(Me._CopyMenuItem)
      cm.Items.Add(Me._PasteMenuItem)

      Me.ContextMenu = cm

    End Sub

    Private Sub CreateCursor()

      If DesignerProperties.GetIsInDesignMode(Me) = True Then Return

      If Me._Cursor IsNot Nothing Then
        Me._Cursor.Dispose()
        Me._Cursor = Nothing
      End If
      ' The cursor is an empty-text letter image built from the current config and the current
      ' image group.
      Me._Cursor = New CLetterImage("", CConfig.Config, Me._ImageGroups.CurrentImageGroup, True)

    End Sub

    Friend Sub ToggleCursor()
      Me._bCursorShown = Not Me._bCursorShown
      If Me._bCursorShown = True Then

        ' False when there is no cursor or when the font size for the active letter mode differs
        ' from the config.
        Dim bSameConfig As Boolean = Not (Me._Cursor Is Nothing OrElse
                                          (Not CConfig.Config.UseSmoothLetters AndAlso Me._Cursor.Config.ClassicImageFontSize <> CConfig.Config.ClassicImageFontSize) _
                                          OrElse (CConfig.Config.UseSmoothLetters AndAlso Me._Cursor.Config.SmoothImageFontSize <> CConfig.Config.SmoothImageFontSize))

        ' The cursor is reused only if the group, the smooth mode, outline on or off, the back
        ' color and the font size still match the config. Any change rebuilds it.
        If Me._Cursor IsNot Nothing AndAlso bSameConfig = True AndAlso Me._Cursor.ImageGroup Is Me._ImageGroups.CurrentImageGroup AndAlso _
           Me._Cursor.Config.UseSmoothLetters = CConfig.Config.UseSmoothLetters AndAlso _
           Not (Me._Cursor.OutlineSize > 0 AndAlso CConfig.Config.UseLetterOutline = False) AndAlso _
           Not (Me._Cursor.OutlineSize = 0 AndAlso CConfig.Config.UseLetterOutline = True) AndAlso _
            Me._Cursor.Config.LetterBackColor = CConfig.Config.LetterBackColor AndAlso _
           Me._Cursor.RenderedImage IsNot Nothing AndAlso Me._Cursor.RenderedImage.PixelHeight <> 0 Then
          'no need to create a new cursor as we already have the correct one
        Else
          CreateCursor()
        End If

      End If
      ' Invalidate on both the show and the hide phase, so a hidden cursor is erased on the next
      ' render.
      Me.InvalidateVisual()
    End Sub

    Friend Function GetCursorTextIndex() As Integer

      'This function calculates what text index the cursor points to  
      Dim iIndex As Integer

      'Calculate where the endpoint of the selection is
      If Me._TextEntry.Selection.SelectionRightToLeft = True Then
        ' For a right-to-left selection the cursor sits at the start; otherwise it sits at the
        ' end. For example, start 3 and length 4 give 7, or 3 when right-to-left.
        iIndex = Me.SelectionStart
      Else
        iIndex = Me.SelectionStart + Me.SelectionLength
      End If

      'If the text is empty or the cursor is beyond the end of the text, clamp the cursor to the end
      If Me.Text.Length = 0 Then
        iIndex = 0
      ElseIf Me.Text.Length < iIndex Then
        iIndex = Me.Text.Length
      End If

      Return iIndex

    End Function

    Private Function GetCursorRectangle() As Rect

      'This function returns the rectangle of where the cursor should go
      Dim dOffset As Double = 0

      Dim iCurrentLine As Integer = Me.CursorLineIndex
      'see if are using smooth letters 
      If CConfig.Config.UseSmoothLetters = True AndAlso
      Me._TextEntry.TextLines.ContainsKey(iCurrentLine) AndAlso Me._Cursor.RenderedImage IsNot Nothing Then
        'get the vertical offset so that the cursor hits the baseline of this text line
        Dim ThisLine As CTextLine = Me._TextEntry.TextLines(iCurrentLine)
        ' Moves the cursor down so its bottom meets the line's baseline. For example, baseline 30
        ' and cursor height 24 give an offset of 6.
        dOffset = ThisLine.MaxBaseLine - Me._Cursor.RenderedImage.PixelHeight
      End If

      'Convert Y to screen
      Dim dScreenX As Double = Me._dPlotStartX
      Dim dScreenY As Double = Me._dPlotStartY + dOffset

      If Me._Cursor.RenderedImage IsNot Nothing Then
        Dim dWidth As Double = Me._Cursor.RenderedImage.PixelWidth
        Dim dHeight As Double = Me._Cursor.RenderedImage.PixelHeight
        Return New Rect(dScreenX, dScreenY, dWidth, dHeight)
      End If

      ' Fallback size used when the cursor has no rendered image.
      Return New Rect(dScreenX, dScreenY, 10, 20)

    End Function

    Private Sub CalcCurrentLoc()

      'this has to be different for smooth text and none.
      'if no smooth text
      'We have to find out what the last letterimage was in the last text line
      'of CTextEntry is to the insertion point and make sure that it has a rendered image

      'If smooth text, cursor insertion point has to correspond to current line in text entry.

      'In case something was deleted we should see if the cursor and textentry are in synch.
      ' Just calculate the top of the current line tha we are on
      Dim iCurIdx As Integer = GetCursorTextIndex()
      Dim iCurrentLine As Integer = GetLineIndexFromCharacterIndex(iCurIdx)

      ' Reset to the top-left corner and clear the current line first. If no line with letters
      ' matches the cursor, these reset values, or the below-last-line Y, are what remain.
      Me._dPlotStartX = 0.0
      Me._dPlotStartY = 0.0

      Me._TextEntry.CurrentLine = Nothing

      Dim bFoundLine As Boolean = False

      'Scroll thru each line in the text entry
      Dim LastTextline As CTextLine = Nothing
      For Each iIndex As Integer In Me._TextEntry.TextLines.Keys
        Dim TextLine As CTextLine = Me._TextEntry.TextLines(iIndex)
        LastTextline = TextLine

        'If this line in the text entry is the line of the cursor use its values
        'and set foundline to true so we drop out of the loop
        If iCurrentLine = iIndex AndAlso TextLine.LetterImages.Count > 0 Then
          bFoundLine = True
          Me._TextEntry.CurrentLine = TextLine

          Dim iLastCharRealIndex As Integer = TextLine.LetterImages.Keys(TextLine.LetterImages.Count - 1)
          'Figure out where the cursor is located.
          For Each iLetterIndex As Integer In TextLine.LetterImages.Keys
            Dim LetterImage As CLetterImage = TextLine.LetterImages(iLetterIndex)

            ' Letter keys are character indexes into Text, so an exact match puts the cursor
            ' directly before that letter.
            If iLetterIndex = iCurIdx Then

              'this is where they ‘asked for Let’s say the line looks like this “In.t” and the cursor was right before the ‘.’.
              ' We are looking for start of '.'. So that it shows right before the decimal.  Hope this is clear.
              'We also need this for when it is in a situation of deleting it will delete from the current index to the index before.
              ' "Intr"  suppose the cursor was right before the 'r' and they deleted, they would want the 'n' deleted with the 'r'.
              If Asc(LetterImage.Letter) = 13 Then
                If TextLine.LetterImages.Count > 0 AndAlso
                   iLetterIndex > TextLine.LetterImages.Keys(0) Then
                  'CR is often not rendered at all so we must use
                  'the previous letter as the start point
                  Me._dPlotStartX = TextLine.LetterImages(iLetterIndex - 1).LetterDrawnRect.Right
                Else
                  ' A CR that is the line's first letter puts the cursor at the left edge.
                  Me._dPlotStartX = 0
                End If
              Else
                Me._dPlotStartX = LetterImage.LetterDrawnRect.Left
              End If
              Me._dPlotStartY = TextLine.DrawnY
              Exit Sub
            End If
            'If this is the last letter in the line and we are out of range use
            'the western side of the last letter and do not exit
            If iLetterIndex = iLastCharRealIndex Then
              Me._dPlotStartX = LetterImage.LetterDrawnRect.Right + 4
              Me._dPlotStartY = TextLine.DrawnY
            End If
          Next
          'Else are dealing with a line that the cursor is beyond
          'so just use the next position
          If TextLine.LetterImages.Count > 0 Then
            ' Cursor past the line's last letter: it is placed 2 pixels right of that letter's
            ' right edge.
            Me._dPlotStartX = TextLine.LetterImages.Values(TextLine.LetterImages.Count - 1).LetterDrawnRect.Right + 2
          Else
            Me._dPlotStartX = 0
          End If
          Exit For
        End If
      Next

      If bFoundLine = False AndAlso LastTextline IsNot Nothing Then
        ' No line matched, for example a new empty line after Enter, so Y goes below the last
        ' line. For example, DrawnY 0, Height 40, offset 3 and spacing 5 give 48, with X left at
        ' 0.
        Me._dPlotStartY = LastTextline.DrawnY + LastTextline.Height + LastTextline.LineSpacingOffset + CConfig.Config.LineSpacing
      End If

    End Sub

    Private Sub HandleMouseDrag()

      Dim dEndHeight As Double
      Dim dStartHeight As Double
      Dim dLeftPos As Double
      Dim dRightPos As Double

      'Cursor went right=>left
      If Me._MouseDown.Y < Me._MouseCurent.Y Then
        Me._TextEntry.Selection.SelectionRightToLeft = False
        dStartHeight = Me._MouseDown.Y
        dEndHeight = Me._MouseCurent.Y
      Else 'Cursor went left => right
        Me._TextEntry.Selection.SelectionRightToLeft = True
        dStartHeight = Me._MouseCurent.Y
        dEndHeight = Me._MouseDown.Y
      End If

      ' The horizontal comparison runs after the vertical one, so it decides the direction flag
      ' within one line. Across lines the vertical order decides, once the lines are known.
      If Me._MouseDown.X < Me._MouseCurent.X Then
        Me._TextEntry.Selection.SelectionRightToLeft = False
        dLeftPos = Me._MouseDown.X
        dRightPos = Me._MouseCurent.X
      Else
        Me._TextEntry.Selection.SelectionRightToLeft = True
        dLeftPos = Me._MouseCurent.X
        dRightPos = Me._MouseDown.X
      End If

      'Figure out what line the starting position of the mouse is in
      Dim StartingLine As CTextLine = Nothing
      For Each TextLine As CTextLine In Me._TextEntry.TextLines.Values
        ' Hit test uses DrawnY inclusive and DrawnY + Height exclusive. A point in the gap between
        ' lines hits no line, and then nothing below runs.
        If TextLine.DrawnY <= dStartHeight AndAlso TextLine.DrawnY + TextLine.Height > dStartHeight Then
          StartingLine = TextLine
          Exit For
        End If
      Next

      'Figure out what line the ending position of the mouse is in
      Dim EndingLine As CTextLine = Nothing


      For Each TextLine As CTextLine In Me._TextEntry.TextLines.Values

        If TextLine.DrawnY <= dEndHeight AndAlso TextLine.DrawnY + TextLine.Height > dEndHeight Then
          EndingLine = TextLine
          Exit For
        End If

      Next

      'If we are cordinated from here on out then we know the lines match up in the text entry 
      If StartingLine IsNot Nothing AndAlso EndingLine IsNot Nothing Then

        ' Across lines the upper point starts the selection and the lower one ends it, wherever
        ' each lies across.
        If StartingLine IsNot EndingLine Then
          Me._TextEntry.Selection.SelectionRightToLeft = Me._MouseDown.Y >= Me._MouseCurent.Y
          dLeftPos = If(Me._TextEntry.Selection.SelectionRightToLeft, Me._MouseCurent.X, Me._MouseDown.X)
          dRightPos = If(Me._TextEntry.Selection.SelectionRightToLeft, Me._MouseDown.X, Me._MouseCurent.X)
        End If

        'figure out where the cursor in at
        Dim Startingletter As CLetterImage = Nothing
        Dim iStartIndex As Integer = -1

        Dim bStartingLetterFound As Boolean = False
        Dim iLastCharIndex As Integer = StartingLine.MyLastIndex

        For Each iIndex As Integer In StartingLine.LetterImages.Keys

          Dim InspectingLetterImage As CLetterImage = StartingLine.LetterImages(iIndex)
          ' Stop at the first letter that starts right of the left position. Startingletter stays
          ' as the last letter that starts at or before it.
          If InspectingLetterImage.LetterDrawnRect.Left > dLeftPos Then
            bStartingLetterFound = True
            Exit For
          ElseIf iIndex = iLastCharIndex AndAlso (dLeftPos < InspectingLetterImage.LetterDrawnRect.Right AndAlso
                                                  dRightPos - dLeftPos < 3) Then
            iStartIndex = iIndex
            bStartingLetterFound = True
            Continue For
          Else
            Startingletter = InspectingLetterImage
            iStartIndex = iIndex
          End If

        Next

        ' A click with no letter to its right and no drag sends the start to just after the ending
        ' line's last index.
        If bStartingLetterFound = False AndAlso Me.MouseDragged = False Then
          iStartIndex = -1
        End If

        'figure out where the Ending letter is
        Dim bEndLetterFound As Boolean
        Dim EndingLetter As CLetterImage = Nothing
        Dim iEndIndex As Integer = -1
        Dim iLastIndex As Integer = EndingLine.MyLastIndex

        For Each iIndex As Integer In EndingLine.LetterImages.Keys

          bEndLetterFound = iLastIndex = iIndex
          Dim InspectingLetterImage As CLetterImage = EndingLine.LetterImages(iIndex)

          ' A CR after the line's first letter puts the text box cursor on the CR index and leaves
          ' without syncing the selection.
          If Asc(InspectingLetterImage.Letter) = 13 _
            AndAlso EndingLine.LetterImages.Count > 0 _
            AndAlso iIndex > EndingLine.LetterImages.Keys(0) Then
            Me.SelectionStart = iIndex
            Exit Sub
          ElseIf InspectingLetterImage.LetterDrawnRect.Left <= dRightPos AndAlso
            InspectingLetterImage.LetterDrawnRect.Right > dRightPos Then
            EndingLetter = InspectingLetterImage
            iEndIndex = iIndex
            Exit For
          ElseIf bEndLetterFound Then
            EndingLetter = InspectingLetterImage
            iEndIndex = iIndex + 1
          Else
            iEndIndex = Integer.MaxValue
          End If
        Next

        ' A selection of letters is only set for a real drag where both end letters were hit.
        If Startingletter IsNot Nothing AndAlso EndingLetter IsNot Nothing AndAlso
          MouseDragged = True Then
          Me._TextEntry.Selection.SetSelection(StartingLine, Startingletter, EndingLine, EndingLetter)
        End If

        If iStartIndex = -1 Then
          If iLastIndex <> -1 Then
            ' For example, a last index of 7 places the selection start at 8.
            Me._TextEntry.Selection.SelectionStart = iLastIndex + 1
          End If
        Else
          Me._TextEntry.Selection.SelectionStart = iStartIndex
        End If
        ' Copy the entry's selection back to the TextBox, which raises SelectionChanged and
        ' redraws.
        Me.SelectionStart = Me._TextEntry.Selection.SelectionStart
        Me.SelectionLength = Me._TextEntry.Selection.SelectionLength
      End If

    End Sub

    Private Sub HandleMouseUPFromDrag(ByVal e As MouseButtonEventArgs)
      If e.LeftButton = MouseButtonState.Pressed Then
        HandleMouseDrag()
      End If
    End Sub

    Private Sub MoveCursorFromMouseClick()

    End Sub

    Private Sub CutText()

      Dim sCutText As String
      ' Uses the text entry's selection, not the TextBox's. Without one the clipboard is left
      ' alone.
      If Not Me._TextEntry.Selection.SelectionMade Then Exit Sub
      sCutText = Me.Text.Substring(Me._TextEntry.Selection.SelectionStart, Me._TextEntry.Selection.SelectionLength)
      Clipboard.SetText(sCutText)
      Me.Text = Me.Text.Remove(Me._TextEntry.Selection.SelectionStart, Me._TextEntry.Selection.SelectionLength)

    End Sub

    Private Sub CopyText()

      Dim sCopyText As String
      If Not Me._TextEntry.Selection.SelectionMade Then Exit Sub
      sCopyText = Me.Text.Substring(Me._TextEntry.Selection.SelectionStart, Me._TextEntry.Selection.SelectionLength)
      Clipboard.SetText(sCopyText)

    End Sub

    Private Sub PasteText()

      If Clipboard.ContainsText() = False Then Exit Sub

      Dim sCurrentText As String = Me.Text
      Dim ChangeLength As Integer = 0
      Dim iNewtextLength As Integer = 0
      ' With nothing selected the text goes in at the caret.
      If Not Me._TextEntry.Selection.SelectionMade Then Me._TextEntry.Selection.SelectionStart = Me.CaretIndex
      Dim iLastSelStart As Integer = Me._TextEntry.Selection.SelectionStart


      'Suppress most events
      Me._TextEntry.SupressProcessText = True

      If Me._TextEntry.Selection.SelectionMade = True Then
        ChangeLength = Me._TextEntry.Selection.SelectionLength
        ' The selected text is replaced. ChangeLength records how much was removed.
        sCurrentText = sCurrentText.Remove(Me._TextEntry.Selection.SelectionStart,
                                           Me._TextEntry.Selection.SelectionLength)
        Me._TextEntry.Selection.SelectedImages.Clear()
      End If

      'Paste the new text
      Dim sNewText As String = Clipboard.GetText
      iNewtextLength = sNewText.Length

      'Paste text at the end
      If Me._TextEntry.Selection.SelectionStart >= sCurrentText.Length Then
        sCurrentText = sCurrentText + sNewText
        Me._TextEntry.Selection.SelectionStart = sCurrentText.Length
      Else
        Dim iLastSelectionStart As Integer = Me._TextEntry.Selection.SelectionStart
        sCurrentText = sCurrentText.Insert(Me._TextEntry.Selection.SelectionStart, sNewText)
        Me._TextEntry.Selection.SelectionStart = iLastSelectionStart + sNewText.Length
      End If

      'Render the new data
      Me.Text = sCurrentText
      ' Called with the original start, the removed length and the inserted length. For example,
      ' "abcdef" with start 2 and length 3, pasting "XY", gives "abXYf", start 4 and (2, 3, 2).
      Me._TextEntry.HandleComlexTextChange(iLastSelStart, ChangeLength, iNewtextLength)
      Me._TextEntry.RenderImage(True, True)

      ' Set selection start and length according to the selected text
      Me.SelectionStart = Me._TextEntry.Selection.SelectionStart
      ' The pasted text is not left selected.
      Me.SelectionLength = 0

      'All the events again
      Me._TextEntry.SupressProcessText = False

    End Sub


    Private Sub ExecutedCutCommand(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
      CutText()
      e.Handled = True
    End Sub

    Private Sub CanExecuteCutCommand(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
      ' Cut and Copy are enabled only while the text entry has a selection, which also greys out
      ' the menu items.
      e.CanExecute = Me._TextEntry.Selection.SelectionMade
    End Sub

    Private Sub ExecutedCopyCommand(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
      CopyText()
      e.Handled = True
    End Sub

    Private Sub CanExecuteCopyCommand(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
      e.CanExecute = Me._TextEntry.Selection.SelectionMade
    End Sub

    Private Sub ExecutedPasteCommand(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
      PasteText()
      e.Handled = True
    End Sub

    Private Sub CanExecutePasteCommand(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
      e.CanExecute = Clipboard.ContainsText
    End Sub

#End Region

#Region "Event Handlers"

    Private Sub _ImageGroups_CurrentGroupChanged(ByVal sender As Object, ByVal e As System.EventArgs)
      ResetSize()
    End Sub

    Private Sub _CursorTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
      ToggleCursor()
    End Sub

    Private Sub _TextEntry_ImageRendered(ByVal sender As Object,
                                         ByVal e As EventArgs) Handles _TextEntry.ImageRendered

      ' The cursor location must be calculated before ResetSize, because the height uses the plot
      ' Y.
      CalcCurrentLoc()
      ResetSize()

      Me.InvalidateVisual()
      RaiseEvent ImageRendered(Me, EventArgs.Empty)

    End Sub

#End Region

#Region "Protected Functions"

    Private Sub SetBackColorToHideCursor()
      Dim clr As Color = CConfig.Config.ImageBackColor

      ' Inverts each channel of the image back color. For example, (30, 200, 100) becomes (225,
      ' 55, 155).
      Dim clrInverse As Color = Color.FromRgb(CByte(255 - clr.R),
                                             CByte(255 - clr.G),
                                             CByte(255 - clr.B))

      Me.Background = New SolidColorBrush(clrInverse)

    End Sub

    Private Sub me_PreviewExecuted(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
      'need this so that the Ctrl+ C,X,V keys are taken care of in the Text Box code and not FrameWork
      Dim name As String = CType(e.Command, RoutedUICommand).Text

      ' Marks the built-in Copy, Cut and Paste commands handled, matching them by their Text, so
      ' the TextBox's own clipboard handling never runs.
      If name = "Copy" OrElse name = "Cut" OrElse name = "Paste" Then
        e.Handled = True
      End If
    End Sub

    Private Sub _TextEntry_TrimmedChanged(sender As Object, e As EventArgs) Handles _TextEntry.TrimmedChanged
      RaiseEvent TrimmedChanged(Me, e)
    End Sub

    Protected Overrides Sub OnRender(ByVal drawingContext As DrawingContext)

      If Me._TextEntry.RenderedImage IsNot Nothing Then
        Dim RenderedImage As Imaging.RenderTargetBitmap = CType(Me._TextEntry.RenderedImage, Imaging.RenderTargetBitmap)

        Dim iHeight As Integer = RenderedImage.PixelHeight
        Dim iWidth As Integer = RenderedImage.PixelWidth
        ' Drawing order is back color, then selection, then letters, all in the same rectangle, so
        ' the selection shows behind the text.
        If CConfig.Config.ImageBackColor <> Colors.Transparent Then
          drawingContext.DrawRectangle(New SolidColorBrush(CConfig.Config.ImageBackColor), Nothing, New Rect(0, 0, iWidth, iHeight))
        End If

        Dim rSelRect As Rect = New Rect(0, 0, iWidth, iHeight)
        If Me._TextEntry.Selection.Image IsNot Nothing Then
          drawingContext.DrawImage(Me._TextEntry.Selection.Image, rSelRect)
        End If

        drawingContext.DrawImage(Me._TextEntry.RenderedImage, rSelRect)

      End If

      ' The cursor is drawn only while it is blinked on, no mouse button is held, and the current
      ' group has images.
      If Me._bCursorShown = True AndAlso Me._bHideCursor = False AndAlso
      Me._ImageGroups.CurrentImageGroup IsNot Nothing AndAlso
      Me._ImageGroups.CurrentImageGroup.SLMImageList.Count > 0 Then
        If Me._BackBrushColor <> CConfig.Config.ImageBackColor Then
          Me._BackBrushColor = CConfig.Config.ImageBackColor
          Me._BackBrush = New SolidColorBrush(Me._BackBrushColor)
        End If

        drawingContext.DrawImage(Me._Cursor.RenderedImage, GetCursorRectangle)

      End If


    End Sub
#End Region

#Region "Private Functions"

    Private Sub Me_GotKeyboardFocus(ByVal sender As Object, ByVal e As KeyboardFocusChangedEventArgs)
      SetBackColorToHideCursor()

      ToggleCursor()
      If DesignerProperties.GetIsInDesignMode(Me) = False Then
        Me._CursorTimer.Start()
      End If


    End Sub

    Private Sub Me_LostKeyboardFocus(ByVal sender As Object, ByVal e As KeyboardFocusChangedEventArgs)
      ' While this flag is set, losing focus leaves the blink timer running and the cursor
      ' visible.
      If Me._bSupressLostKeyboardFocus = False Then
        Me._CursorTimer.Stop()

        Me._bCursorShown = False
        Me.InvalidateVisual()
      End If


    End Sub

    Private Sub ctlEntry_SelectionChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)

      CalcCurrentLoc()
      Me._TextEntry.RenderSelection()
      Me.InvalidateVisual()
      'Record current values
      Me._iLastSelectionStart = Me.SelectionStart
      Me._iLastSelectionLength = Me.SelectionLength
      ' Every selection change clears Trimmed and raises TrimmedChanged. LineChanged is raised
      ' only when the line index differs from the last one recorded.
      Me._TextEntry.Trimmed = False
      RaiseEvent TrimmedChanged(Me, EventArgs.Empty)
      If Me._iLastLine <> Me.CursorLineIndex Then
        Me._iLastLine = Me.CursorLineIndex
        RaiseEvent LineChanged(Me, EventArgs.Empty)
      End If


    End Sub

#End Region

#Region "Protected Functions"

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Input.MouseButtonEventArgs)
      ' Hide the cursor and stop blinking for as long as the button is held. OnMouseUp restores
      ' both.
      Me._bHideCursor = True
      Me._CursorTimer.Stop()

      If e.LeftButton = MouseButtonState.Pressed Then
        Me._TextEntry.Selection.ClearSlection()
        'RENDER THE IMAGE AGAIN IF THERE IS A SELECTION MADE FROM MOUSE DRAG
        Me._MouseDown = e.GetPosition(Me)
        Me.InvalidateVisual()
      Else
        ' Marks the anchor unset, so mouse move and mouse up skip drag handling for non-left
        ' presses.
        Me._MouseDown.X = Double.MinValue
      End If

      Me.Focus()

      ' Handled so the TextBox's own mouse selection does not run; the selection comes from
      ' HandleMouseDrag instead.
      e.Handled = True
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(e As MouseButtonEventArgs)
      'if we doulbe click select all
      Me._TextEntry.SelectAll()
      ' The mouse-up that ends the double-click must not hit-test a new start, and the TextBox
      ' selection follows all letters.
      Me._MouseDown.X = Double.MinValue
      If Me._TextEntry.Selection.SelectionMade Then
        Me.Select(Me._TextEntry.Selection.SelectionStart, Me._TextEntry.Selection.SelectionLength)
      End If
      MyBase.OnMouseDoubleClick(e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Input.MouseButtonEventArgs)

      If Me.MouseDownSet Then
        ' Runs the hit test once more at the last mouse-move position before the cursor resumes
        ' blinking.
        HandleMouseDrag()
      End If

      Me._bHideCursor = False
      Me._CursorTimer.Start()

      MyBase.OnMouseUp(e)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Input.MouseEventArgs)
      Me._MouseCurent = e.GetPosition(Me)

      If Me.MouseDownSet AndAlso e.LeftButton = MouseButtonState.Pressed Then
        HandleMouseDrag()
      End If
      MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnPreviewKeyDown(ByVal e As System.Windows.Input.KeyEventArgs)
      'Process copy cut paste ourselves Notification does this.
      'the events associated will not fire because of the we never get there
      'That is why we have other handlers
      If e.Key = Key.X AndAlso (e.KeyboardDevice.IsKeyDown(Key.LeftCtrl) _
         OrElse e.KeyboardDevice.IsKeyDown(Key.RightCtrl)) Then
        CutText()
        e.Handled = True
      ElseIf e.Key = Key.C AndAlso (e.KeyboardDevice.IsKeyDown(Key.LeftCtrl) _
             OrElse e.KeyboardDevice.IsKeyDown(Key.RightCtrl)) Then
        CopyText()
        e.Handled = True
      ElseIf e.Key = Key.V AndAlso (e.KeyboardDevice.IsKeyDown(Key.LeftCtrl) _
             OrElse e.KeyboardDevice.IsKeyDown(Key.RightCtrl)) Then
        PasteText()
        e.Handled = True
      Else
        MyBase.OnPreviewKeyDown(e)
      End If
    End Sub


#End Region


  End Class

End Namespace
