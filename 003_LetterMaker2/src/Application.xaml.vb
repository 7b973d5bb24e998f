Imports System.Windows
Imports RMessageBox
Imports System.IO
Imports LetterMaker2.Configuration
Imports LetterMaker2.ImagePacks
Imports LetterMaker2.ImageGrouping
Imports BelvoNo
Imports Microsoft.Win32
Imports DevComponents.WpfRibbon
Imports DevComponents.WpfEditors


''' <summary>
''' Registration checking runs from Startup before any folders, color schemes or image packs are set
''' up. ddxf and SLR return _lNow to let startup go on, and Startup compares that value against
''' _lNow, so any other return value ends the program.
''' </summary>
Class Application

    Private _ImagePacks As New CImagePacks
    ''' <summary>
    ''' Captured once when the Application object is built. ddxf and SLR hand it back as the success
    ''' token, so a return of 0 (from Return Nothing, or a path that ends after Shutdown) never
    ''' matches it.
    ''' </summary>
    Private _lNow As Long = Date.Now.Ticks
    ''' <summary>
    ''' Holds the code of the registration branch that ran last. ddxf and SLR set it, and the ivv
    ''' property exposes it; ErrorText carries the matching message where one is set.
    ''' </summary>
    Private _ivv As Integer
    ''' <summary>
    ''' Opened writable in ddxf and kept open, so uDXF and the trial branch can write values back
    ''' later in the same run.
    ''' </summary>
    Private _bxf As RegistryKey
    Private _slmk As RegistryKey
    ''' <summary>
    ''' Each of the four instances derives its own key from its seed string, so a registry value can
    ''' only be decoded by the instance that encoded it, e.g. LetterKey with _clmun and LN with
    ''' _clnuv.
    ''' </summary>
    Private _clmun As New CLetterMaker("RALRAREX Letter Maker V2.0")
    Private _clmuv As New CLetterMaker("Copyright 2011")
    Private _clnun As New CLetterMaker("IXTEREN L.L.C.")
    Private _clnuv As New CLetterMaker("All Rights Reserved")
    ''' <summary>
    ''' Trial end: RegisteredDate plus 31 days for access level 1, or now plus 31 days for a new
    ''' trial started by uR30T.
    ''' </summary>
    Friend _dTDE As Date
    Private _DXF As CDXF
    Private _sErrorText As String = String.Empty

    Friend ReadOnly Property DXF As CDXF
        Get
            Return _DXF
        End Get
    End Property
    Friend ReadOnly Property ImagePacks As CImagePacks
        Get
            Return _ImagePacks
        End Get
    End Property
    Public Property ErrorText As String
        Get
            Return _sErrorText
        End Get
        Set(value As String)
            _sErrorText = value
        End Set
    End Property
    Friend ReadOnly Property ivv As Integer
        Get
            Return _ivv
        End Get
    End Property
    Friend ReadOnly Property now As Long
        Get
            Return _lNow
        End Get
    End Property

    ''' <summary>
    ''' The exception is logged and marked handled, so WPF does not take down the process with its
    ''' own error dialog; the program then shuts down normally.
    ''' </summary>
    Private Sub Application_DispatcherUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        CErrorLog.LogAnError(e.Exception)
        e.Handled = True
        Me.Shutdown()
    End Sub

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        ' ddxf may show message boxes or the modal registration window before this line returns.
        Dim lDE As Long = ddxf()
        Dim bFoldersExist As Boolean

        If lDE = _lNow Then
            CAppInfo.SetApplication(My.Application.Info.DirectoryPath, My.Application.Info.ProductName, My.Application.Info.Version.ToString)
            ' Both folders must exist or be creatable; if either check fails, startup ends before
            ' color schemes or packs are loaded.
            bFoldersExist = CImagePacks.CheckCreateImagePackFolder()

            If bFoldersExist = False Then
                Current.Shutdown()
                Exit Sub
            End If
            bFoldersExist = CImageGroups.CheckCreateImageGroupsFolder
            If bFoldersExist = False Then
                Current.Shutdown()
                Exit Sub
            End If

            SetColorSchemes()
            'Start instance of the ImagePacks Class
            Dim newImagePacks As New CImagePacks
            ' The list is loaded into the shared _ImagePacks field that the ImagePacks property
            ' exposes.
            _ImagePacks.LoadExistingImagePackList()

            ' Windows shown so far (licence and pack messages, the registration window) closed
            ' under OnExplicitShutdown; from here the program ends with its last window.
            ShutdownMode = ShutdownMode.OnLastWindowClose

        Else
            Shutdown()
        End If
    End Sub

    ''' <summary>
    ''' Opens HKLM\Software, using the Wow6432Node view when it exists, and reads paired values from
    ''' the SLM2 and UBXT keys. It decrypts both copies and requires them to agree before inspecting
    ''' the payload. Most paths return _lNow with the outcome stored in _ivv and _sErrorText; paths
    ''' through SLR return whatever the registration window yields.
    ''' </summary>
    Friend Function ddxf() As Long

        Try
            Dim rk As RegistryKey = Registry.LocalMachine.OpenSubKey("Software")

            Dim asubkeyz() As String = rk.GetSubKeyNames
            Dim bIs64 As Boolean = False
            ' The machine is treated as 64-bit only if a Wow6432Node subkey is present, and SLM2
            ' and UBXT are then read from beneath it.
            If Array.IndexOf(asubkeyz, "Wow6432Node") > -1 Then
                bIs64 = True
                Dim lrk As RegistryKey = rk.OpenSubKey("Wow6432Node")
                ' The second argument opens the key writable, which uDXF and the TR write need.
                _slmk = lrk.OpenSubKey("SLM2", True)
                _bxf = lrk.OpenSubKey("UBXT", True)
            Else
                _slmk = rk.OpenSubKey("SLM2", True)
                _bxf = rk.OpenSubKey("UBXT", True)
            End If

            ' A missing SLM2 key ends the check at once. Return Nothing gives 0 for a Long, which
            ' Startup rejects.
            If (_slmk Is Nothing) Then
                Dim sbx As New System.Text.StringBuilder
                sbx.AppendLine("Failed to verify registration.  (11)")
                sbx.AppendLine("Please Install from setup.exe")
                R.MessageBox.Show(sbx.ToString, "Verify Failed", Nothing, eMessageBoxImage.error, False)
                Return Nothing
            End If
            Dim oSLMK As Object = _slmk.GetValue("LetterKey")
            Dim oSLMN As Object = _slmk.GetValue("LetterNum")
            ' If UBXT is absent, _bxf is Nothing and this call throws, so control goes to the
            ' Catch and on to the registration window.
            Dim oUBXTK As Object = _bxf.GetValue("LK")
            Dim oUBXTN As Object = _bxf.GetValue("LN")
            Dim oUBXTT As Object = _bxf.GetValue("TR")

            ' TR is not required at this point; whether it is present decides the branches below.
            If oSLMK Is Nothing OrElse oSLMN Is Nothing OrElse oUBXTK Is Nothing OrElse oUBXTN Is Nothing Then
                _sErrorText = "Failed to verify registration  (1)"
                _ivv = 1
            Else
                Dim sSLMKey As String = CStr(oSLMK)
                Dim sSLMNum As String = CStr(oSLMN)

                Dim sUBXTKey As String = CStr(oUBXTK)
                Dim sUBXTNum As String = CStr(oUBXTN)

                ' UnSuperLetter swallows decode errors and returns whatever it decoded, which is
                ' empty when the Base64 parse fails. The empty checks below then reject such
                ' values.
                sSLMKey = _clmun.UnSuperLetter(sSLMKey)
                sSLMNum = _clmuv.UnSuperLetter(sSLMNum)

                sUBXTKey = _clnun.UnSuperLetter(sUBXTKey)
                sUBXTNum = _clnuv.UnSuperLetter(sUBXTNum)

                ' Both stores must decode to non-empty, identical key and number strings; any
                ' difference sets code 2.
                If sSLMKey <> String.Empty AndAlso sSLMNum <> String.Empty AndAlso sUBXTKey <> String.Empty AndAlso sUBXTNum <> String.Empty AndAlso sSLMKey = sUBXTKey AndAlso sSLMNum = sUBXTNum Then
                    ' A key containing CDXF is treated as the XML that GetXMLString produces,
                    ' whose root element is named after the CDXF type.
                    If sSLMKey.Contains("CDXF") Then
                        ' A registration payload without a TR value sends the user to the
                        ' registration window.
                        If oUBXTT Is Nothing Then
                            _ivv = 4
                            Return SLR()
                        Else
                            Dim dxf As CDXF = CDXF.GetDXFFromXML(sSLMKey)
                            If dxf.AccessLevel = 1 Then
                                ' Trial window: registered on day 0 gives dTDE on day 31, so a run
                                ' on day 32 takes the code 6 branch.
                                Dim dTDE As Date = dxf.RegisteredDate.AddDays(31)
                                ' A stored registered or last-run date later than the current
                                ' clock is rejected before the expiry test.
                                If dxf.RegisteredDate > Date.Now OrElse dxf.LastRunDate > Date.Now Then
                                    _sErrorText = "Failed to verify registration (5)"
                                    _ivv = 5
                                ElseIf dTDE < Date.Now Then
                                    _ivv = 6
                                Else
                                    ' uDXF stamps LastRunDate with now and rewrites all four
                                    ' values, so the next run's future-date check compares against
                                    ' this run.
                                    uDXF(dxf)
                                    _DXF = dxf
                                    _dTDE = CDate(dTDE)
                                    _ivv = 11
                                End If
                            ElseIf dxf.AccessLevel = 10 Then
                                ' LetterNum holds RegisteredDate.ToString as uDXF wrote it. It is
                                ' parsed back with the current culture and compared with the date
                                ' inside the XML.
                                Dim d As Date = Date.Parse(sSLMNum)
                                If d = dxf.RegisteredDate Then
                                    _DXF = dxf
                                    _ivv = 22
                                Else
                                    _ivv = 10
                                    _sErrorText = "Failed to verify registration  (10)"
                                End If
                            Else
                                _sErrorText = "Failed to verify registration (7)"
                                _ivv = 7
                            End If
                        End If
                    ElseIf sSLMKey = "30DayTrial" AndAlso sSLMNum = "01/01/1970" Then
                        If oUBXTT Is Nothing Then
                            _bxf.SetValue("TR", _clmun.SupperLetter(Date.Now.ToString))
                            uR30T()
                            _ivv = 11
                        Else
                            _sErrorText = "Failed to verify registration (3)"
                            _ivv = 3
                        End If
                    End If
                Else
                    _ivv = 2
                    _sErrorText = "Failed to verify registration  (2)"
                End If
            End If
            ' The failure branches above only set codes and still reach this line, so their
            ' outcome travels in ivv and ErrorText, not in the return value.
            Return _lNow
        Catch ex As Exception
            _ivv = 9
            R.MessageBox.Show("Failed to verify registration  (9)", "Verify Failed", Nothing, eMessageBoxImage.error, False)
            Return SLR()
        End Try
    End Function
    ''' <summary>
    ''' Builds a fresh level 1 record starting now, sets the trial end 31 days ahead, and persists
    ''' it through uDXF.
    ''' </summary>
    Friend Sub uR30T()
        Dim DXF As New CDXF
        DXF.RegisteredDate = Date.Now
        DXF.AccessLevel = 1
        _dTDE = Date.Now.AddDays(31)
        uDXF(DXF)
    End Sub
    ''' <summary>
    ''' Writes the same XML and date string to both key stores, each encrypted with its own
    ''' instance, which is the pairing ddxf's equality check expects. It needs _slmk and _bxf to
    ''' have been opened by ddxf first.
    ''' </summary>
    Friend Sub uDXF(dxf As CDXF)
        dxf.LastRunDate = Date.Now
        Dim sUD As String = dxf.GetXMLString
        _slmk.SetValue("LetterKey", _clmun.SupperLetter(sUD))
        _slmk.SetValue("LetterNum", _clmuv.SupperLetter(dxf.RegisteredDate.ToString))

        _bxf.SetValue("LK", _clnun.SupperLetter(sUD))
        _bxf.SetValue("LN", _clnuv.SupperLetter(dxf.RegisteredDate.ToString))
    End Sub

    ''' <summary>
    ''' Without an owner, the window is centered on the screen.
    ''' </summary>
    Friend Function SLR() As Long
        Return SLR(Nothing)
    End Function
    ''' <summary>
    ''' Shows the registration window modally. ReturnValue 0 shuts the program down, 10 persists the
    ''' window's DXF and sets code 22, and any other value returns _lNow with nothing changed.
    ''' </summary>
    Friend Function SLR(Win As Window) As Long
        Dim regWindow As New wpflw()
        If Win IsNot Nothing Then
            regWindow.Owner = Win
            regWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner
        Else
            regWindow.WindowStartupLocation = WindowStartupLocation.CenterScreen
        End If

        regWindow.ShowDialog()

        If regWindow.ReturnValue = 0 Then
            ' Shutdown does not leave the method; it falls through to End Function and returns 0,
            ' which Startup rejects.
            Shutdown()
        Else
            If regWindow.ReturnValue = 10 Then
                Try
                    uDXF(regWindow.DXF)
                    R.MessageBox.Show("Thank you for registering!", "Registration Success", Nothing, eMessageBoxImage.thumb)
                    _DXF = regWindow.DXF
                    _ivv = 22
                    Return _lNow
                Catch ex As Exception
                    ' If persisting fails, the program shuts down with code 12 and falls through
                    ' to return 0.
                    R.MessageBox.Show("Registration Failed to Load (12)!", "Registration Error", Nothing, eMessageBoxImage.error)
                    _ivv = 12
                    Shutdown()
                End Try
            Else
                Return _lNow
            End If
        End If
    End Function
    Private Sub S30DT()
        MessageBox.Show("Begin 30 Day Trial")
    End Sub


    ''' <summary>
    ''' Both are process-wide settings, applied once at startup before any view opens.
    ''' </summary>
    Private Sub SetColorSchemes()
        'Since both views can be open at the same time, I will preset the color shemes here.

        'Ribbon
        Ribbon.SetColorScheme(eRibbonVisualStyle.Office2007Black)
        'Editors
        EditColors.ChangeColorScheme(CType(1, eEditorsVisualStyle))
    End Sub
