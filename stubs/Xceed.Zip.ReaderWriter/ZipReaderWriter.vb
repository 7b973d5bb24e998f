' Stand-in for Xceed's Zip ReaderWriter library (not served by any package registry): reads and
' writes zip archives entry by entry, handing the work on to System.IO.Compression.
Imports System.IO
Imports System.IO.Compression
Imports System.Text

''' <summary>The key is only kept; the stand-in needs none.</summary>
Public NotInheritable Class Licenser
    Private Shared msLicenseKey As String

    Public Shared Property LicenseKey As String
        Get
            Return msLicenseKey
        End Get
        Set(ByVal value As String)
            msLicenseKey = value
        End Set
    End Property
End Class

''' <summary>
''' An entry's header. An entry read back carries its name with a leading "\", as a path from the
''' archive's root.
''' </summary>
Public Class ZipItemLocalHeader
    Private msFileName As String

    Public Sub New(ByVal fileName As String)
        msFileName = fileName
    End Sub

    Public ReadOnly Property FileName As String
        Get
            Return msFileName
        End Get
    End Property
End Class

Public Class ZipEndHeader
    Private msZipComment As String = String.Empty

    Public Property ZipComment As String
        Get
            Return msZipComment
        End Get
        Set(ByVal value As String)
            msZipComment = value
        End Set
    End Property
End Class

''' <summary>Reads the entries of an archive in order, each one's data in chunks.</summary>
Public Class ZipReader
    Implements IDisposable

    Private ReadOnly mArchive As ZipArchive
    Private miNextEntry As Integer
    Private mItemData As Stream

    Public Sub New(ByVal stream As Stream)
        mArchive = New ZipArchive(stream, ZipArchiveMode.Read, True)
    End Sub

    ''' <summary>Moves to the next entry; Nothing after the last one.</summary>
    Public Function ReadItemLocalHeader() As ZipItemLocalHeader
        CloseItemData()
        If miNextEntry >= mArchive.Entries.Count Then Return Nothing
        Dim oEntry As ZipArchiveEntry = mArchive.Entries(miNextEntry)
        miNextEntry += 1
        mItemData = oEntry.Open()
        Return New ZipItemLocalHeader("\" & oEntry.FullName.Replace("/", "\"))
    End Function

    ''' <summary>Fills the buffer from the current entry; fewer bytes only at its end, 0 after it.</summary>
    Public Function ReadItemData(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer) As Integer
        If mItemData Is Nothing Then Return 0
        Dim iTotal As Integer = 0
        Do While iTotal < count
            Dim iRead As Integer = mItemData.Read(buffer, offset + iTotal, count - iTotal)
            If iRead = 0 Then Exit Do
            iTotal += iRead
        Loop
        Return iTotal
    End Function

    Private Sub CloseItemData()
        If mItemData IsNot Nothing Then
            mItemData.Dispose()
            mItemData = Nothing
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseItemData()
        mArchive.Dispose()
    End Sub
End Class

''' <summary>Writes entries in the order given; CloseZipFile ends the archive with its comment.</summary>
Public Class ZipWriter
    Private ReadOnly mStream As Stream
    Private ReadOnly mArchive As ZipArchive
    Private mItemData As Stream

    Public Sub New(ByVal stream As Stream)
        mStream = stream
        mArchive = New ZipArchive(stream, ZipArchiveMode.Create, True)
    End Sub

    Public Sub WriteItemLocalHeader(ByVal header As ZipItemLocalHeader)
        CloseItemData()
        mItemData = mArchive.CreateEntry(header.FileName).Open()
    End Sub

    Public Sub WriteItemData(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer)
        mItemData.Write(buffer, offset, count)
    End Sub

    ''' <summary>
    ''' Writes the central directory, then puts the comment at the end of its end record, whose last
    ''' two bytes hold the comment's length.
    ''' </summary>
    Public Sub CloseZipFile(ByVal endHeader As ZipEndHeader)
        CloseItemData()
        mArchive.Dispose()
        Dim bComment As Byte() = Encoding.ASCII.GetBytes(endHeader.ZipComment)
        mStream.Seek(-2, SeekOrigin.End)
        mStream.Write(BitConverter.GetBytes(CUShort(bComment.Length)), 0, 2)
        mStream.Write(bComment, 0, bComment.Length)
    End Sub

    Private Sub CloseItemData()
        If mItemData IsNot Nothing Then
            mItemData.Dispose()
            mItemData = Nothing
        End If
    End Sub
End Class
