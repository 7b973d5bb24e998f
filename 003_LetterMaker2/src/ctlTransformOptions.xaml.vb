' Keeps three pairs of numeric boxes and sliders (rotation, skew X, skew Y) in step with the text
' entry's selection and the shared config. Each box handler applies the value to the selection,
' copies it into the slider, then stores the slider's value in config and re-renders with
' RenderImage(False, False). Slider handlers only write their rounded value back into the box.
' Per-setting guards and the parent's Initing flag stop re-entry, as in the spacing options.
Imports System.Windows

Public Class ctlTransformOptions
	Implements IOutputOptionGroup

	Private _ParentMain As wpfMain
	Private _Entry As Text_Classes.ctlEntry

	Private _bSettingRotation As Boolean = False
	Private _bSettingSkewX As Boolean = False
	Private _bSettingSkewY As Boolean = False

	Public Sub New(ByVal ParentMain As wpfMain)

		' This call is required by the designer.
		Me._ParentMain = ParentMain
		_Entry = ParentMain.ctlEntry1

		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		Me.expTransformOptions.Style = CType(Me.Resources.Item("GroupBoxExpander"), System.Windows.Style)


	End Sub

	''' <summary>
	''' Empty, so saved rotation and skew values are not loaded into these controls.
	''' </summary>
	Public Sub LoadUserSettings(ByVal config As CConfigInfo) Implements IOutputOptionGroup.LoadUserSettings
	End Sub

	Public Sub Init() Implements IOutputOptionGroup.Init

	End Sub

	''' <summary>
	''' An empty box applies rotation 0. No line recalculation is done before rendering here.
	''' </summary>
	Private Sub nudRotation_ValueChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
		If _ParentMain.Initing = True Then Return
		If _bSettingRotation = True Then Return
		_bSettingRotation = True

		If nudRotation.Value Is Nothing = False Then
			Me._Entry.TextEntry.SetSelectionRotation(nudRotation.Value)
			sldRotation.Value = CDbl(nudRotation.Value)
		Else
			Me._Entry.TextEntry.SetSelectionRotation(0)
			sldRotation.Value = 0
		End If
		' Config takes the value from the slider after it has been synced, so an empty box stores
		' 0.
		CConfig.Config.Rotation = sldRotation.Value
		_Entry.TextEntry.RenderImage(False, False)

		_bSettingRotation = False

	End Sub

	Private Sub sldRotation_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Double))
		If _ParentMain.Initing = True Then Return
		If _bSettingRotation = True Then Return

		' CInt rounds half to even, so a slider at 45.5 puts 46 in the box.
		nudRotation.Value = CInt(sldRotation.Value)

	End Sub

	Private Sub nudSkewX_ValueChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
		If _ParentMain.Initing = True Then Return
		If _bSettingSkewX = True Then Return
		_bSettingSkewX = True

		If nudSkewX.Value Is Nothing = False Then
			Me._Entry.TextEntry.SetSelectionSkewX(nudSkewX.Value)
			sldSkewX.Value = CDbl(nudSkewX.Value)
		Else
			Me._Entry.TextEntry.SetSelectionSkewX(0)
			sldSkewX.Value = 0
		End If
		' Same as rotation: the stored angle is the synced slider value.
		CConfig.Config.SkewXAngle = sldSkewX.Value
		_Entry.TextEntry.RenderImage(False, False)

		_bSettingSkewX = False

	End Sub

	Private Sub sldSkewX_ValueChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double))
		If _ParentMain.Initing = True Then Return
		If _bSettingSkewX = True Then Return

		nudSkewX.Value = CInt(sldSkewX.Value)

	End Sub

	Private Sub nudSkewY_ValueChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
		If _ParentMain.Initing = True Then Return
		If _bSettingSkewY = True Then Return
		_bSettingSkewY = True

		If nudSkewY.Value Is Nothing = False Then
			Me._Entry.TextEntry.SetSelectionSkewY(nudSkewY.Value)
			sldSkewY.Value = CDbl(nudSkewY.Value)
		Else
			Me._Entry.TextEntry.SetSelectionSkewY(0)
			sldSkewY.Value = 0
		End If
		' Same as rotation: the stored angle is the synced slider value.
		CConfig.Config.SkewYAngle = sldSkewY.Value
		_Entry.TextEntry.RenderImage(False, False)

		_bSettingSkewY = False

	End Sub

	Private Sub sldSkewY_ValueChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double))
		If _ParentMain.Initing = True Then Return
		If _bSettingSkewY = True Then Return

		nudSkewY.Value = CInt(sldSkewY.Value)

	End Sub
End Class
