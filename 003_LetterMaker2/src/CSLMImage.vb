Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Xml.Serialization

''' <summary>
''' Holds a BitmapImage with its name, its lowercase tag names and the name of the pack it came
''' from. Dispose releases the lazily built ctlImage.
''' </summary>
Public Class CSLMImage
    Implements IDisposable

    Private _Image As BitmapImage = Nothing
    Private _ImageContol As ctlImage
    Private _Tags As New List(Of String)
    Private _SizeTag As LetterMaker2.Tags.CTag
    Private _sName As String = String.Empty
    Private _sImagePackName As String = String.Empty
    Private _bInUse As Boolean = False

    Public Event NameChanged As EventHandler(Of EventArgs)

    Public Sub New()

    End Sub

    ''' <summary>
    ''' sFile must be an absolute path or URI; a relative one makes the Uri constructor throw.
    ''' </summary>
    Public Sub New(ByVal sFile As String)
        _sName = GetNameFromFile(sFile)

        Dim uri As New Uri(sFile, System.UriKind.Absolute)

        ' Assigning through the property rather than the field adds the default size and shape
        ' tags.
        Image = New BitmapImage(uri)
    End Sub

    Public Sub New(ByVal ImageLoadObject As ImagePacks.CImageLoadObject)
        _sName = GetNameFromFile(ImageLoadObject.FileName)
        Image = ImageConverter.BytesToBitmapImage(ImageLoadObject.ImageBytes)
        If Not ImageLoadObject.ImagePack Is Nothing Then
            _sImagePackName = ImageLoadObject.ImagePack.Name
        End If
    End Sub

    ''' <summary>
    ''' Pixel count, e.g. 20 by 30 pixels gives 600. Throws when no image is set.
    ''' </summary>
    Public ReadOnly Property AreaSize As Int32
        Get
            Return _Image.PixelHeight * _Image.PixelWidth
        End Get
    End Property

    <XmlIgnore()>
    Public Property InUse As Boolean
        Get
            Return _bInUse
        End Get
        Set(value As Boolean)
            _bInUse = value
        End Set
    End Property

    <XmlIgnore()>
    Public ReadOnly Property SizeTag As LetterMaker2.Tags.CTag
        Get
            Return _SizeTag
        End Get
    End Property

    <XmlIgnore()>
    Public Property Image As BitmapImage
        Get
            Return _Image
        End Get
        Set(value As BitmapImage)
            _Image = value
            ' Every assignment adds the size and shape tags for the new bitmap.
            SetDefaultImageTags()
        End Set
    End Property

    ''' <summary>
    ''' XML form of Image, needed because BitmapImage itself cannot be serialized; see GetImageFV
    ''' and SetImageByFV.
    ''' </summary>
    Public Property ImageFV As String
        Get
            Return GetImageFV()
        End Get
        Set(value As String)
            SetImageByFV(value)
        End Set
    End Property

    Public Property Name As String
        Get
            Return _sName
        End Get
        Set(value As String)
            ' I am surrounding this in a if statment to stop an endless loop
            ' With the External control. Setting the Image Name to the same as it
            ' triggers the [Name Changed] event to be raised causing an endless loop
            If _sName <> value Then
                _sName = value
                RaiseEvent NameChanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property
    '
    ' Use a list of strings to keep the tag list. this list keeps all the
    ' tag names. The names are used to lookup the tag so the full
    ' tag object must be always stored in the global tag object
    '
    Public Property Tags As List(Of String)
        Get
            Return _Tags
        End Get
        Set(value As List(Of String))
            _Tags = value
        End Set
    End Property

    ''' <summary>
    ''' Uses Width and Height in device-independent units, not pixels. Returns 0 when no image is
    ''' set.
    ''' </summary>
    <XmlIgnore()>
    Public ReadOnly Property MaxDimensionValue As Int32
        Get
            If Not _Image Is Nothing Then
                If _Image.Height >= _Image.Width Then
                    Return _Image.Height
                Else
                    Return _Image.Width
                End If
            End If
            Return 0
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property ImageControl As ctlImage
        Get
            If _ImageContol Is Nothing Then
                _ImageContol = New ctlImage(Me)
            End If
            Return _ImageContol
        End Get
    End Property

    Public Property ImagePackName As String
        Get
            Return _sImagePackName
        End Get
        Set(value As String)
            _sImagePackName = value
        End Set
    End Property

