' Shows RTF text supplied through the bindable RTF dependency property. When the value changes,
' the shared RTFChanged callback forwards to SetRTF, which writes the string into a memory stream
' and loads it into rtfEntry, replacing the whole document. A null or empty value, or a missing
' rtfEntry, leaves the document as it was.
Imports System
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Public Class RTFView
    Inherits UserControl

    Public Shared ReadOnly RTFProperty As DependencyProperty
    Public Shared ReadOnly IsReadOnlyProperty As DependencyProperty

    Shared Sub New()
        Dim rtfChangedMetaData As New FrameworkPropertyMetadata(AddressOf RTFChanged)
        RTFProperty = DependencyProperty.Register("RTF", GetType(String), GetType(RTFView), rtfChangedMetaData)

    End Sub
    Public Property RTF As String
        Get
            Return CStr(GetValue(RTFProperty))
        End Get
        Set(value As String)
            SetValue(RTFProperty, value)
        End Set
    End Property

    Public Shared Sub RTFChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim rtfcontrol As RTFView = DirectCast(d, RTFView)

        rtfcontrol.SetRTF()

    End Sub
    Private Sub SetRTF()
        Dim sRtf As String = RTF
        ' The empty Then branch means a null or empty RTF keeps the old content instead of
        ' clearing it.
        If Me.rtfEntry Is Nothing OrElse sRtf Is Nothing OrElse sRtf = String.Empty Then
        Else
            Dim ms As New MemoryStream()
            Dim sw As New StreamWriter(ms)
            sw.Write(sRtf)
            sw.Flush()
            ' Flush moves the buffered text into the stream and the seek rewinds it. Without both,
            ' Load would start reading at the end and find no data.
            ms.Seek(0, SeekOrigin.Begin)
            Dim textRange As New TextRange(rtfEntry.Document.ContentStart, rtfEntry.Document.ContentEnd)
            textRange.Load(ms, DataFormats.Rtf)
        End If

    End Sub


End Class
