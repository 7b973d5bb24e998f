' Reads and writes image packs, which are zip archives made with the Xceed zip reader and writer.
' Each archive holds a Manifest.xml entry plus one .slmi entry per image. CImagePack first loads
' only the manifest, then reads chosen images later, either into its own sorted list or, on the
' async path, through a BackgroundWorker's progress reports. Saving rebuilds the manifest from the
' images in memory, writes it first and then each image, and keeps the previous archive under an
' "old" name until the write succeeds. CImagePacks finds the shared pack folder and loads every
' pack manifest in it, and CImagePackManifest is the XML-serialized form of the manifest.
Imports System
Imports System.ComponentModel
Imports System.Threading
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Windows
Imports System.IO
Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports Xceed
Imports Xceed.Zip
Imports Xceed.Zip.ReaderWriter
Imports Xceed.FileSystem

Namespace ImagePacks

    ''' <summary>
    ''' One pack archive. _Manifest describes every image the archive holds, while _ImageList holds
    ''' only the images read so far. The File property must point at the archive before any of the
    ''' Load routines run.
    ''' </summary>
    Public Class CImagePack
        Implements IDisposable
        ''' <summary>
        ''' Runs once, before the class is first used, so the zip licence is set before any archive
        ''' is opened; a failure is only shown, not rethrown.
        ''' </summary>
        Shared Sub New()
            Try
                ReaderWriter.Licenser.LicenseKey = "<XCEED-ZIP-LICENSE-KEY>"
            Catch ex As System.Exception
                MessageBox.Show(ex.Message)
            End Try
        End Sub

#Region "Private Variables"
        ''' <summary>
        ''' Loaded images, keyed by lower-case image name; ShouldLoadImage and UnloadImages both
        ''' depend on this key form.
        ''' </summary>
        Private _ImageList As New SortedList(Of String, CSLMImage)
        Private _Manifest As CImagePackManifest
        ''' <summary>
        ''' Tags of this pack, keyed by lower-case tag name. CreateImagePackTagList rebuilds it from
        ''' the manifest on every save.
        ''' </summary>
        Private _TagList As New SortedList(Of String, Tags.CTag)
        Private _File As FileInfo = Nothing
        Private _sName As String = String.Empty
        Private _bECheckSum As Boolean = False
        Private _bIsDirty As Boolean = False
        Private _bIsFullyLoaded As Boolean = False
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Used before LoadManifestFromFile; _Manifest stays Nothing until that call succeeds.
        ''' </summary>
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Builds a manifest at once from the still-empty image list, so a new pack starts with no
        ''' image or tag entries.
        ''' </summary>
        Public Sub New(ByVal Name As String)
            _sName = Name
            _Manifest = New CImagePackManifest(Me)
        End Sub
#End Region

#Region "Properties"
        Public Property IsFullyLoaded() As Boolean
            Get
                Return _bIsFullyLoaded
            End Get
            Set(ByVal Value As Boolean)
                _bIsFullyLoaded = Value
            End Set
        End Property

        Public Property IsDirty() As Boolean
            Get
                Return _bIsDirty
            End Get
            Set(ByVal value As Boolean)
                _bIsDirty = value
            End Set
        End Property

        Public Property Manifest() As CImagePackManifest
            Get
                Return _Manifest
            End Get
            Set(ByVal value As CImagePackManifest)
                _Manifest = value
            End Set
        End Property

        Public Property ECheckSum() As Boolean
            Get
                Return _bECheckSum
            End Get
            Set(ByVal value As Boolean)
                _bECheckSum = value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return _sName
            End Get
            Set(ByVal value As String)
                _sName = value
            End Set
        End Property

        <XmlIgnore> _
        Public Property File() As FileInfo
            Get
                Return _File
            End Get
            Set(ByVal value As FileInfo)
                _File = value
            End Set
        End Property

        Public Property TagList() As SortedList(Of String, Tags.CTag)
            Get
                Return _TagList
            End Get
            Set(ByVal value As SortedList(Of String, Tags.CTag))
                _TagList = value
            End Set
        End Property

        <XmlIgnore()> _
        Public Property ImageList() As SortedList(Of String, CSLMImage)
            Get
                Return _ImageList
            End Get
            Set(ByVal value As SortedList(Of String, CSLMImage))
                _ImageList = value
            End Set
        End Property
#End Region

