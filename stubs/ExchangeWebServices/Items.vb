' Stand-in for the EWS Managed API's ids, folders, items, property sets, change collections and
' errors. Written from the plug-in's callers; items fill themselves from the server document.
Imports System.IO
Imports System.Text

Namespace Microsoft.Exchange.WebServices.Data

    Public MustInherit Class ServiceId
        Protected Sub New(ByVal UniqueId As String, ByVal ChangeKey As String)
            Me.UniqueId = UniqueId
            Me.ChangeKey = ChangeKey
        End Sub

        Public ReadOnly Property UniqueId As String
        Public ReadOnly Property ChangeKey As String

        Public Overrides Function ToString() As String
            Return UniqueId
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim other As ServiceId = TryCast(obj, ServiceId)
            Return other IsNot Nothing AndAlso other.GetType() Is Me.GetType() AndAlso other.UniqueId = UniqueId
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return If(UniqueId, "").GetHashCode()
        End Function
    End Class

    Public Enum WellKnownFolderName
        MsgFolderRoot
        Inbox
    End Enum

    Public Class FolderId
        Inherits ServiceId

        Public Sub New(ByVal UniqueId As String)
            MyBase.New(UniqueId, Nothing)
        End Sub

        Friend Sub New(ByVal UniqueId As String, ByVal ChangeKey As String)
            MyBase.New(UniqueId, ChangeKey)
        End Sub

        ''' <summary>Set only for ids of well-known folders; Nothing for ids made from a unique id.</summary>
        Public ReadOnly Property FolderName As WellKnownFolderName?
    End Class

    Public Class ItemId
        Inherits ServiceId

        Public Sub New(ByVal UniqueId As String)
            MyBase.New(UniqueId, Nothing)
        End Sub

        Friend Sub New(ByVal UniqueId As String, ByVal ChangeKey As String)
            MyBase.New(UniqueId, ChangeKey)
        End Sub
    End Class

    Public Class Folder
        Friend Sub New(ByVal Id As FolderId, ByVal DisplayName As String, ByVal FolderClass As String, ByVal ParentFolderId As FolderId)
            Me.Id = Id
            Me.DisplayName = DisplayName
            Me.FolderClass = FolderClass
            Me.ParentFolderId = ParentFolderId
        End Sub

        Public ReadOnly Property Id As FolderId
        Public ReadOnly Property DisplayName As String
        Public ReadOnly Property FolderClass As String
        Public ReadOnly Property ParentFolderId As FolderId
    End Class

    Public Enum BodyType
        HTML = 0
        Text = 1
    End Enum

    Public Class MessageBody
        Public Property BodyType As BodyType
        Public Property Text As String

        Public Shared Widening Operator CType(ByVal Body As MessageBody) As String
            Return If(Body Is Nothing, Nothing, Body.Text)
        End Operator
    End Class

    Public Class MimeContent
        Public Property CharacterSet As String
        Public Property Content As Byte()

        Public Overrides Function ToString() As String
            Return If(Content Is Nothing, "", Encoding.GetEncoding(If(CharacterSet, "UTF-8")).GetString(Content))
        End Function
    End Class

    Public MustInherit Class Attachment
        Public Property Name As String
        Public Property IsInline As Boolean
        Public Property LastModifiedTime As DateTime
    End Class

    Public Class FileAttachment
        Inherits Attachment

        Friend Data As Byte()
        Public Property IsContactPhoto As Boolean
        Public Property Content As Byte()

        Public Sub Load()
            ' Copies the bytes taken from the document when Item.Load built this attachment,
            ' rather than fetching them from the server as the public method does.
            Content = Data
        End Sub

        Public Sub Load(ByVal Stream As Stream)
            Stream.Write(Data, 0, Data.Length)
        End Sub
    End Class

    Public Class AttachmentCollection
        Inherits List(Of Attachment)
    End Class

    Public Class Item
        Public Property Service As ExchangeService
        Public Property Id As ItemId
        Public Property ItemClass As String
        Public Property Size As Integer
        Public Property Body As MessageBody
        Public Property MimeContent As MimeContent
        Public Property Attachments As New AttachmentCollection

        Public ReadOnly Property HasAttachments As Boolean
            Get
                ' Counts the attachments loaded so far, so it is False before Load; the public
                ' property comes from the server with the item.
                Return Attachments.Count > 0
            End Get
        End Property

        Friend Sub Initialise(ByVal Service As ExchangeService, ByVal Id As ItemId, ByVal ItemClass As String)
            Me.Service = Service
            Me.Id = Id
            Me.ItemClass = ItemClass
        End Sub

        Public Sub Load()
            Load(PropertySet.FirstClassProperties)
        End Sub

        ''' <summary>Fills the item from the server document.</summary>
        Public Sub Load(ByVal PropertySet As PropertySet)
            ' The property set is ignored here: MIME content, body and attachments are always
            ' filled and RequestedBodyType has no effect, whereas the public Load fetches only the
            ' requested properties.
            Dim data As ItemData = Service.OpenMailbox().FindItem(Id.UniqueId)
            If data Is Nothing Then
                Throw New ServiceResponseException(ServiceError.ErrorItemNotFound, "The specified object was not found in the store.")
            End If
            ItemClass = data.ItemClass
            If data.Mime IsNot Nothing Then
                ' MIME lines end in CRLF; the XML reader has folded them to LF.
                Dim mime As String = data.Mime.TrimStart(ChrW(13), ChrW(10)).Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
                MimeContent = New MimeContent() With {.CharacterSet = data.MimeCharset, .Content = Encoding.GetEncoding(data.MimeCharset).GetBytes(mime)}
                ' Size is the byte length of the encoded MIME text and keeps its old value when
                ' the item has no MIME; the public property is the size Exchange reports.
                Size = MimeContent.Content.Length
            End If
            If data.Body IsNot Nothing Then Body = New MessageBody() With {.BodyType = data.Body.BodyType, .Text = data.Body.Text}
            Attachments.Clear()
            For Each attachment As AttachmentData In data.Attachments
                Attachments.Add(New FileAttachment() With {.Name = attachment.Name, .IsInline = attachment.IsInline, .IsContactPhoto = attachment.IsContactPhoto, .LastModifiedTime = attachment.LastModifiedTime, .Data = attachment.Content})
            Next
            Fill(data)
        End Sub

        Friend Overridable Sub Fill(ByVal Data As ItemData)
        End Sub
    End Class

    Public Class EmailMessage
        Inherits Item

        Public Property IsRead As Boolean

        Friend Overrides Sub Fill(ByVal Data As ItemData)
            Dim message As MessageData = CType(Data, MessageData)
            IsRead = message.IsRead
        End Sub
    End Class

    Public Enum BasePropertySet
        IdOnly
        FirstClassProperties
    End Enum

    Public Class PropertyDefinitionBase
    End Class

    Public Class PropertyDefinition
        Inherits PropertyDefinitionBase

        Public Sub New(ByVal Name As String)
        End Sub
    End Class

    Public Class ItemSchema
        Public Shared ReadOnly ItemClass As New PropertyDefinition("ItemClass")
        Public Shared ReadOnly MimeContent As New PropertyDefinition("MimeContent")
    End Class

    Public Class PropertySet
        Private ReadOnly _Properties As New List(Of PropertyDefinitionBase)

        Public Sub New(ByVal BasePropertySet As BasePropertySet, ByVal ParamArray AdditionalProperties As PropertyDefinitionBase())
            ' BasePropertySet is dropped, so IdOnly and FirstClassProperties build the same set;
            ' the public class keeps it as BasePropertySet.
            _Properties.AddRange(AdditionalProperties)
        End Sub

        Public Shared ReadOnly Property FirstClassProperties As New PropertySet(BasePropertySet.FirstClassProperties)

        Public Property RequestedBodyType As BodyType?

        Public ReadOnly Property Count As Integer
            Get
                Return _Properties.Count
            End Get
        End Property
    End Class

    Public Enum SyncFolderItemsScope
        NormalItems
    End Enum

    Public Enum ChangeType
        Create
        Update
        Delete
    End Enum

    Public Class FolderChange
        Friend Sub New(ByVal ChangeType As ChangeType, ByVal FolderId As FolderId, ByVal Folder As Folder)
            Me.ChangeType = ChangeType
            Me.FolderId = FolderId
            Me.Folder = Folder
        End Sub

        Public ReadOnly Property ChangeType As ChangeType
        Public ReadOnly Property FolderId As FolderId
        ''' <summary>Nothing for a Delete change.</summary>
        Public ReadOnly Property Folder As Folder
    End Class

    Public Class ItemChange
        Friend Sub New(ByVal ChangeType As ChangeType, ByVal ItemId As ItemId, ByVal Item As Item)
            Me.ChangeType = ChangeType
            Me.ItemId = ItemId
            Me.Item = Item
        End Sub

        Public ReadOnly Property ChangeType As ChangeType
        Public ReadOnly Property ItemId As ItemId
        ''' <summary>Nothing for a Delete change.</summary>
        Public ReadOnly Property Item As Item
    End Class

    Public Class ChangeCollection(Of TChange)
        Implements IEnumerable(Of TChange)

        Private ReadOnly _Changes As New List(Of TChange)

        Public Property SyncState As String
        Public Property MoreChangesAvailable As Boolean

        Public ReadOnly Property Count As Integer
            Get
                Return _Changes.Count
            End Get
        End Property

        Friend Sub Add(ByVal Change As TChange)
            _Changes.Add(Change)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of TChange) Implements IEnumerable(Of TChange).GetEnumerator
            Return _Changes.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Enum ServiceError
        ErrorItemNotFound
        ErrorImpersonateUserDenied
        ErrorNonExistentMailbox
        ErrorSyncFolderNotFound
    End Enum

    Public Class ServiceResponseException
        Inherits Exception

        Public Sub New(ByVal ErrorCode As ServiceError, ByVal Message As String)
            MyBase.New(Message)
            Me.ErrorCode = ErrorCode
        End Sub

        Public ReadOnly Property ErrorCode As ServiceError
    End Class

    Public Class ServiceRequestException
        Inherits Exception

        Public Sub New(ByVal Message As String, Optional ByVal InnerException As Exception = Nothing)
            MyBase.New(Message, InnerException)
        End Sub
    End Class

End Namespace
