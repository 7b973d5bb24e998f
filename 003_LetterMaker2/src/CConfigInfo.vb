Imports LetterMaker2.CConfigInfo

''' <summary>
''' Holds one set of letter-rendering settings (font, image source, outline, colours, spacing, style
''' flags, transforms, effects, offsets, opacity, justification) and offers Clone, SetMeTo,
''' SetDefault and value equality over them; getters and setters do no checking, so any value passed
''' in is stored as given.
''' </summary>
Public Class CConfigInfo

#Region "Enumerations"

    ''' <summary>
    ''' OpactityValue returns these numbers unchanged, so changing one changes what every reader of
    ''' that value gets.
    ''' </summary>
    Public Enum eOpacityOptions
        ''' <summary>
        ''' ON is the zero member, so it is both the value a new instance starts with and the value
        ''' SetOpacityByText and GetOpacityText fall back to for anything they do not recognise.
        ''' </summary>
        [ON] = 0
        ''' <summary>
        ''' Each of the four Off members has one display text in GetOpacityText and one lower-case
        ''' match in SetOpacityByText, so adding a member means adding a case to both methods.
        ''' </summary>
        OffMaxFill = 10
        OffModFill = 120
        OffMinFill = 190
        OffNoFill = 230
    End Enum

    ''' <summary>
    ''' A new instance starts at Left, and SetDefault does not reset this, so a reset config keeps
    ''' whatever justification it had.
    ''' </summary>
    Public Enum eLineJustify
        Left
        Center
        Right
    End Enum

#End Region

#Region "Private Members"

    ''' <summary>
    ''' These starting values match the ones SetDefault writes for the same fields, so a new
    ''' instance and a reset one agree on them.
    ''' </summary>
    Private _sTextFont As String = "Arial"

    ''' <summary>
    ''' SetDefault puts this back to String.Empty, and IsEqual compares it as text.
    ''' </summary>
    Private _sDotImagePath As String = String.Empty

    ''' <summary>
    ''' Only SetDefault and the SelectionImageGroup property write this field; Clone, SetMeTo and
    ''' IsEqual do not read it, so a clone starts from the "Default" initializer whatever the source
    ''' held.
    ''' </summary>
    Private _sSelectionImageGroup As String = "Default"

    ''' <summary>
    ''' Only one of these two sizes takes part in equality: IsEqual compares SmoothImageFontSize
    ''' when UseSmoothLetters is True and ClassicImageFontSize otherwise.
    ''' </summary>
    Private _iSmoothImageFontSize As Int32 = 150
    Private _iClassicFontSize As Int32 = 10
    Private _iTracking As Int32 = 0
    Private _iLineSpacing As Int32 = 0
    ''' <summary>
    ''' The offsets are copied by Clone and SetMeTo and compared by IsEqual, but SetDefault leaves
    ''' them alone.
    ''' </summary>
    Private _iXUserOffset As Int32 = 0
    Private _iYUserOffset As Int32 = 0

    ''' <summary>
    ''' This flag picks which of the two font sizes IsEqual compares, so toggling it can make two
    ''' configs equal or unequal without either size changing.
    ''' </summary>
    Private _bUseSmoothLetters As Boolean = True
    Private _bUseLetterOutline As Boolean = True
    Private _bUseFileForImage As Boolean = False
    Private _bUseDotImage As Boolean = True
    Private _bUseFixed As Boolean = False
    Private _bRandomize As Boolean = True
    ''' <summary>
    ''' None of the style flags in this group are touched by SetDefault; only Clone, SetMeTo and the
    ''' setters change them.
    ''' </summary>
    Private _bBold As Boolean = False
    Private _bUnderline As Boolean = False
    Private _bItalic As Boolean = False
    Private _bStrikeThrough As Boolean = False
    Private _bOverLine As Boolean = False
    ''' <summary>
    ''' Glow and blur start disabled, so the nonzero default radii (25 and 1) do not make
    ''' IsTransformsSet True on a new instance.
    ''' </summary>
    Private _bUseGlow As Boolean = False
    Private _bUseBlur As Boolean = False

    Private _dOutlineSize As Double = 1

    ''' <summary>
    ''' This field is read directly by SetMeTo and through the property by Clone and IsEqual.
    ''' </summary>
    Private _dBaseline As Double = 0
    Private _dRotation As Double = 0
    Private _dSkewXAngle As Double = 0
    Private _dSkewYAngle As Double = 0
    ''' <summary>
    ''' Enabling UseGlow with this default radius is enough to make IsTransformsSet True, since 25
    ''' is nonzero.
    ''' </summary>
    Private _dGlowRadius As Double = 25
    Private _dBlurRadius As Double = 1

    ''' <summary>
    ''' IsEqual compares these colours with the Color inequality operator, so two colours that look
    ''' the same but differ in any channel, including alpha, make the configs unequal.
    ''' </summary>
    Private _cLetterBackColor As System.Windows.Media.Color = System.Windows.Media.Colors.Transparent
    Private _cImageBackColor As System.Windows.Media.Color = System.Windows.Media.Colors.Transparent
    Private _cOutlineColor As System.Windows.Media.Color = System.Windows.Media.Colors.Black
    Private _cGlowColor As System.Windows.Media.Color = System.Windows.Media.Colors.Black

    ''' <summary>
    ''' The member is declared as [ON] because On is a Visual Basic keyword; VB names are
    ''' case-insensitive, so the qualified .On here refers to the same member.
    ''' </summary>
    Private _eOpacityOptions As eOpacityOptions = eOpacityOptions.On
    Private _eLineJustify As eLineJustify = eLineJustify.Left

#End Region

#Region "Public Properties"


    ''' <summary>
    ''' The setter stores any Int32, negative values included.
    ''' </summary>
    Public Property XUserOffset As Int32
        Get
            Return _iXUserOffset
        End Get
        Set(value As Int32)
            _iXUserOffset = value
        End Set
    End Property

    Public Property YUserOffset As Int32
        Get
            Return _iYUserOffset
        End Get
        Set(value As Int32)
            _iYUserOffset = value
        End Set
    End Property

    Public Property UseGlow As Boolean
        Get
            Return _bUseGlow
        End Get
        Set(value As Boolean)
            _bUseGlow = value
        End Set
    End Property

    Public Property UseBlur As Boolean
        Get
            Return _bUseBlur
        End Get
        Set(value As Boolean)
            _bUseBlur = value
        End Set
    End Property

    Public Property GlowColor As System.Windows.Media.Color
        Get
            Return _cGlowColor
        End Get
        Set(value As System.Windows.Media.Color)
            _cGlowColor = value
        End Set
    End Property

    Public Property GlowRadius As Double
        Get
            Return _dGlowRadius
        End Get
        Set(value As Double)
            _dGlowRadius = value
        End Set
    End Property

    Public Property BlurRadius As Double
        Get
            Return _dBlurRadius
        End Get
        Set(value As Double)
            _dBlurRadius = value
        End Set
    End Property

    ''' <summary>
    ''' True for a nonzero rotation or skew. Blur and glow count only when enabled and their radius
    ''' is nonzero, so a radius set while the effect is off does not count.
    ''' </summary>
    Public ReadOnly Property IsTransformsSet As Boolean
        Get
            ' Example: a new instance has Rotation 0, both skews 0 and both effects off, so every
            ' term is False and the result is False; setting UseBlur True with the default
            ' BlurRadius 1 makes the fourth term True.
            If _dRotation <> 0 _
                OrElse _dSkewXAngle <> 0 _
                OrElse _dSkewYAngle <> 0 _
                OrElse (_bUseBlur AndAlso _dBlurRadius <> 0) _
                OrElse (_bUseGlow AndAlso _dGlowRadius <> 0) _
                Then Return True
            ' Reached only when every transform term above is False.
            Return False
        End Get
    End Property

    Public Property SkewXAngle As Double
        Get
            Return _dSkewXAngle
        End Get
        Set(value As Double)
            _dSkewXAngle = value
        End Set
    End Property

    Public Property SkewYAngle As Double
        Get
            Return _dSkewYAngle
        End Get
        Set(value As Double)
            _dSkewYAngle = value
        End Set
    End Property

    Public Property Rotation As Double
        Get
            Return _dRotation
        End Get
        Set(value As Double)
            _dRotation = value
        End Set
    End Property

    Public Property LineJustify As eLineJustify
        Get
            Return _eLineJustify
        End Get
        Set(value As eLineJustify)
            _eLineJustify = value
        End Set
    End Property

    ''' <summary>
    ''' Baseline is left out of XML serialization, so a saved and reloaded config comes back with
    ''' Baseline 0. Clone, SetMeTo and equality still use it.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> _
    Public Property Baseline As Double
        Get
            Return _dBaseline
        End Get
        Set(value As Double)
            _dBaseline = value
        End Set
    End Property

    Public Property Bold As Boolean
        Get
            Return _bBold
        End Get
        Set(value As Boolean)
            _bBold = value
        End Set
    End Property

    Public Property Underline As Boolean
        Get
            Return _bUnderline
        End Get
        Set(value As Boolean)
            _bUnderline = value
        End Set
    End Property

    Public Property StrikeThrough As Boolean
        Get
            Return _bStrikeThrough
        End Get
        Set(value As Boolean)
            _bStrikeThrough = value
        End Set
    End Property

    Public Property Italic As Boolean
        Get
            Return _bItalic
        End Get
        Set(value As Boolean)
            _bItalic = value
        End Set
    End Property

    Public Property OverLine As Boolean
        Get
            Return _bOverLine
        End Get
        Set(value As Boolean)
            _bOverLine = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the enum's underlying number, e.g. OffModFill gives 120.
    ''' </summary>
    Public ReadOnly Property OpactityValue As Int32
        Get
            ' The enum's underlying type is Integer, so VB widens it to Int32 without a cast;
            ' OffNoFill returns 230 and ON returns 0.
            Return _eOpacityOptions
        End Get
    End Property

    Public Property Randomize As Boolean
        Get
            Return _bRandomize
        End Get
        Set(value As Boolean)
            _bRandomize = value
        End Set
    End Property

    ''' <summary>
    ''' The setter does not validate, so a number cast to eOpacityOptions that matches no member is
    ''' stored as-is; OpactityValue then returns that number while GetOpacityText reports it as
    ''' "On".
    ''' </summary>
    Public Property OpacityOptions As eOpacityOptions
        Get
            Return _eOpacityOptions
        End Get
        Set(value As eOpacityOptions)
            _eOpacityOptions = value
        End Set
    End Property

    Public Property Tracking As Int32
        Get
            Return _iTracking
        End Get
        Set(value As Int32)
            _iTracking = value
        End Set
    End Property

    Public Property LineSpacing As Int32
        Get
            Return _iLineSpacing
        End Get
        Set(value As Int32)
            _iLineSpacing = value
        End Set
    End Property

    ''' <summary>
    ''' No check is made that the name is a real font, and Nothing is stored as given.
    ''' </summary>
    Public Property TextFont As String
        Get
            Return _sTextFont
        End Get
        Set(value As String)
            _sTextFont = value
        End Set
    End Property

    Public Property UseFixed As Boolean
        Get
            Return _bUseFixed
        End Get
        Set(value As Boolean)
            _bUseFixed = value
        End Set
    End Property

    Public Property UseDotImage As Boolean
        Get
            Return _bUseDotImage
        End Get
        Set(value As Boolean)
            _bUseDotImage = value
        End Set
    End Property

    Public Property DotImagePath As String
        Get
            Return _sDotImagePath
        End Get
        Set(value As String)
            _sDotImagePath = value
        End Set
    End Property

    Public Property UseFileForImage As Boolean
        Get
            Return _bUseFileForImage
        End Get
        Set(value As Boolean)
            _bUseFileForImage = value
        End Set
    End Property

    ''' <summary>
    ''' SetDefault and a new instance both give 150; IsEqual only looks at this value while
    ''' UseSmoothLetters is True.
    ''' </summary>
    Public Property SmoothImageFontSize As Int32
        Get
            Return _iSmoothImageFontSize
        End Get
        Set(value As Int32)
            _iSmoothImageFontSize = value
        End Set
    End Property

    ''' <summary>
    ''' The property name differs from its field _iClassicFontSize; SetDefault and a new instance
    ''' both give 10.
    ''' </summary>
    Public Property ClassicImageFontSize As Int32
        Get
            Return _iClassicFontSize
        End Get
        Set(value As Int32)
            _iClassicFontSize = value
        End Set
    End Property

    Public Property UseSmoothLetters As Boolean
        Get
            Return _bUseSmoothLetters
        End Get
        Set(value As Boolean)
            _bUseSmoothLetters = value
        End Set
    End Property

    Public Property UseLetterOutline As Boolean
        Get
            Return _bUseLetterOutline
        End Get
        Set(value As Boolean)
            _bUseLetterOutline = value
        End Set
    End Property

    Public Property OutlineSize As Double
        Get
            Return _dOutlineSize
        End Get
        Set(value As Double)
            _dOutlineSize = value
        End Set
    End Property

    Public Property LetterBackColor As System.Windows.Media.Color
        Get
            Return _cLetterBackColor
        End Get
        Set(value As System.Windows.Media.Color)
            _cLetterBackColor = value
        End Set
    End Property

    Public Property ImageBackColor As System.Windows.Media.Color
        Get
            Return _cImageBackColor
        End Get
        Set(value As System.Windows.Media.Color)
            _cImageBackColor = value
        End Set
    End Property

    Public Property OutlineColor As System.Windows.Media.Color
        Get
            Return _cOutlineColor
        End Get
        Set(value As System.Windows.Media.Color)
            _cOutlineColor = value
        End Set
    End Property

    Public Property SelectionImageGroup As String
        Get
            Return _sSelectionImageGroup
        End Get
        Set(value As String)
            _sSelectionImageGroup = value
        End Set
    End Property

#End Region

#Region "Internal Methods"

    ''' <summary>
    ''' Matching ignores case. Any other text, including "On", sets ON. Passing Nothing throws
    ''' because ToLower is called on it.
    ''' </summary>
    Friend Sub SetOpacityByText(ByVal sText As String)
        ' ToLower uses the current culture, and each Case text is lower-case, so "Off No Fill"
        ' becomes "off no fill" and selects OffNoFill.
        Select Case sText.ToLower
            Case "off maximum fill"
                _eOpacityOptions = eOpacityOptions.OffMaxFill
            Case "off moderate fill"
                _eOpacityOptions = eOpacityOptions.OffModFill
            Case "off minimum fill"
                _eOpacityOptions = eOpacityOptions.OffMinFill
            Case "off no fill"
                _eOpacityOptions = eOpacityOptions.OffNoFill
            ' Empty text, misspellings and extra spaces all land here and turn opacity back on.
            Case Else
                _eOpacityOptions = eOpacityOptions.ON
        End Select
    End Sub

    ''' <summary>
    ''' Produces exactly the texts SetOpacityByText accepts, so the two round-trip. Any value
    ''' outside the four "Off" members maps to "On".
    ''' </summary>
    Friend Function GetOpacityText(ByVal eOpacity As eOpacityOptions) As String
        ' The case order differs from the enum's declaration order, which does not matter because
        ' each case matches one exact value.
        Select Case eOpacity
            Case eOpacityOptions.OffMaxFill
                Return "Off Maximum Fill"
            Case eOpacityOptions.OffMinFill
                Return "Off Minimum Fill"
            Case eOpacityOptions.OffModFill
                Return "Off Moderate Fill"
            Case eOpacityOptions.OffNoFill
                Return "Off No Fill"
            ' Example: CType(5, eOpacityOptions) matches no case and returns "On", which
            ' SetOpacityByText turns back into ON rather than 5.
            Case Else
                Return "On"
        End Select
    End Function

    ''' <summary>
    ''' Resets only the font, image, outline, colour, spacing and randomize settings and the
    ''' selection group. Style flags, transforms, effects, offsets, opacity and justification keep
    ''' their current values.
    ''' </summary>
    Friend Sub SetDefault()
        ' Each value here equals the field's initializer, so after SetDefault these fields look as
        ' they do on a new instance.
        _sTextFont = "Arial"
        _bUseFixed = False
        _bUseDotImage = True
        _sDotImagePath = String.Empty
        _bUseFileForImage = False
        _iSmoothImageFontSize = 150
        _iClassicFontSize = 10

        _bUseSmoothLetters = True
        _bUseLetterOutline = True

        _dOutlineSize = 1
        _cLetterBackColor = System.Windows.Media.Colors.Transparent
        _cImageBackColor = System.Windows.Media.Colors.Transparent
        _cOutlineColor = System.Windows.Media.Colors.Black

        _iLineSpacing = 0
        _iTracking = 0
        ' Randomize is reset to True, matching its initializer.
        _bRandomize = True

        ' SetDefault and the field initializer are the only places that give this field a value
        ' besides its setter.
        _sSelectionImageGroup = "Default"
    End Sub

    ''' <summary>
    ''' Builds a separate instance through the public setters. Strings are immutable and colours are
    ''' structures, so the copy shares no mutable state with this one.
    ''' </summary>
    Friend Function Clone() As CConfigInfo
        ' The new instance starts from the field initializers; every setting that IsEqual compares
        ' is then overwritten below, so Clone's result compares equal to Me.
        Dim ConfigInfo As New CConfigInfo

        ConfigInfo.TextFont = _sTextFont
        ConfigInfo.UseFixed = _bUseFixed
        ConfigInfo.UseDotImage = _bUseDotImage
        ConfigInfo.DotImagePath = _sDotImagePath
        ConfigInfo.UseFileForImage = _bUseFileForImage
        ConfigInfo.SmoothImageFontSize = _iSmoothImageFontSize
        ConfigInfo.ClassicImageFontSize = _iClassicFontSize
        ConfigInfo.UseSmoothLetters = _bUseSmoothLetters

        ConfigInfo.UseLetterOutline = _bUseLetterOutline

        ConfigInfo.OutlineSize = _dOutlineSize
        ConfigInfo.LetterBackColor = _cLetterBackColor
        ConfigInfo.ImageBackColor = _cImageBackColor
        ConfigInfo.OutlineColor = _cOutlineColor

        ConfigInfo.Tracking = _iTracking
        ConfigInfo.Randomize = _bRandomize
        ConfigInfo.LineSpacing = _iLineSpacing

        ConfigInfo.Bold = _bBold
        ConfigInfo.Italic = _bItalic
        ConfigInfo.Underline = _bUnderline

        ' Baseline is copied here even though XML serialization drops it, so an in-memory clone
        ' keeps it.
        ConfigInfo.Baseline = _dBaseline
        ConfigInfo.StrikeThrough = _bStrikeThrough
        ConfigInfo.OverLine = _bOverLine
        ConfigInfo.LineJustify = _eLineJustify

        ConfigInfo.Rotation = _dRotation
        ConfigInfo.SkewXAngle = _dSkewXAngle
        ConfigInfo.SkewYAngle = _dSkewYAngle

        ConfigInfo.UseBlur = _bUseBlur
        ConfigInfo.UseGlow = _bUseGlow
        ConfigInfo.BlurRadius = _dBlurRadius
        ConfigInfo.GlowRadius = _dGlowRadius
        ConfigInfo.GlowColor = _cGlowColor

        ConfigInfo.XUserOffset = _iXUserOffset
        ConfigInfo.YUserOffset = _iYUserOffset
        ' The order of these assignments does not matter, because each setter only stores its
        ' value and no setter reads another field.
        ConfigInfo.OpacityOptions = _eOpacityOptions
        Return ConfigInfo
    End Function

    ''' <summary>
    ''' Copies values into this existing instance rather than replacing it, so references already
    ''' held to this object see the new settings. ConfigInfo must not be Nothing.
    ''' </summary>
    Friend Sub SetMeTo(ByVal ConfigInfo As CConfigInfo)
        ' If ConfigInfo is Me, each field is assigned to itself and nothing changes; afterwards Me
        ' = ConfigInfo holds, because every field IsEqual compares is copied.
        _sTextFont = ConfigInfo.TextFont
        _bUseFixed = ConfigInfo.UseFixed
        _bUseDotImage = ConfigInfo.UseDotImage
        _sDotImagePath = ConfigInfo.DotImagePath
        _bUseFileForImage = ConfigInfo.UseFileForImage
        _iSmoothImageFontSize = ConfigInfo.SmoothImageFontSize
        _iClassicFontSize = ConfigInfo.ClassicImageFontSize
        _bUseSmoothLetters = ConfigInfo.UseSmoothLetters

        _bUseLetterOutline = ConfigInfo.UseLetterOutline

        _dOutlineSize = ConfigInfo.OutlineSize
        _cLetterBackColor = ConfigInfo.LetterBackColor
        _cImageBackColor = ConfigInfo.ImageBackColor
        _cOutlineColor = ConfigInfo.OutlineColor

        _iTracking = ConfigInfo.Tracking
        _bRandomize = ConfigInfo.Randomize
        _iLineSpacing = ConfigInfo.LineSpacing

        _bUnderline = ConfigInfo.Underline
        _bItalic = ConfigInfo.Italic
        _bBold = ConfigInfo.Bold

        ' From here the source's private fields are read directly, which a class may do on other
        ' instances of itself; since each getter only returns its field, this gives the same
        ' values as the property reads above.
        _dBaseline = ConfigInfo._dBaseline
        _bStrikeThrough = ConfigInfo._bStrikeThrough
        _bOverLine = ConfigInfo._bOverLine

        _eLineJustify = ConfigInfo._eLineJustify
        _dRotation = ConfigInfo._dRotation
        _dSkewXAngle = ConfigInfo._dSkewXAngle
        _dSkewYAngle = ConfigInfo._dSkewYAngle

        _bUseBlur = ConfigInfo._bUseBlur
        _bUseGlow = ConfigInfo._bUseGlow
        _dBlurRadius = ConfigInfo._dBlurRadius
        _dGlowRadius = ConfigInfo._dGlowRadius
        _cGlowColor = ConfigInfo._cGlowColor

        _iXUserOffset = ConfigInfo._iXUserOffset
        _iYUserOffset = ConfigInfo._iYUserOffset
        _eOpacityOptions = ConfigInfo._eOpacityOptions

    End Sub

#End Region

#Region "Overloaded Operators"

    ''' <summary>
    ''' Compares settings, not references. Both operands must be non-Nothing because IsEqual reads
    ''' their members directly.
    ''' </summary>
    Public Shared Operator =(ByVal c1 As CConfigInfo, ByVal c2 As CConfigInfo) As Boolean
        ' Because this operator compares settings, testing a config against Nothing must use Is
        ' Nothing; writing config = Nothing would pass Nothing to IsEqual and fail when it reads
        ' c2's members.
        Return IsEqual(c1, c2)
    End Operator

    Public Shared Operator <>(ByVal c1 As CConfigInfo, ByVal c2 As CConfigInfo) As Boolean
        ' Visual Basic requires = and <> to be declared as a pair; this one is the exact negation
        ' of IsEqual.
        Return Not IsEqual(c1, c2)
    End Operator

    ''' <summary>
    ''' Doubles and colours are compared exactly, with no tolerance. Only the font size for c1's
    ''' mode is compared: SmoothImageFontSize with smooth letters, otherwise ClassicImageFontSize.
    ''' That mode flag was already found equal earlier, so the result is symmetric. Configs that
    ''' differ only in the unused size count as equal.
    ''' </summary>
    Private Shared Function IsEqual(ByVal c1 As CConfigInfo, ByVal c2 As CConfigInfo) As Boolean

        ' OrElse stops at the first difference found. Example: two configs with UseSmoothLetters
        ' True, SmoothImageFontSize 150 on both, and ClassicImageFontSize 10 and 12 pass every
        ' test and come out equal. The offsets are read through c1 and c2's private fields, which
        ' gives the same values as their properties.
        If c1.TextFont <> c2.TextFont _
            OrElse c1.UseFixed <> c2.UseFixed _
            OrElse c1.UseDotImage <> c2.UseDotImage _
            OrElse c1.DotImagePath <> c2.DotImagePath _
            OrElse c1.UseFileForImage <> c2.UseFileForImage _
            OrElse c1.UseSmoothLetters <> c2.UseSmoothLetters _
            OrElse c1.UseLetterOutline <> c2.UseLetterOutline _
            OrElse c1.OutlineSize <> c2.OutlineSize _
            OrElse c1.LetterBackColor <> c2.LetterBackColor _
            OrElse c1.ImageBackColor <> c2.ImageBackColor _
            OrElse c1.OutlineColor <> c2.OutlineColor _
            OrElse c1.Tracking <> c2.Tracking _
            OrElse c1.Randomize <> c2.Randomize _
            OrElse c1.LineSpacing <> c2.LineSpacing _
            OrElse c1.Bold <> c2.Bold _
            OrElse c1.Italic <> c2.Italic _
            OrElse c1.Underline <> c2.Underline _
            OrElse c1.Baseline <> c2.Baseline _
            OrElse c1.StrikeThrough <> c2.StrikeThrough _
            OrElse c1.OverLine <> c2.OverLine _
            OrElse c1.LineJustify <> c2.LineJustify _
            OrElse c1.Rotation <> c2.Rotation _
            OrElse c1.SkewXAngle <> c2.SkewXAngle _
            OrElse c1.SkewYAngle <> c2.SkewYAngle _
            OrElse c1.UseBlur <> c2.UseBlur _
            OrElse c1.UseGlow <> c2.UseGlow _
            OrElse c1.BlurRadius <> c2.BlurRadius _
            OrElse c1.GlowRadius <> c2.GlowRadius _
            OrElse c1.GlowColor <> c2.GlowColor _
            OrElse ((c1.UseSmoothLetters AndAlso c1.SmoothImageFontSize <> c2.SmoothImageFontSize) _
            OrElse (Not c1.UseSmoothLetters AndAlso c1.ClassicImageFontSize <> c2.ClassicImageFontSize)) _
            OrElse c1._iXUserOffset <> c2._iXUserOffset _
            OrElse c1._iYUserOffset <> c2._iYUserOffset Then
            ' Any single compared setting that differs lands here.
            Return False
        Else
            ' Reached only when every compared setting matches; SelectionImageGroup is not among
            ' them.
            Return True
        End If
    End Function

#End Region

End Class