#Region "Internal Routines"
        ''' <summary>
        ''' Reads the archive from start to end in a single pass. It adds each requested image that
        ''' is not already loaded to _ImageList, and the images are linked back to this pack.
        ''' </summary>
        Friend Sub LoadSelectedImages(ByVal ImageList As List(Of CImageManifest))
            Dim iNumberofImagesLoaded As Integer
            ' A fresh read-only stream on each call; the Using block closes it even if reading
            ' fails.
            Dim ZipStream As New FileStream(File.FullName, FileMode.Open, FileAccess.Read)
            Using ZipStream
                Dim Zipread1 As New ReaderWriter.ZipReader(ZipStream)
                Dim itemHeader As ZipItemLocalHeader
                Do
                    itemHeader = Zipread1.ReadItemLocalHeader()
                    If ShouldLoadImage(itemHeader, ImageList, False) Then
                        iNumberofImagesLoaded += 1
                        ' Reads the current entry's data; the ECheckSum flag goes along to
                        ' GetImageLoadObjectFromPack.
                        Dim ImageLoadObject As CImageLoadObject = CSLMImage.GetImageLoadObjectFromPack(Zipread1, ECheckSum)

                        ' added the above image to the image pack
                        ImageLoadObject.ImagePack = Me
                        Dim NewImage As New CSLMImage(ImageLoadObject)
                        ' When the loaded object carries tags, the image takes its name from the
                        ' stored file name and its tags are replaced by the loaded set.
                        If ImageLoadObject.Tags.Count > 0 Then
                            NewImage.Name = ImageLoadObject.FileName
                            NewImage.Tags.Clear()
                            NewImage.Tags.AddRange(ImageLoadObject.Tags)
                        End If
                        ' Keyed by lower-case name, the same form ShouldLoadImage checks so that
                        ' an image is not loaded twice.
                        _ImageList.Add(NewImage.Name.ToLower, NewImage)
                    Else
                        'I memory this code says run this code this data i do not need, 
                        'so this code is not really important just run it, just passing by
                        Dim iDataToUseOnlyAsAPassThroughBuffer As Integer = 50000
                        ' Data of a skipped entry is read into a throwaway buffer until
                        ' ReadItemData returns 0, so the reader has moved past it before the next
                        ' header is read.
                        Dim bDataToUseOnlyAsAPassThroughBuffer(iDataToUseOnlyAsAPassThroughBuffer) As Byte
                        Do
                        Loop While Zipread1.ReadItemData(bDataToUseOnlyAsAPassThroughBuffer, 0, iDataToUseOnlyAsAPassThroughBuffer) <> 0
                    End If
                Loop Until itemHeader Is Nothing
            End Using

        End Sub
        ''' <summary>
        ''' Async form of LoadSelectedImages, meant to run on a BackgroundWorker. Images are not
        ''' added to _ImageList here; each one is handed out as the user state of ReportProgress,
        ''' with progress counted from the iProgress passed in.
        ''' </summary>
        Friend Sub LoadSelectedImagesAsync(ByVal MainfestImageLoad As CMainfestImageLoad, ByVal backWorker As BackgroundWorker, ByRef bAddingImage As Boolean, ByRef iProgress As Integer)
            Dim iNumberofImagesLoaded As Integer
            Dim ZipStream As New FileStream(File.FullName, FileMode.Open, FileAccess.Read)
            Using ZipStream
                Dim Zipread1 As New ReaderWriter.ZipReader(ZipStream)
                Dim itemHeader As ZipItemLocalHeader
                Do
                    ' Waits while the caller signals that an image is being added, so entries are
                    ' not read during that work.
                    If bAddingImage Then
                        Do Until bAddingImage = False
                            Thread.Sleep(10)
                        Loop
                    End If

                    itemHeader = Zipread1.ReadItemLocalHeader()
                    ' With the async flag set, ShouldLoadImage does not skip images already in
                    ' _ImageList.
                    If ShouldLoadImage(itemHeader, MainfestImageLoad.ImageManifestList, True) Then
                        iNumberofImagesLoaded += 1
                        Dim ImageLoadObject As CImageLoadObject = CSLMImage.GetImageLoadObjectFromPack(Zipread1, ECheckSum)

                        ' added the above image to the image pack
                        ImageLoadObject.ImagePack = MainfestImageLoad.ImagePack
                        If Not (backWorker Is Nothing) Then
                            ' Example: with iProgress 10 on entry, the third image loaded reports
                            ' 13.
                            backWorker.ReportProgress(iProgress + iNumberofImagesLoaded, ImageLoadObject)
                        End If
                    Else
                        'I memory this code says run this code this data i do not need, 
                        'so this code is not really important just run it, just passing by
                        Dim iDataToUseOnlyAsAPassThroughBuffer As Integer = 100000
                        Dim bDataToUseOnlyAsAPassThroughBuffer(iDataToUseOnlyAsAPassThroughBuffer) As Byte
                        Do
                        Loop While Zipread1.ReadItemData(bDataToUseOnlyAsAPassThroughBuffer, 0, iDataToUseOnlyAsAPassThroughBuffer) <> 0
                    End If
                Loop Until itemHeader Is Nothing
                ' Sets the ByRef counter to the number of images loaded in this pass only, not to
                ' a running total.
                iProgress = iNumberofImagesLoaded
                Thread.Sleep(10)
                ' Does not return, and so does not close the stream, until any pending add has
                ' finished.
                Do While bAddingImage
                    Thread.Sleep(10)
                Loop
            End Using
        End Sub
        ''' <summary>
        ''' Linear search of the manifest using exact, case-sensitive name equality. Returns Nothing
        ''' when no entry matches.
        ''' </summary>
        Friend Function GetImageManifest(ByVal sImageName As String) As CImageManifest
            For Each ImageManifest As CImageManifest In _Manifest.ImageList
                If ImageManifest.Name = sImageName Then
                    Return ImageManifest
                End If
            Next
            Return Nothing
        End Function
        ''' <summary>
        ''' Disposes only images not marked InUse, but empties the whole list, so images still in
        ''' use are no longer tracked here.
        ''' </summary>
        Friend Sub UnloadImages()
            For Each Image As CSLMImage In _ImageList.Values
                If Image.InUse = False Then
                    Image.Dispose()
                End If
            Next
            _ImageList.Clear()
        End Sub
        ''' <summary>
        ''' Errors are shown to the user, not thrown. If the manifest entry is missing or
        ''' unreadable, _Manifest keeps its earlier value, which is Nothing for a pack not yet read,
        ''' and the warning below appears. Name and ECheckSum are taken from the manifest.
        ''' </summary>
        Friend Sub LoadManifestFromFile(ByVal File As FileInfo)
            ' _File is set before the archive is opened, so it stays set even when reading fails.
            Try
                _File = File
                Dim ZipStream As New FileStream(File.FullName, FileMode.Open, FileAccess.Read)
                Using ZipStream
                    Dim Zipread1 As New ReaderWriter.ZipReader(ZipStream)

                    Dim ItemHeader As ZipItemLocalHeader
                    'now we have to find the Manifest.xml
                    Do
                        ' Entries are scanned in order until the manifest is found; Save writes it
                        ' as the first entry, so normally only one header is read.
                        ItemHeader = Zipread1.ReadItemLocalHeader
                    Loop Until ItemHeader Is Nothing OrElse ItemHeader.FileName = "\Manifest.xml"
                    If Not ItemHeader Is Nothing Then

                        Dim DataReadForItem As New List(Of Byte)
                        Dim bReadBuffer(19999) As Byte, iRead As Integer
                        iRead = Zipread1.ReadItemData(bReadBuffer, 0, bReadBuffer.Length)
                        Do Until iRead <= 0
                            ' A short read shrinks the buffer to the bytes actually read, so the
                            ' bytes appended to the list are only the ones read.
                            If iRead < bReadBuffer.Length Then
                                ReDim Preserve bReadBuffer(iRead - 1)
                            End If
                            DataReadForItem.AddRange(bReadBuffer)
                            iRead = Zipread1.ReadItemData(bReadBuffer, 0, bReadBuffer.Length)
                        Loop

                        Dim serializer1 As New XmlSerializer(GetType(CImagePackManifest))
                        ' The manifest bytes are decoded as UTF-8, the same encoding
                        ' AddManifestToZip uses when writing.
                        Dim sManifestXML As String = System.Text.Encoding.UTF8.GetString(DataReadForItem.ToArray)
                        Dim reader1 As New System.IO.StringReader(sManifestXML)
                        Me._Manifest = CType(serializer1.Deserialize(reader1), CImagePackManifest)
                        Me.Name = _Manifest.Name
                        ' The pack's flag comes from BE, which the deserializer restored through
                        ' the EChecksum setter.
                        Me.ECheckSum = Manifest.BE
                    End If
                End Using
            Catch ex As System.Exception
                RMessageBox.R.MessageBox.Show(ex.Message, "Can not load Image Pack", RMessageBox.eMessageBoxButtonType.Ok, RMessageBox.eMessageBoxImage.Error, True)
            End Try
            ' Also catches the case where the archive has no manifest entry at all, since no
            ' exception is thrown then.
            If _Manifest Is Nothing Then
                RMessageBox.R.MessageBox.Show("Load Manifest Failed for Image Pack " & File.Name, "Load Failed", RMessageBox.eMessageBoxButtonType.Ok, RMessageBox.eMessageBoxImage.Warning, True)
            End If
        End Sub
        ''' <summary>
        ''' Returns Nothing when this pack already has the tag. Otherwise it returns the result of
        ''' the global CTags.AddTag, and this pack's own tag list is left unchanged.
        ''' </summary>
        Friend Function AddTag(ByVal sTagName As String) As Tags.CTag
            If _TagList.ContainsKey(sTagName.ToLower) = True Then
                Return Nothing
            Else
                Return Tags.CTags.AddTag(sTagName, False)
            End If
        End Function

        ''' <summary>
        ''' Always returns the Tag passed in. When this pack lacks it and the global list does too,
        ''' the tag is added to the global list under its lower-case name.
        ''' </summary>
        Friend Function AddTag(ByVal Tag As Tags.CTag) As Tags.CTag
            If _TagList.ContainsKey(Tag.TagName.ToLower) = True Then
                Return Tag
            Else
                If Not Tags.CTags.TagList.ContainsKey(Tag.TagName.ToLower) Then Tags.CTags.TagList.Add(Tag.TagName.ToLower, Tag)
                Return Tag
            End If
        End Function
        ''' <summary>
        ''' Key lookup uses the lower-case tag name; nothing happens if the tag is absent.
        ''' </summary>
        Friend Sub RemoveTag(ByVal Tag As Tags.CTag)
            If _TagList.ContainsKey(Tag.TagName.ToLower) = True Then
                _TagList.Remove(Tag.TagName.ToLower)
            End If
        End Sub
        Friend Sub RemoveTag(ByVal sTagName As String)
            If _TagList.ContainsKey(sTagName.ToLower) = True Then
                _TagList.Remove(sTagName.ToLower)
            End If
        End Sub
        ''' <summary>
        ''' Writes the whole pack to ImagePackFolder\Name.slmip and returns True on success. Errors
        ''' are not thrown; they turn into False.
        ''' </summary>
        Friend Function Save() As Boolean
            Try
                Dim OldFile As String = Nothing
                Dim OldFileName As String = Nothing
                Dim OriginalFile As FileInfo = _File
                If Not _File Is Nothing Then
                    OldFile = _File.Name & "old"
                    OldFileName = _File.FullName & "old"
                    ' Keeps the current archive beside the new one, with "old" appended to its
                    ' file name, until the new write succeeds.
                    My.Computer.FileSystem.RenameFile(_File.FullName, OldFile)
                End If

                Try
                    ' The path comes from the current Name, so after a rename the pack is saved
                    ' under a new file name; it needs CheckCreateImagePackFolder to have set the
                    ' folder.
                    _File = New FileInfo(CImagePacks.ImagePackFolder.FullName & "\" & _sName & ".slmip")
                    Dim ZipStream As New FileStream(_File.FullName, FileMode.Create, FileAccess.Write)
                    Using ZipStream
                        Dim Zipwriter As New ReaderWriter.ZipWriter(ZipStream)
                        'Create Manifest to Add To Zip
                        AddManifestToZip(Zipwriter)
                        'Create Images from Images List and add them
                        AddImagesToZip(Zipwriter)
                        Dim EndHeader As New Xceed.Zip.ReaderWriter.ZipEndHeader
                        EndHeader.ZipComment = "Contoso Letter Maker 2 Image Pack"
                        ' CloseZipFile writes the end header, with the comment, and finishes the
                        ' archive.
                        Zipwriter.CloseZipFile(EndHeader)
                    End Using
                    If Not OldFile Is Nothing Then
                        My.Computer.FileSystem.DeleteFile(OldFileName)
                    End If
                    Return True
                Catch ex As Exception
                    ' Removes a partly written archive before the old one is restored.
                    If My.Computer.FileSystem.FileExists(_File.FullName) Then My.Computer.FileSystem.DeleteFile(_File.FullName)
                    If Not OldFile Is Nothing Then
                        ' Back under the name it had, which a renamed pack no longer shares.
                        My.Computer.FileSystem.RenameFile(OldFileName, OriginalFile.Name)
                        _File = OriginalFile
                    End If
                    Return False
                End Try
            Catch ex As Exception
                ' Reached when renaming the existing archive fails; nothing has been written yet
                ' at that point.
                Return False
            End Try

        End Function
#End Region

#Region "Private Routines"
        ''' <summary>
        ''' True only for a real entry that is not the manifest and whose file name matches a
        ''' requested manifest entry, compared case-insensitively. On the non-async path, an entry
        ''' whose manifest name is already in _ImageList is also rejected.
        ''' </summary>
        Private Function ShouldLoadImage(ByVal itemHeader As ZipItemLocalHeader, ByVal ImageList As List(Of CImageManifest), ByVal bForAysnc As Boolean) As Boolean
            If Not itemHeader Is Nothing AndAlso Not itemHeader.FileName = "\Manifest.xml" Then
                For Each ImageManifest As CImageManifest In ImageList
                    If itemHeader.FileName.ToLower = ImageManifest.FullFileName.ToLower Then
                        If bForAysnc = True Then
                            Return True
                        ElseIf bForAysnc = False AndAlso _ImageList.ContainsKey(ImageManifest.Name.ToLower) = False Then
                            Return True
                        End If
                    End If
                Next
            End If
            Return False
        End Function
        Private Sub SetByManifest()
        End Sub

        ''' <summary>
        ''' Writes the manifest as a UTF-8 entry. GetManifestXMLString first rebuilds the manifest
        ''' and the tag list from the current images.
        ''' </summary>
        Private Sub AddManifestToZip(ByVal zipWriter1 As ReaderWriter.ZipWriter)

            Dim XMLString As String = GetManifestXMLString()

            Dim ItemHeader As ZipItemLocalHeader = New ZipItemLocalHeader("Manifest.xml")
            zipWriter1.WriteItemLocalHeader(ItemHeader)
            Dim utf As New System.Text.UTF8Encoding
            Dim HeaderData() As Byte = utf.GetBytes(XMLString)
            zipWriter1.WriteItemData(HeaderData, 0, HeaderData.Count)
        End Sub

        ''' <summary>
        ''' One entry per loaded image, named after the image with .slmi added. Its data is the
        ''' string produced by GetImageXMLString, encoded as UTF-8.
        ''' </summary>
        Private Sub AddImagesToZip(ByVal zipWriter1 As Xceed.Zip.ReaderWriter.ZipWriter)


            For Each Image As CSLMImage In _ImageList.Values
                Dim XMLString As String = GetImageXMLString(Image)

                Dim ItemHeader As ZipItemLocalHeader = New ZipItemLocalHeader(Image.Name & ".slmi")
                zipWriter1.WriteItemLocalHeader(ItemHeader)
                Dim utf As New System.Text.UTF8Encoding
                Dim HeaderData() As Byte = utf.GetBytes(XMLString)
                zipWriter1.WriteItemData(HeaderData, 0, HeaderData.Count)
            Next


        End Sub

        ''' <summary>
        ''' Replaces _Manifest before serializing it, so a saved manifest lists exactly the images
        ''' in _ImageList at save time.
        ''' </summary>
        Private Function GetManifestXMLString() As String
            CreateManifest()
            Dim serializer1 As New XmlSerializer(GetType(CImagePackManifest))
            Dim xmlOutput As New System.Text.StringBuilder
            Dim textWriter As New StringWriter(xmlOutput)
            serializer1.Serialize(textWriter, Me._Manifest)

            Return xmlOutput.ToString

        End Function

        ''' <summary>
        ''' Serializes the image to XML, then passes that text through SupperLetter. The
        ''' CLetterMaker used is built with one of two keys, chosen by the manifest's BE flag.
        ''' </summary>
        Private Function GetImageXMLString(ByVal Image As CSLMImage) As String
            Dim serializer1 As New XmlSerializer(GetType(CSLMImage))
            Dim xmlOutput As New System.Text.StringBuilder
            Dim textWriter As New StringWriter(xmlOutput)
            serializer1.Serialize(textWriter, Image)
            textWriter.Close()
            textWriter.Dispose()

            Dim strResult As String
            Dim SLM As CLetterMaker
            If _Manifest.BE Then
                SLM = New CLetterMaker("<PARTNER_IMAGE_PACK_KEY>")
            Else
                SLM = New CLetterMaker("<IMAGE_PACK_KEY>")
            End If
            strResult = SLM.SupperLetter(xmlOutput.ToString)
            Return strResult
        End Function

        ''' <summary>
        ''' Rebuilds the manifest, then the tag list; the tag list depends on the new manifest's
        ''' TagList.
        ''' </summary>
        Private Sub CreateManifest()
            _Manifest = New CImagePackManifest(Me)
            CreateImagePackTagList()
        End Sub
        ''' <summary>
        ''' Item throws KeyNotFoundException if a manifest tag is missing from the global list.
        ''' CreateFromImagePack only adds tags found there, so a freshly built manifest meets this.
        ''' </summary>
        Private Sub CreateImagePackTagList()
            _TagList.Clear()
            For Each sTagName As String In _Manifest.TagList
                sTagName = sTagName.ToLower
                If Not _TagList.ContainsKey(sTagName) Then
                    Dim Tag As Tags.CTag = Tags.CTags.TagList.Item(sTagName)
                    _TagList.Add(sTagName, Tag)
                End If
            Next
        End Sub
