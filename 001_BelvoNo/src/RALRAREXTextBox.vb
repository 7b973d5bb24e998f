' A WPF TextBox subclass that screens typed text against the settings held in a Filters object,
' and answers rejected input with a beep, a background flash and the TextBlocked event. Each key
' is checked first in KeyDown, which can mark it handled and saves the caret position where the
' typed character will end. The whole text is then rescanned character by character in
' HandleTextChanged, which drops rejected characters, applies the capitalisation rule and writes
' the result back. These writes to Text re-enter HandleTextChanged through TextChanged, so
' mbIgnoreChange marks them, and both flags are reset at the end of each pass. A DispatcherTimer
' restores the background after a flash, and a metadata callback keeps the read-only HasText
' property in step with Text.
Imports System.Windows.Controls
Imports System.Windows
Imports System.ComponentModel
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Windows.Input


Public Class RALRAREXTextBox
    Inherits TextBox
    ''' <summary>
    ''' Holds the filter settings. The designer properties below read and write straight through to
    ''' it, and the KeyDown and TextChanged checks read it for each key and character.
    ''' </summary>
    Private mFilters As Filters
    Private mbFlash As Boolean
    Private FlashColor As Color
    Private mbBeep As Boolean
    ''' <summary>
    ''' Brush the background returns to after a flash and at the start of each key or text check.
    ''' GotFocus and FlashBackground both overwrite it with the background showing at that moment.
    ''' </summary>
    Private mcOldColor As Brush
    Private msNew As String
    Private WithEvents tmrFlash As DispatcherTimer
    ''' <summary>
    ''' True while a flash is showing, so a second FlashBackground call neither restarts the timer
    ''' nor saves the flash brush as the colour to restore.
    ''' </summary>
    Private mbTimerOn As Boolean
    Private strOldText As String
    Private miOldSelection As Integer
    ''' <summary>
    ''' Set just before the control writes its own Text. The TextChanged pass this triggers then
    ''' skips raising CapitalChanged and skips recording the text and caret, and that pass clears it
    ''' again at its end.
    ''' </summary>
    Private mbIgnoreChange As Boolean
    ''' <summary>
    ''' ForceCase converts to upper case for Upper and to lower case for any other value.
    ''' </summary>
    Private Enum CaseType As Byte
        Upper = 1
        Lower = 2
    End Enum
    ''' <summary>
    ''' Set during a TextChanged pass when HandleCase changed a character's case, and cleared at the
    ''' end of the pass.
    ''' </summary>
    Private mbCapitalChanged As Boolean
    ''' <summary>
    ''' Set when KeyDown clears an "Open" entry, so the key it handled is not flashed or reported
    ''' through TextBlocked.
    ''' </summary>
    Private mbSupressError As Boolean

    Public Event TextBlocked(ByVal BlockedText As String)
    Public Event CapitalChanged(ByVal CapitalText As String)

