' Lets the user choose a blur or glow effect for the entry's text, set each effect's radius and
' set the glow colour. Every change is written to CConfig.Config, pushed to _Entry.TextEntry and
' then re-rendered. Each radius has a slider and a numeric box that mirror each other. Guard flags
' stop the programmatic control updates, including the ones LoadUserSettings makes, from
' re-entering the handlers. Checking blur or glow unchecks the other one.
Imports System.Windows

Public Class ctlEffects
    Implements IOutputOptionGroup

    ''' <summary>
    ''' The parent and its entry control are stored before InitializeComponent, so a handler raised
    ''' while the XAML loads can already read _ParentMain.
    ''' </summary>
    Public Sub New(ParentMain As wpfMain)
        _ParentMain = ParentMain
        _Entry = ParentMain.ctlEntry1
        InitializeComponent()
        expEffectsOptions.Style = Me.Resources("GroupBoxExpander")
    End Sub
#Region "Private members"
    Private _ParentMain As wpfMain
    Private _Entry As Text_Classes.ctlEntry

    ''' <summary>
    ''' Each flag is True while code sets that group's controls, and the matching handlers do
    ''' nothing then.
    ''' </summary>
    Private _bSettingGlowRadius As Boolean = False
    Private _bSettingBlurRadius As Boolean = False
    Private _bSettingOption As Boolean = False
    Private _bSettingGlowColor As Boolean = False