#End Region

#Region "Override Routines"
        Public Overrides Function ToString() As String
            Return Name

        End Function
#End Region

#Region "Dispose"
        ''' <summary>
        ''' Set at the end of every Dispose(Boolean) call, so the cleanup runs at most once.
        ''' </summary>
        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)

            If Not Me.disposedValue Then
                If disposing Then
                    ' Unlike UnloadImages, this disposes every image, including those marked
                    ' InUse.
                    For Each Image As CSLMImage In _ImageList.Values
                        Image.Dispose()
                    Next
                    _ImageList.Clear()
                    _Manifest = Nothing
                    _TagList.Clear()
                    _File = Nothing
                End If
            End If
            Me.disposedValue = True
        End Sub


        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class


    ''' <summary>
    ''' XML form of a pack's contents: its name, one CImageManifest per image, and the tag names in
    ''' use. The BE flag is written and read only through the EChecksum number.
    ''' </summary>
    Public Class CImagePackManifest

#Region "Private Variables"
        Private _ImageList As New List(Of CImageManifest)
        Private _TagList As New List(Of String)
        Private _bE As Boolean = False
        Private _sName As String = String.Empty


#End Region

#Region "Constructors"
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Takes its name, entries, tags and flag from the given pack's current state.
        ''' </summary>
        Public Sub New(ByVal ImagePack As CImagePack)
            CreateFromImagePack(ImagePack)
        End Sub
