' Shows one CSLMImage as a thumbnail, with a border that marks selection and a name that can be
' hidden, read-only or editable. Assigning the SLMImage, DisplayMode or Selected properties
' immediately pushes the value onto the XAML elements through a private Set method. The image's
' NameChanged event keeps the text box current. A tooltip is built lazily on the first mouse enter
' and refilled from the image each time it opens. Dispose detaches the tooltip's Opened handler so
' the delegate no longer references this control.
Option Explicit On
Option Strict On

Imports System.Windows.Markup
Imports LetterMaker2.Tags

Partial Public Class ctlImage : Inherits UserControl : Implements IDisposable
#Region " Members "
    Public Enum eDisplayMode
        ImageOnly
        NameReadOnly
        NameEditable
    End Enum

    ''' <summary>
    ''' Neither constructor calls SetDisplayMode, so the name elements keep their XAML visibility
    ''' until DisplayMode is assigned.
    ''' </summary>
    Private _eDisplayMode As eDisplayMode = eDisplayMode.ImageOnly

    ''' <summary>
    ''' Declared WithEvents, so assigning a new image moves the NameChanged subscription to it and
    ''' detaches the old one.
    ''' </summary>
    Dim WithEvents _SLMImage As CSLMImage

    Dim _bSelected As Boolean

    Private disposedValue As Boolean = False        ' To detect redundant calls

#End Region

#Region " Constructor(s) "
    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(SLMImage As CSLMImage)
        InitializeComponent()

        ' Assigned through the property rather than the field, so SetBySLMImage fills the picture,
        ' size and name.
        Me.SLMImage = SLMImage
    End Sub

#End Region

#Region " Properties "
    Public Property DisplayMode As eDisplayMode
        Get
            Return _eDisplayMode
        End Get

        Set(eValue As eDisplayMode)
            _eDisplayMode = eValue
            SetDisplayMode()
        End Set
    End Property

    Public Property SLMImage As CSLMImage
        Get
            Return _SLMImage
        End Get

        Set(value As CSLMImage)
            _SLMImage = value
            SetBySLMImage()
        End Set
    End Property

    Public Property Selected As Boolean
        Get
            Return _bSelected
        End Get

        Set(bValue As Boolean)
            _bSelected = bValue
            SetSelectedState()
        End Set
    End Property
#End Region

#Region " Private Methods "
    ''' <summary>
    ''' Selected draws a red border of thickness 2. Unselected draws white at thickness 1.
    ''' </summary>
    Private Sub SetSelectedState()
        If (_bSelected) Then
            rectBorder.Stroke = Brushes.Red
            rectBorder.StrokeThickness = 2

        Else
            rectBorder.Stroke = Brushes.White
            rectBorder.StrokeThickness = 1
        End If
    End Sub

    ''' <summary>
    ''' Only one of the read-only label and the editable text box is visible at a time. ImageOnly
    ''' hides both.
    ''' </summary>
    Private Sub SetDisplayMode()
        Select Case _eDisplayMode
            Case eDisplayMode.ImageOnly
                tbName.Visibility = Windows.Visibility.Collapsed
                txtName.Visibility = Windows.Visibility.Collapsed

            Case eDisplayMode.NameReadOnly
                tbName.Visibility = Windows.Visibility.Visible
                txtName.Visibility = Windows.Visibility.Collapsed

            Case eDisplayMode.NameEditable
                tbName.Visibility = Windows.Visibility.Collapsed
                txtName.Visibility = Windows.Visibility.Visible
        End Select
    End Sub

    ''' <summary>
    ''' Requires a non-Nothing image with a non-Nothing Image. The layout size comes from
    ''' Image.Width and Height, while the tooltip reports PixelWidth and PixelHeight.
    ''' </summary>
    Private Sub SetBySLMImage()
        imgImage.Source = _SLMImage.Image
        imgImage.Width = _SLMImage.Image.Width
        imgImage.Height = _SLMImage.Image.Height
        txtName.Text = _SLMImage.Name
    End Sub

    Private Sub _SLMImage_NameChanged(sender As Object, e As System.EventArgs) Handles _SLMImage.NameChanged
        txtName.Text = _SLMImage.Name

    End Sub

    Private Sub txtName_TextChanged(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs)

    End Sub

    Private _ToolTip As ToolTip
    Private _ctlToolTip As ctlToolTip
    Private _ToolTipOpenedHandler As RoutedEventHandler

    ''' <summary>
    ''' Rebuilds the tag list on every opening, so tags changed since the last hover are shown. Each
    ''' stored tag key is looked up in CTags.TagList for its display name.
    ''' </summary>
    Private Sub ToolTip_Opened(sender As Object, e As RoutedEventArgs)
        Dim sTag As String
        _ctlToolTip.lbTags.Items.Clear()

        For Each sTag In SLMImage.Tags
            _ctlToolTip.lbTags.Items.Add(CTags.TagList(sTag).TagName)
        Next

        _ctlToolTip.tbTTImageName.Text = SLMImage.Name
        _ctlToolTip.tbImageHeight.Text = SLMImage.Image.PixelHeight.ToString
        _ctlToolTip.tbImageWidth.Text = SLMImage.Image.PixelWidth.ToString
    End Sub

#End Region

#Region "IDisposable Support"
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The guard makes repeated Dispose calls do nothing.
        If Not disposedValue Then
            If disposing Then
                ' dispose managed state (managed objects).
                _SLMImage = Nothing

                ' Me.ToolTip is only set after the mouse has entered, so a control that was never
                ' hovered has no handler to remove.
                If (Not Me.ToolTip Is Nothing) Then
                    Dim ToolTip As System.Windows.Controls.ToolTip = CType(Me.ToolTip, System.Windows.Controls.ToolTip)
                    ToolTip.RemoveHandler(System.Windows.Controls.ToolTip.OpenedEvent, _ToolTipOpenedHandler)
                    _ToolTipOpenedHandler = Nothing
                    Me.ToolTip = Nothing
                    _ctlToolTip = Nothing
                End If
            End If
        End If
        ' Set even when disposing is False, so a later Dispose(True) skips cleanup.
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region " Event Handlers (methods) "
    Private Sub UserControl_MouseEnter(sender As System.Object, e As System.Windows.Input.MouseEventArgs)

        ' The tooltip, its content control and the handler are created once. Later mouse entries
        ' reuse them.
        If (_ToolTip Is Nothing) Then
            _ToolTip = New ToolTip

            _ctlToolTip = New ctlToolTip
            _ToolTip.Content = _ctlToolTip
            _ToolTipOpenedHandler = New RoutedEventHandler(AddressOf ToolTip_Opened)

            '   Must remove the handler for the ToolTipOpeningEvent when the user control is disposed of.
            'This keeps the garbage collector from thinking that render engine object for a user control is 
            'still needed because it is referenced in the delegate that is stored as a dynamicly added
            'attached event.
            _ToolTip.AddHandler(System.Windows.Controls.ToolTip.OpenedEvent, _ToolTipOpenedHandler)
            Me.ToolTip = _ToolTip
        End If
    End Sub

#End Region

End Class
