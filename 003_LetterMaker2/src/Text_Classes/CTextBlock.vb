' Holds a string of text, which starts empty rather than Nothing, together with an image group;
' both are plain properties with no checks or side effects.
Namespace Text_Classes
Public Class CTextBlock

    Private _sText As String = String.Empty
    Private _ImageGroup As ImageGrouping.CImageGroup

    Public Property Text As String
        Get
            Return _sText
        End Get
        Set(value As String)
            _sText = value
        End Set
    End Property

    Public Property ImageGroup As ImageGrouping.CImageGroup
        Get
            Return _ImageGroup
        End Get
        Set(value As ImageGrouping.CImageGroup)
            _ImageGroup = value
        End Set
    End Property

End Class
End Namespace