#End Region

#Region "Properties"
        ''' <summary>
        ''' Hidden from the designer and, being Friend, it is not serialized itself; it travels in
        ''' the XML as EChecksum.
        ''' </summary>
        <Browsable(False), _
        EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
        Friend Property BE() As Boolean
            Get
                Return _bE
            End Get
            Set(ByVal value As Boolean)
                _bE = value
            End Set
        End Property
        Public Property ImageList() As List(Of CImageManifest)
            Get
                Return _ImageList
            End Get
            Set(ByVal value As List(Of CImageManifest))
                _ImageList = value
            End Set
        End Property
        Public Property TagList() As List(Of String)
            Get
                Return _TagList
            End Get
            Set(ByVal value As List(Of String))
                _TagList = value
            End Set
        End Property
        ''' <summary>
        ''' Reading gives a random number whose range encodes _bE, and writing decodes it. Example:
        ''' with _bE True a read might give 1500.25, and setting 1500.25 sets _bE back to True.
        ''' </summary>
        Public Property EChecksum() As Double
            Get
                Return DFGBEC()
            End Get
            Set(ByVal value As Double)
                HGDBEC(value)
            End Set
        End Property

        Public Property Name() As String
            Get
                Return _sName
            End Get
            Set(ByVal value As String)
                _sName = value
            End Set
        End Property
