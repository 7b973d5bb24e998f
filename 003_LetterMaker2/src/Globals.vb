''' <summary>
''' Holds one shared tag collection and one shared image-pack collection, created on first use of
''' the class, so all callers reach the same instances.
''' </summary>
Friend Class Globals

#Region "Private Memebers"

    Private Shared _Tags As New Tags.CTags
    Private Shared _ImagePacks As New ImagePacks.CImagePacks

#End Region

    Friend Shared ReadOnly Property Tags As Tags.CTags
        Get
            Return _Tags
        End Get
    End Property

    Friend Shared ReadOnly Property ImagePacks As ImagePacks.CImagePacks
        Get
            Return _ImagePacks
        End Get
    End Property

End Class
