''' <summary>
''' Shared settings read by CErrorLog. SetApplication must run before anything is logged, because
''' ErrorDirectory starts as Nothing.
''' </summary>
Public Class CAppInfo

#Region "Private Members"

    'getters and setters are for the object but since we only need these once per applicaiton call
    'we can make then shared members that will be uniform across all instances 
    Private Shared _sFileLogPath As String = Nothing
    Private Shared _sErrorDirectory As String = Nothing
    Private Shared _sAppName As String = Nothing
    Private Shared _sAppVersion As String = Nothing

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' CErrorLog.LogFileError sets this on each log attempt; it stays Nothing until the first
    ''' attempt.
    ''' </summary>
    Public Shared Property FileLogPath As String
        Get
            Return _sFileLogPath
        End Get

        Set(value As String)
            _sFileLogPath = value
        End Set
    End Property

    Public Shared Property ErrorDirectory As String
        Get
            Return _sErrorDirectory
        End Get

        Set(value As String)
            _sErrorDirectory = value
        End Set
    End Property

    Public Shared Property ApplicationName As String
        Get
            Return _sAppName
        End Get

        Set(value As String)
            _sAppName = value
        End Set
    End Property


    Public Shared Property ApplicationVersion As String
        Get
            Return _sAppVersion
        End Get

        Set(value As String)
            _sAppVersion = value
        End Set
    End Property

#End Region


    ''' <summary>
    ''' The log folder is Errorlogs under sPath, e.g. sPath X gives X\Errorlogs.
    ''' </summary>
    Shared Sub SetApplication(ByVal sPath As String, ByVal sAppName As String, ByVal sAppVersion As String)
        _sErrorDirectory = sPath & "\Errorlogs"
        _sAppName = sAppName
        _sAppVersion = sAppVersion

    End Sub

End Class
