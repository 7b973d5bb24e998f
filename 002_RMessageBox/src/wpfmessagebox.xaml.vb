' Shows a message with an optional icon and a row of buttons, then records which button closed the
' window. The Friend constructor sets the title, topmost flag and text, widens the window to fit
' the longest line, picks the icon, builds the buttons and then marks one as default. That last
' step must run after the buttons exist, because it reads the button fields. Each button's Click
' handler stores a MessageBoxResult and closes the window, and Result exposes it afterwards.
Imports System.Resources
Imports System.Windows
Imports System.Drawing

''' <summary>
''' Interaction logic for wpfMessageBox.xaml
''' </summary>
Partial Public Class wpfMessageBox
    Inherits DevComponents.WpfRibbon.AdvWindow

    Private WithEvents mOKButton As BelvoNo.ImageButton
    Private WithEvents mCancelButton As BelvoNo.ImageButton
    Private WithEvents mYesButton As BelvoNo.ImageButton
    Private WithEvents mNoButton As BelvoNo.ImageButton
    ''' <summary>
    ''' Keeps MessageBoxResult.None, the enum's zero value, until a button is clicked, so closing
    ''' the window any other way leaves Result at None.
    ''' </summary>
    Private mResult As MessageBoxResult

    Friend Sub New(ByVal sMessage As String, _
                   ByVal sTitle As String, _
                   ByVal ButtonType As eMessageBoxButtonType, _
                   ByVal ImageType As eMessageBoxImage, _
                   ByVal bTopMost As Boolean, _
                   ByVal DefaultKey As eDefaultKey)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Title = sTitle
        Me.Topmost = bTopMost
        lblMessage.Text = sMessage
        SetFormWidthFromMessage(sMessage)
        SetImage(ImageType)
        SetButtons(ButtonType)
        ' DefaultKey must name a button that ButtonType created; any other button field is still
        ' Nothing at this point.
        SetDefaultKey(DefaultKey)

    End Sub
    Public Sub New()
        MessageBox.Show("Does Not support calling use RMessagebox instead")
       
    End Sub

    Public ReadOnly Property Result() As MessageBoxResult
        Get
            Return mResult
        End Get
    End Property

    ''' <summary>
    ''' Grows the window only by the amount the widest line exceeds 200 units. For example, a
    ''' longest line measuring 350 wide adds 150 to Width. Narrower text never shrinks the window.
    ''' </summary>
    Private Sub SetFormWidthFromMessage(ByVal sMessage As String)

        Dim iLen As Integer
        Dim sLongestString As String = String.Empty

        ' Get longest paragraph
        For Each sLine As String In sMessage.Split(vbNewLine)
            If sLine.Length > iLen Then
                sLongestString = sLine
                iLen = sLine.Length
            End If
        Next

        ' The bitmap exists only to provide a Graphics object for MeasureString. Its 600 by 100
        ' size does not limit the measured width.
        Dim bmp As New Bitmap(600, 100)
        Dim g As Graphics = Graphics.FromImage(bmp)
        ' Builds a GDI font from the label's first family name and its size, so the measurement
        ' approximates the label's own text.
        Dim f As New Font(lblMessage.FontFamily.FamilyNames.Values(0), lblMessage.FontSize)
        Dim fStringBoundaries As SizeF
        fStringBoundaries = g.MeasureString(sLongestString, f)
        f.Dispose()
        g.Dispose()
        bmp.Dispose()
        Dim fLabelWidth As Double
        fLabelWidth = fStringBoundaries.Width

        ' If only message is longer increase width
        If fLabelWidth > 200 Then
            Me.Width = Me.Width + (fLabelWidth - 200)
        End If
    End Sub
    Private Sub SetImage(ByVal eImage As eMessageBoxImage)

        Dim bImage As System.Drawing.Bitmap = Nothing

        Select Case eImage
            Case eMessageBoxImage.Asterick
                bImage = My.Resources.Asterick64
            Case eMessageBoxImage.Error
                bImage = My.Resources.Error64
            Case eMessageBoxImage.Exclaimation
                bImage = My.Resources.Exclaimation64
            Case eMessageBoxImage.Hand
                bImage = My.Resources.Hand64
            Case eMessageBoxImage.Information
                bImage = My.Resources.Information64
            Case eMessageBoxImage.None
                ' For None, the image width is set to 0 so no blank space is kept for an icon.
                ' bImage stays Nothing, so the source is cleared below.
                imgImage.Width = 0
            Case eMessageBoxImage.Question
                bImage = My.Resources.Question64
            Case eMessageBoxImage.Stop
                bImage = My.Resources.Stop64
            Case eMessageBoxImage.Warning
                bImage = My.Resources.Warning64
            Case eMessageBoxImage.thumb
                bImage = My.Resources.Thumb64
        End Select

        ' Any value not matched above also leaves bImage as Nothing and shows no picture.
        If bImage Is Nothing Then
            imgImage.Source = Nothing
        Else
            imgImage.Source = RALRAREXCommon.Image.GetBitmapSource(bImage)
        End If

    End Sub
    Private Sub SetButtons(ByVal ButtonType As eMessageBoxButtonType)

        ' Clears the panel first so only the buttons for this ButtonType remain, added in the
        ' order they are created. An unmatched ButtonType leaves the panel empty.
        spButtons.Children.Clear()
        Select Case ButtonType
            Case eMessageBoxButtonType.OK
                Me.CreateOKButton()
            Case eMessageBoxButtonType.OKCancel
                Me.CreateOKButton()
                Me.CreateCancelButton()
            Case eMessageBoxButtonType.YesNo
                Me.CreateYesButton()
                Me.CreateNoButton()
            Case eMessageBoxButtonType.YesNoCancel
                Me.CreateYesButton()
                Me.CreateNoButton()
                Me.CreateCancelButton()
        End Select

    End Sub
    Private Sub SetDefaultKey(ByVal DefaultKey As eDefaultKey)

        Select Case DefaultKey
            Case eDefaultKey.Cancel
                mCancelButton.IsDefault = True
            Case eDefaultKey.No
                mNoButton.IsDefault = True
            Case eDefaultKey.None
            Case eDefaultKey.OK
                mOKButton.IsDefault = True
            Case eDefaultKey.Yes
                mYesButton.IsDefault = True
        End Select

    End Sub
    Private Sub CreateOKButton()
        ' Assigning to this WithEvents field connects mOKButton_Clicked to the new instance. The
        ' other Create methods work the same way for their handlers.
        mOKButton = New BelvoNo.ImageButton
        mOKButton.Text = "OK"
        mOKButton.Image = My.Resources.GreenCheck16
        spButtons.Children.Add(mOKButton)
    End Sub
    Private Sub CreateCancelButton()
        mCancelButton = New BelvoNo.ImageButton
        mCancelButton.Text = "Cancel"
        mCancelButton.Image = My.Resources.Exit16
        spButtons.Children.Add(mCancelButton)
    End Sub
    Private Sub CreateYesButton()
        mYesButton = New BelvoNo.ImageButton
        mYesButton.Text = "Yes"
        mYesButton.Image = My.Resources.GreenCheck16
        spButtons.Children.Add(mYesButton)
    End Sub
    Private Sub CreateNoButton()
        mNoButton = New BelvoNo.ImageButton
        mNoButton.Text = "No"
        mNoButton.Image = My.Resources.Remove16
        spButtons.Children.Add(mNoButton)
    End Sub

    Private Sub mCancelButton_Clicked(ByVal sender As Object, ByVal e As EventArgs) Handles mCancelButton.Click
        ' The result is stored before Close so it is already set when the caller reads Result
        ' after the window closes.
        mResult = MessageBoxResult.Cancel
        Me.Close()
    End Sub
    Private Sub mNoButton_Clicked(ByVal sender As Object, ByVal e As EventArgs) Handles mNoButton.Click
        mResult = MessageBoxResult.No
        Me.Close()
    End Sub
    Private Sub mOKButton_Clicked(ByVal sender As Object, ByVal e As EventArgs) Handles mOKButton.Click
        mResult = MessageBoxResult.OK
        Me.Close()
    End Sub
    Private Sub mYesButton_Clicked(ByVal sender As Object, ByVal e As EventArgs) Handles mYesButton.Click
        mResult = MessageBoxResult.Yes
        Me.Close()
    End Sub

End Class
