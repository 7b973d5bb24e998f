Imports System.IO

Public Class CErrorLog

#Region "Public Shared Methods"

    Public Shared Sub LogAnError(ByVal ErrorText As String)
        ' This exception is never thrown, so its stack trace in the log is empty.
        Dim ex As New Exception(ErrorText)

        LogAnError(ex)
    End Sub

    Public Shared Sub LogAnError(ByVal ex As Exception)
        Dim bLogged As Boolean = False
        Dim stb As New System.Text.StringBuilder

        'log into file
        bLogged = LogFileError(ex)
        If bLogged Then
            'build error message to show to user
            stb.AppendLine("An Error Has occured, the error was logged to:")
            stb.Append("to the file ")
            stb.AppendLine(CAppInfo.FileLogPath)
        Else
            stb.Append("An Error Has Occured. No error info was logged")
        End If

        ' Shows a modal WPF window, so this must run on the UI thread, and it blocks until the
        ' user closes the window.
        Dim win As New wpfError(ex, stb.ToString)
        win.ShowDialog()
    End Sub

    ''//---------------------------------------------------------------------------
    ''//Logs the desired error message to a file. This method assumes the file
    ''//application setup in application manifest is true.
    ''//---------------------------------------------------------------------------
    ''//s - exception object containing the information about the program, user and
    ''//     error generated
    ''//---------------------------------------------------------------------------
    Public Shared Function LogFileError(ByVal ex As Exception) As Boolean
        ' Any failure is caught and returned as False instead of being rethrown, including a
        ' missing ErrorDirectory when SetApplication never ran.
        Dim bSuccess As Boolean = False
        Dim ioex As Exception

        Try
            If Directory.Exists(CAppInfo.ErrorDirectory) = False Then
                Directory.CreateDirectory(CAppInfo.ErrorDirectory)
            End If

            ' One file per month, named by month and year. The True flag below appends, so earlier
            ' entries are kept.
            CAppInfo.FileLogPath = CAppInfo.ErrorDirectory & "\" & Now.ToString("MM-yyyy_") & "ErrorLog.txt"

            'pass the path to the file and the error to the new WriteAllText method.
            'we can use the true flag to have new errors appended to the end of the file
            'so older error information is not replaced
            My.Computer.FileSystem.WriteAllText(CAppInfo.FileLogPath, GetErrorText(ex), True)
            bSuccess = True
        Catch ioex

        End Try

        Return bSuccess
    End Function


    ''//---------------------------------------------------------------------------
    ''//Gets information about the machine and user running the following assembly
    ''//to be logged as separate text.
    ''//---------------------------------------------------------------------------
    ''//ex - exception object containing the information about the program, user and
    ''//     error generated
    ''//---------------------------------------------------------------------------
    Public Shared Function GetErrorText(ByVal ex As Exception) As String
        ' Only the outer exception's message and stack trace are written; inner exceptions are not
        ' included.
        Dim stbErrorText As New System.Text.StringBuilder

        With stbErrorText
            .Append("Program Name: ")
            .AppendLine(CAppInfo.ApplicationName)

            .Append("Program Version: ")
            .AppendLine(CAppInfo.ApplicationVersion)

            .Append("Error Date: ")
            .AppendLine(Now.ToString("MM/dd/yyyy HH:mm:ss"))

            .Append("User Name: ")
            .AppendLine(Environment.UserName)

            .Append("Computer Name: ")
            .AppendLine(Environment.MachineName)

            .Append("Message :")
            .AppendLine(ex.Message)

            .Append("Stack Trace: ")
            .AppendLine(ex.StackTrace)
            .AppendLine("****************************************************************")
            .AppendLine()
        End With

        Return stbErrorText.ToString
    End Function

#End Region


End Class
