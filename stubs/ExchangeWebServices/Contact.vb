' Stand-in for the EWS Managed API's contact types; written from the plug-in's callers.

Namespace Microsoft.Exchange.WebServices.Data

    Public Class Contact
        Inherits Item

        Public Property DisplayName As String
        Public Property GivenName As String
        Public Property MiddleName As String
        Public Property Surname As String
        Public Property NickName As String
        Public Property CompleteName As New CompleteName
        Public Property CompanyName As String
        Public Property Department As String
        Public Property AssistantName As String
        Public Property BusinessHomePage As String
        Public Property Birthday As Date?
        Public Property Sensitivity As Sensitivity
        Public Property HasPicture As Boolean
        Public Property EmailAddresses As New EmailAddressDictionary
        Public Property PhysicalAddresses As PhysicalAddressDictionary
        Public Property PhoneNumbers As PhoneNumberDictionary
        Public Property ImAddresses As ImAddressDictionary

        Friend Overrides Sub Fill(ByVal Data As ItemData)
            Dim contact As ContactData = CType(Data, ContactData)
            DisplayName = contact.DisplayName
            GivenName = contact.GivenName
            MiddleName = contact.MiddleName
            Surname = contact.Surname
            NickName = contact.NickName
            ' Only Title is carried into CompleteName here; the public CompleteName is read-only
            ' and also gives the given name, middle name, surname, suffix and full name from the
            ' server.
            CompleteName = New CompleteName() With {.Title = contact.Title}
            CompanyName = contact.CompanyName
            Department = contact.Department
            AssistantName = contact.AssistantName
            BusinessHomePage = contact.BusinessHomePage
            Birthday = contact.Birthday
            Sensitivity = contact.Sensitivity
            HasPicture = Attachments.Exists(Function(a) CType(a, FileAttachment).IsContactPhoto)
            EmailAddresses = New EmailAddressDictionary()
            For Each entry As EmailAddressData In contact.EmailAddresses
                EmailAddresses(entry.Key) = New EmailAddress() With {.Address = entry.Address}
            Next
            PhysicalAddresses = New PhysicalAddressDictionary()
            For Each entry As PhysicalAddressData In contact.PhysicalAddresses
                PhysicalAddresses(entry.Key) = New PhysicalAddressEntry() With {.Street = entry.Street, .City = entry.City, .State = entry.State, .PostalCode = entry.PostalCode, .CountryOrRegion = entry.CountryOrRegion}
            Next
            PhoneNumbers = New PhoneNumberDictionary()
            For Each entry As KeyedText(Of PhoneNumberKey) In contact.PhoneNumbers
                PhoneNumbers(entry.Key) = entry.Text
            Next
            ImAddresses = New ImAddressDictionary()
            For Each entry As KeyedText(Of ImAddressKey) In contact.ImAddresses
                ImAddresses(entry.Key) = entry.Text
            Next
        End Sub
    End Class

    Public Class CompleteName
        Public Property Title As String
    End Class

    Public Enum Sensitivity
        Normal = 0
        Personal = 1
        [Private] = 2
        Confidential = 3
    End Enum

    ''' <summary>Entries of one contact field by key: Contains(key) and the default indexer.</summary>
    Public Class KeyedEntries(Of TKey, TValue)
        Private ReadOnly _Entries As New Dictionary(Of TKey, TValue)

        Public Function Contains(ByVal key As TKey) As Boolean
            Return _Entries.ContainsKey(key)
        End Function

        Default Public Property Item(ByVal key As TKey) As TValue
            Get
                Return _Entries(key)
            End Get
            Set(ByVal value As TValue)
                _Entries(key) = value
            End Set
        End Property
    End Class

    Public Enum EmailAddressKey
        EmailAddress1 = 0
        EmailAddress2 = 1
        EmailAddress3 = 2
    End Enum

    Public Class EmailAddressDictionary
        Inherits KeyedEntries(Of EmailAddressKey, EmailAddress)
    End Class

    Public Enum PhysicalAddressKey
        Business = 0
        Home = 1
        Other = 2
    End Enum

    Public Class PhysicalAddressEntry
        Public Property Street As String
        Public Property City As String
        Public Property State As String
        Public Property CountryOrRegion As String
        Public Property PostalCode As String
    End Class

    Public Class PhysicalAddressDictionary
        Inherits KeyedEntries(Of PhysicalAddressKey, PhysicalAddressEntry)
    End Class

    ''' <summary>
    ''' Only five phone keys exist in this stub; the public PhoneNumberKey has many more, such as
    ''' AssistantPhone, CarPhone and OtherTelephone.
    ''' </summary>
    Public Enum PhoneNumberKey
        BusinessPhone = 0
        HomePhone = 1
        MobilePhone = 2
        BusinessFax = 3
        Pager = 4
    End Enum

    Public Class PhoneNumberDictionary
        Inherits KeyedEntries(Of PhoneNumberKey, String)
    End Class

    ''' <summary>
    ''' Only ImAddress1 exists here; the public enum also has ImAddress2 and ImAddress3.
    ''' </summary>
    Public Enum ImAddressKey
        ImAddress1 = 0
    End Enum

    Public Class ImAddressDictionary
        Inherits KeyedEntries(Of ImAddressKey, String)
    End Class

    ''' <summary>An address with its display name; MailboxType is Nothing when unknown.</summary>
    Public Class EmailAddress
        Public Property Name As String
        Public Property Address As String
        Public Property RoutingType As String
        Public Property MailboxType As MailboxType?
    End Class

    ' Same numbering as CylaTia.Protocols.EWS.MailboxTypeType.
    Public Enum MailboxType
        Unknown = 0
        OneOff = 1
        Mailbox = 2
        PublicFolder = 3
        PublicGroup = 4
        ContactGroup = 5
        Contact = 6
    End Enum

End Namespace