#Region "New"
    Shared Sub New()

        'This OverrideMetadata call tells the system that this element wants 
        'to provide a style that is different than its base class. 
        'This style is defined in themes\generic.xaml 

        DefaultStyleKeyProperty.OverrideMetadata(GetType(RALRAREXTextBox),
        New FrameworkPropertyMetadata(GetType(RALRAREXTextBox)))
        ' The callback keeps HasText in step with Text for each change of Text, whether typed or
        ' set from code.
        TextProperty.OverrideMetadata(GetType(RALRAREXTextBox), New FrameworkPropertyMetadata(AddressOf TextPropertyChanged))
    End Sub

    ''' <summary>
    ''' Defaults: flash and beep on, LightPink flash colour, and white as the colour to restore
    ''' until GotFocus or a flash saves the real background.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mbFlash = True
        FlashColor = Colors.LightPink
        mbBeep = True
        mbIgnoreChange = False
        mFilters = New Filters
        tmrFlash = New DispatcherTimer
        ' The background stays in FlashColor for 200 ms before tmrFlash_Tick restores it.
        tmrFlash.Interval = New TimeSpan(0, 0, 0, 0, 200)
        mcOldColor = New SolidColorBrush(Colors.White)
    End Sub
#End Region

    ''' <summary>
    ''' Returns this control for any index of 0 or more, and Nothing for a negative index.
    ''' </summary>
    Default Public Overloads ReadOnly Property item(ByVal Index As Integer) As TextBox
        Get
            If Index >= 0 Then Return Me
            Return Nothing
        End Get
    End Property
    <Browsable(False)> _
    Property myFilters() As Filters
        Get
            Return mFilters
        End Get
        Set(ByVal value As Filters)
            mFilters = value
        End Set
    End Property
    <Category("FilterEffects"), _
    Description("Determines if Text Box Flashes when a prohibited character is entered")> _
    Public Property FlashOnBadDigit() As Boolean
        Get
            Return mbFlash
        End Get
        Set(ByVal value As Boolean)
            mbFlash = value
        End Set
    End Property
    <Category("FilterEffects"), _
    Description("Determines the Flash color when a prohibited character is entered")> _
    Public Property FlashBackColor() As Color
        Get
            Return FlashColor
        End Get
        Set(ByVal value As Color)
            FlashColor = value
        End Set
    End Property
    <Category("FilterEffects"), _
    Description("Determines a Beep is generated when a prohibited character is entered")> _
    Public Property FilterBeep() As Boolean
        Get
            Return mbBeep
        End Get
        Set(ByVal value As Boolean)
            mbBeep = value
        End Set
    End Property
    <Category("DigitFilters"), _
    Description("If Set to True Ignores all other Filters")> _
    Public Property AllowAll() As Boolean
        Get
            Return mFilters.AllowAll
        End Get
        Set(ByVal value As Boolean)
            mFilters.AllowAll = value
        End Set
    End Property
    <Category("DigitFilters"), _
    Description("Allows Spaces to be entered into the Text Box")> _
    Public Property AllowSpaces() As Boolean
        Get
            Return mFilters.AllowSpaces
        End Get
        Set(ByVal value As Boolean)
            mFilters.AllowSpaces = value
        End Set
    End Property
    <Category("DigitFilters"), _
    Description("Allows Commas to be entered into the Text Box")> _
    Public Property AllowCommas() As Boolean
        Get
            Return mFilters.AllowCommas
        End Get
        Set(ByVal value As Boolean)
            mFilters.AllowCommas = value
        End Set
    End Property
    <Category("DigitFilters"), _
    Description("Allows Dashes to be entered into the Text Box. This property will automatically be set to True if Allow Minus is Set to True. If This property is set to false, Allow Minus will automatically be set to False")> _
    Public Property AllowDashes() As Boolean
        Get
            Return mFilters.AllowDashes
        End Get
        Set(ByVal value As Boolean)
            mFilters.AllowDashes = value
            ' Turning dashes off also turns AllowMinus off. Setting AllowMinus itself leaves
            ' AllowDashes unchanged.
            If value = False And mFilters.AllowMinus Then mFilters.AllowMinus = False
        End Set
    End Property
    <Category("DigitFilters"), _
    Description("Allows Colons to be entered into the Text Box")> _
    Public Property AllowColons() As Boolean
        Get
            Return mFilters.AllowColons
        End Get
        Set(ByVal value As Boolean)
            mFilters.AllowColons = value
        End Set
    End Property
    <Category("DigitFilters"), _
    Description("Allows Colons to be entered into the Text Box")> _
    Public Property AllowSemiColons() As Boolean
        Get
            Return mFilters.AllowSemiColons
        End Get
        Set(ByVal value As Boolean)
            mFilters.AllowSemiColons = value
        End Set
    End Property
    <Category("DigitFilters"), _
    Description("Allows Forward Slashes to be entered into the Text Box")> _
    Public Property AllowFSlash() As Boolean
        Get
            Return mFilters.AllowFSlash
        End Get
        Set(ByVal value As Boolean)
            mFilters.AllowFSlash = value
        End Set
    End Property
    <Category("DigitFilters"), _
    Description("Allows Backward Slashes to be entered into the Text Box")> _
    Public Property AllowBslash() As Boolean
        Get
            Return mFilters.AllowBslash
        End Get
        Set(ByVal value As Boolean)
            mFilters.AllowBslash = value
        End Set
    End Property
    <Category("DigitFilters"), _
    Description("Allows Periods to be entered into the Text Box. This will allow multiple Periods only if # Decimal (right/Left) places is not > 0 ")> _
    Public Property AllowPeriods() As Boolean
        Get
            Return mFilters.AllowPeriods
        End Get
        Set(ByVal value As Boolean)
            mFilters.AllowPeriods = value
        End Set
    End Property
    <Category("DigitFilters"), _
    Description("Limits Input into the Text Box to only Letters. This will Override all Filters Except SpecialEntry and AllowAll")> _
    Public Property LettersOnly() As Boolean
        Get
            Return mFilters.OnlyLetters
        End Get
        Set(ByVal value As Boolean)
            mFilters.OnlyLetters = value
        End Set
    End Property
    <Category("DigitFilters"), _
    Description("Limits Input to Special Type and Override all Filters Except AllowAll")> _
    Public Property SpecialEntry() As Filters.Specials
        Get
            Return mFilters.SpecialEntry
        End Get
        Set(ByVal value As Filters.Specials)
            mFilters.SpecialEntry = value
        End Set
    End Property
    <Category("DigitFilters"), _
    Description("Forces Letters to Captialization Type")> _
    Public Property CaptialType() As Filters.CaptialType
        Get
            Return mFilters.Capital
        End Get
        Set(ByVal value As Filters.CaptialType)
            mFilters.Capital = value
        End Set
    End Property
    <Category("DigitFilters"), _
    Description("Charaters in this Paremeter will be prohibited from entry")> _
    Public Property ProhitChars() As String
        Get
            Return mFilters.ProhibitedChars
        End Get
        Set(ByVal value As String)
            mFilters.ProhibitedChars = value
        End Set
    End Property
    <Category("FiltersSpecialSettings"), _
   Description("Allows a Minus(dash) as the first digit to be entered into the Text Box when Wholenumbers or RealNumbers are selected for a special filter")> _
   Public Property AllowMinus() As Boolean
        Get
            Return mFilters.AllowMinus
        End Get
        Set(ByVal value As Boolean)
            mFilters.AllowMinus = value
        End Set
    End Property
    <Category("FiltersSpecialSettings"), _
 Description("Sets the Number of places allowed left of the decimal when Wholenumbers or RealNumbers are selected for a special filter")> _
 Public Property DigitsLeftOfDecimalMax() As Integer
        Get
            Return mFilters.NumLeftDecimal
        End Get
        Set(ByVal value As Integer)
            mFilters.NumLeftDecimal = value
        End Set
    End Property
    <Category("FiltersSpecialSettings"), _
 Description("Sets the Number of places allowed right of the decimal when Wholenumbers or RealNumbers are selected for a special filter")> _
 Public Property DigitsRightOfDecimalMax() As Integer
        Get
            Return mFilters.NumRightDecimal
        End Get
        Set(ByVal value As Integer)
            mFilters.NumRightDecimal = value
        End Set
    End Property
    <Category("FiltersSpecialSettings"), _
    Description("Sets the Text that represents a True value for the True & False Special Filter. The first letter will allow the input of True value. Note the first letter must not be the same as the False value")> _
    Public Property TrueValue() As String
        Get
            Return mFilters.TrueValue
        End Get
        Set(ByVal value As String)
            mFilters.TrueValue = value
        End Set
    End Property
    <Category("FiltersSpecialSettings"), _
    Description("Sets the Text that represents a False value for the True & False Special Filter. The first letter will allow the input of False value. Note the first letter must not be the same as the True value")> _
    Public Property FalseValue() As String
        Get
            Return mFilters.FalseValue
        End Get
        Set(ByVal value As String)
            mFilters.FalseValue = value
        End Set
    End Property
    <Browsable(False)> _
    Public Property TrueFalseValue() As Boolean
        Get
            ' Outside TrueAndFalse mode no branch returns, so the getter gives False. TrueValue is
            ' compared first and the case must match exactly. Text that matches neither value
            ' raises an error through Err.Raise.
            If mFilters.SpecialEntry = Filters.Specials.TrueAndFalse Then
                If Me.Text = mFilters.TrueValue Then Return True
                If Me.Text = mFilters.FalseValue Then Return False
                Err.Raise(-2147221404, "FilterTextBox TrueFalseValue Property", "FilterTextBox Text is blank and does not correspond to a True / False Value")
            End If
        End Get
        Set(ByVal value As Boolean)
            ' Ignored outside TrueAndFalse mode. Writing the full value runs HandleTextChanged
            ' again through TextChanged.
            If mFilters.SpecialEntry = Filters.Specials.TrueAndFalse Then
                If value = True Then
                    Me.Text = mFilters.TrueValue
                Else
                    Me.Text = mFilters.FalseValue
                End If
            End If
        End Set
    End Property
