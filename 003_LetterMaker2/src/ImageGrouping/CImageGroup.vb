' Keeps a named group of images in two forms: a serializable list of source references, and a
' non-serialized sorted list of resolved images keyed by each source's index. Images arrive in one
' of two ways. AddFromSLMIMage fills both lists at once. Load asks each referenced pack to load
' only the images it needs, then calls CreateSLMImages to resolve the references. Each resolved
' image can widen the running maximum width and height. Save writes the group as XML and marks it
' saved; any later addition changes the status to FileRequireUpdate.
Option Explicit On

Imports System.IO
Imports LetterMaker2.ImagePacks
Imports System.Xml.Serialization
Imports RMessageBox

Namespace ImageGrouping


    Public Class CImageGroup

        Private _ImageSourceList As New List(Of CGroupImageSource)
        ''' <summary>
        ''' SortedList.Add throws on a key it already holds, so two sources with the same Index
        ''' cannot both be resolved here.
        ''' </summary>
        Private _SLMImageList As New SortedList(Of Integer, CSLMImage)
        Private _eGroupStatus As eGroupStatus
        Private _sName As String = String.Empty
        Private _bLoaded As Boolean = False
        Private _bIsRandom As Boolean = True
        ''' <summary>
        ''' The maxima start at 0 and only grow, through CheckMinMaxDimensions. They are read-only,
        ''' so XmlSerializer does not write them. After deserialization, CreateSLMImages rebuilds
        ''' them.
        ''' </summary>
        Private _dMaxImageWidth As Double
        Private _dMaxImageHeight As Double
        ''' <summary>
        ''' The seed is the current millisecond multiplied by the current minute. For example, 250
        ''' ms at minute 12 gives a seed of 3000. Any time at minute 0 gives a seed of 0.
        ''' </summary>
        Private _Random As New Random(Now.Millisecond * Now.Minute)

        Public Enum eGroupStatus
            NoFile
            Saved
            FileRequireUpdate
        End Enum

        Public ReadOnly Property RandomGen As Random
            Get
                Return _Random
            End Get
        End Property

        Property IsRandom() As Boolean
            Get
                Return _bIsRandom
            End Get
            Set(value As Boolean)
                _bIsRandom = value
            End Set
        End Property
        Public ReadOnly Property MaxImageHeight As Double
            Get
                Return _dMaxImageHeight
            End Get
        End Property
        Public ReadOnly Property MaxImageWidth() As Double
            Get
                Return _dMaxImageWidth
            End Get
        End Property

        ''' <summary>
        ''' Because this is not serialized, a deserialized group starts as not loaded until Load or
        ''' Save sets it.
        ''' </summary>
        <XmlIgnore()>
        Public Property IsLoaded() As Boolean
            Get
                Return _bLoaded
            End Get
            Set(value As Boolean)
                _bLoaded = value
            End Set
        End Property
        Public Property Name As String
            Get
                Return _sName
            End Get
            Set(value As String)
                _sName = value
            End Set
        End Property


        Public Property ImageSourceList() As List(Of CGroupImageSource)
            Get
                Return _ImageSourceList
            End Get
            Set(value As List(Of CGroupImageSource))
                _ImageSourceList = value
            End Set
        End Property
        <XmlIgnore()>
        Public Property SLMImageList() As SortedList(Of Integer, CSLMImage)
            Get
                Return _SLMImageList
            End Get
            Set(value As SortedList(Of Integer, CSLMImage))
                _SLMImageList = value
            End Set
        End Property
        ''' <summary>
        ''' This is not serialized. CImageGroups.LoadGroups sets it to Saved after it reads a group
        ''' file.
        ''' </summary>
        <XmlIgnore()>
        Public Property GroupStatus() As eGroupStatus
            Get
                Return _eGroupStatus
            End Get
            Set(value As eGroupStatus)
                _eGroupStatus = value
            End Set
        End Property

        Friend Sub ClearAll()
            _ImageSourceList.Clear()
            _SLMImageList.Clear()
        End Sub

        ''' <summary>
        ''' XmlSerializer writes the public read/write properties that are not ignored: IsRandom,
        ''' Name and ImageSourceList. The status changes only after the write succeeds. On failure a
        ''' message is shown and the status stays as it was.
        ''' </summary>
        Friend Sub Save(sFilename As String)
            Try
                Dim xml As New XmlSerializer(GetType(CImageGroup))
                Dim sw As New StreamWriter(sFilename, False)
                ' Using closes the file also when the write fails.
                Using sw
                    xml.Serialize(sw, Me)
                End Using
                GroupStatus = eGroupStatus.Saved
                IsLoaded = True
            Catch ex As Exception
                R.MessageBox.Show("Failed to Save Image Group as:" & sFilename & " Error message:" & ex.Message, "Save Failed", eMessageBoxButtonType.OK, eMessageBoxImage.Error, True)
            End Try
        End Sub

        ''' <summary>
        ''' The image builds its own source reference for the given index, and the image is attached
        ''' to that reference. A group in the NoFile state stays NoFile; only a Saved group moves to
        ''' FileRequireUpdate.
        ''' </summary>
        Friend Sub AddFromSLMIMage(SLMIMage As CSLMImage, iIndex As Integer)
            Dim GroupImageSource As CGroupImageSource = SLMIMage.GetGroupImageSource(iIndex)
            GroupImageSource.SLMImage = SLMIMage
            ImageSourceList.Add(GroupImageSource)
            _SLMImageList.Add(GroupImageSource.Index, SLMIMage)
            If Me.GroupStatus = eGroupStatus.Saved Then
                GroupStatus = eGroupStatus.FileRequireUpdate
            End If
            CheckMinMaxDimensions(SLMIMage)
        End Sub
        ''' <summary>
        ''' Indices already in the sorted list are skipped, so a repeat call only resolves the
        ''' missing ones. A pack name or image name that is not found throws, and Load catches that.
        ''' </summary>
        Friend Sub CreateSLMImages()
            Dim ImagePack As CImagePack
            Dim SLMImage As CSLMImage
            For Each IMageSource As CGroupImageSource In _ImageSourceList
                If Not _SLMImageList.ContainsKey(IMageSource.Index) Then
                    ImagePack = My.Application.ImagePacks.ImagePackList(IMageSource.ImagePackName)
                    SLMImage = ImagePack.ImageList(IMageSource.ImageName.ToLower)
                    _SLMImageList.Add(IMageSource.Index, SLMImage)
                    CheckMinMaxDimensions(SLMImage)

                End If
            Next
        End Sub


        ''' <summary>
        ''' Loading works in three stages. First, manifests are gathered per pack. Second, each pack
        ''' loads all its chosen images in one call. Third, CreateSLMImages resolves the images from
        ''' the packs. Sources whose pack is not in the application's pack list are skipped while
        ''' the manifests are gathered.
        ''' </summary>
        Friend Sub Load()
            Try
                Dim ImagePack As CImagePack
                Dim ImageManifest As CImageManifest
                Dim SourceList As New SortedList(Of String, CMainfestImageLoad)
                Dim MILoad As CMainfestImageLoad

                For Each ImageSource As CGroupImageSource In _ImageSourceList
                    If My.Application.ImagePacks.ImagePackList.ContainsKey(ImageSource.ImagePackName) Then
                        ImagePack = My.Application.ImagePacks.ImagePackList(ImageSource.ImagePackName)
                        ' For example, sources from packs A, A and B produce two loaders: A with
                        ' two manifests and B with one.
                        If SourceList.ContainsKey(ImagePack.Name) Then
                            MILoad = SourceList(ImagePack.Name)
                        Else
                            MILoad = New CMainfestImageLoad(ImagePack)
                            SourceList.Add(ImagePack.Name, MILoad)
                        End If
                        ImageManifest = ImagePack.GetImageManifest(ImageSource.ImageName)
                        MILoad.ImageManifestList.Add(ImageManifest)

                    End If
                Next
                For Each MILoad In SourceList.Values
                    MILoad.ImagePack.LoadSelectedImages(MILoad.ImageManifestList)
                Next
                ' This step must follow the pack loads, because it reads images from the packs'
                ' image lists.
                CreateSLMImages()
                IsLoaded = True
            Catch ex As Exception
                ' Any failure in the steps above lands here, and IsLoaded keeps its previous
                ' value.
                R.MessageBox.Show("Failed to Load Image Group", "Load Failed", eMessageBoxButtonType.OK, eMessageBoxImage.Error, True)
            End Try
        End Sub

        ''' <summary>
        ''' For example, images of 100x50 and then 80x120 leave the maxima at width 100 and height
        ''' 120.
        ''' </summary>
        Private Sub CheckMinMaxDimensions(SLMImage As CSLMImage)
            If SLMImage.Image.Width > _dMaxImageWidth Then
                _dMaxImageWidth = SLMImage.Image.Width
            End If
            If SLMImage.Image.Height > _dMaxImageHeight Then
                _dMaxImageHeight = SLMImage.Image.Height
            End If
        End Sub
    End Class

End Namespace
