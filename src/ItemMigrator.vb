' Defines how one Exchange item is written into the store: CreateItem returns the new item's store
' id and UpdateItem rewrites an existing item by that id. Shared helpers locate a folder's
' directory under the mailbox and create empty marker files that flag a folder or item index as
' changed. LoadPropertySet tells EWS which properties to fetch.
Imports Microsoft.Exchange.WebServices.Data
Imports PriraTo.DAVLIB
Imports PriraTo.IO
Imports System.IO

''' <summary>
''' Base class for migrating Exchange items into the store.
''' </summary>
Public MustInherit Class ItemMigrator

    Public MustOverride Function CreateItem(ByVal Item As Item, ByVal PostofficeName As String, ByVal MailboxName As String, ByVal FolderRelativePath As String) As String

    Public MustOverride Sub UpdateItem(ByVal Item As Item, ByVal PostofficeName As String, ByVal MailboxName As String, ByVal FolderRelativePath As String, ByVal CylaTiaId As String)

    Public Shared Sub MarkFolderIndexDirty(ByVal DirtyFolder As DirectoryInfo)
        MarkIndexDirty(DirtyFolder, "_folder.dty")
    End Sub

    Public Shared Sub MarkItemIndexDirty(ByVal DirtyFolder As DirectoryInfo)
        MarkIndexDirty(DirtyFolder, "_change.dty")
    End Sub

    Public Shared Sub MarkIndexDirty(ByVal DirtyFolder As DirectoryInfo, ByVal DirtyFileName As String)
        ' Creating the file truncates any existing one, and Close releases the handle at once,
        ' leaving an empty marker.
        DirtyFolder.GetFile(DirtyFileName).Create.Close()
    End Sub

    Public Shared Function GetFolderDirectoryInfo(ByVal PostofficeName As String, ByVal MailboxName As String, ByVal RelativePath As String) As DirectoryInfo
        Dim oMailBoxDirectory As DirectoryInfo = CylaTiaConfiguration.GetMailboxDirectory(PostofficeName, MailboxName)

        ' One leading separator is stripped so Path.Combine keeps the mailbox directory as root;
        ' /Inbox becomes Inbox.
        If RelativePath.StartsWith("/") Or RelativePath.StartsWith("\") Then
            RelativePath = RelativePath.Substring(1)
        End If

        Return New DirectoryInfo(Path.Combine(oMailBoxDirectory.FullName, RelativePath))
    End Function

    ''' <summary>
    ''' The property set telling the EWS API what values we would like populated 
    ''' in the Item object.
    ''' </summary>
    Public Overridable ReadOnly Property LoadPropertySet() As Microsoft.Exchange.WebServices.Data.PropertySet
        Get
            ' A new set is built on each call, so overrides can change it without affecting other
            ' callers.
            Return New Microsoft.Exchange.WebServices.Data.PropertySet(BasePropertySet.FirstClassProperties)
        End Get
    End Property
End Class