#End Region
    ''' <summary>
    ''' All guards are raised so that the loaded values reach both the sliders and the boxes without
    ''' writing back to config or re-rendering. CInt rounds half to even, so a radius of 2.5 becomes
    ''' 2.
    ''' </summary>
    Public Sub LoadUserSettings(config As CConfigInfo) Implements IOutputOptionGroup.LoadUserSettings
        SetSetFlags(True)

        nudGlowRadius.Value = CInt(config.GlowRadius)
        sldGlowRadius.Value = CInt(config.GlowRadius)
        nudBlurRadius.Value = CInt(config.BlurRadius)
        sldBlurRadius.Value = CInt(config.BlurRadius)
        ciGlowColor.Value = config.GlowColor

        SetSetFlags(False)
    End Sub

    Public Sub Init() Implements IOutputOptionGroup.Init

    End Sub

    Private Sub SetSetFlags(bSet As Boolean)
        _bSettingGlowRadius = bSet
        _bSettingBlurRadius = bSet
        _bSettingOption = bSet
        _bSettingGlowColor = bSet
    End Sub

    ''' <summary>
    ''' Sends the current blur and glow flags from config to the renderer, then redraws once.
    ''' </summary>
    Private Sub SetGlowBlurOptions()
        _Entry.TextEntry.SetGlowBlurOptions(CConfig.Config.UseBlur, CConfig.Config.UseGlow)
        _Entry.TextEntry.RenderImage(False, False)
    End Sub

    ''' <summary>
    ''' The slider only forwards its value to the numeric box, and that box's handler applies it, so
    ''' the effect update happens in one place.
    ''' </summary>
    Private Sub sldBlurRadius_ValueChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Double))
        If _ParentMain.Initing = False AndAlso _bSettingBlurRadius = False Then
            nudBlurRadius.Value = CInt(sldBlurRadius.Value)
        End If
    End Sub

    Private Sub nudBlurRadius_ValueChanged(sender As Object, e As RoutedEventArgs)
        If _ParentMain.Initing = False AndAlso _bSettingBlurRadius = False Then
            ' Setting the slider below raises sldBlurRadius_ValueChanged, and this flag stops it
            ' from writing back into the box.
            _bSettingBlurRadius = True
            If nudBlurRadius.Value Is Nothing Then
                _Entry.TextEntry.SetBlurRadius(0)
                sldBlurRadius.Value = 0
            Else
                _Entry.TextEntry.SetBlurRadius(nudBlurRadius.Value.Value)
                sldBlurRadius.Value = nudBlurRadius.Value.Value
            End If
            ' Config is read from the slider, so an empty box is saved as 0.
            CConfig.Config.BlurRadius = sldBlurRadius.Value
            _Entry.TextEntry.RenderImage(False, False)
            _bSettingBlurRadius = False
        End If
    End Sub

    Private Sub chkBlur_Checked(sender As Object, e As RoutedEventArgs)
        If _bSettingOption = False Then
            ' The flag is set before unchecking glow, so chkUseGlow_UnChecked skips its own render
            ' and only SetGlowBlurOptions redraws.
            _bSettingOption = True
            CConfig.Config.UseBlur = True
            CConfig.Config.UseGlow = False
            chkUseGlow.IsChecked = False
            ' An empty radius box counts as 0, as in nudBlurRadius_ValueChanged.
            _Entry.TextEntry.SetBlurRadius(If(nudBlurRadius.Value, 0))
            SetGlowBlurOptions()
            _bSettingOption = False
        End If
    End Sub

    ''' <summary>
    ''' Only blur is cleared, so both effects can end up off.
    ''' </summary>
    Private Sub chkBlur_UnChecked(sender As Object, e As RoutedEventArgs)
        If _bSettingOption = False Then
            CConfig.Config.UseBlur = False
            SetGlowBlurOptions()
        End If
    End Sub


    ''' <summary>
    ''' Mirrors the blur slider; nudGlowRadius_ValueChanged applies the value.
    ''' </summary>
    Private Sub sldGlowRadius_ValueChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Double))
        If _ParentMain.Initing = False AndAlso _bSettingGlowRadius = False Then
            nudGlowRadius.Value = CInt(sldGlowRadius.Value)
        End If
    End Sub

    Private Sub nudGlowRadius_ValueChanged(sender As Object, e As RoutedEventArgs)
        If _ParentMain.Initing = False AndAlso _bSettingGlowRadius = False Then
            _bSettingGlowRadius = True
            If nudGlowRadius.Value Is Nothing Then
                _Entry.TextEntry.SetGlowRadius(0)
                sldGlowRadius.Value = 0
            Else
                _Entry.TextEntry.SetGlowRadius(nudGlowRadius.Value.Value)
                sldGlowRadius.Value = nudGlowRadius.Value.Value
            End If
            CConfig.Config.GlowRadius = sldGlowRadius.Value
            _Entry.TextEntry.RenderImage(False, False)
            _bSettingGlowRadius = False
        End If
    End Sub

    ''' <summary>
    ''' The colour is stored and applied even while glow is off, so it is ready when glow is
    ''' checked.
    ''' </summary>
    Private Sub ciGlowColor_ValueChanged(sender As Object, e As RoutedEventArgs)
        If _bSettingGlowColor = False Then
            CConfig.Config.GlowColor = ciGlowColor.Value.Value
            _Entry.TextEntry.SetGlowColor(ciGlowColor.Value.Value)
            _Entry.TextEntry.RenderImage(False, False)

        End If
    End Sub

    ''' <summary>
    ''' Mirrors chkBlur_Checked, with roles swapped, and also reapplies the current glow colour.
    ''' </summary>
    Private Sub chkUseGlow_Checked(sender As Object, e As RoutedEventArgs)
        If _bSettingOption = False Then
            _bSettingOption = True
            CConfig.Config.UseBlur = False
            CConfig.Config.UseGlow = True
            chkBlur.IsChecked = False
            If nudGlowRadius.Value Is Nothing Then
                _Entry.TextEntry.SetGlowRadius(0)
            Else
                _Entry.TextEntry.SetGlowRadius(nudGlowRadius.Value.Value)
            End If
            _Entry.TextEntry.SetGlowColor(ciGlowColor.Value.Value)
            SetGlowBlurOptions()
            _bSettingOption = False
        End If
    End Sub

    Private Sub chkUseGlow_UnChecked(sender As Object, e As RoutedEventArgs)
        If _bSettingOption = False Then
            CConfig.Config.UseGlow = False
            SetGlowBlurOptions()
        End If
    End Sub
End Class