End Class

#Region "Classes for CDXF Letter Maker"
''' <summary>
''' Symmetric string encoder. Triple DES uses a key from a truncated SHA-1 of the seed and an IV
''' from a SHA-1 of an empty string. SupperLetter turns UTF-16 text into encrypted Base64, and
''' UnSuperLetter reverses it. The same seed yields the same key on every run, so values written in
''' one run decode in the next.
''' </summary>
Friend NotInheritable Class CLetterMaker
    Implements IDisposable

    Private _TDCS As New System.Security.Cryptography.TripleDESCryptoServiceProvider

    Public Sub New(ByVal sChar As String)
        ' KeySize \ 8 converts bits to bytes: 24 bytes for the default 192-bit key, and BlockSize
        ' \ 8 gives 8 bytes for the IV.
        _TDCS.Key = TruncateHash(sChar, _TDCS.KeySize \ 8)
        _TDCS.IV = TruncateHash("", _TDCS.BlockSize \ 8)
    End Sub

    Friend Function SupperLetter(ByVal sTextToSuper As String) As String
        Dim bCyrpt As Byte() = System.Text.Encoding.Unicode.GetBytes(sTextToSuper)
        Dim ms As New System.IO.MemoryStream
        Dim str As New System.Security.Cryptography.CryptoStream(ms, _TDCS.CreateEncryptor, System.Security.Cryptography.CryptoStreamMode.Write)
        str.Write(bCyrpt, 0, bCyrpt.Length)
        str.FlushFinalBlock()
        Return Convert.ToBase64String(ms.ToArray)
    End Function
    ''' <summary>
    ''' Errors from Base64 parsing or decryption are swallowed, and the method returns whatever
    ''' bytes reached ms before the failure.
    ''' </summary>
    Friend Function UnSuperLetter(ByVal sTextToUnSuper As String) As String
        Dim ms As New System.IO.MemoryStream
        Try
            Dim bCrpt As Byte() = Convert.FromBase64String(sTextToUnSuper)
            Dim s As New System.Security.Cryptography.CryptoStream(ms, _TDCS.CreateDecryptor, System.Security.Cryptography.CryptoStreamMode.Write)
            s.Write(bCrpt, 0, bCrpt.Length)
            s.FlushFinalBlock()
        Catch ex As Exception
            Try
            Catch ex2 As Exception

            End Try
        End Try
        Return System.Text.Encoding.Unicode.GetString(ms.ToArray)
    End Function
    Private Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()
        Dim sha1 As New System.Security.Cryptography.SHA1CryptoServiceProvider
        Dim keyBytes As Byte() = System.Text.Encoding.Unicode.GetBytes(key)
        Dim hash As Byte() = sha1.ComputeHash(keyBytes)
        ' ReDim Preserve cuts the 20-byte SHA-1 digest to the requested length, or extends it with
        ' zero bytes when more are asked for.
        ReDim Preserve hash(length - 1)
        Return hash
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                _TDCS.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region
End Class
''' <summary>
''' Registration record stored as XmlSerializer XML. Its public read/write properties form the
''' stored format, so renaming one changes the XML and stops older stored values from mapping onto
''' it.
''' </summary>
Public Class CDXF

    Private _dateRegisteredDate As Date
    Private _dateLastRunDate As Date
    Private _sRegVersion As String = String.Empty
    Private _sLastRunProgramVersion As String = String.Empty
    Private _sSerialNumber As String = String.Empty
    ''' <summary>
    ''' ddxf accepts only levels 1 and 10; any other value, including this default, gives code 7.
    ''' </summary>
    Private _iAccessLevel As Integer = 0

    Public Property SerialNumber As String
        Get
            Return _sSerialNumber
        End Get
        Set(value As String)
            _sSerialNumber = value
        End Set
    End Property
    Public Property RegisteredDate As Date
        Get
            Return _dateRegisteredDate
        End Get
        Set(value As Date)
            _dateRegisteredDate = value
        End Set
    End Property
    Public Property LastRunDate As Date
        Get
            Return _dateLastRunDate
        End Get
        Set(value As Date)
            _dateLastRunDate = value
        End Set
    End Property
    Public Property RegVersion As String
        Get
            Return _sRegVersion
        End Get
        Set(value As String)
            _sRegVersion = value
        End Set
    End Property
    Public Property LastRunProgramVersion As String
        Get
            Return _sLastRunProgramVersion
        End Get
        Set(value As String)
            _sLastRunProgramVersion = value
        End Set
    End Property
    Public Property AccessLevel As Integer
        Get
            Return _iAccessLevel
        End Get
        Set(value As Integer)
            _iAccessLevel = value
        End Set
    End Property
    Friend Function GetXMLString() As String
        Dim ser As New System.Xml.Serialization.XmlSerializer(GetType(CDXF))
        Dim sb As New System.Text.StringBuilder
        Dim writer As New System.IO.StringWriter(sb)
        ' Serializing through a StringWriter yields a UTF-16 XML declaration. uDXF then encrypts
        ' the whole string.
        ser.Serialize(writer, Me)
        writer.Close()
        Return sb.ToString
    End Function
    Friend Shared Function GetDXFFromXML(ByVal sXML As String) As CDXF
        Dim ser As New System.Xml.Serialization.XmlSerializer(GetType(CDXF))
        Dim read As New System.IO.StringReader(sXML)
        ' Malformed XML throws here; in ddxf that exception is caught and leads to the
        ' registration window.
        Return ser.Deserialize(read)
    End Function