#End Region

#Region "Private Routines"
        Private Sub CreateFromImagePack(ByVal ImagePack As CImagePack)
            _sName = ImagePack.Name
            ' Tag names are stored in the casing the global tag has, and each name appears once.
            ' Tags missing from the global list are left out.
            For Each Image As CSLMImage In ImagePack.ImageList.Values
                _ImageList.Add(New CImageManifest(Image))
                Dim sTagName As String
                Dim Tag As Tags.CTag
                For Each sTag As String In Image.Tags
                    sTagName = sTag.ToLower
                    If Tags.CTags.TagList.ContainsKey(sTagName) = True Then
                        Tag = Tags.CTags.TagList.Item(sTagName)
                        If _TagList.Contains(Tag.TagName) = False Then
                            _TagList.Add(Tag.TagName)
                        End If
                    End If
                Next
            Next
            _bE = ImagePack.ECheckSum
        End Sub
        ''' <summary>
        ''' True yields Next(100100, 199900) / 100, which lies from 1001.00 to 1998.99. False starts
        ''' at 150000, which is inside the excluded band, so the loop always draws at least once. It
        ''' repeats until the value falls outside 100000..200000, giving 1.00 to 9999.99 outside the
        ''' 1000 to 2000 band.
        ''' </summary>
        Private Function DFGBEC() As Double
            ' Seeded from the current second, so only 60 distinct sequences can occur.
            Dim n As New Random(Now.Second)
            Dim iNumber As Integer = 150000
            If _bE = True Then
                iNumber = n.Next(100100, 199900)
                Return iNumber / 100
            Else
                Do While (iNumber >= 100000 AndAlso iNumber <= 200000)
                    iNumber = n.Next(100, 1000000)
                Loop
                Return iNumber / 100
            End If
        End Function
        ''' <summary>
        ''' Any value from 1000 to 2000 inclusive means True, which covers every value the True
        ''' branch of DFGBEC produces.
        ''' </summary>
        Private Sub HGDBEC(ByVal D As Double)
            If D >= 1000 AndAlso D <= 2000 Then
                _bE = True
            Else
                _bE = False
            End If
        End Sub
