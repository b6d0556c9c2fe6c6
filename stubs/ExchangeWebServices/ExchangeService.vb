' Stand-in for the EWS Managed API's ExchangeService: authenticates against the server document's
' accounts and synchronises a mailbox's folder hierarchy and folder items against sync states.
' Written from the plug-in's callers.
Imports System.Text

Namespace Microsoft.Exchange.WebServices.Data

    Public Enum ExchangeVersion
        Exchange2007_SP1
        Exchange2010
        Exchange2010_SP1
        Exchange2010_SP2
        Exchange2013
    End Enum

    Public Class WebCredentials
        Public Sub New(ByVal Username As String, ByVal Password As String)
            Me.Username = Username
            Me.Password = Password
        End Sub

        Public ReadOnly Property Username As String
        Public ReadOnly Property Password As String
    End Class

    Public Enum ConnectingIdType
        SmtpAddress
    End Enum

    Public Class ImpersonatedUserId
        ''' <summary>
        ''' IdType is ignored and not kept, unlike the public class, which exposes it as IdType;
        ''' OpenMailbox always matches the id as an SMTP address.
        ''' </summary>
        Public Sub New(ByVal IdType As ConnectingIdType, ByVal Id As String)
            Me.Id = Id
        End Sub

        Public ReadOnly Property Id As String
    End Class

    Public Class ExchangeService
        ''' <summary>
        ''' The requested version is dropped here; the public class keeps it as
        ''' RequestedServerVersion.
        ''' </summary>
        Public Sub New(ByVal RequestedServerVersion As ExchangeVersion)
        End Sub

        Public Property Credentials As WebCredentials
        Public Property ImpersonatedUserId As ImpersonatedUserId
        Public Property Url As Uri

        ''' <summary>This machine has no autodiscover service.</summary>
        Public Sub AutodiscoverUrl(ByVal EmailAddress As String)
            ' Always throws in this stub, so Url must be set directly; the public method looks up
            ' the service URL and sets Url.
            Throw New Microsoft.Exchange.WebServices.Autodiscover.AutodiscoverLocalException("The Autodiscover service couldn't be located.")
        End Sub

        ''' <summary>Reads the document and returns the mailbox this service works on.</summary>
        Friend Function OpenMailbox() As AccountData
            Dim document As ServerDocument = ServerDocument.Read(Url, Credentials)
            Dim account As AccountData = document.Accounts.Find(Function(a) Credentials IsNot Nothing AndAlso a.Username = Credentials.Username AndAlso a.Password = Credentials.Password)
            If account Is Nothing Then
                Throw New ServiceRequestException("The request failed. The remote server returned an error: (401) Unauthorized.")
            End If
            If ImpersonatedUserId Is Nothing Then Return account
            If Not account.CanImpersonate AndAlso Not String.Equals(account.SmtpAddress, ImpersonatedUserId.Id, StringComparison.OrdinalIgnoreCase) Then
                Throw New ServiceResponseException(ServiceError.ErrorImpersonateUserDenied, "The account does not have permission to impersonate the requested user.")
            End If
            Dim mailbox As AccountData = document.Accounts.Find(Function(a) String.Equals(a.SmtpAddress, ImpersonatedUserId.Id, StringComparison.OrdinalIgnoreCase))
            If mailbox Is Nothing Then
                Throw New ServiceResponseException(ServiceError.ErrorNonExistentMailbox, "The SMTP address has no mailbox associated with it.")
            End If
            Return mailbox
        End Function

        ''' <summary>
        ''' PropertySet is ignored here; every folder change carries id, change key, display name,
        ''' folder class and parent id whatever the set asks for.
        ''' </summary>
        Public Function SyncFolderHierarchy(ByVal PropertySet As PropertySet, ByVal SyncState As String) As ChangeCollection(Of FolderChange)
            Dim mailbox As AccountData = OpenMailbox()
            Dim known As List(Of KeyValuePair(Of String, String)) = ReadSyncState(SyncState)
            Dim changes As New ChangeCollection(Of FolderChange)
            Dim current As New List(Of KeyValuePair(Of String, String))

            For Each entry As KeyValuePair(Of FolderData, String) In mailbox.AllFolders()
                Dim changeKey As String = entry.Key.ChangeKey(entry.Value)
                current.Add(New KeyValuePair(Of String, String)(entry.Key.Id, changeKey))
                Dim index As Integer = known.FindIndex(Function(k) k.Key = entry.Key.Id)
                If index < 0 OrElse known(index).Value <> changeKey Then
                    Dim folder As New Folder(New FolderId(entry.Key.Id, changeKey), entry.Key.DisplayName, entry.Key.FolderClass, New FolderId(entry.Value))
                    changes.Add(New FolderChange(If(index < 0, ChangeType.Create, ChangeType.Update), folder.Id, folder))
                End If
            Next
            ' Children are recorded after their parents, so they are deleted first.
            For index As Integer = known.Count - 1 To 0 Step -1
                Dim id As String = known(index).Key
                If Not current.Exists(Function(c) c.Key = id) Then
                    changes.Add(New FolderChange(ChangeType.Delete, New FolderId(id), Nothing))
                End If
            Next

            changes.SyncState = WriteSyncState(current)
            Return changes
        End Function

        ''' <summary>
        ''' PropertySet, IgnoredItemIds and SyncScope are ignored in this stub, so ignored items
        ''' still come back as changes, unlike the public call. MaxChangesReturned gets no range
        ''' check: 0 gives an empty batch with MoreChangesAvailable set whenever anything changed,
        ''' and a negative value never caps the batch.
        ''' </summary>
        Public Function SyncFolderItems(ByVal SyncFolderId As FolderId, ByVal PropertySet As PropertySet, ByVal IgnoredItemIds As IEnumerable(Of ItemId), ByVal MaxChangesReturned As Integer, ByVal SyncScope As SyncFolderItemsScope, ByVal SyncState As String) As ChangeCollection(Of ItemChange)
            Dim mailbox As AccountData = OpenMailbox()
            Dim entry As KeyValuePair(Of FolderData, String) = mailbox.AllFolders().Find(Function(f) f.Key.Id = SyncFolderId.UniqueId)
            If entry.Key Is Nothing Then
                Throw New ServiceResponseException(ServiceError.ErrorSyncFolderNotFound, "The specified folder could not be found in the store.")
            End If

            Dim known As List(Of KeyValuePair(Of String, String)) = ReadSyncState(SyncState)
            Dim changes As New ChangeCollection(Of ItemChange)
            For Each data As ItemData In entry.Key.Items
                Dim changeKey As String = data.ChangeKey()
                Dim index As Integer = known.FindIndex(Function(k) k.Key = data.Id)
                If index >= 0 AndAlso known(index).Value = changeKey Then Continue For
                If changes.Count = MaxChangesReturned Then
                    changes.MoreChangesAvailable = True
                    Exit For
                End If
                ' The item carries only its service, id, change key and class; the public call
                ' returns the properties PropertySet asks for, while here Load must be called to
                ' fill them.
                Dim item As Item = data.CreateItem()
                item.Initialise(Me, New ItemId(data.Id, changeKey), data.ItemClass)
                changes.Add(New ItemChange(If(index < 0, ChangeType.Create, ChangeType.Update), item.Id, item))
                If index >= 0 Then known.RemoveAt(index)
                known.Add(New KeyValuePair(Of String, String)(data.Id, changeKey))
            Next
            For Each gone As KeyValuePair(Of String, String) In known.ToArray()
                If entry.Key.Items.Exists(Function(i) i.Id = gone.Key) Then Continue For
                If changes.Count = MaxChangesReturned Then
                    changes.MoreChangesAvailable = True
                    Exit For
                End If
                changes.Add(New ItemChange(ChangeType.Delete, New ItemId(gone.Key), Nothing))
                known.Remove(gone)
            Next

            changes.SyncState = WriteSyncState(known)
            Return changes
        End Function

        ' A sync state is the list of ids and change keys the client has seen, as base64 text.
        Private Shared Function ReadSyncState(ByVal SyncState As String) As List(Of KeyValuePair(Of String, String))
            Dim result As New List(Of KeyValuePair(Of String, String))
            If String.IsNullOrEmpty(SyncState) Then Return result
            For Each line As String In Encoding.UTF8.GetString(Convert.FromBase64String(SyncState)).Split(New Char() {ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
                Dim parts As String() = line.Split(ChrW(9))
                result.Add(New KeyValuePair(Of String, String)(parts(0), parts(1)))
            Next
            Return result
        End Function

        Private Shared Function WriteSyncState(ByVal Entries As List(Of KeyValuePair(Of String, String))) As String
            Dim text As New StringBuilder()
            For Each entry As KeyValuePair(Of String, String) In Entries
                text.Append(entry.Key).Append(ChrW(9)).Append(entry.Value).Append(ChrW(10))
            Next
            Return Convert.ToBase64String(Encoding.UTF8.GetBytes(text.ToString()))
        End Function
    End Class

End Namespace

Namespace Microsoft.Exchange.WebServices.Autodiscover

    Public Class AutodiscoverLocalException
        Inherits Exception
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

End Namespace
