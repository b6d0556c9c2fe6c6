' Tracks the sync state of one Exchange folder: its Exchange id, its path-like CylaTiaId, the EWS
' SyncState string and the list of items mapped between Exchange and the store. The folder record
' is XML-serialised by the mailbox state, while its item list normally lives in a separate
' index.xml under the folder's state directory. ItemList is read from that file on first access,
' and Items is a dictionary built from ItemList on demand, so both must change together, as
' AddItem and RemoveItem do. Postoffice, Mailbox and StorageDirectory must be set before ItemList
' is first read.
Imports System.Xml.Serialization
Imports System.IO
Imports Microsoft.Exchange.WebServices.Data

''' <summary>
''' Folder State to get the items belonging to a specific folder.
''' </summary>
Public Class FolderSynchronisationState

    ''' <summary>
    ''' Not serialised; the mailbox state fills these three fields after load and in AddFolder, and
    ''' ItemList needs them to find index.xml.
    ''' </summary>
    <XmlIgnoreAttribute()> _
    Public Postoffice As String

    ' Items may be stored in different directories
    <XmlIgnoreAttribute()> _
    Public Mailbox As String

    <XmlIgnoreAttribute()> _
    Public StorageDirectory As DirectoryInfo

    Private _ExchangeId As FolderId
    Private _FolderClass As String
    Private _CylaTiaId As String
    Private _SyncState As String = Nothing

    ''' <summary>
    ''' Set when ItemList is resolved or SetItems runs; the mailbox Save writes the item index only
    ''' for folders with this flag, so untouched folders keep their file as is.
    ''' </summary>
    <XmlIgnoreAttribute()> _
    Public IsPopulated As Boolean

    Private _Items As Dictionary(Of ItemId, ItemSynchronisationState) = Nothing

    Private _bSerializeItems As Boolean 'Holds whether or not to persist items in index (default is not)

    ' we pseudo lazy load the folders items only when asked
    Private _ItemList As List(Of ItemSynchronisationState) = Nothing

    <XmlIgnoreAttribute()> _
    Public Property ExchangeId() As FolderId
        Get
            Return _ExchangeId
        End Get

        Set(ByVal value As FolderId)
            _ExchangeId = value
        End Set
    End Property

    ''' <summary>
    ''' XML form of ExchangeId, which the serializer ignores; the setter rebuilds the FolderId from
    ''' the string during deserialisation.
    ''' </summary>
    Public Property ExchangeIdString() As String
        Get
            Return ExchangeId.ToString
        End Get
        Set(ByVal value As String)
            ExchangeId = New FolderId(value)
        End Set
    End Property

    Public Property FolderClass() As String
        Get
            Return _FolderClass
        End Get
        Set(ByVal value As String)
            _FolderClass = value
        End Set
    End Property

    Public Property CylaTiaId() As String
        Get
            Return _CylaTiaId
        End Get
        Set(ByVal value As String)
            _CylaTiaId = value
        End Set
    End Property

    Public Property SyncState() As String
        Get
            Return _SyncState
        End Get
        Set(ByVal value As String)
            _SyncState = value
        End Set
    End Property

    ''' <summary>
    ''' The items of this folder keyed by their Exchange id.
    ''' </summary>
    <XmlIgnoreAttribute()> _
    Public ReadOnly Property Items() As Dictionary(Of ItemId, ItemSynchronisationState)
        Get
            ' Built from ItemList, so reading Items can trigger the index file load; a duplicate
            ' ExchangeId in the list makes Add throw.
            If _Items Is Nothing Then
                _Items = New Dictionary(Of ItemId, ItemSynchronisationState)
                For Each oItemState As ItemSynchronisationState In ItemList
                    _Items.Add(oItemState.ExchangeId, oItemState)
                Next
            End If
            Return _Items
        End Get
    End Property

    Public Sub SetInlineItemSerialisation(ByVal SerialiseInline As Boolean)
        _bSerializeItems = SerialiseInline
    End Sub

    ' Used to set items
    Public Function SetItems(ByVal items As List(Of ItemSynchronisationState)) As Boolean
        Dim bSuccess As Boolean = True

        Try
            ' Marking the folder populated makes the mailbox Save write this list to the file of
            ' the folder's current CylaTiaId.
            IsPopulated = True
            _ItemList = items
            _Items = Nothing    'kill any existing dictionary realted to the old list
        Catch e As Exception
            bSuccess = False
        End Try

        Return bSuccess
    End Function

    ' Used to set if serialized
    Public Function ShouldSerializeItemList() As Boolean
        ' XmlSerializer calls ShouldSerialize plus a property name, so ItemList appears in the
        ' folder's XML only while SetInlineItemSerialisation(True) is in effect.
        Return _bSerializeItems
    End Function

    <XmlElementAttribute(IsNullable:=False)> _
    Public ReadOnly Property ItemList() As List(Of ItemSynchronisationState)
        Get
            If _ItemList Is Nothing Then
                IsPopulated = True

                ' With no Postoffice no file can be located, so the list stays Nothing and
                ' IsPopulated is False, which keeps Save from writing the index.
                If Not String.IsNullOrEmpty(Postoffice) Then
                    ' A missing or unreadable index yields an empty list, so the next Save creates
                    ' a new index file.
                    If Not LoadFolderItemsStateFile(_ItemList, StorageDirectory, Mailbox, Postoffice, CylaTiaId) Then
                        _ItemList = New List(Of ItemSynchronisationState)
                        IsPopulated = True
                    Else
                        IsPopulated = True
                    End If
                Else
                    IsPopulated = False
                End If
            End If

            Return _ItemList
        End Get
    End Property

    Private Shared Function LoadFolderItemsStateFile(ByRef oFolderList As List(Of ItemSynchronisationState), ByVal StorageDirectory As DirectoryInfo, ByVal Mailbox As String, ByVal Postoffice As String, ByVal CylaTiaId As String) As Boolean
        ' Returns true if successfully loads items index, 
        ' Returns false if index file doesn't exist or fails to load

        Dim bSuccess As Boolean = True

        Try
            Dim FS_File As FileInfo = GetFolderStateFile(StorageDirectory, Mailbox, Postoffice, CylaTiaId)
            If File.Exists(FS_File.FullName) Then
                Dim oSerializer As New XmlSerializer(GetType(List(Of ItemSynchronisationState)))
                Using oStream As Stream = FS_File.OpenRead()
                    oFolderList = CType(oSerializer.Deserialize(oStream), List(Of ItemSynchronisationState))
                    ' Exit Try skips the failure assignment below, so True is returned only after
                    ' deserialisation finished; Using still disposes the stream.
                    Exit Try
                End Using
            End If

            bSuccess = False    ' failed to load file into map datastructure
        Catch ex As Exception
            bSuccess = False
        End Try

        Return bSuccess
    End Function

    Public Shared Function GetFolderStateFile(ByVal StorageDirectory As DirectoryInfo, ByVal Mailbox As String, ByVal Postoffice As String, ByVal FolderPath As String) As FileInfo
        Dim MailboxStateDirectory As String = Path.Combine(StorageDirectory.FullName, String.Format("{0}@{1}", Mailbox, Postoffice))
        ' A leading separator is appended directly because Path.Combine would treat it as rooted
        ' and drop the mailbox directory; storage C:\s, mailbox m, postoffice p and folder /Inbox
        ' give C:\s\m@p/Inbox\index.xml.
        If FolderPath.StartsWith("/") Or FolderPath.StartsWith("\") Then
            MailboxStateDirectory &= FolderPath
        Else
            MailboxStateDirectory = Path.Combine(MailboxStateDirectory, FolderPath)
        End If
        ' Looking up the file for reading also creates the folder's state directory.
        Directory.CreateDirectory(MailboxStateDirectory)

        Dim FS_File As String = Path.Combine(MailboxStateDirectory, "index.xml")

        Return New FileInfo(FS_File)
    End Function


    Public Sub AddItem(ByVal ExchangeId As ItemId, ByVal CylaTiaId As String)
        Dim oState As New ItemSynchronisationState(ExchangeId, CylaTiaId)
        ' Items is updated first, so a duplicate ExchangeId throws before the list changes.
        Items.Add(ExchangeId, oState)
        ItemList.Add(oState)
    End Sub

    Public Sub RemoveItem(ByVal ExchangeId As ItemId)
        If Items.ContainsKey(ExchangeId) Then
            ' The state is fetched through Items before its key is removed, because List.Remove
            ' needs that same instance.
            ItemList.Remove(Items(ExchangeId))
            Items.Remove(ExchangeId)
        End If
    End Sub

    Public Sub New(ByVal ExchangeId As FolderId, ByVal CylaTiaId As String)
        Me.ExchangeId = ExchangeId
        Me.CylaTiaId = CylaTiaId
    End Sub

    ''' <summary>
    ''' Parameterless constructor needed by XmlSerializer.
    ''' </summary>
    Public Sub New()

    End Sub
End Class