#End Region

    End Class


    ''' <summary>
    ''' All packs found in the shared pack folder, keyed by pack name. CheckCreateImagePackFolder
    ''' must succeed before LoadExistingImagePackList or any CImagePack.Save runs.
    ''' </summary>
    Public Class CImagePacks
        Implements IDisposable

#Region "Private Variables"
        Private _ImagePackList As New SortedList(Of String, CImagePack)
        ''' <summary>
        ''' Shared by every instance and by CImagePack.Save; it is set only by
        ''' CheckCreateImagePackFolder.
        ''' </summary>
        Private Shared _ImagePackFolder As DirectoryInfo
#End Region

#Region "Constructors"
        Public Sub New()
        End Sub
#End Region

#Region "Private Variables"
        <XmlIgnore()> _
        Friend Shared ReadOnly Property ImagePackFolder() As DirectoryInfo
            Get
                Return _ImagePackFolder
            End Get
        End Property

        <XmlIgnore()> _
        Friend ReadOnly Property ImagePackList() As SortedList(Of String, CImagePack)
            Get
                Return _ImagePackList
            End Get
        End Property

        ''' <summary>
        ''' Exposes the same list object as ImagePackList, with a public setter that replaces it.
        ''' </summary>
        <Browsable(False)> _
        Public Property ImagePackListSV() As SortedList(Of String, CImagePack)
            Get
                Return _ImagePackList
            End Get
            Set(ByVal value As SortedList(Of String, CImagePack))
                _ImagePackList = value
            End Set
        End Property


#End Region

#Region "Internal Functions"
        ''' <summary>
        ''' Points the shared folder at the pack folder under the common application data path,
        ''' creating the folder if needed. It returns False, after showing an error, when the folder
        ''' cannot be reached or created.
        ''' </summary>
        Friend Shared Function CheckCreateImagePackFolder() As Boolean
            Const sFOLEDER_NAME As String = "Super Letter Maker2\Image Packs"
            Dim bResult As Boolean = False
            Dim CommonAppFolderName As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            Dim CompleteFolder As String = CommonAppFolderName & "\" & sFOLEDER_NAME
            Try
                If My.Computer.FileSystem.DirectoryExists(CompleteFolder) Then
                    _ImagePackFolder = New DirectoryInfo(CompleteFolder)
                    bResult = True
                Else
                    ' Have to create the folder 
                    Try
                        My.Computer.FileSystem.CreateDirectory(CompleteFolder)
                        _ImagePackFolder = New DirectoryInfo(CompleteFolder)
                        bResult = True
                    Catch ex As Exception
                        RMessageBox.R.MessageBox.Show("Can not create Image Packs Folder, Program must close", "Unable to Create Folder", RMessageBox.eMessageBoxButtonType.Ok, RMessageBox.eMessageBoxImage.Error, True)
                    End Try
                End If
            Catch ex As Exception
                RMessageBox.R.MessageBox.Show("Can not access Image Packs Folder, Program must close", "Unable to Access Folder", RMessageBox.eMessageBoxButtonType.Ok, RMessageBox.eMessageBoxImage.Error, True)
            End Try
            Return bResult
        End Function
        ''' <summary>
        ''' Loads only the manifest of each .slmip file; the extension check is case-sensitive. A
        ''' failure in one file is shown and the loop moves on. A duplicate pack name makes Add
        ''' throw, and a pack whose manifest did not load fails in SetGlobalTags, so neither is
        ''' listed.
        ''' </summary>
        Friend Sub LoadExistingImagePackList()

            Dim FileList As ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(_ImagePackFolder.FullName)
            For Each sFile As String In FileList
                Try
                    Dim File As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(sFile)
                    If Not File Is Nothing AndAlso File.Extension = ".slmip" Then
                        Dim NewImagePack As New CImagePack
                        NewImagePack.LoadManifestFromFile(File)
                        SetGlobalTags(NewImagePack)
                        _ImagePackList.Add(NewImagePack.Name, NewImagePack)
                    End If

                Catch ex As System.Exception
                    RMessageBox.R.MessageBox.Show(ex.Message, "Can not load Image Pack", RMessageBox.eMessageBoxButtonType.Ok, RMessageBox.eMessageBoxImage.Error, True)
                End Try
            Next

        End Sub