#Region "Internal Methods"

    ''' <summary>
    ''' Assigning Image first adds the default tags for the copied bitmap, then the source tags it
    ''' lacks are appended. Name is set before any handler can be attached, so NameChanged reaches no one.
    ''' </summary>
    Friend Function Clone() As CSLMImage
        Dim newImage As New CSLMImage

        newImage.Image = _Image.Clone
        newImage.Tags.AddRange(_Tags.Except(newImage.Tags).ToList)
        newImage._SizeTag = _SizeTag
        newImage.Name = _sName
        newImage.ImagePackName = _sImagePackName
        Return newImage
    End Function

    Friend Function GetGroupImageSource(ByVal Index As Int32) As ImageGrouping.CGroupImageSource
        Return New ImageGrouping.CGroupImageSource(Index, _sImagePackName, _sName)
    End Function

    ''' <summary>
    ''' Create an image load object from a file on disk
    ''' </summary>
    ''' <param name="sFile">Image FIle name</param>
    ''' <returns>The image load object created</returns>
    Friend Shared Function GetImageLoadObjectFromFile(ByVal sFile As String) As ImagePacks.CImageLoadObject
        Dim byteImage As Byte()

        byteImage = My.Computer.FileSystem.ReadAllBytes(sFile)
        Return New ImagePacks.CImageLoadObject(sFile, byteImage)
    End Function

    ''' <summary>
    ''' Reads the current zip item in chunks of 50,001 bytes, since ReDim gives an upper bound of
    ''' 50000. A short read trims the buffer so only bytes actually read are appended; later reads
    ''' then use that smaller buffer.
    ''' </summary>
    Friend Shared Function GetImageLoadObjectFromPack(ByVal zipReader1 As Xceed.Zip.ReaderWriter.ZipReader, ByVal bBSSI As Boolean) As ImagePacks.CImageLoadObject

        Dim byteList As New List(Of Byte)
        Dim byteBuffer() As Byte
        Dim iRead As Int32 = 0

        ReDim byteBuffer(50000)
        iRead = zipReader1.ReadItemData(byteBuffer, 0, byteBuffer.Length)
        Do While iRead > 0
            If iRead < byteBuffer.Length Then
                ReDim Preserve byteBuffer(iRead - 1)
            End If
            byteList.AddRange(byteBuffer)
            iRead = zipReader1.ReadItemData(byteBuffer, 0, byteBuffer.Length)
        Loop

        Dim xmlSerializerInstance As New XmlSerializer(GetType(CSLMImage))
        ' The bytes are decoded as ASCII, so the payload must be ASCII text; any byte above 127
        ' becomes "?". bBSSI selects which key decodes it.
        Dim strXML As String = GetImageXMLString(System.Text.ASCIIEncoding.ASCII.GetString(byteList.ToArray), bBSSI)
        Dim s As New IO.StringReader(strXML)
        Dim settings As New System.Xml.XmlReaderSettings
        ' DTDs are refused and no external resources are resolved while reading the image XML.
        settings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
        settings.XmlResolver = Nothing

        Dim Image As CSLMImage = CType(xmlSerializerInstance.Deserialize(System.Xml.XmlReader.Create(s, settings)), CSLMImage)

        Return New ImagePacks.CImageLoadObject(Image)
    End Function


    Private Shared Function GetImageXMLString(ByVal s As String, ByVal bBSSI As Boolean) As String
        Dim LM As CLetterMaker

        If bBSSI Then
            LM = New CLetterMaker("<PARTNER_IMAGE_PACK_KEY>")
        Else
            LM = New CLetterMaker("<IMAGE_PACK_KEY>")
        End If
        GetImageXMLString = LM.UnSuperLetter(s)
        LM.Dispose()
    End Function

    ''' <summary>
    ''' Tag names are stored lowercase, so names that differ only in case count as one tag.
    ''' </summary>
    Friend Sub AddTag(ByVal Tag As LetterMaker2.Tags.CTag)
        '
        ' just add the name to the list if it does not
        ' already exist
        '
        If Not _Tags.Contains(Tag.TagName.ToLower) Then _Tags.Add(Tag.TagName.ToLower)
    End Sub

    Friend Sub RemoveTag(ByVal Tag As LetterMaker2.Tags.CTag)
        '
        ' remove the name from the list if it is there
        '
        If _Tags.Contains(Tag.TagName.ToLower) Then _Tags.Remove(Tag.TagName.ToLower)
    End Sub

    ''' <summary>
    ''' Returns the file name without its last extension, e.g. "star.png" gives "star" and
    ''' "a.b.png" gives "a.b". With no dot the file name is returned whole, without the path.
    ''' </summary>
    Friend Shared Function GetNameFromFile(ByVal sFile As String) As String
        '
        ' Get the file name of the image without the path or
        ' the extension
        '
        Dim FI As New System.IO.FileInfo(sFile)
        Dim sNewName As String = FI.Name
        Dim sArray() As String = sNewName.Split(".")

        If sArray.Length >= 2 Then
            Return sNewName.Substring(0, sNewName.LastIndexOf("."))
        Else
            Return sNewName
        End If
    End Function

#End Region

#Region "Private Methods"

    '
    ' The next three methods are related to serialisation
    ' BitmapImage is not serialisable. This gets around the problem
    ' By converting the bitmapimage to a series of bytes and
    ' then serializing the array of bytes as a fake variable for me.
    '
    Private Function GetImageFV() As String
        Dim byteImage As Byte() = BufferFromImage()
        '
        ' take the serializatino bitmapimage to xml
        '
        Dim serial As New XmlSerializer(GetType(Byte()))
        Dim sb As New System.Text.StringBuilder()
        Dim s As New System.IO.StringWriter(sb)

        serial.Serialize(s, byteImage)
        s.Close()
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Convert the BitmapImage to a byte array
    ''' </summary>
    ''' <returns>Byte array of the BitmapImage</returns>
    Friend Function BufferFromImage() As Byte()
        ' ====================================================================
        ' Purpose:    Convert the BitmapImage to a byte array
        ' Parameters: An Instance of a BitmapImage
        ' Return:     Byte array of the BitmapImage
        ' ====================================================================

        Dim stream As IO.Stream = _Image.StreamSource

        ' An image not built from a stream, such as one loaded by URI, or with an empty stream, is
        ' encoded as PNG instead. Position is reset so repeated calls read the whole stream.
        Dim buffer As Byte() = Nothing

        If Not (stream Is Nothing) AndAlso (stream.Length > 0) Then
            stream.Position = 0
            Dim reader As IO.BinaryReader = New IO.BinaryReader(stream)
            buffer = reader.ReadBytes(CType(stream.Length, Integer))
        Else
            buffer = ImageConverter.BitmapImageToBytes(_Image)
        End If

        Return buffer
    End Function

    ''' <summary>
    ''' The MemoryStream stays as StreamSource and is not closed; BufferFromImage relies on it to
    ''' serialize the image again.
    ''' </summary>
    Public Function ImageFromBuffer(ByVal bytes As Byte()) As BitmapImage
        ' ====================================================================
        ' Purpose:    Convert the byte array to a BmpBitmapImage
        ' Parameters: Byte Array
        ' Return:     BitmapImage created from the byte array
        ' ====================================================================

        Dim stream As IO.MemoryStream = New IO.MemoryStream(bytes)
        Dim bmImage As BitmapImage = New BitmapImage
        bmImage.BeginInit()
        bmImage.StreamSource = stream
        bmImage.EndInit()

        Return bmImage
    End Function

    Private Sub SetImageByFV(ByVal sIMageFV As String)
        Dim serial As New XmlSerializer(GetType(Byte()))
        Dim s As New System.IO.StringReader(sIMageFV)
        Dim settings As New System.Xml.XmlReaderSettings
        settings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
        settings.XmlResolver = Nothing
        Dim byteImage As Byte() = serial.Deserialize(System.Xml.XmlReader.Create(s, settings))

        ' Assigns the field directly, so no default tags are added here. The tags come from the
        ' deserialized Tags list.
        _Image = ImageFromBuffer(byteImage)
    End Sub

    Private Sub SetDefaultImageTags()
        SetImageSizeTag()
        SetImageDimensionalTag()
    End Sub

    ''' <summary>
    ''' Area uses Width and Height converted to Int32. Limits: up to 25 is tiny, up to 100 small (10
    ''' by 10), up to 324 medium (18 by 18), up to 1024 large (32 by 32), anything above that
    ''' oversized.
    ''' </summary>
    Private Sub SetImageSizeTag()
        '
        ' Determine which size tag applies
        '
        Dim iSize As Int32 = _Image.Width * _Image.Height
        '
        ' make it easy!
        '
        If iSize <= 25 Then
            AddTag(LetterMaker2.Tags.CTags.TinyTag)
            _SizeTag = LetterMaker2.Tags.CTags.TinyTag
        ElseIf iSize <= 100 Then
            AddTag(LetterMaker2.Tags.CTags.SmallTag)
            _SizeTag = LetterMaker2.Tags.CTags.SmallTag
        ElseIf iSize <= 324 Then
            AddTag(LetterMaker2.Tags.CTags.MediumTag)
            _SizeTag = LetterMaker2.Tags.CTags.MediumTag
        ElseIf iSize <= 1024 Then
            AddTag(LetterMaker2.Tags.CTags.LargeTag)
            _SizeTag = LetterMaker2.Tags.CTags.LargeTag
        Else
            AddTag(LetterMaker2.Tags.CTags.OversizedTag)
            _SizeTag = LetterMaker2.Tags.CTags.OversizedTag
        End If
    End Sub

    Private Sub SetImageDimensionalTag()
        If _Image.Width = _Image.Height Then
            AddTag(LetterMaker2.Tags.CTags.Proportional)
        ElseIf _Image.Width > _Image.Height Then
            AddTag(LetterMaker2.Tags.CTags.Wide)
        Else
            AddTag(LetterMaker2.Tags.CTags.Tall)
        End If
    End Sub

#End Region

#Region "IDisposable Support"

    Private disposedValue As Boolean = False        ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                _Image = Nothing
                If Not _ImageContol Is Nothing Then
                    _ImageContol.Dispose()
                End If
                _ImageContol = Nothing
                _Tags.Clear()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
