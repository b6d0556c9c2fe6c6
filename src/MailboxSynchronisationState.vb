Imports System.Xml.Serialization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Exchange.WebServices.Data

Public Class MailboxSynchronisationState
    ' 1 to 1 mapping between the mailbox the poco class represents with the mailbox that
    ' represents this generating hierarchy map
    Private _Mailbox As String
    Private _Postoffice As String


    Private _FolderHierarchySyncState As String = Nothing
    Private _Folders As Dictionary(Of FolderId, FolderSynchronisationState) = Nothing
    Private _FoldersByCylaTiaId As Dictionary(Of String, FolderSynchronisationState) = Nothing
    ''' <summary>
    ''' FolderList is the serialised data. Folders and FoldersByCylaTiaId are lookups built
    ''' from it on first use, so all three must be changed together.
    ''' </summary>
    Private _FolderList As New List(Of FolderSynchronisationState)

    Public Property Mailbox() As String
        Get
            Return _Mailbox
        End Get
        Set(ByVal value As String)
            _Mailbox = value
        End Set
    End Property

    Public Property Postoffice() As String
        Get
            Return _Postoffice
        End Get
        Set(ByVal value As String)
            _Postoffice = value
        End Set
    End Property

    Public Property FolderHierarchySyncState() As String
        Get
            Return _FolderHierarchySyncState
        End Get
        Set(ByVal value As String)
            _FolderHierarchySyncState = value
        End Set
    End Property

    <XmlIgnore()> _
    Public ReadOnly Property Folders() As Dictionary(Of FolderId, FolderSynchronisationState)
        Get
            ' Folders read back from XML have no Mailbox, Postoffice or StorageDirectory,
            ' because those are XmlIgnore. They are filled in here, before any folder loads
            ' its item index. A duplicate ExchangeId makes Add throw.
            If _Folders Is Nothing Then
                _Folders = New Dictionary(Of FolderId, FolderSynchronisationState)
                For Each oState As FolderSynchronisationState In FolderList
                    If String.IsNullOrEmpty(oState.Mailbox) Then
                        oState.Mailbox = Mailbox
                    End If
                    If String.IsNullOrEmpty(oState.Postoffice) Then
                        oState.Postoffice = Postoffice
                    End If
                    If oState.StorageDirectory Is Nothing Then
                        oState.StorageDirectory = StorageDirectory
                    End If
                    _Folders.Add(oState.ExchangeId, oState)
                Next
            End If

            Return _Folders
        End Get
    End Property

    <XmlIgnore()> _
    Public ReadOnly Property FoldersByCylaTiaId() As Dictionary(Of String, FolderSynchronisationState)
        Get
            If _FoldersByCylaTiaId Is Nothing Then
                _FoldersByCylaTiaId = New Dictionary(Of String, FolderSynchronisationState)
                For Each oState As FolderSynchronisationState In FolderList
                    ' A duplicate CylaTiaId in FolderList makes Add throw.
                    _FoldersByCylaTiaId.Add(oState.CylaTiaId, oState)
                Next
            End If

            Return _FoldersByCylaTiaId
        End Get
    End Property

    Public ReadOnly Property FolderList() As List(Of FolderSynchronisationState)
        Get
            Return _FolderList
        End Get
    End Property


    Public Sub AddFolder(ByVal ExchangeId As FolderId, ByVal CylaTiaId As String, Optional ByVal FolderClass As String = "")
        Dim oState As New FolderSynchronisationState(ExchangeId, CylaTiaId)
        oState.Postoffice = Postoffice
        oState.Mailbox = Mailbox
        oState.StorageDirectory = StorageDirectory

        oState.FolderClass = FolderClass
        ' Add throws if either id is already present.
        Folders.Add(ExchangeId, oState)
        FoldersByCylaTiaId.Add(CylaTiaId, oState)
        FolderList.Add(oState)
    End Sub

    Public Sub UpdateFolder(ByVal ExchangeId As FolderId, ByVal CylaTiaId As String)
        If Folders.ContainsKey(ExchangeId) Then
            Dim OldPrefix As String = Folders(ExchangeId).CylaTiaId & "/"
            ' The folders under the renamed one move with it, so they take the new path prefix.
            ' Its item list and theirs are read under the old path first, so Save writes them under the new one.
            For Each oState As FolderSynchronisationState In FolderList
                If oState.CylaTiaId.StartsWith(OldPrefix) Then
                    oState.SetItems(oState.ItemList)
                    FoldersByCylaTiaId.Remove(oState.CylaTiaId)
                    oState.CylaTiaId = CylaTiaId & oState.CylaTiaId.Substring(OldPrefix.Length - 1)
                    FoldersByCylaTiaId.Add(oState.CylaTiaId, oState)
                End If
            Next
            ' The old key is read from the folder state, so it must be removed before
            ' CylaTiaId is overwritten. An unknown ExchangeId is ignored.
            FoldersByCylaTiaId.Remove(Folders(ExchangeId).CylaTiaId)
            Folders(ExchangeId).SetItems(Folders(ExchangeId).ItemList)
            FoldersByCylaTiaId.Add(CylaTiaId, Folders(ExchangeId))
            Folders(ExchangeId).CylaTiaId = CylaTiaId
            Folders(ExchangeId).Mailbox = Mailbox
            Folders(ExchangeId).Postoffice = Postoffice
        End If
    End Sub

    Public Sub RemoveFolder(ByVal ExchangeId As FolderId)
        If Folders.ContainsKey(ExchangeId) Then
            ' CylaTiaId is read through Folders, so the Folders entry is removed last.
            FoldersByCylaTiaId.Remove(Folders(ExchangeId).CylaTiaId)
            FolderList.Remove(Folders(ExchangeId))
            Folders.Remove(ExchangeId)
        End If
    End Sub

    ''' <summary>
    ''' Given a new folder record determine a suitable, unique folder path
    ''' that the file system can store.
    ''' </summary>
    Public Function GetCylaTiaIdForFolder(ByVal Folder As Microsoft.Exchange.WebServices.Data.Folder) As String
        Dim ParentFolder As FolderSynchronisationState = Nothing
        Dim ParentFolderPath As String = String.Empty

        ' If the parent is not mapped yet, the path is empty and the folder goes to the
        ' mailbox root as "/Name".
        If Folders.TryGetValue(Folder.ParentFolderId, ParentFolder) Then
            ParentFolderPath = ParentFolder.CylaTiaId
        End If

        ' the 'unencoded' mailbox name
        Dim FolderName As String = Folder.DisplayName.Replace("/", "_").Replace("\", "_")
        ' Windows drops trailing dots from names, so "Notes." would share a directory with
        ' "Notes". Appending "_" keeps them apart.
        If FolderName.EndsWith(".") Then
            FolderName += "_"
        End If

        Try
            ' The result is discarded. The call only tests whether the encoded path is
            ' accepted, because an invalid character makes it throw.
            ItemMigrator.GetFolderDirectoryInfo(Postoffice, Mailbox, ParentFolderPath + "/" + CylaTia.Mailbox.RFC3501_EncodeMailbox(FolderName, True))
        Catch ex As Exception
            ' Any other charactors that may upset io
            Dim invalidChars As String = "<>:""/\|?*"
            ' Replace all characters the file system does not allow
            FolderName = Regex.Replace(FolderName, "[" + Regex.Escape(invalidChars) + "]", "_")

            Try
                ItemMigrator.GetFolderDirectoryInfo(Postoffice, Mailbox, ParentFolderPath + "/" + CylaTia.Mailbox.RFC3501_EncodeMailbox(FolderName, True))
            Catch ex2 As Exception
                ' some thing still is wrong with the name so just default name
                FolderName = "[Illegal Folder Name]"
            End Try
        End Try

        Dim IncrementalBaseName = FolderName

        ' Candidates are compared in encoded form, since the keys are encoded paths. Numbering
        ' starts at 2: a second "Inbox" under the same parent becomes "Inbox - 2", and a third
        ' becomes "Inbox - 3".
        Dim Increment As Integer = 2
        Dim bDone As Boolean = False
        While bDone = False
            If Not FoldersByCylaTiaId.ContainsKey(ParentFolderPath + "/" + CylaTia.Mailbox.RFC3501_EncodeMailbox(FolderName, True)) Then
                bDone = True
            Else
                FolderName = String.Format("{0} - {1}", IncrementalBaseName, Increment)
                Increment += 1
            End If
        End While

        Return ParentFolderPath + "/" + CylaTia.Mailbox.RFC3501_EncodeMailbox(FolderName, True)
    End Function

    ' we save the file with mailbox item property prefixed and postfixed
    Private _StorageDirectory As DirectoryInfo

    <XmlIgnoreAttribute()> _
    Public Property StorageDirectory() As DirectoryInfo
        Get
            Return _StorageDirectory
        End Get
        Set(ByVal value As DirectoryInfo)
            _StorageDirectory = value
        End Set
    End Property

    Public Sub Save()
        ' Check to see if the SyncState file is updated to delayed items on each save
        StorageDirectory.Refresh()

        If StorageDirectory.Exists = False Then
            StorageDirectory.Create()
        End If

        ' Save the state of each folder
        For Each fState In FolderList
            ' Only folders whose item list was loaded or set are written. Other folders keep
            ' their existing index file unchanged.
            If fState.IsPopulated Then
                ' Save this folders state to delayed item state
                fState.SetInlineItemSerialisation(True)
                If Not SaveFolderItemsStateFile(fState) Then Throw New IOException("The item index of " & fState.CylaTiaId & " could not be written.")
                ' The flag is off again before the mailbox file is written, so
                ' ShouldSerializeItemList keeps item lists out of it.
                fState.SetInlineItemSerialisation(False)
            End If
        Next

        Dim MSS_File As FileInfo = GetStateFile(StorageDirectory, Mailbox, Postoffice)
        Dim oSerializer As New XmlSerializer(GetType(MailboxSynchronisationState))

        ' FileMode.Create truncates an existing state file.
        Using oStream As Stream = MSS_File.Open(FileMode.Create)
            oSerializer.Serialize(oStream, Me)
        End Using
    End Sub

    ''' <summary>
    ''' Failures are reported through the return value, not thrown.
    ''' </summary>
    Private Function SaveFolderItemsStateFile(ByVal oFolderState As FolderSynchronisationState) As Boolean
        Dim bSuccess As Boolean = True
        Try
            If Not oFolderState.IsPopulated Then
                Exit Try
            End If

            ' only save the item state file given the folder state is loaded
            Dim FS_File As FileInfo = FolderSynchronisationState.GetFolderStateFile(StorageDirectory, Mailbox, Postoffice, oFolderState.CylaTiaId)
            Dim oSerializer As New XmlSerializer(GetType(List(Of ItemSynchronisationState)))

            Using oStream As Stream = FS_File.Open(FileMode.Create)
                oSerializer.Serialize(oStream, oFolderState.ItemList)
            End Using
        Catch ex As Exception
            bSuccess = False
        End Try

        Return bSuccess
    End Function

    Shared Function Load(ByVal StorageDirectory As DirectoryInfo, ByVal Mailbox As String, ByVal Postoffice As String) As MailboxSynchronisationState
        Dim MSS_File As FileInfo = GetStateFile(StorageDirectory, Mailbox, Postoffice)

        ' A missing file gives a new empty state. An unreadable file gives Nothing, so callers
        ' must tell these two cases apart.
        If MSS_File.Exists Then
            Dim oSerializer As New XmlSerializer(GetType(MailboxSynchronisationState))

            Try
                Using oStream As Stream = MSS_File.OpenRead()
                    Dim oState As MailboxSynchronisationState = CType(oSerializer.Deserialize(oStream), MailboxSynchronisationState)
                    ' These must be set before Folders is first read, because Folders copies
                    ' them into each folder state. They override the values stored in the
                    ' file.
                    oState.StorageDirectory = StorageDirectory
                    oState.Postoffice = Postoffice
                    oState.Mailbox = Mailbox
                    Return oState
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        Return New MailboxSynchronisationState(StorageDirectory, Mailbox, Postoffice)
    End Function

    Private Shared Function GetStateFile(ByVal StorageDirectory As DirectoryInfo, ByVal Mailbox As String, ByVal Postoffice As String) As FileInfo
        Dim MSS_File As New FileInfo(Path.Combine(StorageDirectory.FullName, String.Format("{0}@{1}.xml", Mailbox, Postoffice)))
        Return MSS_File
    End Function

    Public Sub New(ByVal StorageDirectory As DirectoryInfo, ByVal Mailbox As String, ByVal Postoffice As String)
        Me.StorageDirectory = StorageDirectory
        Me.Mailbox = Mailbox
        Me.Postoffice = Postoffice
    End Sub

    ''' <summary>
    ''' XmlSerializer needs this constructor when loading.
    ''' </summary>
    Public Sub New()

    End Sub
End Class