End Class
Namespace Text_Classes
    Friend Class CLetterScope
        Private _iLetterScope As Integer = 0
        Private _sLetters As String = String.Empty
        Private _LetterMaker As CLetterMaker

        Friend ReadOnly Property LetterScope As Integer
            Get
                Return _iLetterScope
            End Get
        End Property
        ''' <summary>
        ''' Opens SLM2 directly under Software without the Wow6432Node test used in ddxf, and
        ''' creates it if it is missing.
        ''' </summary>
        Friend Sub New()

            Dim rk As RegistryKey = Registry.LocalMachine.OpenSubKey("Software")
            Dim asubkeyz() As String = rk.GetSubKeyNames
            Dim slmk As RegistryKey

            If asubkeyz.Contains("SLM2") = True Then
                Dim index As Integer = Array.IndexOf(asubkeyz, "SLM2")
                slmk = rk.OpenSubKey(asubkeyz(index))
            Else
                slmk = rk.CreateSubKey("SLM2")
            End If

            Dim aItem() As String = slmk.GetValueNames

            If aItem.Contains("LetterKey") = True Then

            End If
        End Sub
    End Class

End Namespace
''' <summary>
''' Same code as CLetterMaker, so given the same seed, either class decodes what the other encodes.
''' </summary>
Friend NotInheritable Class XLetterMaker
    Implements IDisposable

    Private _TDCS As New System.Security.Cryptography.TripleDESCryptoServiceProvider

    Public Sub New(ByVal sChar As String)
        _TDCS.Key = TruncateHash(sChar, _TDCS.KeySize \ 8)
        _TDCS.IV = TruncateHash("", _TDCS.BlockSize \ 8)
    End Sub

    Friend Function SupperLetter(ByVal sTextToSuper As String) As String
        Dim bCyrpt As Byte() = System.Text.Encoding.Unicode.GetBytes(sTextToSuper)
        Dim ms As New System.IO.MemoryStream
        Dim str As New System.Security.Cryptography.CryptoStream(ms, _TDCS.CreateEncryptor, System.Security.Cryptography.CryptoStreamMode.Write)
        str.Write(bCyrpt, 0, bCyrpt.Length)
        str.FlushFinalBlock()
        Return Convert.ToBase64String(ms.ToArray)
    End Function
    Friend Function UnSuperLetter(ByVal sTextToUnSuper As String) As String
        Dim ms As New System.IO.MemoryStream
        Try
            Dim bCrpt As Byte() = Convert.FromBase64String(sTextToUnSuper)
            Dim s As New System.Security.Cryptography.CryptoStream(ms, _TDCS.CreateDecryptor, System.Security.Cryptography.CryptoStreamMode.Write)
            s.Write(bCrpt, 0, bCrpt.Length)
            s.FlushFinalBlock()
        Catch ex As Exception
            Try
            Catch ex2 As Exception

            End Try
        End Try
        Return System.Text.Encoding.Unicode.GetString(ms.ToArray)
    End Function
    Private Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()
        Dim sha1 As New System.Security.Cryptography.SHA1CryptoServiceProvider
        Dim keyBytes As Byte() = System.Text.Encoding.Unicode.GetBytes(key)
        Dim hash As Byte() = sha1.ComputeHash(keyBytes)
        ReDim Preserve hash(length - 1)
        Return hash
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                _TDCS.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region
End Class
#End Region
