Imports LetterMaker2.Configuration
Imports LetterMaker2.Application
Imports RMessageBox
Imports System.IO
Imports System.Xml.Serialization

Public Class CConfig

    ''' <summary>
    ''' Declaration order matters: _SavedConfig must be built before the next shared initializer
    ''' clones it into _Config.
    ''' </summary>
    Private Shared _SavedConfig As New CConfigInfo
    Private Shared _Config As CConfigInfo = _SavedConfig.Clone
    Private Shared _SettingsFolder As DirectoryInfo

    Public Shared ReadOnly Property SettingsFolder As DirectoryInfo
        Get
            Return _SettingsFolder
        End Get
    End Property
    Public Shared ReadOnly Property SavedConfig As CConfigInfo
        Get
            Return _SavedConfig
        End Get
    End Property
    Public Shared ReadOnly Property Config As CConfigInfo
        Get
            Return _Config
        End Get
    End Property
    ''' <summary>
    ''' Picks the font size from whichever letter style UseSmoothLetters selects.
    ''' </summary>
    Public Shared ReadOnly Property CurrentFontSize As Integer
        Get
            If _Config.UseSmoothLetters = True Then
                Return _Config.SmoothImageFontSize
            Else
                Return _Config.ClassicImageFontSize
            End If
        End Get
    End Property
    ''' <summary>
    ''' Writes only the working _Config; SavedConfig stays the snapshot taken at the last load.
    ''' </summary>
    Friend Shared Sub SaveCurrentConfig(sFile As String)
        Dim ser As New XmlSerializer(GetType(CConfigInfo))
        Dim writer As New StreamWriter(sFile)
        ser.Serialize(writer, _Config)
        writer.Close()
    End Sub
    ''' <summary>
    ''' Replaces the working config with the file's contents, then takes SavedConfig from
    ''' _Config.Clone.
    ''' </summary>
    Friend Shared Sub LoadSavedConfig(sFile As String)
        Dim ser As New XmlSerializer(GetType(CConfigInfo))
        Dim reader As New StreamReader(sFile)
        _Config = ser.Deserialize(reader)
        reader.Close()
        _SavedConfig = _Config.Clone
    End Sub
    ''' <summary>
    ''' Returns True only when the folder already exists or was just created. SettingsFolder is set
    ''' only in those cases and otherwise stays as it was. Each failure shows a message and returns
    ''' False.
    ''' </summary>
    Friend Shared Function CheckCreateSettingsFolder() As Boolean
        Dim bExists As Boolean = False

        Dim SettingsFolderPath As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\Super Letter Maker2\Settings"
        Try
            If My.Computer.FileSystem.DirectoryExists(SettingsFolderPath) Then
                _SettingsFolder = New IO.DirectoryInfo(SettingsFolderPath)
                bExists = True
            Else
                Try
                    My.Computer.FileSystem.CreateDirectory(SettingsFolderPath)
                    _SettingsFolder = New IO.DirectoryInfo(SettingsFolderPath)
                    bExists = True
                Catch ex As Exception
                    R.MessageBox.Show("Can not create Settings Folder", "Unable to Create Folder", Nothing, eMessageBoxImage.error, True)
                End Try
            End If
        Catch ex As Exception
            R.MessageBox.Show("Can not access Settings Folder, Program must close", "Unable to Access Folder", Nothing, eMessageBoxImage.error, True)
        End Try

        Return bExists
    End Function
End Class
