' Stand-in for the host's configuration, registry, mailbox-name encoding, folder creation and
' item store. Plain, written from the plug-in's callers: the data directory is the host's one
' setting, the registry is the text file <data>/registry.txt, and the store keeps folders as
' directories and items as property files.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text

Namespace CylaTia

    Public Class CylaTiaConfiguration
        Public Shared Property DataDirectory As String

        Public Shared Function GetMailboxDirectory(ByVal Postoffice As String, ByVal Mailbox As String) As DirectoryInfo
            Return New DirectoryInfo(Path.Combine(DataDirectory, Postoffice, Mailbox))
        End Function
    End Class

    ''' <summary>Lines "Key\Name=value" in &lt;data&gt;/registry.txt.</summary>
    Public Class CylaTiaRegistry
        Public Shared Function GetValue(ByVal Key As String, ByVal Name As String, ByVal DefaultValue As Object) As Object
            Dim registryFile As String = Path.Combine(CylaTiaConfiguration.DataDirectory, "registry.txt")
            If File.Exists(registryFile) Then
                Dim wanted As String = Key & "\" & Name & "="
                For Each line As String In File.ReadAllLines(registryFile)
                    If line.StartsWith(wanted, StringComparison.OrdinalIgnoreCase) Then
                        Return line.Substring(wanted.Length).Trim()
                    End If
                Next
            End If
            Return DefaultValue
        End Function

        Public Shared Function GetBooleanValue(ByVal Key As String, ByVal Name As String, ByVal DefaultValue As Boolean) As Boolean
            Dim value As String = CStr(GetValue(Key, Name, DefaultValue.ToString()))
            Dim number As Integer
            If Integer.TryParse(value, number) Then Return number <> 0
            Return String.Equals(value, "true", StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Public Class Mailbox
        ''' <summary>IMAP modified UTF-7 (RFC 3501 5.1.3).</summary>
        Public Shared Function RFC3501_EncodeMailbox(ByVal Name As String, ByVal Flag As Boolean) As String
            Dim result As New StringBuilder()
            Dim pending As New StringBuilder()
            For index As Integer = 0 To Name.Length
                Dim printable As Boolean = index < Name.Length AndAlso AscW(Name(index)) >= &H20 AndAlso AscW(Name(index)) <= &H7E
                If index < Name.Length AndAlso Not printable Then
                    pending.Append(Name(index))
                    Continue For
                End If
                If pending.Length > 0 Then
                    Dim encoded As String = Convert.ToBase64String(Encoding.BigEndianUnicode.GetBytes(pending.ToString()))
                    result.Append("&").Append(encoded.TrimEnd("="c).Replace("/"c, ","c)).Append("-")
                    pending.Clear()
                End If
                If index < Name.Length Then result.Append(If(Name(index) = "&"c, "&-", Name(index)))
            Next
            Return result.ToString()
        End Function
    End Class

    ''' <summary>A folder's items: a property file each, named by the item's id.</summary>
    Public Class StoreItem
        Public Property Postoffice As String
        Public Property Mailbox As String
        Public Property MessageClass As Long
        Public Property Folder As String

        Private _Directory As DirectoryInfo
        Private _Items As New Dictionary(Of String, List(Of String))

        Private Function ItemFile(ByVal Id As String) As String
            Return Path.Combine(_Directory.FullName, Id)
        End Function

        Public Function OpenFolder(ByVal Mode As Integer) As Integer
            _Directory = New DirectoryInfo(Path.Combine(CylaTiaConfiguration.GetMailboxDirectory(Postoffice, Mailbox).FullName, Folder.TrimStart("/"c, "\"c)))
            _Items.Clear()
            Return If(_Directory.Exists, 1, 0)
        End Function

        Public Function GenerateUID() As String
            Return Guid.NewGuid().ToString("N").ToUpperInvariant() & If(MessageClass = 2, ".CAL", ".VCF")
        End Function

        Public Sub CreateItem(ByVal Id As String)
            _Items(Id) = New List(Of String)
        End Sub

        Public Function SelectItem(ByVal Id As String) As Integer
            Return If(File.Exists(ItemFile(Id)), 1, 0)
        End Function

        Public Sub SetProperty(ByVal Id As String, ByVal Name As String, ByVal Value As Object, ByVal Flags As Integer)
            If Not _Items.ContainsKey(Id) Then _Items(Id) = New List(Of String)
            _Items(Id).Add(Name & ": " & Convert.ToString(Value, CultureInfo.InvariantCulture))
        End Sub

        Public Function Save(ByVal Mode As Integer) As Integer
            For Each entry As KeyValuePair(Of String, List(Of String)) In _Items
                File.WriteAllLines(ItemFile(entry.Key), entry.Value)
            Next
            _Items.Clear()
            Return 1
        End Function

        Public Sub CloseFolder()
            _Items.Clear()
        End Sub
    End Class

End Namespace

Namespace CylaTia.Folders

    Public Class MailFolder
        ''' <summary>Creates the folder's directory and keeps its folder class in it.</summary>
        Public Shared Sub CreateFolder(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Owner As String, ByVal ParentPath As String, ByVal Name As String, ByVal FolderClass As String)
            Dim parent As String = Path.Combine(CylaTiaConfiguration.GetMailboxDirectory(Postoffice, Mailbox).FullName, ParentPath.TrimStart("/"c, "\"c))
            Dim folder As DirectoryInfo = Directory.CreateDirectory(Path.Combine(parent, Name))
            File.WriteAllText(Path.Combine(folder.FullName, "folder.class"), FolderClass)
        End Sub
    End Class

End Namespace

Namespace CylaTia.Protocols

    Public Class ItemPathDetailsType
        Public Shared Function GetParentFolderPathSegment(ByVal FolderPath As String) As String
            Dim index As Integer = FolderPath.LastIndexOf("/"c)
            Return If(index <= 0, "", FolderPath.Substring(0, index))
        End Function
    End Class

End Namespace

Namespace PriraTo.IO

    Public Module DirectoryInfoExtensions
        <Extension()>
        Public Function GetFile(ByVal Directory As DirectoryInfo, ByVal Name As String) As FileInfo
            Return New FileInfo(Path.Combine(Directory.FullName, Name))
        End Function

        <Extension()>
        Public Function GetSubdirectory(ByVal Directory As DirectoryInfo, ByVal Name As String, ByVal Create As Boolean) As DirectoryInfo
            Dim subdirectory As New DirectoryInfo(Path.Combine(Directory.FullName, Name))
            If Create Then subdirectory.Create()
            Return subdirectory
        End Function
    End Module

End Namespace
