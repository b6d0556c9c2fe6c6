Imports Microsoft.Exchange.WebServices.Data
Imports System.Text
Imports PriraTo.IO

Public Class EmailMessageMigrator
    Inherits ItemMigrator

    ''' <summary>
    ''' Makes a new item id, writes the message file through UpdateItem under that id, and returns
    ''' the id to the caller.
    ''' </summary>
    Public Overrides Function CreateItem(Item As Microsoft.Exchange.WebServices.Data.Item, PostofficeName As String, MailboxName As String, FolderRelativePath As String) As String

        ' Id is 32 upper-case hex digits from a new Guid plus ".MAI", for example "3F2A…9C01.MAI".
        Dim meGuid As String = String.Format("{0}.{1}", Guid.NewGuid.ToString("N").ToUpper, "MAI")

        Me.UpdateItem(Item, PostofficeName, MailboxName, FolderRelativePath, meGuid)

        Return meGuid
    End Function

    ''' <summary>
    ''' Writes the item's raw MIME into the folder's file named by CylaTiaId, replacing any earlier
    ''' contents.
    ''' </summary>
    Public Overrides Sub UpdateItem(Item As Microsoft.Exchange.WebServices.Data.Item, PostofficeName As String, MailboxName As String, FolderRelativePath As String, CylaTiaId As String)

        Dim folderInfo As System.IO.DirectoryInfo

        Dim messageFile As System.IO.FileInfo

        ' Implicit conversion, so Item must really be an EmailMessage or this line throws.
        Dim email As EmailMessage = Item

        folderInfo = ItemMigrator.GetFolderDirectoryInfo(PostofficeName, MailboxName, FolderRelativePath)

        messageFile = folderInfo.GetFile(CylaTiaId)

        Dim messageMime As String = String.Empty
        ' First tries MIME already on the item; any failure is swallowed so the reload below can
        ' try again.
        Try
            If email.MimeContent IsNot Nothing Then
                ' Code page 28591 (ISO-8859-1) maps every byte to one character, so the MIME bytes
                ' come back unchanged when written with the same encoding.
                messageMime = System.Text.Encoding.GetEncoding(28591).GetString(email.MimeContent.Content)
            End If
        Catch ex As Exception
            messageMime = String.Empty
        End Try

        ' Fetches the item's properties from the server, so IsRead and MimeContent are current for
        ' the retry and the check below.
        email.Load()

        If String.IsNullOrEmpty(messageMime) Then
            Try
                If email.MimeContent IsNot Nothing Then
                    messageMime = System.Text.Encoding.GetEncoding(28591).GetString(email.MimeContent.Content)
                End If
            Catch ex As Exception
                messageMime = String.Empty
            End Try
        End If
        ' Only reached when both attempts gave no MIME, so no empty file is written.
        If String.IsNullOrEmpty(messageMime) Then Throw New InvalidOperationException("The message's MIME content could not be loaded.")

        ' Read messages get an "X-Read: 1" header; unread ones are written as received.
        If (email.IsRead) Then
            System.IO.File.WriteAllText(messageFile.FullName, AppendHeaderToMIME(messageMime, "X-Read", "1"), System.Text.Encoding.GetEncoding(28591))
        Else
            System.IO.File.WriteAllText(messageFile.FullName, messageMime, System.Text.Encoding.GetEncoding(28591))
        End If

    End Sub


    ''' <summary>
    ''' Puts "Header: value" just before the first empty line, which ends the MIME header block. For
    ''' "Subject: a", "", "Body" the result is "Subject: a", "X-Read: 1", "", "Body". If there is no
    ''' empty line nothing is inserted, and every line, including the last, is ended with
    ''' Environment.NewLine.
    ''' </summary>
    Public Function AppendHeaderToMIME(ByVal MimeContent As String, ByVal sHeader As String, ByVal sValue As String) As String
        Dim sLines() As String

        Dim sbMime As New StringBuilder("")

        Dim i As Integer
        Dim bInserted As Boolean
        bInserted = False
        sLines = Split(MimeContent, vbCrLf)
        For i = 0 To UBound(sLines)
            If Len(sLines(i)) = 0 And bInserted = False Then
                sbMime.AppendLine(sHeader & ": " & sValue)
                bInserted = True
            End If
            sbMime.AppendLine(sLines(i))
        Next

        Return sbMime.ToString
    End Function

    ''' <summary>
    ''' First-class properties plus ItemClass and MimeContent, which UpdateItem reads.
    ''' </summary>
    Public Overrides ReadOnly Property LoadPropertySet As Microsoft.Exchange.WebServices.Data.PropertySet
        Get

            Return New PropertySet(BasePropertySet.FirstClassProperties, New PropertyDefinitionBase() {ItemSchema.ItemClass, ItemSchema.MimeContent})

        End Get
    End Property

End Class
