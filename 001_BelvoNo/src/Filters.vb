''' <summary>
''' Holds one set of input rules for a text field: which punctuation is allowed, letters-only, a
''' capitalisation mode, a special entry mode, digit limits either side of the decimal point, and
''' the words that mean true and false. The rules live in private fields with defaults and are read
''' and written through properties. Some setters keep related rules consistent: dashes and minus are
''' linked, negative digit counts are ignored, and the true and false words must start with
''' different letters. The shared ProcessRealNum checks one character against real-number rules and
''' is given the minus setting as a parameter rather than reading an instance.
''' </summary>
Public Class Filters
   ''' <summary>
   ''' By default only spaces and dashes are allowed among the punctuation switches, and every other
   ''' switch starts off.
   ''' </summary>
   Dim binAllowAll As Boolean = False
   Dim binAllowSpaces As Boolean = True
   Dim binAllowCommas As Boolean = False
   Dim binAllowDashes As Boolean = True
   Dim binAllowColons As Boolean = False
   Dim binAllowSemiColons As Boolean = False
   Dim binAllowPeriods As Boolean = False
   Dim binLettersOnly As Boolean = False
   Dim binForceUpper As Boolean = False
   Dim binAllowFSlash As Boolean = False
   Dim binallowBSlash As Boolean = False
   ''' <summary>
   ''' The double quote is added with Chr(34) so that it can join the other prohibited characters in
   ''' the default list.
   ''' </summary>
   Dim strProhibitedChars As String = "`~!@#$%^&*()_=+'|<>?[]{}" & Chr(34)
   Dim eCaptial As CaptialType = CaptialType.Unrestricted
   Dim eSpecialEntry As Specials = Specials.NoSpecial
   Dim binAllowMinus As Boolean = False
   Dim intLeftOfDecimal As Integer = 10
   Dim intRightOfDecimal As Integer = 2
   Dim strTrueValue As String = "True"
   Dim strFalseValue As String = "False"
   Public Enum Specials
      NoSpecial = 1
      WholeNumbersOnly = 2
      RealNumbersOnly = 3
      TrueAndFalse = 4
      YearOrOpen = 5
   End Enum
   Public Enum CaptialType
      Unrestricted = 1
      AllUpper = 2
      AllLower = 3
      FirstLetterCap = 4
      FirstLetterCapRestLower = 5
      FirstLetterWordCap = 6
      FirstLetterWordCapRestLower = 7
   End Enum
   Public Property AllowAll As Boolean
      Get
         Return binAllowAll
      End Get
      Set(value As Boolean)
         binAllowAll = value
      End Set
   End Property
   Public Property AllowSpaces As Boolean
      Get
         Return binAllowSpaces
      End Get
      Set(value As Boolean)
         binAllowSpaces = value
      End Set
   End Property
   Public Property AllowCommas As Boolean
      Get
         Return binAllowCommas
      End Get
      Set(value As Boolean)
         binAllowCommas = value
      End Set
   End Property
   Public Property AllowFSlash As Boolean
      Get
         Return binAllowFSlash
      End Get
      Set(value As Boolean)
         binAllowFSlash = value
      End Set
   End Property
   Public Property AllowBslash As Boolean
      Get
         Return binallowBSlash
      End Get
      Set(value As Boolean)
         binallowBSlash = value
      End Set
   End Property
   Public Property AllowDashes As Boolean
      Get
         Return binAllowDashes
      End Get
      Set(value As Boolean)
         binAllowDashes = value
         ' Turning dashes off also turns minus off, because the minus sign is the same character
         ' as a dash. AllowMinus does the reverse, so minus being allowed always means dashes are
         ' allowed too.
         If value = False Then
            binAllowMinus = False
         End If
      End Set
   End Property
   Public Property AllowColons As Boolean
      Get
         Return binAllowColons
      End Get
      Set(value As Boolean)
         binAllowColons = value
      End Set
   End Property
   Public Property AllowSemiColons As Boolean
      Get
         Return binAllowSemiColons
      End Get
      Set(value As Boolean)
         binAllowSemiColons = value
      End Set
   End Property
   Public Property OnlyLetters As Boolean
      Get
         Return binLettersOnly
      End Get
      Set(value As Boolean)
         binLettersOnly = value
      End Set
   End Property
   Public Property SpecialEntry As Specials
      Get
         Return eSpecialEntry
      End Get
      Set(value As Specials)
         eSpecialEntry = value
      End Set
   End Property
   Public Property Capital As CaptialType
      Get
         Return eCaptial
      End Get
      Set(value As CaptialType)
         eCaptial = value
      End Set
   End Property
   Public Property AllowMinus As Boolean
      Get
         Return binAllowMinus
      End Get
      Set(value As Boolean)
         binAllowMinus = value
         ' Allowing minus forces dashes on, so the rule set never allows minus while blocking
         ' dashes.
         If value = True Then
            binAllowDashes = True
         End If
      End Set
   End Property
   Public Property AllowPeriods As Boolean
      Get
         Return binAllowPeriods
      End Get
      Set(value As Boolean)
         binAllowPeriods = value
      End Set
   End Property
   Public Property ProhibitedChars As String
      Get
         Return strProhibitedChars
      End Get
      Set(value As String)
         strProhibitedChars = value
      End Set
   End Property
   Public Property NumLeftDecimal As Integer
      Get
         Return intLeftOfDecimal
      End Get
      Set(value As Integer)
         ' A negative count is dropped and the previous value is kept, which starts at 10 digits
         ' to the left.
         If value >= 0 Then
            intLeftOfDecimal = value
         End If
      End Set
   End Property
   Public Property NumRightDecimal As Integer
      Get
         Return intRightOfDecimal
      End Get
      Set(value As Integer)
         ' A negative count is dropped here as well, leaving the previous value, which starts at 2
         ' digits to the right.
         If value >= 0 Then
            intRightOfDecimal = value
         End If
      End Set
   End Property
   Public Property TrueValue As String
      Get
         Return strTrueValue
      End Get
      Set(value As String)
         ' First letters are compared without regard to case. With FalseValue "False", the value
         ' "false" is refused, while "Yes" is stored.
         If UCase(Mid(strFalseValue, 1, 1)) <> UCase(Mid(value, 1, 1)) Then
            strTrueValue = value
         Else
            ' On refusal the old TrueValue stays unchanged and the user gets a warning box.
            MsgBox("First letter of TRUE value cannot match the First letter of the FALSE value", MsgBoxStyle.Exclamation)
         End If
      End Set
   End Property
   Public Property FalseValue As String
      Get
         Return strFalseValue
      End Get
      Set(value As String)
         ' This is the mirror of the TrueValue check. With TrueValue "True", the value "t" is
         ' refused.
         If UCase(Mid(strTrueValue, 1, 1)) <> UCase(Mid(value, 1, 1)) Then
            strFalseValue = value
         Else
            MsgBox("First letter of FALSE value cannot match the First letter of the TRUE value", MsgBoxStyle.Exclamation)
         End If
      End Set
   End Property

   ''' <summary>
   ''' Returns True when KeyChar should be rejected and False when it is acceptable. intCurrentPos
   ''' is 1-based, and binKeyPress chooses between checking a single keystroke and checking during
   ''' validation.
   ''' </summary>
   Friend Shared Function ProcessRealNum(sFullText As String, KeyChar As String, intCurrentPos As Integer, binKeyPress As Boolean, bAllowMinus As Boolean) As Boolean
      Dim iCount As Integer, iNumDecimals As Integer
      Dim iChar As Integer
      Dim bReturn As Boolean = False
      'see if the existing characater in Keychar is already a number
      iChar = Microsoft.VisualBasic.AscW(KeyChar)
      ' Character codes 48 to 57 are the digits 0 to 9, and a digit is always accepted.
      If iChar >= 48 AndAlso iChar <= 57 Then  'already a number so we can continue.
         bReturn = False
         'see if the existing characater in Keychar is a Minus
      ElseIf iChar = 45 Then
         ' A minus passes only when it is the first character and minus is allowed. At position 3
         ' it is rejected.
         If intCurrentPos = 1 And bAllowMinus = True Then  'Minus hould be 1st char
            bReturn = False
         Else
            bReturn = True
         End If
         'see if this is a BackSpace char
      ElseIf iChar = 8 Then
         ' Backspace (code 8) is accepted so that the user can still delete characters.
         bReturn = False
      ElseIf iChar = 46 Then   'this is a decimal point
         ' Counts the periods already in the full text. Mid is 1-based, so the loop runs from 1 to
         ' Length.
         For iCount = 1 To sFullText.Length 'Count how many times a period character occurs in the string
            If Mid(sFullText, iCount, 1) = "." Then
               iNumDecimals = iNumDecimals + 1
            End If
         Next
         ' During a keypress the new period is not yet in the text. For "12" the count is 0 and
         ' the period is accepted, but for "1.2" the count is 1 and it is rejected.
         If binKeyPress = True Then   'if this is a KeyPress than the decimal can be at the end of the number
            If iNumDecimals = 0 Then
               bReturn = False
            Else
               bReturn = True
            End If
         Else   'this is a validating event, if a decimal is present here then this is a data error
            ' Only a count of exactly one passes here. "1.5" is accepted, while "15" (count 0) and
            ' "1.5.2" (count 2) are both rejected.
            If iNumDecimals = 1 Then
               bReturn = False
            Else
               bReturn = True
            End If
         End If
      Else
         ' Any other character, such as a letter or a comma, is rejected.
         bReturn = True
      End If
      Return bReturn
   End Function
End Class
