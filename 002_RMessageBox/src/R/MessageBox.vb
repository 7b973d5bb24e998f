' Shows a message dialog and returns its MessageBoxResult through one six-argument Show, and every
' shorter overload fills in defaults and delegates to it. An omitted title becomes an empty
' string, an omitted image becomes eMessageBoxImage.None, and TopMost is False unless passed. When
' the caller chooses the buttons, the default key is None unless given. Overloads that fix the
' buttons to OK also make OK the default key.
Imports System.Windows
Namespace R
Public Class MessageBox
    Public Shared Function Show(ByVal Message As String, ByVal Title As String, ByVal ButtonType As eMessageBoxButtonType, ByVal ImageType As eMessageBoxImage, ByVal TopMost As Boolean, ByVal DefaultKey As eDefaultKey) As MessageBoxResult
        ' A new wpfMessageBox is built on each call, and Result is read only after ShowDialog
        ' returns.
        Dim mb As New wpfMessageBox(Message, Title, ButtonType, ImageType, TopMost, DefaultKey)
        mb.ShowDialog()
        Return mb.Result
    End Function
    ''' <summary>
    ''' Keeps the caller's TopMost setting but leaves no default key.
    ''' </summary>
    Public Shared Function Show(ByVal Message As String, ByVal Title As String, ByVal ButtonType As eMessageBoxButtonType, ByVal ImageType As eMessageBoxImage, ByVal TopMost As Boolean) As MessageBoxResult
        Return Show(Message, Title, ButtonType, ImageType, TopMost, eDefaultKey.None)
    End Function
    Public Shared Function Show(ByVal Message As String, ByVal Title As String, ByVal ButtonType As eMessageBoxButtonType, ByVal ImageType As eMessageBoxImage) As MessageBoxResult
        Return Show(Message, Title, ButtonType, ImageType, False, eDefaultKey.None)
    End Function

    ''' <summary>
    ''' With no title supplied, Title is passed on as an empty string.
    ''' </summary>
    Public Shared Function Show(ByVal Message As String, ByVal ButtonType As eMessageBoxButtonType, ByVal ImageType As eMessageBoxImage) As MessageBoxResult
        Return Show(Message, "", ButtonType, ImageType, False, eDefaultKey.None)
    End Function
    Public Shared Function Show(ByVal Message As String, ByVal Title As String, ByVal ButtonType As eMessageBoxButtonType) As MessageBoxResult
        Return Show(Message, Title, ButtonType, eMessageBoxImage.None, False, eDefaultKey.None)
    End Function

    Public Shared Function Show(ByVal Message As String, ByVal ButtonType As eMessageBoxButtonType) As MessageBoxResult
        Return Show(Message, "", ButtonType, eMessageBoxImage.None, False, eDefaultKey.None)
    End Function
    ''' <summary>
    ''' Example: Show("Saved", "Info", eMessageBoxImage.Information) gives an OK-only box that is
    ''' not topmost, with OK as the default key.
    ''' </summary>
    Public Shared Function Show(ByVal Message As String, ByVal Title As String, ByVal ImageType As eMessageBoxImage) As MessageBoxResult
        Return Show(Message, Title, eMessageBoxButtonType.OK, ImageType, False, eDefaultKey.OK)
    End Function
    Public Shared Function Show(ByVal Message As String, ByVal ImageType As eMessageBoxImage) As MessageBoxResult
        Return Show(Message, "", eMessageBoxButtonType.OK, ImageType, False, eDefaultKey.OK)
    End Function
    Public Shared Function Show(ByVal Message As String, ByVal Title As String) As MessageBoxResult
        Return Show(Message, Title, eMessageBoxButtonType.OK, eMessageBoxImage.None, False, eDefaultKey.OK)
    End Function
    Public Shared Function Show(ByVal Message As String) As MessageBoxResult
        Return Show(Message, "", eMessageBoxButtonType.OK, eMessageBoxImage.None, False, eDefaultKey.OK)
    End Function
End Class
End Namespace
