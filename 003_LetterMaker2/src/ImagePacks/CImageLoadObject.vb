' Carries one image's file name, raw bytes, tags and owning pack between the code that produces
' image data and the code that consumes it. It is built either from a name and a byte array, or
' from an existing image, whose bytes come from BufferFromImage. Dispose clears the pack
' reference, empties the tag list and shrinks the byte buffer.
Imports System.Collections.Generic

Namespace ImagePacks

    Public Class CImageLoadObject
        Implements IDisposable

        Private _sFileName As String = String.Empty
        Private _ImageBytes() As Byte
        Private _Tags As New List(Of String)
        Private _ImagePack As CImagePack


        Public Sub New()

        End Sub
        Public Sub New(FileName As String, Bytes() As Byte)
            _sFileName = FileName
            _ImageBytes = Bytes
        End Sub

        Public Sub New(SLMImage As CSLMImage)
            _sFileName = SLMImage.Name
            _ImageBytes = SLMImage.BufferFromImage
            _Tags = SLMImage.Tags
        End Sub

        Public Property FileName As String
            Get
                Return _sFileName
            End Get
            Set(ByVal value As String)
                _sFileName = value
            End Set
        End Property


        Public Property ImageBytes As Byte()
            Get
                Return _ImageBytes
            End Get
            Set(ByVal value As Byte())
                _ImageBytes = value
            End Set
        End Property


        Public Property Tags As List(Of String)
            Get
                Return _Tags
            End Get
            Set(ByVal value As List(Of String))
                _Tags = value
            End Set
        End Property

        Public Property ImagePack As CImagePack
            Get
                Return _ImagePack
            End Get
            Set(value As CImagePack)
                _ImagePack = value
            End Set
        End Property

#Region "IDisposable Support"
        ' To detect redundant calls
        Private disposedValue As Boolean

        ' IDisposable
        Protected Overridable Overloads Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    ImagePack = Nothing
                    ' This empties the list object held in _Tags in place, so any other holder of
                    ' that same list also sees it emptied.
                    Tags.Clear()
                    ' ReDim leaves a one-element array rather than Nothing, so ImageBytes has
                    ' length 1 after Dispose.
                    ReDim _ImageBytes(0)
                End If
            End If
            ' The flag is set outside the disposing check, so a second call to Dispose does
            ' nothing.
            Me.disposedValue = True
        End Sub

#End Region

        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub


    End Class

End Namespace
