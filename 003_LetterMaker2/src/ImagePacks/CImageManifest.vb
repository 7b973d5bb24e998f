' Describes one image in a pack for XML: a file name used as the key, a display name, and tags.
' When built from an image, the file name is the image name in lower case. TagFileName reads and
' writes the same field as FileName but is left out of the XML, and Loaded is runtime-only.
Imports System.IO
Imports System.Xml.Serialization

Namespace ImagePacks
    ''' <summary>
    ''' Manifest file for the image,  Serializable
    ''' </summary>
    Public Class CImageManifest
        Private _sFileName As String = String.Empty
        Private _sName As String = String.Empty
        Private _TagList As New List(Of String)
        Private _bLoaded As Boolean

        Public Sub New()

        End Sub

        Public Sub New(ByVal SLMImage As CSLMImage)
            Me.CreateFromSLMIMage(SLMImage)
        End Sub

        ''' <summary>
        ''' FileName  of Image in flat text format
        ''' </summary>
        Public Property FileName As String
            Get
                Return _sFileName
            End Get
            Set(ByVal value As String)
                _sFileName = value
            End Set
        End Property
        <XmlIgnore()>
        Public Property TagFileName As String
            Get
                Return _sFileName
            End Get
            Set(ByVal value As String)
                _sFileName = value
            End Set
        End Property

        Public ReadOnly Property FullFileName As String
            Get
                ' For example, FileName "cat" gives "\cat.slmi"; the caller puts the folder path
                ' in front.
                Return "\" & _sFileName & ".slmi"
            End Get
        End Property


        ''' <summary>
        ''' Name of Image, NOT for loading File,  Just display
        ''' </summary>
        Public Property Name As String
            Get
                Return _sName
            End Get
            Set(ByVal value As String)
                _sName = value
            End Set
        End Property
        Public Property TagList As List(Of String)
            Get
                Return _TagList
            End Get
            Set(ByVal value As List(Of String))
                _TagList = value
            End Set
        End Property
        <XmlIgnore()>
        Public Property Loaded As Boolean
            Get
                Return _bLoaded
            End Get
            Set(value As Boolean)
                _bLoaded = value
            End Set
        End Property

        Private Sub CreateFromSLMIMage(ByVal SLMImage As CSLMImage)
            ' The file name is lower-cased, which matches the ImageName.ToLower lookup in
            ' CImageGroup.CreateSLMImages.
            _sFileName = SLMImage.Name.ToLower
            _sName = SLMImage.Name
            ' InsertRange copies the tag items into this list, so later changes to the image's own
            ' tag list do not show up here.
            _TagList.InsertRange(0, SLMImage.Tags)
        End Sub
    End Class

End Namespace