#Region "Filters"
    ''' <summary>
    ''' Rescans all of Text after each change. Rejected characters are removed and case rules
    ''' applied, then the text is written back with the caret restored from OldPosition. Runs for
    ''' typed keys and for text that never passed through KeyDown, such as pasted text or values set
    ''' in code.
    ''' </summary>
    Private Sub HandleTextChanged()
        Dim intLoop As Integer = 0
        Dim strNewText As String = ""
        Dim strRejectedChars As String = ""
        Dim strAcceptedCaps As String = ""
        Dim bRejected As Boolean = False
        ' Restoring the saved brush here ends any flash still showing before the new text is
        ' checked.
        Me.Background = mcOldColor
        Dim iNewLength As Integer = Text.Length
        ' AndAlso binds tighter than OrElse. The scan therefore runs when filters are on and the
        ' text is not empty, or when neither a case rewrite nor a self-write is in progress. With
        ' AllowAll on and both flags clear it still runs, so the capitalisation rule applies.
        If mFilters.AllowAll = False AndAlso iNewLength > 0 OrElse mbCapitalChanged = False AndAlso mbIgnoreChange = False Then
            OldPosition(-1)
            Dim binKeyPress As Boolean = False
            Dim chKey As Char
            ' Mid is 1-based, so intLoop is chKey's position in Text; "Hello" gives positions 1 to
            ' 5.
            For intLoop = 1 To iNewLength
                binKeyPress = False
                chKey = Mid(Me.Text, intLoop, 1)
                ' In NoSpecial mode the letter, punctuation and prohibited checks run in that
                ' order, and the first one that rejects wins. HandleCase runs only for characters
                ' that pass, and changes chKey in place through ByRef.
                If mFilters.SpecialEntry = Filters.Specials.NoSpecial Then
                    If mFilters.AllowAll = False Then
                        If binKeyPress = False Then binKeyPress = HandleLettersOnly(chKey)
                        If binKeyPress = False Then binKeyPress = HandleAllows(chKey)
                        If binKeyPress = False Then binKeyPress = HandleProhibitChars(chKey)
                    End If
                    If binKeyPress = False Then
                        ' The converted character reaches strNewText below, and strAcceptedCaps
                        ' collects the converted characters for CapitalChanged.
                        If HandleCase(chKey, intLoop) Then
                            strAcceptedCaps &= chKey.ToString
                            mbCapitalChanged = True
                        End If
                    End If
                Else
                    Select Case mFilters.SpecialEntry
                        Case Filters.Specials.YearOrOpen
                            ' Only a lone "o" or "O" acts here: the whole text becomes "Open" with
                            ' the caret after it. Other characters pass in this pass, since
                            ' CheckforOpen screens them in KeyDown.
                            If intLoop = 1 And iNewLength = 1 Then
                                If Char.ToUpper(chKey) = "O" Then
                                    Text = "Open"
                                    SelectionStart = 4
                                    Exit Sub
                                End If
                            End If
                        Case Filters.Specials.RealNumbersOnly
                            ' A character is kept only if ProcessRealNum and then the digit-count
                            ' limits both let it through.
                            binKeyPress = Filters.ProcessRealNum(Text, chKey, intLoop, False, mFilters.AllowMinus)
                            If binKeyPress = False Then
                                binKeyPress = ProcessPositionMaxs(chKey, intLoop, False)
                            End If
                        Case Filters.Specials.TrueAndFalse
                            binKeyPress = HandleTrueFalse(chKey, intLoop, False)
                        Case Filters.Specials.WholeNumbersOnly
                            binKeyPress = ProcessWholeNum(chKey, intLoop)
                    End Select
                End If
                ' True from any check means reject. The character leaves strNewText and is listed
                ' in strRejectedChars for TextBlocked.
                If binKeyPress Then
                    bRejected = True
                    strRejectedChars &= chKey.ToString
                Else
                    strNewText &= chKey.ToString
                End If
            Next
            ' Assigning Text re-enters this method. The nested pass sees mbIgnoreChange, so it
            ' raises no second CapitalChanged and records nothing. The caret goes back to the
            ' saved position, just after the typed character.
            If mbCapitalChanged Then
                If strNewText <> Text Then
                    If mbIgnoreChange = False Then
                        RaiseEvent CapitalChanged(strAcceptedCaps)
                        mbIgnoreChange = True
                        Text = strNewText
                        SelectionStart = OldPosition()
                    End If
                Else
                    SelectionStart = OldPosition()
                End If
            End If
            ' Example: with AllowCommas off and the caret after "12", typing "," makes "12,5".
            ' KeyDown saved 3, so the text becomes "125", the caret goes to 2, and TextBlocked
            ' receives ",".
            If bRejected Then
                mbIgnoreChange = True

                Text = strNewText
                FlashBackground()
                ' The saved caret stands after the typed character, which is gone now.
                SelectionStart = Math.Max(OldPosition() - 1, 0)
                RaiseEvent TextBlocked(strRejectedChars)
            Else
                ' Accepted text from a user edit becomes the last good text, and its caret is
                ' saved.
                If mbIgnoreChange = False Then
                    strOldText = Me.Text
                    OldPosition(SelectionStart)
                End If
            End If
        End If
        ' Both flags are cleared at the end of each pass that reaches this point, nested passes
        ' included.
        mbCapitalChanged = False
        mbIgnoreChange = False
    End Sub
    ''' <summary>
    ''' Beeps, then shows FlashColor until tmrFlash_Tick puts the saved brush back. Each setting is
    ''' checked separately, so either effect can run alone.
    ''' </summary>
    Private Sub FlashBackground()
        If mbBeep = True Then Beep()
        If mbFlash = True Then
            If Not mbTimerOn Then
                ' Saved here so tmrFlash_Tick restores the colour shown before the flash.
                mcOldColor = Me.Background.Clone
                Me.Background = New SolidColorBrush(FlashColor)
                tmrFlash.Start()
                mbTimerOn = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Always returns True, so the case handlers can pass its result on as "case changed".
    ''' </summary>
    Private Function ForceCase(ByRef keyChar As Char, ByVal eCaseType As CaseType) As Boolean
        If eCaseType = CaseType.Upper Then
            keyChar = UCase(keyChar)
        Else
            keyChar = LCase(keyChar)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Returns True when KeyChar equals any single character of ProhibitedChars. An empty list
    ''' returns the default False. The comparison is one character at a time, so a key name longer
    ''' than one character never matches.
    ''' </summary>
    Private Function HandleProhibitChars(ByVal KeyChar As String) As Boolean
        Dim iCount As Integer
        Dim intLoop As Integer
        iCount = mFilters.ProhibitedChars.Length
        If iCount <= 0 Then Exit Function
        For intLoop = 1 To iCount
            If Mid(mFilters.ProhibitedChars, intLoop, 1) = KeyChar Then
                Return True
            End If
        Next
    End Function
    ''' <summary>
    ''' Returns True to block. Codes 48 to 57 (digits) pass only when the text does not start
    ''' with "O". The letters of "Open" pass only at their own 1-based position, with "O" or "o"
    ''' at position 1, and a space or backspace (8) passes anywhere.
    ''' </summary>
    Private Function CheckforOpen(ByVal iKey As Integer, ByVal iCurrentPos As Integer, ByVal binKeyPress As Boolean) As Boolean
        Select Case iKey
            Case 48 To 57
                ' Digits are blocked once the text starts with "O", that is, while "Open" is being
                ' typed.
                If Left(Me.Text, 1) <> "O" Then
                    Return False
                Else
                    Return True
                End If
            Case 79
                If iCurrentPos = 1 Then
                    Return False
                Else
                    Return True
                End If
            Case 111  ' small o
                If iCurrentPos = 1 Then
                    Return False
                Else
                    Return True
                End If
            Case 112 'p
                If iCurrentPos = 2 Then
                    Return False
                Else
                    Return True
                End If

            Case 101 'e
                If iCurrentPos = 3 Then
                    Return False
                Else
                    Return True
                End If

            Case 110 'n
                If iCurrentPos = 4 Then
                    Return False
                Else
                    Return True
                End If
            Case 8      'backspace
                Return False
            Case 32
                Return False
            Case Else
                Return True
        End Select
    End Function
    ''' <summary>
    ''' Returns True to reject a digit whose place on its side of the point is past that side's
    ''' limit, so only the extra digits go and the rest of the number stays.
    ''' Example: Text "12345" with NumLeftDecimal 4 and no point rejects position 5 only.
    ''' Text "1.234" with NumRightDecimal 2 rejects the third place after the point, position 5.
    ''' </summary>
    Private Function ProcessPositionMaxs(ByVal Keychar As Char, ByVal intPosition As Integer, ByVal binKeyPress As Boolean) As Boolean
        Dim iDecimal As Integer = 0
        ' A point always passes this check; ProcessRealNum decides where points may go.
        If CStr(Keychar) = "." Then Exit Function
        ' InStr is 1-based and gives 0 when there is no point, so iDecimal 2 means "1.xx".
        iDecimal = InStr(Me.Text, ".")
        If binKeyPress = True Then Exit Function
        If intPosition > iDecimal And iDecimal > 0 Then
            ' With a single place after the point, as in "1.2", this test fails and the digit
            ' passes through the final Return False.
            If Me.Text.Length > iDecimal + 1 Then
                If intPosition - iDecimal > mFilters.NumRightDecimal Then Return True
                Return False
            End If
        Else
            ' A point exists and this digit lies before it, so it is checked against the left-hand
            ' limit.
            If iDecimal - 1 >= 0 Then
                If intPosition > mFilters.NumLeftDecimal Then Return True
                Return False
            Else
                ' No point yet: every digit counts toward the left-hand limit.
                If mFilters.NumLeftDecimal >= intPosition Then Return False
                Return True
            End If
        End If

        Return False
    End Function
    ''' <summary>
    ''' Returns True to reject. Digits fall through to False. A minus passes only at position 1 with
    ''' AllowMinus on, so "-12" passes while "1-2" loses its dash. Keys.Back, value 8, also passes.
    ''' </summary>
    Private Function ProcessWholeNum(ByVal KeyChar As String, ByVal intPosition As Integer) As Boolean
        Select Case AscW(KeyChar)
            Case 48 To 57
            Case 45
                ' minus 
                If intPosition = 1 And Me.AllowMinus = True Then
                    Return False
                Else
                    Return True
                End If
            Case System.Windows.Forms.Keys.Back
                Return False
            Case Else
                Return True
        End Select
        Return False
    End Function
    ''' <summary>
    ''' Caret position shared by KeyDown and HandleTextChanged; KeyDown stores one past the current
    ''' caret.
    ''' </summary>
    Dim iOldPosition As Integer
    ''' <summary>
    ''' Works as setter and getter together. A value of 0 or more is stored and returned; no
    ''' argument, or -1, only reads.
    ''' </summary>
    Private Function OldPosition(Optional ByVal intNewPosition As Integer = -1) As Integer
        If intNewPosition >= 0 Then
            iOldPosition = intNewPosition
        End If
        Return iOldPosition
    End Function
    ''' <summary>
    ''' Returns True to reject. binKeyPress False means the per-character TextChanged pass; True
    ''' means a call from KeyDown with the key name, or ChrW(8) for Backspace, in Keychar. A first
    ''' letter matching TrueValue or FalseValue, compared without case, replaces the whole text
    ''' with that value.
    ''' If both values share a first letter, TrueValue wins.
    ''' </summary>
    Private Function HandleTrueFalse(ByVal Keychar As String, ByVal intPosition As Integer, ByVal binKeyPress As Boolean) As Boolean
        ' The expected position and length for a lone first letter: 1 in the TextChanged pass, 0
        ' from KeyDown, where the field is empty.
        Dim iKeyPress As Integer
        If binKeyPress = False Then
            iKeyPress = 1
        Else
            iKeyPress = 0
        End If
        Select Case AscW(Keychar)
            Case 8
                'backspace
                'special processing
                If binKeyPress = True Then
                    ' From KeyDown, Backspace clears the whole value at once; mbIgnoreChange keeps
                    ' the resulting pass from recording it.
                    mbIgnoreChange = True
                    Me.Text = ""
                End If
                Return False
        End Select
        If Me.Text = mFilters.TrueValue Or Me.Text = mFilters.FalseValue Then
            If binKeyPress = False Then
                ' reject entry
                Exit Function
            End If
        End If
        ' And binds tighter than Or, so from KeyDown this test always holds, while in the
        ' TextChanged pass only a lone first character qualifies. Example: TrueValue "Yes" and
        ' FalseValue "No", typing "n" into an empty box gives "No".
        If intPosition = iKeyPress And Me.Text.Length = iKeyPress Or binKeyPress Then
            If UCase(Mid(Keychar.ToString, 1, 1)) = UCase(Mid(mFilters.TrueValue, 1, 1)) Then
                mbIgnoreChange = True
                Me.Text = mFilters.TrueValue
            ElseIf UCase(Mid(Keychar.ToString, 1, 1)) = UCase(Mid(mFilters.FalseValue, 1, 1)) Then
                mbIgnoreChange = True
                Me.Text = mFilters.FalseValue
            Else
                ' No value starts with this letter, so the caret moves to the start and the input
                ' is rejected.
                OldPosition(0)
                SelectionStart = 0
                Return True
            End If
        End If

    End Function
    ''' <summary>
    ''' Lets through only codes 8, 32, 65 to 90 and 97 to 122. It flashes and rejects the rest, so
    ''' digits, punctuation and letters above code 122 are blocked. When OnlyLetters is off it
    ''' returns the default False.
    ''' </summary>
    Private Function HandleLettersOnly(ByVal KeyChar As String) As Boolean
        If mFilters.OnlyLetters = False Then Exit Function
        Select Case AscW(KeyChar)
            Case 0 To 7, 9 To 31, 33 To 64, 91 To 96, Is > 122
                FlashBackground()
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Returns True for a listed punctuation character whose Allow flag is off. Characters that are
    ''' not listed, and listed ones whose flag is on, leave with False.
    ''' </summary>
    Private Function HandleAllows(ByVal KeyChar As String) As Boolean
        Select Case KeyChar.ToString
            Case " "
                If mFilters.AllowSpaces = False Then Return True
            Case ","
                If mFilters.AllowCommas = False Then Return True
            Case "-"
                If mFilters.AllowDashes = False Then Return True
            Case ":"
                If mFilters.AllowColons = False Then Return True
            Case ";"
                If mFilters.AllowSemiColons = False Then Return True
            Case "."
                If mFilters.AllowPeriods = False Then Return True
            Case "/"
                If mFilters.AllowFSlash = False Then Return True
            Case "\"
                If mFilters.AllowBslash = False Then Return True
            Case Else
                Return False
        End Select
        Exit Function

    End Function
    ''' <summary>
    ''' Selects the handler for the Capital setting. True means KeyChar was changed in place. Any
    ''' other setting leaves it unchanged.
    ''' </summary>
    Private Function HandleCase(ByRef KeyChar As Char, ByVal intPosition As Integer) As Boolean
        Select Case mFilters.Capital
            Case Filters.CaptialType.AllLower

                Return HandleCaptialTypeAllLower(KeyChar, intPosition)
            Case Filters.CaptialType.AllUpper

                Return HandleCaptialTypeAllUpper(KeyChar, intPosition)
            Case Filters.CaptialType.FirstLetterCap

                Return HandleCaptialTypeFirstLetterCap(KeyChar, intPosition)
            Case Filters.CaptialType.FirstLetterCapRestLower

                Return HandleCaptialTypeFirstLetterCapRestLower(KeyChar, intPosition)
            Case Filters.CaptialType.FirstLetterWordCap

                Return HandleCaptialTypeFirstLetterWordCap(KeyChar, intPosition)
            Case Filters.CaptialType.FirstLetterWordCapRestLower

                Return HandleCaptialTypeFirstLetterWordCapRestLower(KeyChar, intPosition)
            Case Else

                Return False

        End Select
    End Function
    ''' <summary>
    ''' Lower-cases A to Z. Every other character, including letters above code 122, is left alone
    ''' and returns the default False.
    ''' </summary>
    Private Function HandleCaptialTypeAllLower(ByRef KeyChar As Char, ByVal intPosition As Integer) As Boolean
        Select Case AscW(KeyChar)
            Case 65 To 90
                Return ForceCase(KeyChar, CaseType.Lower)
        End Select
    End Function

    Private Function HandleCaptialTypeAllUpper(ByRef KeyChar As Char, ByVal intPosition As Integer) As Boolean
        Select Case AscW(KeyChar)
            Case 97 To 122 ' letters
                Return ForceCase(KeyChar, CaseType.Upper)
        End Select
    End Function
    ''' <summary>
    ''' Only position 1 is raised to upper case, and characters after it keep whatever case was
    ''' typed.
    ''' </summary>
    Private Function HandleCaptialTypeFirstLetterCap(ByRef KeyChar As Char, ByVal intPosition As Integer) As Boolean
        Select Case AscW(KeyChar)
            Case 97 To 122 ' letters
                If intPosition = 1 Then
                    Return ForceCase(KeyChar, CaseType.Upper)
                End If
        End Select
    End Function
    ''' <summary>
    ''' Upper-cases a lower-case letter at position 1 and lower-cases upper-case letters after it,
    ''' so "hELLO" becomes "Hello".
    ''' </summary>
    Private Function HandleCaptialTypeFirstLetterCapRestLower(ByRef KeyChar As Char, ByVal intPosition As Integer) As Boolean
        Select Case AscW(KeyChar)
            Case 65 To 90 ' letters
                If intPosition > 1 Then
                    Return ForceCase(KeyChar, CaseType.Lower)
                End If
            Case 97 To 122
                If intPosition = 1 Then
                    Return ForceCase(KeyChar, CaseType.Upper)
                End If
        End Select
    End Function
    ''' <summary>
    ''' A letter is upper-cased at position 1 or right after a space, judged on the text as it stood
    ''' before this rewrite; "new york" becomes "New York".
    ''' </summary>
    Private Function HandleCaptialTypeFirstLetterWordCap(ByRef KeyChar As Char, ByVal intPosition As Integer) As Boolean
        If intPosition > 1 Then
            If Mid(Text, intPosition - 1, 1) = " " Then
                Select Case AscW(KeyChar)
                    Case 97 To 122
                        Return ForceCase(KeyChar, CaseType.Upper)
                End Select
            End If
        Else
            Select Case AscW(KeyChar)
                Case 97 To 122
                    Return ForceCase(KeyChar, CaseType.Upper)
            End Select
        End If
    End Function

    ''' <summary>
    ''' Example: "nEW yORK" becomes "New York". Position 1 and the letter after the space are
    ''' raised, and upper-case letters elsewhere are lowered.
    ''' </summary>
    Private Function HandleCaptialTypeFirstLetterWordCapRestLower(ByRef KeyChar As Char, ByVal intPosition As Integer) As Boolean

        If intPosition > 1 Then
            If Mid(Text, intPosition - 1, 1) = " " Then
                Select Case AscW(KeyChar)
                    Case 97 To 122
                        Return ForceCase(KeyChar, CaseType.Upper)
                End Select
            Else
                Select Case AscW(KeyChar)
                    Case 65 To 90
                        If intPosition > 1 Then
                            Return ForceCase(KeyChar, CaseType.Lower)
                        End If
                    Case Else
                        Return False
                End Select
            End If
        Else
            Select Case AscW(KeyChar)
                Case 97 To 122
                    Return ForceCase(KeyChar, CaseType.Upper)
            End Select
        End If
    End Function

#End Region

#Region "EventProcs"
    ''' <summary>
    ''' Runs for each change of Text, including the writes HandleTextChanged makes itself.
    ''' </summary>
    Private Sub RALRAREXTextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.TextChanged

        HandleTextChanged()
    End Sub
    ''' <summary>
    ''' Screens a key before it reaches the text and saves the caret position for HandleTextChanged.
    ''' A key marked handled counts as blocked: it flashes and raises TextBlocked, unless
    ''' bTrueFalseRepeat or mbSupressError says otherwise.
    ''' </summary>
    Private Sub RALRAREXTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        Dim bTrueFalseRepeat As Boolean
        ' One past the caret is where the caret will sit after the typed character, for example 4
        ' when the caret is at 3.
        OldPosition(SelectionStart + 1)
        ' Delete or Backspace on a YearOrOpen entry starting with "O" clears the whole field at
        ' once, and the key is marked handled without being reported.
        If e.Key = Key.Delete Or e.Key = Key.Back Then
            If mFilters.SpecialEntry = Filters.Specials.YearOrOpen Then
                If Me.Text.Length > 0 Then
                    If Left(Me.Text, 1) = "O" Then
                        Me.Text = String.Empty
                        e.Handled = True
                        mbSupressError = True
                    End If
                End If
            End If
        End If
        ' Ends any flash before the new key is judged.
        Me.Background = mcOldColor
        If mFilters.AllowAll = False Then
            Select Case mFilters.SpecialEntry
                Case Filters.Specials.NoSpecial
                    ' These checks receive the key's name, such as "A", "D5" or "OemComma", and
                    ' HandleLettersOnly reads only its first character. Names longer than one
                    ' character match no punctuation or prohibited entry, so such keys pass here
                    ' and the TextChanged scan checks the real character.
                    If e.Handled = False Then e.Handled = HandleLettersOnly(e.Key.ToString)
                    If e.Handled = False Then e.Handled = HandleAllows(e.Key.ToString)
                    If e.Handled = False Then e.Handled = HandleProhibitChars(e.Key.ToString)
                Case Else
                    ' The number and year rules check the character the key types, at its
                    ' 1-based position. A key that types none passes unchecked.
                    Dim sTyped As String = GetTypedChar(e)
                    Select Case mFilters.SpecialEntry
                        Case Filters.Specials.YearOrOpen
                            ' Position is SelectionStart + 1, the 1-based place the character will
                            ' occupy. Example: with "Op" and the caret at 2, "e" lands at position
                            ' 3 and passes.
                            If sTyped IsNot Nothing Then e.Handled = CheckforOpen(AscW(sTyped), SelectionStart + 1, True)
                        Case Filters.Specials.RealNumbersOnly
                            If sTyped IsNot Nothing Then e.Handled = Filters.ProcessRealNum(Me.Text, sTyped, SelectionStart + 1, True, mFilters.AllowMinus)
                        Case Filters.Specials.TrueAndFalse
                            ' Every key is swallowed in this mode, and HandleTrueFalse writes
                            ' the full value itself. A matching letter sets bTrueFalseRepeat,
                            ' so no flash or TextBlocked follows. Backspace goes in as ChrW(8),
                            ' which clears the field.
                            e.Handled = True
                            ' The position passed here goes unused, because from KeyDown
                            ' HandleTrueFalse tests only the letter.
                            If HandleTrueFalse(If(e.Key = Key.Back, ChrW(8), e.Key.ToString), SelectionStart, True) Then
                                bTrueFalseRepeat = False
                            Else
                                bTrueFalseRepeat = True
                            End If
                        Case Filters.Specials.WholeNumbersOnly
                            If sTyped IsNot Nothing Then e.Handled = ProcessWholeNum(sTyped, SelectionStart + 1)
                    End Select
            End Select
            ' TextBlocked receives the key's name, such as "D5", rather than the character. Exit
            ' Sub skips the reset below, which is already False on this path.
            If e.Handled = True And bTrueFalseRepeat = False Then
                If mbSupressError = False Then
                    FlashBackground()
                    RaiseEvent TextBlocked(e.Key.ToString)
                    Exit Sub
                Else
                    ' The cleared "Open" entry stays handled without a flash or event.
                    e.Handled = True
                End If
            ElseIf e.Handled = False Then
                OldPosition(SelectionStart + 1)
            End If
        End If
        ' Cleared so the next key is reported normally.
        mbSupressError = False

    End Sub
    ''' <summary>
    ''' The character a key types, as far as the number and year rules tell characters apart:
    ''' digits from the top row and the number pad, "." and "-", space, letters in the case they
    ''' are typed, and ChrW(8) for Backspace. Any other key that types a character gives ChrW(0),
    ''' which no rule accepts. A key that types none, or one held with Ctrl or Alt, gives Nothing.
    ''' </summary>
    Private Shared Function GetTypedChar(ByVal e As System.Windows.Input.KeyEventArgs) As String
        Dim bShift As Boolean = (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift
        If (Keyboard.Modifiers And (ModifierKeys.Control Or ModifierKeys.Alt)) <> 0 Then Return Nothing
        Select Case e.Key
            Case Key.D0 To Key.D9
                ' A shifted top-row digit leaves the Select and gives ChrW(0).
                If Not bShift Then Return CStr(e.Key - Key.D0)
            Case Key.NumPad0 To Key.NumPad9
                Return CStr(e.Key - Key.NumPad0)
            Case Key.A To Key.Z
                ' Shift and Caps Lock cancel each other, so either one alone gives a capital
                ' letter.
                If bShift Xor Keyboard.IsKeyToggled(Key.CapsLock) Then Return e.Key.ToString
                Return e.Key.ToString.ToLower
            Case Key.OemPeriod, Key.Decimal
                ' The number-pad point gives "." even with Shift. A shifted top-row period gives
                ' ChrW(0).
                If Not bShift OrElse e.Key = Key.Decimal Then Return "."
            Case Key.OemMinus, Key.Subtract
                If Not bShift OrElse e.Key = Key.Subtract Then Return "-"
            Case Key.Space
                Return " "
            Case Key.Back
                Return ChrW(8)
            ' OemPeriod and OemMinus lie within Oem1 to Oem102, but Select Case takes the first
            ' matching Case, so the lines above handle them.
            Case Key.Oem1 To Key.Oem102, Key.Multiply, Key.Add, Key.Divide, Key.Separator
            Case Else
                Return Nothing
        End Select
        Return ChrW(0)
    End Function
    ''' <summary>
    ''' Saves the background shown on focus as the colour that flashes and checks restore.
    ''' </summary>
    Private Sub RALRAREXTextBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        mcOldColor = Me.Background
    End Sub

    ''' <summary>
    ''' Stopping first makes each flash a single 200 ms tick. Clearing mbTimerOn lets the next
    ''' FlashBackground start a new flash.
    ''' </summary>
    Private Sub tmrFlash_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrFlash.Tick
        Try
            tmrFlash.Stop()
            Me.SetValue(TextBox.BackgroundProperty, mcOldColor)
            mbTimerOn = False
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "SendKeyProperties And RadMask labels if they are availableBecause RadMask was in vbRun"
    ''' <summary>
    ''' Wraps TextBoxInfoProperty, whose default is an empty string.
    ''' </summary>
    Public Property TextBoxInfo() As String
        Get
            Return Me.GetValue(TextBoxInfoProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(TextBoxInfoProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Readable by anyone; only this class holds the key that writes it.
    ''' </summary>
    Public ReadOnly Property HasText() As Boolean
        Get
            Return Me.GetValue(HasTextProperty)
        End Get
    End Property
    Public Shared ReadOnly TextBoxInfoProperty As DependencyProperty = _
    DependencyProperty.Register("TextBoxInfo", GetType(String), GetType(RALRAREXTextBox), New PropertyMetadata(String.Empty))
    ''' <summary>
    ''' The key is private, so only TextPropertyChanged can set HasText.
    ''' </summary>
    Private Shared ReadOnly HasTextPropertyKey As DependencyPropertyKey = _
    DependencyProperty.RegisterReadOnly("HasText", GetType(Boolean), GetType(RALRAREXTextBox), New FrameworkPropertyMetadata(False))
    Public Shared ReadOnly HasTextProperty As DependencyProperty = HasTextPropertyKey.DependencyProperty
    ''' <summary>
    ''' Writes HasText only when it changes. For example, "" to "a" sets True, and "a" to "ab"
    ''' writes nothing.
    ''' </summary>
    Public Shared Sub TextPropertyChanged(ByVal sender As DependencyObject, ByVal args As DependencyPropertyChangedEventArgs)
        Dim TB As RALRAREXTextBox = CType(sender, RALRAREXTextBox)
        Dim value As Boolean = TB.Text.Length > 0
        If value <> TB.HasText Then
            TB.SetValue(HasTextPropertyKey, value)
        End If
    End Sub
#End Region

End Class
