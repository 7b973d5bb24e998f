' Keeps one .slig XML file per group in a folder under common application data, and mirrors the
' files in a list keyed by group name. LoadGroups reads every group file and records the one named
' "Default". SaveCurrentGroup writes the current group to a file named after it, then lists it.
' Assigning CurrentImageGroup through its property raises CurrentGroupChanged, but SetCurrentToNew
' replaces the group silently.
Option Explicit On

Imports LetterMaker2.ImagePacks
Imports RMessageBox
Imports System.Xml.Serialization

Namespace ImageGrouping
    ''' <summary>
    ''' Holds every image group keyed by name, plus the group being edited. The folder is shared by
    ''' all instances. CheckCreateImageGroupsFolder must set it before LoadGroups or SaveCurrentGroup
    ''' are called.
    ''' </summary>
    Public Class CImageGroups
        Private Shared _ImageGroupsFolder As IO.DirectoryInfo
        Private _ImageGroupList As SortedList(Of String, CImageGroup)
        ''' <summary>
        ''' The starting group is an empty one whose Name is an empty string.
        ''' </summary>
        Private _CurrentImageGroup As CImageGroup = New CImageGroup
        Private _DefaultImageGroup As CImageGroup = Nothing

        Public Event CurrentGroupChanged As EventHandler(Of EventArgs)

        Sub New()
            _ImageGroupList = New SortedList(Of String, CImageGroup)
        End Sub


        Friend ReadOnly Property GroupList As SortedList(Of String, CImageGroup)
            Get
                Return _ImageGroupList
            End Get
        End Property

        Friend Property CurrentImageGroup As CImageGroup
            Get
                Return _CurrentImageGroup
            End Get
            Set(value As CImageGroup)
                _CurrentImageGroup = value
                RaiseEvent CurrentGroupChanged(Me, EventArgs.Empty)
            End Set
        End Property
        Friend ReadOnly Property DefaultImageGroup As CImageGroup
            Get
                Return _DefaultImageGroup
            End Get
        End Property


        ''' <summary>
        ''' If a group with the same name is already listed, the list keeps that existing object.
        ''' For example, after "Trees" is loaded, a second group also named "Trees" can be saved
        ''' over the file, but it does not replace the listed object.
        ''' </summary>
        Friend Sub AddCurrentToList()
            If _ImageGroupList.ContainsKey(_CurrentImageGroup.Name) Then
                Return
            End If
            _ImageGroupList.Add(_CurrentImageGroup.Name, _CurrentImageGroup)
        End Sub

        Friend Sub SaveCurrentGroup()
            ' A group named "Animals" is written to the file Animals.slig inside the folder. Save
            ' catches its own errors, so the group is added to the list even when the write fails.
            _CurrentImageGroup.Save(_ImageGroupsFolder.FullName & "\" & _CurrentImageGroup.Name & ".slig")
            AddCurrentToList()
        End Sub

        ''' <summary>
        ''' Unlike the CurrentImageGroup setter, this does not raise CurrentGroupChanged.
        ''' </summary>
        Friend Sub SetCurrentToNew()
            _CurrentImageGroup = New CImageGroup
        End Sub

        ''' <summary>
        ''' Returns True when the folder already exists or was just created. After showing a message
        ''' it returns False, and the caller decides what happens next.
        ''' </summary>
        Friend Shared Function CheckCreateImageGroupsFolder() As Boolean
            Dim bOK As Boolean = False
            Dim sWholeAppData As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            Dim sDataLocation As String = sWholeAppData & "\Super Letter Maker2\Image Groups"

            Try

                If My.Computer.FileSystem.DirectoryExists(sDataLocation) Then
                    _ImageGroupsFolder = New IO.DirectoryInfo(sDataLocation)
                    bOK = True
                Else
                    Try
                        My.Computer.FileSystem.CreateDirectory(sDataLocation)
                        _ImageGroupsFolder = New IO.DirectoryInfo(sDataLocation)
                        bOK = True
                    Catch ex As Exception
                        RMessageBox.R.MessageBox.Show("Can not create Image Groups Folder, Program must close", "Unable to Create Folder", RMessageBox.eMessageBoxButtonType.OK, RMessageBox.eMessageBoxImage.Error, True)
                    End Try
                End If

            Catch ex As Exception
                RMessageBox.R.MessageBox.Show("Can not access Image Groups Folder, Program must close", "Unable to Access Folder", RMessageBox.eMessageBoxButtonType.OK, RMessageBox.eMessageBoxImage.Error, True)
            End Try
            Return bOK
        End Function
        Friend Sub LoadGroups()
            ' This lists only the files directly in the folder; subfolders are not searched.
            Dim aGroupFiles As ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(_ImageGroupsFolder.FullName)
            Dim fiImage As IO.FileInfo
            Dim sr As IO.StreamReader
            Dim ImageGroup As CImageGroup
            Dim xml As XmlSerializer

            For Each sFile As String In aGroupFiles
                Try
                    fiImage = My.Computer.FileSystem.GetFileInfo(sFile)
                    If fiImage Is Nothing Then
                        Continue For
                    End If
                    ' The extension comparison is case-sensitive, so a file ending in ".SLIG" is
                    ' skipped.
                    If fiImage.Extension = ".slig" Then
                        xml = New XmlSerializer(GetType(CImageGroup))
                        sr = New IO.StreamReader(fiImage.FullName)
                        ' Using closes the file also when it does not deserialize.
                        Using sr
                            ImageGroup = CType(xml.Deserialize(sr), CImageGroup)
                        End Using
                        ' When two files contain groups with the same name, the first one read is
                        ' listed. The "Default" check below still runs for every group read,
                        ' whether or not it was listed.
                        If Not _ImageGroupList.ContainsKey(ImageGroup.Name) Then
                            ImageGroup.GroupStatus = CImageGroup.eGroupStatus.Saved
                            _ImageGroupList.Add(ImageGroup.Name, ImageGroup)
                        End If
                        If ImageGroup.Name = "Default" Then
                            _DefaultImageGroup = ImageGroup
                        End If
                    End If
                Catch ex As Exception
                    ' Each file has its own Try, so one bad file shows this message and the loop
                    ' moves on to the next file. Groups read here have not loaded their images;
                    ' CImageGroup.Load does that later.
                    R.MessageBox.Show("Error Loading Saved Image Groups", "Unable to Load Image Groups", eMessageBoxButtonType.OK, eMessageBoxImage.Error, True)
                End Try
            Next
        End Sub

    End Class
End Namespace