#End Region

#Region "Private Routies"
        ''' <summary>
        ''' Registers each manifest tag name in the global tag list through CTags.AddTag.
        ''' </summary>
        Private Sub SetGlobalTags(ByVal NewImagePack As CImagePack)
            For Each sTag As String In NewImagePack.Manifest.TagList
                Tags.CTags.AddTag(sTag, False, True)
            Next
        End Sub
#End Region

#Region "Dispose"
        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)

            If Not Me.disposedValue Then
                If disposing Then
                    For Each ImagePack As CImagePack In _ImagePackList.Values
                        ImagePack.Dispose()
                    Next
                    _ImagePackList = Nothing
                    ' The folder is shared, so this clears it for every instance until
                    ' CheckCreateImagePackFolder runs again.
                    _ImagePackFolder = Nothing

                End If
            End If
            Me.disposedValue = True
        End Sub


        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class


    ''' <summary>
    ''' Pairs a pack with one entry of its manifest.
    ''' </summary>
    Friend Class CImageToLoad
#Region "Private Variables"
        Private _ImagePack As CImagePack
        Private _ImageManifest As CImageManifest
#End Region

#Region "Properties"
        Friend Property ImagePack() As CImagePack
            Get
                Return _ImagePack
            End Get
            Set(ByVal value As CImagePack)
                _ImagePack = value
            End Set
        End Property
        Friend Property ImageMainfest() As CImageManifest
            Get
                Return _ImageManifest
            End Get
            Set(ByVal value As CImageManifest)
                _ImageManifest = value
            End Set
        End Property
#End Region

#Region "Internal Constructor"
        Friend Sub New(ByVal ImagePack As CImagePack, ByVal ImageManifest As CImageManifest)
            _ImagePack = ImagePack
            _ImageManifest = ImageManifest
        End Sub
#End Region


    End Class

    ''' <summary>
    ''' A load request for LoadSelectedImagesAsync: the pack the images are linked to and the
    ''' manifest entries to read. The list starts empty.
    ''' </summary>
    Friend Class CMainfestImageLoad
#Region "Private Variables"
        Private _ImagePack As CImagePack
        Private _ImageList As New List(Of CImageManifest)
#End Region


#Region "Properties"
        Friend Property ImagePack() As CImagePack
            Get
                Return _ImagePack
            End Get
            Set(ByVal value As CImagePack)
                _ImagePack = value
            End Set
        End Property
        Friend Property ImageManifestList() As List(Of CImageManifest)
            Get
                Return _ImageList
            End Get
            Set(ByVal value As List(Of CImageManifest))
                _ImageList = value
            End Set
        End Property
#End Region

#Region "Internal Constructor"
        Friend Sub New(ByVal ImagePack As CImagePack)
            _ImagePack = ImagePack
        End Sub
#End Region
    End Class

End Namespace
