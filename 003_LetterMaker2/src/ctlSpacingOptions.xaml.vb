' Keeps four pairs of numeric boxes and sliders (kerning, tracking, line spacing, baseline) in
' step with the text entry and the shared config. Each box handler applies the value, copies it
' into its slider and re-renders. Each slider handler only writes its value back into the box, so
' the box handler does the real work. One Boolean guard per setting stops the box and slider from
' re-triggering each other, and every handler returns at once while the parent window's Initing is
' True.
Imports System.Windows
Imports System.Windows.Controls.Primitives

Public Class ctlSpacingOptions
	Implements IOutputOptionGroup

	''' <summary>
	''' Parent window; its Initing flag gates every handler here.
	''' </summary>
	Private _ParentMain As wpfMain
	''' <summary>
	''' Entry control taken from the parent; its TextEntry receives each change and does the
	''' rendering.
	''' </summary>
	Private _Entry As Text_Classes.ctlEntry

	''' <summary>
	''' Re-entrancy guards, one per setting: set while a handler updates the paired control, so the
	''' ValueChanged this raises on the other control returns early instead of applying the value
	''' again.
	''' </summary>
	Private _bSettingTracking As Boolean = False
	Private _bSettingLineSpacing As Boolean = False
	Private _bSettingKerning As Boolean = False
	Private _bSettingBaseLine As Boolean = False

	Public Sub New(ByVal ParentMain As wpfMain)

		' This call is required by the designer.
		Me._ParentMain = ParentMain
		_Entry = ParentMain.ctlEntry1
		
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		Me.expSpacingOptions.Style = CType(Me.Resources.Item("GroupBoxExpander"), System.Windows.Style)

	End Sub

	''' <summary>
	''' Only line spacing and tracking are read from config; the kerning and baseline boxes keep
	''' whatever values they already had.
	''' </summary>
	Public Sub LoadUserSettings(ByVal config As CConfigInfo) Implements IOutputOptionGroup.LoadUserSettings
		Me.nudLineSpace.Value = config.LineSpacing
		Me.nudTracking.Value = config.Tracking

	End Sub

	Public Sub Init() Implements IOutputOptionGroup.Init

	End Sub


	''' <summary>
	''' Kerning goes to the current selection, and an empty box counts as 0. Line dimensions are
	''' recalculated before rendering; the tracking and line-spacing paths skip this step and only
	''' re-render.
	''' </summary>
	Private Sub nudKerning_ValueChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
		If _ParentMain.Initing = True Then Return
		If _bSettingKerning = True Then Return
		_bSettingKerning = True

		If nudKerning.Value Is Nothing = False Then
			Me._Entry.TextEntry.SetSelectionKerning(nudKerning.Value)
			sldKerning.Value = CDbl(nudKerning.Value)
		Else
			Me._Entry.TextEntry.SetSelectionKerning(0)
			sldKerning.Value = 0
		End If
		Me._Entry.TextEntry.ReCalcLetterLinesDimensions()
		_Entry.TextEntry.RenderImage(True, True)

		_bSettingKerning = False

	End Sub

	Private Sub sldKerning_ValueChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double))
		If _ParentMain.Initing = True Then Return
		If _bSettingKerning = True Then Return

		nudKerning.Value = sldKerning.Value

	End Sub

	''' <summary>
	''' optTrackAll sends the value to the shared config; otherwise it goes to the current line.
	''' With no current line nothing is stored, but the slider still moves and the image still
	''' re-renders.
	''' </summary>
	Private Sub nudTracking_ValueChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
		If _ParentMain.Initing = True Then Return
		If _bSettingTracking = True Then Return
		_bSettingTracking = True

		If nudTracking.Value.HasValue = True Then
			If Me.optTrackAll.IsChecked = True Then
				CConfig.Config.Tracking = CInt(nudTracking.Value)
			Else
				If _Entry.TextEntry.CurrentLine Is Nothing = False Then
					_Entry.TextEntry.CurrentLine.Tracking = CInt(nudTracking.Value)
				End If
			End If
			sldTracking.Value = CDbl(nudTracking.Value)
		Else
			' An empty box clears whichever value the option buttons point at.
			If Me.optTrackAll.IsChecked = True Then
				CConfig.Config.Tracking = 0
			ElseIf _Entry.TextEntry.CurrentLine Is Nothing = False Then
				_Entry.TextEntry.CurrentLine.Tracking = 0
			End If
			sldTracking.Value = 0
		End If
		_Entry.TextEntry.RenderImage(True, True)
		_bSettingTracking = False

	End Sub

	Private Sub sldTracking_ValueChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double))
		If _ParentMain.Initing = True Then Return
		If _bSettingTracking = True Then Return

		' CInt rounds half to even, so a slider value of 2.5 gives 2 and 3.5 gives 4.
		nudTracking.Value = CInt(sldTracking.Value)

	End Sub

	''' <summary>
	''' Reloads the box and slider from whichever target is now selected (the current line, or the
	''' config). The guard is set so these assignments don't write the shown value back into that
	''' target.
	''' </summary>
	Private Sub optTrackLine_CheckedChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
		If _ParentMain.Initing = True Then Return
		_bSettingTracking = True

		If Me.optTrackLine.IsChecked = True Then
			Dim Track As Double = 0
			If _Entry.TextEntry.CurrentLine Is Nothing = False Then
				Track = _Entry.TextEntry.CurrentLine.Tracking
			End If
			' Tracking 0 is shown when there is no current line.
			nudTracking.Value = CInt(Track)
			sldTracking.Value = CDbl(Track)
		Else
			nudTracking.Value = CConfig.Config.Tracking
			sldTracking.Value = CConfig.Config.Tracking
		End If
		_bSettingTracking = False

	End Sub

	''' <summary>
	''' Same reload as for tracking, but for line spacing: the line's LineSpacingOffset, or the
	''' config's LineSpacing.
	''' </summary>
	Private Sub optLineSpaceLine_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs)
		If _ParentMain.Initing = True Then Return
		_bSettingLineSpacing = True

		If Me.optLineSpaceLine.IsChecked = True Then
			Dim Spacing As Double = 0
			If _Entry.TextEntry.CurrentLine Is Nothing = False Then
				Spacing = _Entry.TextEntry.CurrentLine.LineSpacingOffset
			End If
			nudLineSpace.Value = CInt(Spacing)
			sldLineSpacing.Value = CDbl(Spacing)
		Else
			nudLineSpace.Value = CConfig.Config.LineSpacing
			sldLineSpacing.Value = CConfig.Config.LineSpacing
		End If
		_bSettingLineSpacing = False

	End Sub

	''' <summary>
	''' Routing and empty-box handling mirror the tracking handler: the config when optLineSpaceAll
	''' is checked, otherwise the current line's LineSpacingOffset.
	''' </summary>
	Private Sub nudLineSpace_ValueChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
		If _ParentMain.Initing = True Then Return
		If _bSettingLineSpacing = True Then Return
		_bSettingLineSpacing = True

		If nudLineSpace.Value.HasValue = True Then
			If Me.optLineSpaceAll.IsChecked = True Then
				CConfig.Config.LineSpacing = CInt(nudLineSpace.Value)
			Else
				If _Entry.TextEntry.CurrentLine Is Nothing = False Then
					_Entry.TextEntry.CurrentLine.LineSpacingOffset = CInt(nudLineSpace.Value)
				End If
			End If
			sldLineSpacing.Value = CDbl(nudLineSpace.Value)
		Else
			If Me.optLineSpaceAll.IsChecked = True Then
				CConfig.Config.LineSpacing = 0
			ElseIf _Entry.TextEntry.CurrentLine Is Nothing = False Then
				_Entry.TextEntry.CurrentLine.LineSpacingOffset = 0
			End If
			sldLineSpacing.Value = 0
		End If
		_Entry.TextEntry.RenderImage(True, True)
		_bSettingLineSpacing = False

	End Sub

	''' <summary>
	''' Baseline goes to the selection, with the same empty-as-0 rule and line recalculation as
	''' kerning.
	''' </summary>
	Private Sub nudBaseline_ValueChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
		If _ParentMain.Initing = True Then Return
		If _bSettingBaseLine = True Then Return
		_bSettingBaseLine = True

		If nudBaseline.Value Is Nothing = False Then
			Me._Entry.TextEntry.SetSelectionBaseLine(nudBaseline.Value)
			sldBaseline.Value = CDbl(nudBaseline.Value)
		Else
			Me._Entry.TextEntry.SetSelectionBaseLine(0)
			sldBaseline.Value = 0
		End If
		Me._Entry.TextEntry.ReCalcLetterLinesDimensions()
		_Entry.TextEntry.RenderImage(True, True)

		_bSettingBaseLine = False

	End Sub

	''' <summary>
	''' Rounded with CInt before reaching the box, so the box only ever gets whole numbers from
	''' here.
	''' </summary>
	Private Sub sldBaseline_ValueChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double))
		If _ParentMain.Initing = True Then Return
		If _bSettingBaseLine = True Then Return

		nudBaseline.Value = CInt(sldBaseline.Value)

	End Sub

	Private Sub sldLineSpacing_ValueChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double))
		If _ParentMain.Initing = True Then Return
		If _bSettingLineSpacing = True Then Return

		nudLineSpace.Value = CInt(sldLineSpacing.Value)

	End Sub
End Class
