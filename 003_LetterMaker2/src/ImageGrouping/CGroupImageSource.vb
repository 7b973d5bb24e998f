' Records which image a group refers to, by image pack name, image name and an index, in a form
' the XML serializer can write and read back. The resolved image object is kept beside these
' values but left out of the XML.
Option Explicit On

Namespace ImageGrouping


    ''' <summary>
    ''' Reference to Original SLM Image.
    ''' </summary>
    Public Class CGroupImageSource
        Private _sImagePackName As String = String.Empty
        Private _sImageName As String = String.Empty
        ''' <summary>
        ''' -1 means no index has been assigned yet. The parameterless constructor keeps that value;
        ''' XmlSerializer needs that constructor in order to rebuild the object.
        ''' </summary>
        Private _iIndex As Integer = -1
        Private _SLMImage As CSLMImage

        Sub New()

        End Sub

        ''' <summary>
        ''' CImageGroup uses Index as the key of its sorted image list, so each source in one group
        ''' needs a distinct index.
        ''' </summary>
        Sub New(Index As Integer, ImagePackName As String, ImageName As String)
            _iIndex = Index
            _sImagePackName = ImagePackName
            _sImageName = ImageName
        End Sub

        Property ImagePackName As String
            Get
                Return _sImagePackName
            End Get
            Set(value As String)
                _sImagePackName = value
            End Set
        End Property
        Property ImageName As String
            Get
                Return _sImageName
            End Get
            Set(value As String)
                _sImageName = value
            End Set
        End Property
        Property Index As Integer
            Get
                Return _iIndex
            End Get
            Set(value As Integer)
                _iIndex = value
            End Set
        End Property
        ''' <summary>
        ''' This is runtime only and is excluded from the XML. CImageGroup.AddFromSLMIMage sets it
        ''' when an image is added directly.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()>
        Friend Property SLMImage As CSLMImage
            Get
                Return _SLMImage
            End Get
            Set(value As CSLMImage)
                _SLMImage = value
            End Set
        End Property
    End Class
End Namespace
