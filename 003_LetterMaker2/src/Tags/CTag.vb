' Keeps a shared, case-insensitive registry of named tags and wraps tags as crumb-bar items for
' browsing. CTags lazily creates CTag objects keyed by lowercase name. Its shared constructor
' preloads default size, shape, colour and theme tags before any member is used. Each CTag carries
' a display name, a default flag, an addable flag and a list of assigned images. CTagCrunItem
' builds a tree of crumb-bar items from a tag's child list, and an item with no tag stands for
' "all". GetDefaultTagForImageSize maps an image's largest dimension onto one of the preloaded
' size tags.
Imports DevComponents.WpfRibbon
Namespace Tags
Public Class CTag
    ''' <summary>
    ''' Only the constructor that takes an image creates this list. Tags built any other way report
    ''' Nothing for ImagesAssignedToTag until ImagesAssignedToTagSV is set.
    ''' </summary>
    Private _ImagesAssignedToTag As List(Of CSLMImage) 'ary pointers to images assigned to this tag
    Private _sTagName As String = String.Empty
    Private _bIsDefaultTag As Boolean = False
    Private _bIsAddable As Boolean = True
    ''' <summary>
    ''' The parameterless constructor lets XML serialization create instances. It leaves the name
    ''' empty, IsDefaultTag False and IsAddable True.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Sub New(TagName As String, IsDefaultTag As Boolean, IsAddable As Boolean)
        _sTagName = TagName
        _bIsAddable = IsAddable
        _bIsDefaultTag = IsDefaultTag
    End Sub

    ''' <summary>
    ''' Tags created with this overload are always addable.
    ''' </summary>
    Public Sub New(TagName As String, IsDefaultTag As Boolean)
        _sTagName = TagName
        _bIsAddable = True
        _bIsDefaultTag = IsDefaultTag
    End Sub

    ''' <summary>
    ''' IsAddable keeps its initial True value here.
    ''' </summary>
    Public Sub New(Image As CSLMImage, TagName As String, IsDefaultTag As Boolean)
        If _ImagesAssignedToTag Is Nothing Then
            _ImagesAssignedToTag = New List(Of CSLMImage)
        End If
        If _ImagesAssignedToTag.Contains(Image) = False Then
            _ImagesAssignedToTag.Add(Image)
        End If
        _sTagName = TagName
        _bIsDefaultTag = IsDefaultTag
    End Sub
    Public Property TagName As String
        Get
            Return _sTagName
        End Get
        Set(value As String)
            _sTagName = value
        End Set
    End Property

    Public Property IsDefaultTag As Boolean
        Get
            Return _bIsDefaultTag
        End Get
        Set(value As Boolean)
            _bIsDefaultTag = value
        End Set
    End Property

    Public Property IsAddable As Boolean
        Get
            Return _bIsAddable
        End Get
        Set(value As Boolean)
            _bIsAddable = value
        End Set
    End Property

    ''' <summary>
    ''' XML serialization skips this read-only view. The list is saved and restored through
    ''' ImagesAssignedToTagSV, which shares the same field.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public ReadOnly Property ImagesAssignedToTag As List(Of CSLMImage)
        Get
            Return _ImagesAssignedToTag
        End Get
    End Property

    <ComponentModel.Browsable(False)> _
    Public Property ImagesAssignedToTagSV As List(Of CSLMImage)
        Get
            Return _ImagesAssignedToTag
        End Get
        Set(value As List(Of CSLMImage))
            _ImagesAssignedToTag = value
        End Set
    End Property
