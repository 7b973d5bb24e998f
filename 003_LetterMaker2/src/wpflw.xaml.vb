' A registration dialog that tells its caller the choice made through ReturnValue once it closes:
' 0 for cancel, 1 for the trial, 2 for activate, or 10 when a selected registration file passes
' the check, in which case DXF holds the parsed data. The constructor shows the trial panel with
' days left when My.Application.ivv is 11, disables the trial button when it is 6, and hides both
' otherwise. A chosen text file is unpacked to XML by CLetterMaker.UnSuperLetter and then parsed
' by CDXF.GetDXFFromXML.
Imports Microsoft.Win32
Imports System.Diagnostics
Imports System.IO
Imports System.Windows
Imports RMessageBox
Partial Public Class wpflw
    ''' <summary>
    ''' Starts at 0, the same value Cancel sets, so closing the window any other way reads like
    ''' Cancel.
    ''' </summary>
    Dim _iReturnValue As Integer = 0
    Dim _DXF As CDXF = Nothing

    Friend Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If My.Application.ivv = 11 Then
            grd30Day.Visibility = Windows.Visibility.Visible
            cmd30Daytrial.Visibility = Windows.Visibility.Visible
            ' Days left is the expiry in _dTDE minus now: an expiry 5.5 days ahead gives ts.Days =
            ' 5 because Days truncates, and a past expiry gives zero or a negative number.
            Dim ts As TimeSpan = New TimeSpan(My.Application._dTDE.Ticks - DateTime.Now.Ticks)
            tbDaysLeft.Text = ts.Days.ToString
        Else
            If My.Application.ivv = 6 Then 'click once just make grey for now 
                cmd30Daytrial.IsEnabled = False
            Else
                grd30Day.Visibility = Windows.Visibility.Collapsed
                cmd30Daytrial.Visibility = Windows.Visibility.Collapsed
            End If
        End If
    End Sub

    Friend Property ReturnValue() As Integer
        Get
            Return _iReturnValue
        End Get
        Set(ByVal value As Integer)
            _iReturnValue = value
        End Set
    End Property

    Friend ReadOnly Property DXF() As CDXF
        Get
            Return _DXF
        End Get
    End Property

    Private Sub cmd30Daytrial_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        _iReturnValue = 1
        Me.Close()
    End Sub

    Private Sub cmdActivate_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        _iReturnValue = 2
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        _iReturnValue = 0
        Me.Close()
    End Sub

    Private Sub cmdSelectFile_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim ofd As New OpenFileDialog
        Dim bResult As Nullable(Of Boolean)
        ofd.Filter = "text file|*.txt"
        bResult = ofd.ShowDialog()
        If bResult = True Then
            Dim sText As String
            Try
                sText = My.Computer.FileSystem.ReadAllText(ofd.FileName)
                Try
                    Dim lm As New CLetterMaker("REGISTRATION_KEY_PLACEHOLDER")
                    Dim sXML As String = lm.UnSuperLetter(sText)
                    Dim dxf As CDXF = CDXF.GetDXFFromXML(sXML)
                    ' A null result, a wrong AccessLevel, or any exception in unpacking or parsing
                    ' all show the same warning and leave the dialog open.
                    If dxf Is Nothing = False Then
                        _DXF = dxf
                        'a registration file must be a full paid for one do not change that
                        If _DXF.AccessLevel = 10 Then
                            _iReturnValue = 10
                            Me.Close()
                        Else
                            R.MessageBox.Show("Not a Valid Registration File!", eMessageBoxButtonType.Ok, eMessageBoxImage.Warning)
                        End If
                    Else
                        R.MessageBox.Show("Not a Valid Registration File!", eMessageBoxButtonType.Ok, eMessageBoxImage.Warning)
                    End If
                Catch ex2 As Exception
                    R.MessageBox.Show("Not a Valid Registration File!", eMessageBoxButtonType.Ok, eMessageBoxImage.Warning)
                End Try
                ' Once the file has been read, the method returns here, so the load-failure
                ' message below appears only when reading the file threw.
                Exit Sub
            Catch ex As Exception

            End Try
            R.MessageBox.Show("Registration Key Failed to Load!", eMessageBoxButtonType.Ok, eMessageBoxImage.Warning)
        End If
    End Sub

    Private Sub cmdBuy_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        System.Diagnostics.Process.Start("http://www.letters.example/paypal/buy.aspx")
    End Sub
End Class
