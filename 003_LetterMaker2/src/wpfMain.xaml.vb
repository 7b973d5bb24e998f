' Main ribbon window that hosts the text entry control, a stack of output option panels, and
' commands that export the rendered image. The constructor builds each panel with a reference to
' this window. _bIniting stays true until Loaded, and while it is set the font size sync and
' rerender requests do nothing. On Loaded the fill panel sets the entry image group, the flag is
' cleared, and every panel implementing IOutputOptionGroup receives the current CConfig settings.
' Save, print and clipboard all take the entry's rendered image through GetTrimmedImage. After the
' first render, the licence status is reported and a one-shot timer moves focus into the entry
' control.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Imports DevComponents.WpfDock

Imports Microsoft.Win32
Imports Xceed.Zip

Imports LetterMaker2.CConfig
Imports LetterMaker2.Text_Classes
Imports LetterMaker2.ImageProcessing

Imports System.Windows.Threading

Public Class wpfMain
    Inherits DevComponents.WpfRibbon.RibbonWindow

    ''' <summary>
    ''' Declared WithEvents so _wpfAbout_Closing is attached through Handles. Clearing the field on
    ''' close lets cmdAbout_Click open a new window the next time.
    ''' </summary>
    Private WithEvents _wpfAbout As wpfAbout

    ''' <summary>
    ''' Created in AddOutputOptions and kept here so handlers can reach each panel directly, even
    ''' though the panels also sit in spOutputOptions.Children.
    ''' </summary>
    Private _FontOptions As ctlFontOptions
    Private _Positioning As ctlPositioning
    Private _FillOptions As ctlFillOptions
    Private _ImageOptions As ctlImageOptions
    Private _SpacingOptions As ctlSpacingOptions
    Private _TransformOptions As ctlTransformOptions
    Private _EffectsOptions As ctlEffects

    ''' <summary>
    ''' Used as a one-shot timer: the constructor sets its interval, RibbonWindow_ContentRendered
    ''' starts it, and its first tick stops it.
    ''' </summary>
    Private _KeyboardFocusTimer As Threading.DispatcherTimer = New Threading.DispatcherTimer

    ''' <summary>
    ''' True from construction until RibbonWindow_Loaded. While set, SetOutputFontSize and
    ''' RenderImage return without touching config or the entry, so changes fired during setup are
    ''' ignored.
    ''' </summary>
    Private _bIniting As Boolean = True
    ''' <summary>
    ''' Raised only while SetOutputFontSize runs after initialization, and cleared at its end. Other
    ''' code reads or sets it through SettingOutputFontSizeNud.
    ''' </summary>
    Private _bSettingOutputFontSizeNud As Boolean = False


    ''' <summary>
    ''' This and mouse_event are called only from _KeyboardFocusTimer_Tick, with screen coordinates
    ''' taken from PointToScreen.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Public Shared Function SetCursorPos(x As Integer, y As Integer) As Integer 'Left to x /Top to y
    End Function

    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Public Shared Function mouse_event(dwFlags As Integer, dx As Integer, dy As Integer, cButtons As Integer, dwExtraInfo As Integer) As Integer
    End Function


    ''' <summary>
    ''' InitializeComponent must run before AddOutputOptions because spOutputOptions and ctlEntry1
    ''' come from the XAML. InitOutputOptions must follow AddOutputOptions because it calls into
    ''' _ImageOptions.
    ''' </summary>
    Public Sub New()

        ' 100 milliseconds between the start in ContentRendered and the single tick.
        _KeyboardFocusTimer.Interval = New TimeSpan(0, 0, 0, 0, 100)
        AddHandler _KeyboardFocusTimer.Tick, AddressOf _KeyboardFocusTimer_Tick

        ' Required for designer
        InitializeComponent()

        ' Initialize members after designer initialization.
        AddOutputOptions()

        SetOutputFontSize(True)

        AppDock.ChangeColorScheme(eDockVisualStyle.Vista2008Silver)

        ' Floating size of 300 by 700 units, placed at the origin.
        dockRestrictions.FloatingRect = New Rect(New Size(300, 700))

        InitOutputOptions()

    End Sub

    Friend ReadOnly Property Initing As Boolean
        Get
            Return _bIniting
        End Get
    End Property

    Friend Property SettingOutputFontSizeNud As Boolean
        Get
            Return _bSettingOutputFontSizeNud
        End Get
        Set(value As Boolean)
            _bSettingOutputFontSizeNud = value
        End Set
    End Property


    Friend ReadOnly Property FontOptions As ctlFontOptions
        Get
            Return _FontOptions
        End Get
    End Property

    ''' <summary>
    ''' One numeric box edits one of two stored sizes, chosen by UseSmoothLetters. When bSetNud is
    ''' true, the box is first loaded from the chosen config size. The box value is then written
    ''' back and the step is set. Example: in smooth mode with SmoothImageFontSize 200, the box
    ''' shows 200 and the up arrow moves it to 220. In classic mode it steps by 1.
    ''' </summary>
    Friend Sub SetOutputFontSize(bSetNud As Boolean)

        If _bIniting = False Then

            _bSettingOutputFontSizeNud = bSetNud

            If CConfig.Config.UseSmoothLetters = True Then
                If bSetNud = True Then
                    _FontOptions.nudOutputFontSize.Value = CConfig.Config.SmoothImageFontSize
                End If

                ' The box value is nullable, so an empty box leaves the stored size unchanged.
                If _FontOptions.nudOutputFontSize.Value.HasValue = True Then
                    CConfig.Config.SmoothImageFontSize = _FontOptions.nudOutputFontSize.Value
                End If
                _FontOptions.nudOutputFontSize.Increment = 20
            Else
                If bSetNud = True Then
                    _FontOptions.nudOutputFontSize.Value = CConfig.Config.ClassicImageFontSize
                End If

                If _FontOptions.nudOutputFontSize.Value.HasValue = True Then
                    CConfig.Config.ClassicImageFontSize = _FontOptions.nudOutputFontSize.Value
                End If
                _FontOptions.nudOutputFontSize.Increment = 1
            End If

            _bSettingOutputFontSizeNud = False

        End If

    End Sub

    ''' <summary>
    ''' Forwards only bRerenderNonSelected to the entry's ResetLetterOptions. Nothing happens while
    ''' the window is still initializing.
    ''' </summary>
    Friend Sub RenderImage(ByVal bRenderAll As Boolean, ByVal bRerenderNonSelected As Boolean)

        If _bIniting = False Then
            Me.ctlEntry1.TextEntry.ResetLetterOptions(bRerenderNonSelected)
        End If

    End Sub

    ''' <summary>
    ''' The order of Add sets the order of the panels in spOutputOptions. The spacing, effects and
    ''' transform panels start with their expanders collapsed.
    ''' </summary>
    Private Sub AddOutputOptions()

        _FontOptions = New ctlFontOptions(Me)
        Me.spOutputOptions.Children.Add(_FontOptions)

        _Positioning = New ctlPositioning(Me)
        spOutputOptions.Children.Add(_Positioning)

        _FillOptions = New ctlFillOptions(Me)
        spOutputOptions.Children.Add(_FillOptions)

        _ImageOptions = New ctlImageOptions(Me)
        spOutputOptions.Children.Add(_ImageOptions)

        _SpacingOptions = New ctlSpacingOptions(Me)
        _SpacingOptions.expSpacingOptions.IsExpanded = False
        spOutputOptions.Children.Add(_SpacingOptions)

        _EffectsOptions = New ctlEffects(Me)
        _EffectsOptions.expEffectsOptions.IsExpanded = False
        spOutputOptions.Children.Add(_EffectsOptions)

        _TransformOptions = New ctlTransformOptions(Me)
        _TransformOptions.expTransformOptions.IsExpanded = False
        spOutputOptions.Children.Add(_TransformOptions)

    End Sub

    Private Sub InitOutputOptions()
        _ImageOptions.Init()
    End Sub

    ''' <summary>
    ''' Pushes the shared CConfig instance into each panel that implements IOutputOptionGroup.
    ''' Called once the window has loaded and again after a settings file is loaded.
    ''' </summary>
    Private Sub LoadUserSettings()

        Dim elm As UIElement
        Dim oog As IOutputOptionGroup
        Dim Config As CConfigInfo

        Config = CConfig.Config

        For Each elm In spOutputOptions.Children
            ' The interface is looked up by name, so children without it, or of other types, are
            ' skipped.
            If elm.GetType.GetInterface("IOutputOptionGroup") Is Nothing = False Then
                oog = elm
                oog.LoadUserSettings(Config)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns Nothing when nothing has been rendered. With bRenderSelection false, the image is
    ''' always trimmed against the image background colour. With true, only a RenderTargetBitmap is
    ''' trimmed, and any other BitmapSource is returned unchanged.
    ''' </summary>
    Private Function GetTrimmedImage(ByVal bRenderSelection As Boolean) As BitmapSource
        If ctlEntry1.TextEntry.RenderedImage Is Nothing = True Then
            Return Nothing
        Else
            If bRenderSelection = False Then
                Return CImageProcessor.TrimBitMapWhiteSpace(ctlEntry1.TextEntry.RenderedImage, _ImageOptions.ciImageBackColor.Value)
            Else
                If ctlEntry1.TextEntry.RenderedImage.GetType Is GetType(RenderTargetBitmap) Then
                    Dim rbSelectedImage As RenderTargetBitmap
                    rbSelectedImage = ctlEntry1.TextEntry.RenderedImage

                    Return CImageProcessor.TrimBitMapWhiteSpace(rbSelectedImage, _ImageOptions.ciImageBackColor.Value)
                Else
                    Return ctlEntry1.TextEntry.RenderedImage
                End If
            End If

        End If

    End Function

    ''' <summary>
    ''' Shows the pixel size of the rendered image, read through a cast to RenderTargetBitmap.
    ''' Without an image, the previous values stay.
    ''' </summary>
    Private Sub SetImageInfo()
        If ctlEntry1.TextEntry.RenderedImage Is Nothing = False Then
            With CType(ctlEntry1.TextEntry.RenderedImage, RenderTargetBitmap)
                tbImageHeight.Text = CStr(.PixelHeight)
                tbImageWidth.Text = CStr(.PixelWidth)
            End With
        End If

    End Sub

    Private Sub SetTrimmedStatus()
        If ctlEntry1.TextEntry.Trimmed = True Then
            tbTrimmed.Text = "(Trimmed)"
        Else
            tbTrimmed.Text = "(Untrimmed)"
        End If
    End Sub

    ''' <summary>
    ''' Trimming and encoding happen only after the user confirms the dialog. The PNG holds one
    ''' frame built from the trimmed image.
    ''' </summary>
    Private Sub cmdSaveImage_Click(sender As Object, e As RoutedEventArgs)
        If ctlEntry1.TextEntry.RenderedImage Is Nothing = True Then
            RMessageBox.R.MessageBox.Show("No Image To Save", "Save Failed", RMessageBox.eMessageBoxButtonType.OK, RMessageBox.eMessageBoxImage.Warning)
        Else
            Dim sfd As SaveFileDialog
            Dim bsTrimmed As BitmapSource
            Dim png As PngBitmapEncoder
            Dim fs As FileStream

            sfd = New SaveFileDialog
            sfd.Filter = "PNG Image Files(.png)|*.png"
            sfd.DefaultExt = ".png"

            If sfd.ShowDialog = True Then
                bsTrimmed = GetTrimmedImage(False)
                png = New PngBitmapEncoder
                png.Frames.Add(BitmapFrame.Create(bsTrimmed))

                ' File.Create replaces any existing file with that name.
                fs = File.Create(sfd.FileName)
                ' Using closes the file also when the write fails.
                Using fs
                    png.Save(fs)
                End Using

            End If

        End If
    End Sub

    Private Sub cmdToClip_Click(sender As Object, e As RoutedEventArgs)
    End Sub

    Private Sub nudCreateFontSize_ValueChanged(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub txtCreate_TextChanged(sender As Object, e As Controls.TextChangedEventArgs)

    End Sub

    Private Sub cmdAddFont_Click(sender As Object, e As RoutedEventArgs)

    End Sub

    ''' <summary>
    ''' The image is placed 20 units in from the top left, at its pixel width and height. A white
    ''' rectangle is drawn underneath so transparent areas print white.
    ''' </summary>
    Private Sub cmdPrint_Click(sender As Object, e As RoutedEventArgs)
        Dim dlg As PrintDialog = New PrintDialog()
        Dim dc As DrawingContext
        Dim dv As DrawingVisual
        Dim bmp As BitmapSource
        Dim r As Rect

        If dlg.ShowDialog().GetValueOrDefault() = True Then
            bmp = GetTrimmedImage(False)

            If bmp Is Nothing = False Then
                dv = New DrawingVisual
                dc = dv.RenderOpen
                r = New Rect(20, 20, bmp.PixelWidth, bmp.PixelHeight)
                dc.DrawRectangle(Brushes.White, Nothing, r)
                dc.DrawImage(bmp, r)

                dc.Close()

                dlg.PrintVisual(dv, "SLM2 Output Print")
            End If

        End If
    End Sub

    ''' <summary>
    ''' The trimmed image is redrawn over white into a 96 DPI Pbgra32 bitmap. At 96 DPI one unit
    ''' equals one pixel, so the copy matches the source size, and transparent areas become white on
    ''' the clipboard.
    ''' </summary>
    Private Sub cmdImageToClip_Click(sender As Object, e As RoutedEventArgs)

        If Me.ctlEntry1.TextEntry.RenderedImage Is Nothing = True Then
            RMessageBox.R.MessageBox.Show("No Image To Add to the Clipboard", "Clipboard Add Failed", RMessageBox.eMessageBoxButtonType.OK, RMessageBox.eMessageBoxImage.Warning)
        Else
            Dim drawingContext As DrawingContext
            Dim rbmp As BitmapSource
            Dim bmpImage As RenderTargetBitmap

            Dim rectangle As Rect
            Dim dv As DrawingVisual

            rbmp = GetTrimmedImage(False)

            bmpImage = New RenderTargetBitmap(rbmp.PixelWidth, rbmp.PixelHeight, 96, 96, PixelFormats.Pbgra32)

            dv = New DrawingVisual
            drawingContext = dv.RenderOpen
            rectangle = New Rect(0, 0, rbmp.PixelWidth, rbmp.PixelHeight)
            drawingContext.DrawRectangle(Brushes.White, Nothing, rectangle)
            drawingContext.DrawImage(rbmp, rectangle)
            drawingContext.Close()

            bmpImage.Render(dv)

            Clipboard.SetImage(bmpImage)
        End If
    End Sub

    Private Sub ribMain_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)

    End Sub

    Private Sub AppDock_Activated(sender As System.Object, e As System.Windows.RoutedEventArgs)

    End Sub

    Private Sub AppDock_Deactivated(sender As System.Object, e As System.Windows.RoutedEventArgs)

    End Sub

    Private Sub AppDock_Closing(sender As System.Object, e As DevComponents.WpfDock.CancelSourceRoutedEventArgs)

    End Sub

    Private Sub AppDock_Closed(sender As System.Object, e As System.Windows.RoutedEventArgs)

    End Sub

    ''' <summary>
    ''' Holds at most one manage window. A second click focuses the open window, and its Closing
    ''' handler clears the field so a new one can be created.
    ''' </summary>
    Private _ManageImagePacks As wpfManageImagePacks

    Private Sub cmdManageImagePacks_Click(sender As Object, e As RoutedEventArgs)
        If _ManageImagePacks Is Nothing = True Then
            _ManageImagePacks = New wpfManageImagePacks
            AddHandler _ManageImagePacks.Closing, AddressOf _ManageImagePacks_Closing
            _ManageImagePacks.Show()
        Else
            _ManageImagePacks.Focus()
        End If
    End Sub

    Private Sub _ManageImagePacks_Closing(sender As System.Object, e As System.EventArgs)
        _ManageImagePacks = Nothing
    End Sub

    ''' <summary>
    ''' Saves application settings and closes any open manage window together with the main window.
    ''' </summary>
    Private Sub RibbonWindow_Closing(sender As Object, e As CancelEventArgs)

        My.Settings.Save()

        If _ManageImagePacks Is Nothing = False Then
            _ManageImagePacks.Close()
            _ManageImagePacks = Nothing
        End If

    End Sub

    ''' <summary>
    ''' SetEntryImageGroup runs while _bIniting is still true. LoadUserSettings runs after the flag
    ''' is cleared, so font size syncs and rerenders triggered by the loaded values take effect.
    ''' </summary>
    Private Sub RibbonWindow_Loaded(sender As Object, e As RoutedEventArgs)

        _FillOptions.SetEntryImageGroup()

        _bIniting = False

        LoadUserSettings()

    End Sub

    Private Sub cmdSetToAll_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        RenderImage(True, False)
    End Sub

    Private Sub ctlEntry1_ImageRendered(sender As Object, e As EventArgs) Handles ctlEntry1.ImageRendered

        SetImageInfo()

    End Sub

    ''' <summary>
    ''' Replaces the entry's image with its trimmed version, resizes the entry to fit, then
    ''' refreshes the size labels and the trimmed label.
    ''' </summary>
    Private Sub cmdRemoveWhiteSpace_Click(sender As Object, e As RoutedEventArgs)
        Dim bsTrimmed As BitmapSource

        bsTrimmed = GetTrimmedImage(True)

        ctlEntry1.TextEntry.RenderedImage = bsTrimmed
        ctlEntry1.ResetSize()

        SetImageInfo()

        ctlEntry1.TextEntry.Trimmed = True
        SetTrimmedStatus()

    End Sub

    ''' <summary>
    ''' The dialog opens in the settings folder. Any exception from the dialog or the save shows one
    ''' generic error.
    ''' </summary>
    Private Sub cmdSaveSettings_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim sfd As SaveFileDialog

            sfd = New SaveFileDialog
            sfd.Filter = "SLM Setting File(.slmsf)|*.slmsf"
            sfd.DefaultExt = ".slmsf"
            sfd.InitialDirectory = CConfig.SettingsFolder.FullName

            If (sfd.ShowDialog()).GetValueOrDefault(False) = True Then
                CConfig.SaveCurrentConfig(sfd.FileName)
            End If

        Catch ex As Exception
            RMessageBox.R.MessageBox.Show("Save Settings Failed", RMessageBox.eMessageBoxButtonType.OK, RMessageBox.eMessageBoxImage.Error)
        End Try

    End Sub

    Private Sub cmdLoadSettings_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim ofd As OpenFileDialog

            ofd = New OpenFileDialog
            ofd.Filter = "SLM Setting File(.slmsf)|*.slmsf"
            ofd.DefaultExt = ".slmsf"
            ofd.InitialDirectory = CConfig.SettingsFolder.FullName

            ' After loading, LoadUserSettings pushes the new values into every option panel.
            If (ofd.ShowDialog()).GetValueOrDefault(False) = True Then
                CConfig.LoadSavedConfig(ofd.FileName)
                LoadUserSettings()
            End If

        Catch ex As Exception
            RMessageBox.R.MessageBox.Show("Load Settings Failed", RMessageBox.eMessageBoxButtonType.OK, RMessageBox.eMessageBoxImage.Error)
        End Try
    End Sub

    Private Sub cmdAbout_Click(sender As Object, e As RoutedEventArgs)
        If _wpfAbout Is Nothing = True Then
            _wpfAbout = New wpfAbout

            _wpfAbout.Show()
        Else
            _wpfAbout.Focus()
        End If
    End Sub

    Private Sub _wpfAbout_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles _wpfAbout.Closing
        _wpfAbout = Nothing
    End Sub

    ''' <summary>
    ''' Shows the justification of the current line, or the configured default when no line is
    ''' current.
    ''' </summary>
    Private Sub ctlEntry1_LineChanged(sender As Object, e As EventArgs) Handles ctlEntry1.LineChanged
        Dim l As CTextLine

        l = ctlEntry1.CurrentLine

        If l Is Nothing = False Then
            _Positioning.SetJustify(l.LineJustify)
        Else
            _Positioning.SetJustify(CConfig.Config.LineJustify)
        End If

    End Sub

    Private Sub ctlEntry1_TrimmedChanged(sender As Object, e As EventArgs) Handles ctlEntry1.TrimmedChanged

        SetTrimmedStatus()

    End Sub

    ''' <summary>
    ''' Stopping first makes the timer fire once. The loop runs three times. Each pass converts
    ''' point (45, 50) inside ctlEntry1 to screen coordinates, moves the cursor there, sends two
    ''' mouse_event calls, gives ctlEntry1 keyboard focus and clears its _bSupressLostKeyboardFocus
    ''' flag.
    ''' </summary>
    Private Sub _KeyboardFocusTimer_Tick(sender As Object, e As System.EventArgs)

        _KeyboardFocusTimer.Stop()

        For i As Integer = 0 To 2

            Dim pnt As Windows.Point = ctlEntry1.PointToScreen(New Windows.Point(45, 50))
            SetCursorPos(pnt.X, pnt.Y)
            mouse_event(2, pnt.X, pnt.Y, 1, 0)
            mouse_event(4, pnt.X, pnt.Y, 1, 0)

            Keyboard.Focus(ctlEntry1)

            ctlEntry1._bSupressLostKeyboardFocus = False

        Next

    End Sub

    ''' <summary>
    ''' Runs when content is first rendered. For any status other than KeyIsValid, a timed-out key
    ''' gets the evaluation message. Every other status except
    ''' KeyIsInvalid_Corrupt_Or_Unobtainable_From_Server shows ErrorText. SLR then runs for all
    ''' invalid statuses. The focus timer starts in every case.
    ''' </summary>
    Private Sub RibbonWindow_ContentRendered(sender As Object, e As EventArgs)

        If My.Application.ivv <> InternalLicenceValidationValue.KeyIsValid Then

            If My.Application.ivv = InternalLicenceValidationValue.KeyTimedOut Then
                RMessageBox.R.MessageBox.Show("30 Day Evaluation over", "Expired Evaluation", RMessageBox.eMessageBoxButtonType.OK, RMessageBox.eMessageBoxImage.Warning, False)
            ElseIf My.Application.ivv <> InternalLicenceValidationValue.KeyIsInvalid_Corrupt_Or_Unobtainable_From_Server Then
                RMessageBox.R.MessageBox.Show(My.Application.ErrorText, "Registration Error", RMessageBox.eMessageBoxButtonType.OK, RMessageBox.eMessageBoxImage.Error, False)
            End If

            My.Application.SLR(Me)

        End If

        _KeyboardFocusTimer.Start()

    End Sub

    Private Sub cmdManual_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' The bare file name is opened through its shell association and resolved against the
        ' current working directory.
        Process.Start("SLM2 Manual.pdf")

    End Sub

    Private Sub cmdOnline_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Opens the help page in the default browser through the shell.
        Process.Start("http://www.letterstudio.example/SLM2/Help.aspx")
    End Sub

    Private Sub cmdWebPage_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Process.Start("http://www.letterstudio.example/SLM2")
    End Sub

End Class