End Class
''' <summary>
''' Crumb-bar node for a tag. Its header shows the tag's name, and it keeps a link to its parent
''' node for walking back up the trail.
''' </summary>
Public Class CTagCrunItem
    Inherits CrumbBarItem
    Private _Tag As CTag
    Private _ChildTagList As New List(Of CTag)
    Private _ParentCrumItem As CTagCrunItem
    Public Sub New(Tag As CTag, ParentCrumItem As CTagCrunItem)
        _Tag = Tag
        _ParentCrumItem = ParentCrumItem
        If _Tag IsNot Nothing Then
            Me.Header = Tag.TagName
        End If
    End Sub

    Public ReadOnly Property ImageTag As CTag
        Get
            Return _Tag
        End Get
    End Property
    Public ReadOnly Property ChildTagList As List(Of CTag)
        Get
            Return _ChildTagList
        End Get
    End Property

    ''' <summary>
    ''' A node built with no tag is the "all" entry at the root of the crumb bar.
    ''' </summary>
    Public ReadOnly Property AllItem As Boolean
        Get
            Return _Tag Is Nothing
        End Get
    End Property

    Public ReadOnly Property ParentCrumItem As CTagCrunItem
        Get
            Return _ParentCrumItem
        End Get
    End Property

    ''' <summary>
    ''' Creates one child node per tag in ChildTagList, each with this node as parent. Each call
    ''' appends new nodes, so calling it twice duplicates the children.
    ''' </summary>
    Public Sub LoadChildList()
        For Each T As CTag In _ChildTagList
            Dim CrumItem As New CTagCrunItem(T, Me)
            Me.Items.Add(CrumItem)
        Next
    End Sub
End Class
Public Class CTagManifest
    Private _sTag As String = String.Empty
    Public Sub New()

    End Sub

    Public Property Tag As String
        Get
            Return _sTag
        End Get
        Set(value As String)
            _sTag = value
        End Set
    End Property
End Class


Public Class CTags
    ''' <summary>
    ''' Keys are lowercase names, so lookups ignore case and enumeration follows lowercase
    ''' alphabetical order. Each CTag keeps the casing it was first added with.
    ''' </summary>
    Private Shared _TagList As New SortedList(Of String, CTag)
    Private Shared _TinyTag As CTag
    Private Shared _SmallTag As CTag
    Private Shared _MediumTag As CTag
    Private Shared _LargeTag As CTag
    Private Shared _OversizedTag As CTag
    Private Shared _Wide As CTag
    Private Shared _Tall As CTag
    Private Shared _Proportional As CTag

    ''' <summary>
    ''' The shared constructor runs before the first use of CTags, so the size fields below are
    ''' filled whenever any member is reached.
    ''' </summary>
    Shared Sub New()
        AddDefaultTags()
    End Sub

    <ComponentModel.Browsable(False)> _
    <System.Xml.Serialization.XmlIgnore()> _
    Public Shared ReadOnly Property TagList As SortedList(Of String, CTag)
        Get
            Return _TagList
        End Get
    End Property

    ''' <summary>
    ''' Assigning a new list replaces the whole registry. The size and shape fields still reference
    ''' the tags created at startup, which may no longer be in it.
    ''' </summary>
    <ComponentModel.Browsable(False)> _
    Public Shared Property TagListSV As SortedList(Of String, CTag)
        Get
            Return _TagList
        End Get
        Set(value As SortedList(Of String, CTag))
            _TagList = value
        End Set
    End Property

    ''' <summary>
    ''' Reading never returns Nothing for a non-null name: an unknown name is registered on the spot
    ''' through the one-argument AddTag, so it is not default and not addable.
    ''' </summary>
    Public Shared Property Tags(sName As String) As CTag
        Get
            Dim sLowered As String = sName.ToLower
            If _TagList.ContainsKey(sLowered) Then
                Return _TagList(sLowered)
            Else

                Return AddTag(sName)
            End If

        End Get
        Set(value As CTag)

        End Set
    End Property


    Public Shared ReadOnly Property TinyTag As CTag
        Get
            Return _TinyTag
        End Get
    End Property


    Public Shared ReadOnly Property SmallTag As CTag
        Get
            Return _SmallTag
        End Get
    End Property

    Public Shared ReadOnly Property MediumTag As CTag
        Get
            Return _MediumTag
        End Get
    End Property

    Public Shared ReadOnly Property LargeTag As CTag
        Get
            Return _LargeTag
        End Get
    End Property

    Public Shared ReadOnly Property OversizedTag As CTag
        Get
            Return _OversizedTag
        End Get
    End Property
    Public Shared ReadOnly Property Tall As CTag
        Get
            Return _Tall
        End Get
    End Property


    Public Shared ReadOnly Property Wide As CTag
        Get
            Return _Wide
        End Get
    End Property

    Public Shared ReadOnly Property Proportional As CTag
        Get
            Return _Proportional
        End Get
    End Property
    ''' <summary>
    ''' Example: a largest dimension of 15 fails the first two tests and passes "&lt; 20", so it
    ''' returns Medium. Ranges are 2 or less Tiny, 3 to 9 Small, 10 to 19 Medium, 20 to 32 Large and
    ''' 33 or more Oversized.
    ''' </summary>
    Public Shared Function GetDefaultTagForImageSize(SLMImage As CSLMImage) As CTag
        Dim MaxDimensionValue As Integer = SLMImage.MaxDimensionValue

        If MaxDimensionValue <= 2 Then
            Return _TinyTag
        ElseIf MaxDimensionValue < 10 Then
            Return _SmallTag
        ElseIf MaxDimensionValue < 20 Then
            Return _MediumTag
        ElseIf MaxDimensionValue < 33 Then
            Return _LargeTag
        Else
            Return _OversizedTag
        End If
    End Function

    ''' <summary>
    ''' Names added through this overload are neither default nor addable.
    ''' </summary>
    Public Shared Function AddTag(sName As String) As CTag
        Return AddTag(sName, False, False)
    End Function
    Public Shared Function AddTag(sName As String, bIsDefaultTag As Boolean) As CTag
        Return AddTag(sName, bIsDefaultTag, True)
    End Function
    ''' <summary>
    ''' Get-or-create: if the lowercase name already exists, that tag is returned unchanged and the
    ''' flags passed in are ignored. A Nothing name fails at ToLower.
    ''' </summary>
    Public Shared Function AddTag(sName As String, bIsDefaultTag As Boolean, bIsAddable As Boolean) As CTag


        Dim sLowered As String = sName.ToLower
        Dim TagFound As CTag
        If _TagList.ContainsKey(sLowered) Then
            TagFound = _TagList.Item(sLowered)
        Else
            TagFound = New CTag(sName, bIsDefaultTag)
            TagFound.IsAddable = bIsAddable
            _TagList.Add(sLowered, TagFound)
        End If
        Return TagFound
    End Function

    ''' <summary>
    ''' Unlike the Tags property, this lookup never registers anything and returns Nothing for
    ''' unknown names.
    ''' </summary>
    Public Shared Function GetTag(sName As String) As CTag
        sName = sName.ToLower
        If _TagList.ContainsKey(sName) Then
            Return _TagList.Item(sName)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' The size and shape tags are kept in fields for direct access and are marked not addable.
    ''' Every other preset is a default tag that stays addable.
    ''' </summary>
    Private Shared Sub AddDefaultTags()
        _TinyTag = AddTag("Tiny", True, False)
        _SmallTag = AddTag("Small", True, False)
        _MediumTag = AddTag("Medium", True, False)
        _LargeTag = AddTag("Large", True, False)
        _OversizedTag = AddTag("Oversized", True, False)

        _Tall = AddTag("Tall", True, False)
        _Wide = AddTag("Wide", True, False)
        _Proportional = AddTag("Proportional", True, False)

        ' The two-argument overload makes these default and addable. Repeating a name here would
        ' just return the existing tag.
        AddTag("Patterns", True)
        AddTag("Objects", True)

        AddTag("Diamond", True)
        AddTag("Group Member", True)

        AddTag("Predominatly Red", True)
        AddTag("Predominatly Green", True)
        AddTag("Predominatly Blue", True)
        AddTag("Predominatly Black", True)
        AddTag("Predominatly White", True)
        AddTag("Predominatly Gray", True)
        AddTag("Predominatly Yellow", True)
        AddTag("Predominatly Purple", True)
        AddTag("Predominatly Orange", True)
        AddTag("Predominatly Pink", True)
        AddTag("Predominatly Brown", True)

        AddTag("Multicolored", True)
        AddTag("Black and White", True)

        AddTag("Birthday", True)

        AddTag("Round", True)
        AddTag("Square", True)
        AddTag("Real Images", True)
        AddTag("Faces", True)
        AddTag("Romance", True)
        AddTag("Christmas", True)
        AddTag("Halloween", True)
        AddTag("Easter", True)
        AddTag("4th Of July", True)
        AddTag("Flags", True)
        AddTag("Symbol", True)

        AddTag("Triangle", True)
        AddTag("X Shaped", True)
        AddTag("Star Shaped", True)
        AddTag("Plus Shaped", True)

        AddTag("Food", True)
        AddTag("Oval", True)
    End Sub

End Class
End Namespace
