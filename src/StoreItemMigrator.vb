' Creates and updates store items by opening the target folder through a CylaTia.StoreItem set up
' with the postoffice, the mailbox, the subclass's ItemClass and the folder path. The subclass
' then copies the Exchange item's properties, after which the item is saved and the folder closed.
' GetStoreItem returns Nothing when the folder cannot be opened or the requested item cannot be
' selected, and neither public method writes anything then. EWS is asked for bodies as plain text.
Imports Microsoft.Exchange.WebServices.Data
Imports PriraTo.DAVLIB
Imports PriraTo.IO

''' <summary>
''' Writes Exchange items through CylaTia.StoreItem. Subclasses supply the message class and
''' map the item's properties.
''' </summary>
Public MustInherit Class StoreItemMigrator
    Inherits ItemMigrator
    Protected MustOverride Sub SetStoreItemProperties(ByVal StoreItem As CylaTia.StoreItem, ByVal CylaTiaId As String, ByVal Item As Item)
    Protected MustOverride ReadOnly Property ItemClass() As Long

    Public Overrides Function CreateItem(ByVal Item As Item, ByVal PostofficeName As String, ByVal MailboxName As String, ByVal FolderRelativePath As String) As String
        Dim CylaTiaId As String = ""

        ' The folder is opened without selecting an item, because CylaTiaId is "".
        Dim oStoreObject As CylaTia.StoreItem = GetStoreItem(PostofficeName, MailboxName, FolderRelativePath, "")
        If oStoreObject IsNot Nothing Then
            ' The UID is generated before CreateItem and handed to SetStoreItemProperties; it is
            ' the id returned to the caller, while a folder that fails to open returns the empty
            ' string.
            CylaTiaId = oStoreObject.GenerateUID
            oStoreObject.CreateItem(CylaTiaId)
            SetStoreItemProperties(oStoreObject, CylaTiaId, Item)
            oStoreObject.Save(1)
            oStoreObject.CloseFolder()
        End If

        Return CylaTiaId
    End Function

    Public Overrides Sub UpdateItem(ByVal Item As Item, ByVal PostofficeName As String, ByVal MailboxName As String, ByVal FolderRelativePath As String, ByVal CylaTiaId As String)
        ' The existing item is selected; if it is no longer in the store, nothing is written.
        Dim oStoreObject As CylaTia.StoreItem = GetStoreItem(PostofficeName, MailboxName, FolderRelativePath, CylaTiaId)
        If oStoreObject IsNot Nothing Then
            SetStoreItemProperties(oStoreObject, CylaTiaId, Item)
            oStoreObject.Save(1)
            oStoreObject.CloseFolder()
        End If
    End Sub

    Private Function GetStoreItem(ByVal PostofficeName As String, ByVal MailboxName As String, ByVal FolderRelativePath As String, Optional ByVal CylaTiaId As String = "") As CylaTia.StoreItem
        Dim oStoreObject As New CylaTia.StoreItem()
        oStoreObject.Postoffice = PostofficeName
        oStoreObject.Mailbox = MailboxName
        oStoreObject.MessageClass = ItemClass
        oStoreObject.Folder = FolderRelativePath

        ' A result of 0 from OpenFolder or SelectItem is treated as failure; an empty CylaTiaId
        ' skips selection, which is how CreateItem opens a folder for a new item.
        If oStoreObject.OpenFolder(1) = 0 Then
            oStoreObject = Nothing
        ElseIf Not String.IsNullOrEmpty(CylaTiaId) Then
            If oStoreObject.SelectItem(CylaTiaId) = 0 Then
                oStoreObject = Nothing
            End If
        End If

        Return oStoreObject
    End Function

    Public Overrides ReadOnly Property LoadPropertySet() As Microsoft.Exchange.WebServices.Data.PropertySet
        Get
            ' The base property builds a fresh set on each call, so setting the body type here
            ' changes only this request.
            Dim oPropertySet As Microsoft.Exchange.WebServices.Data.PropertySet = MyBase.LoadPropertySet
            oPropertySet.RequestedBodyType = BodyType.Text
            Return oPropertySet
        End Get
    End Property

End Class
