' Stand-in for the Exchange server behind the EWS Managed API: the server document that
' ExchangeService.Url names, read with XmlSerializer. It holds the accounts, each with its
' mailbox's folder tree and items. stubs/exchange.xml shows the shape.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml.Serialization

Namespace Microsoft.Exchange.WebServices.Data

    <XmlRoot("ExchangeServer")>
    Public Class ServerDocument
        <XmlElement("Account")>
        Public Property Accounts As New List(Of AccountData)

        ''' <summary>Reads the document; over HTTP the credentials go along.</summary>
        Friend Shared Function Read(ByVal Url As Uri, ByVal Credentials As WebCredentials) As ServerDocument
            Dim request As WebRequest = WebRequest.Create(Url)
            If Credentials IsNot Nothing Then request.Credentials = New NetworkCredential(Credentials.Username, Credentials.Password)
            Try
                Using response As WebResponse = request.GetResponse(), stream As Stream = response.GetResponseStream()
                    Return CType(New XmlSerializer(GetType(ServerDocument)).Deserialize(stream), ServerDocument)
                End Using
            Catch ex As WebException
                Throw New ServiceRequestException("The request failed. " & ex.Message, ex)
            End Try
        End Function

        Friend Shared Function Hash(ByVal Text As String) As String
            Using sha As SHA1 = SHA1.Create()
                Return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(Text)))
            End Using
        End Function

        Friend Shared Function Serialise(ByVal Value As Object) As String
            Using writer As New StringWriter()
                Dim serializer As New XmlSerializer(Value.GetType())
                serializer.Serialize(writer, Value)
                Return writer.ToString()
            End Using
        End Function
    End Class

    Public Class AccountData
        <XmlAttribute()> Public Property Username As String
        <XmlAttribute()> Public Property Password As String
        <XmlAttribute()> Public Property SmtpAddress As String
        ''' <summary>A service account may open other mailboxes through ImpersonatedUserId.</summary>
        <XmlAttribute()> Public Property CanImpersonate As Boolean
        <XmlElement("Folder")>
        Public Property Folders As New List(Of FolderData)

        Friend ReadOnly Property RootId As String
            Get
                Return "root:" & SmtpAddress
            End Get
        End Property

        ''' <summary>Every folder, parents before children, with its parent's id.</summary>
        Friend Function AllFolders() As List(Of KeyValuePair(Of FolderData, String))
            Dim result As New List(Of KeyValuePair(Of FolderData, String))
            AddFolders(result, Folders, RootId)
            Return result
        End Function

        Private Shared Sub AddFolders(ByVal Result As List(Of KeyValuePair(Of FolderData, String)), ByVal Folders As List(Of FolderData), ByVal ParentId As String)
            For Each folder As FolderData In Folders
                Result.Add(New KeyValuePair(Of FolderData, String)(folder, ParentId))
                AddFolders(Result, folder.Folders, folder.Id)
            Next
        End Sub

        Friend Function FindItem(ByVal Id As String) As ItemData
            For Each entry As KeyValuePair(Of FolderData, String) In AllFolders()
                For Each item As ItemData In entry.Key.Items
                    Dim found As ItemData = item.Find(Id)
                    If found IsNot Nothing Then Return found
                Next
            Next
            Return Nothing
        End Function
    End Class

    Public Class FolderData
        <XmlAttribute()> Public Property Id As String
        <XmlAttribute()> Public Property DisplayName As String
        <XmlAttribute()> Public Property FolderClass As String
        <XmlElement("Folder")>
        Public Property Folders As New List(Of FolderData)
        <XmlElement("Message", GetType(MessageData))>
        <XmlElement("Contact", GetType(ContactData))>
        <XmlElement("Appointment", GetType(AppointmentData))>
        Public Property Items As New List(Of ItemData)

        ''' <summary>
        ''' Folder change keys here are a hash of name, class and parent id, so renaming or moving a
        ''' folder gives a new key while edits to its items leave it unchanged; Exchange issues its
        ''' own change keys.
        ''' </summary>
        Friend Function ChangeKey(ByVal ParentId As String) As String
            Return ServerDocument.Hash(DisplayName & vbLf & FolderClass & vbLf & ParentId)
        End Function
    End Class

    Public MustInherit Class ItemData
        <XmlAttribute()> Public Property Id As String
        <XmlAttribute()> Public Property ItemClass As String
        ''' <summary>The item's MIME text; its lines end in CRLF once read.</summary>
        Public Property Mime As String
        ''' <summary>The character set the server holds the MIME text in; UTF-8 when not given.</summary>
        <XmlAttribute()> Public Property MimeCharset As String = "UTF-8"
        Public Property Body As BodyData
        <XmlElement("FileAttachment")>
        Public Property Attachments As New List(Of AttachmentData)

        ''' <summary>
        ''' Item change keys here are a hash of the whole serialized item, so a change to any
        ''' serialized field, nested exceptions included, gives a new key; Exchange issues its own
        ''' change keys.
        ''' </summary>
        Friend Function ChangeKey() As String
            Return ServerDocument.Hash(ServerDocument.Serialise(Me))
        End Function

        Friend MustOverride Function CreateItem() As Item

        ''' <summary>This item, or one held inside it, with that id.</summary>
        Friend Overridable Function Find(ByVal Id As String) As ItemData
            Return If(Me.Id = Id, Me, Nothing)
        End Function

        ''' <summary>The document's times are UTC; the managed API gives them in local time.</summary>
        Friend Shared Function LocalTime(ByVal Value As DateTime) As DateTime
            Return If(Value.Kind = DateTimeKind.Local, Value, DateTime.SpecifyKind(Value, DateTimeKind.Utc).ToLocalTime())
        End Function
    End Class

    Public Class MessageData
        Inherits ItemData
        <XmlAttribute()> Public Property IsRead As Boolean

        Friend Overrides Function CreateItem() As Item
            Return New EmailMessage()
        End Function
    End Class

    Public Class BodyData
        <XmlAttribute()> Public Property BodyType As BodyType = BodyType.Text
        <XmlText()> Public Property Text As String
    End Class

    Public Class AttachmentData
        <XmlAttribute()> Public Property Name As String
        <XmlAttribute()> Public Property IsInline As Boolean
        <XmlAttribute()> Public Property IsContactPhoto As Boolean
        <XmlAttribute()> Public Property LastModifiedTime As DateTime
        <XmlText(DataType:="base64Binary")> Public Property Content As Byte()
    End Class

    ''' <summary>An entry of a contact's keyed field: its key and its text.</summary>
    Public Class KeyedText(Of TKey)
        <XmlAttribute()> Public Property Key As TKey
        <XmlText()> Public Property Text As String
    End Class

    Public Class EmailAddressData
        <XmlAttribute()> Public Property Key As EmailAddressKey
        <XmlAttribute()> Public Property Address As String
    End Class

    Public Class PhysicalAddressData
        <XmlAttribute()> Public Property Key As PhysicalAddressKey
        <XmlAttribute()> Public Property Street As String
        <XmlAttribute()> Public Property City As String
        <XmlAttribute()> Public Property State As String
        <XmlAttribute()> Public Property PostalCode As String
        <XmlAttribute()> Public Property CountryOrRegion As String
    End Class

    Public Class ContactData
        Inherits ItemData
        <XmlAttribute()> Public Property DisplayName As String
        <XmlAttribute()> Public Property GivenName As String
        <XmlAttribute()> Public Property MiddleName As String
        <XmlAttribute()> Public Property Surname As String
        <XmlAttribute()> Public Property NickName As String
        <XmlAttribute()> Public Property Title As String
        <XmlAttribute()> Public Property CompanyName As String
        <XmlAttribute()> Public Property Department As String
        <XmlAttribute()> Public Property AssistantName As String
        <XmlAttribute()> Public Property BusinessHomePage As String
        <XmlAttribute()> Public Property Sensitivity As Sensitivity
        Public Property Birthday As Date?
        <XmlElement("EmailAddress")> Public Property EmailAddresses As New List(Of EmailAddressData)
        <XmlElement("PhysicalAddress")> Public Property PhysicalAddresses As New List(Of PhysicalAddressData)
        <XmlElement("PhoneNumber")> Public Property PhoneNumbers As New List(Of KeyedText(Of PhoneNumberKey))
        <XmlElement("ImAddress")> Public Property ImAddresses As New List(Of KeyedText(Of ImAddressKey))

        Friend Overrides Function CreateItem() As Item
            Return New Contact()
        End Function
    End Class

    Public Class RecipientData
        <XmlAttribute()> Public Property Name As String
        <XmlAttribute()> Public Property Address As String
        <XmlAttribute()> Public Property RoutingType As String = "SMTP"
        <XmlAttribute()> Public Property MailboxType As MailboxType
        <XmlAttribute()> Public Property ResponseType As MeetingResponseType
    End Class

    Public Class OccurrenceData
        <XmlAttribute()> Public Property Id As String
        <XmlAttribute()> Public Property Start As DateTime
        <XmlAttribute()> Public Property [End] As DateTime
        <XmlAttribute()> Public Property OriginalStart As DateTime
    End Class

    ''' <summary>A series: its pattern (Daily, Weekly, Monthly, RelativeMonthly, Yearly, RelativeYearly) and range.</summary>
    Public Class RecurrenceData
        <XmlAttribute()> Public Property Pattern As String
        <XmlAttribute()> Public Property Interval As Integer = 1
        <XmlAttribute()> Public Property DaysOfTheWeek As DayOfTheWeek()
        <XmlAttribute()> Public Property FirstDayOfWeek As DayOfWeek
        <XmlAttribute()> Public Property DayOfMonth As Integer
        <XmlAttribute()> Public Property DayOfTheWeek As DayOfTheWeek
        <XmlAttribute()> Public Property DayOfTheWeekIndex As DayOfTheWeekIndex
        <XmlAttribute()> Public Property Month As Month = Month.January
        <XmlAttribute(DataType:="date")> Public Property StartDate As DateTime
        <XmlAttribute(DataType:="date")> Public Property EndDate As DateTime
        <XmlIgnore()> Public Property EndDateSpecified As Boolean
        <XmlAttribute()> Public Property NumberOfOccurrences As Integer
        <XmlIgnore()> Public Property NumberOfOccurrencesSpecified As Boolean
    End Class

    ''' <summary>An appointment; an Exception inside a recurring master is one of its modified occurrences.</summary>
    Public Class AppointmentData
        Inherits ItemData
        <XmlAttribute()> Public Property ICalUid As String
        <XmlAttribute()> Public Property Subject As String
        <XmlAttribute()> Public Property Location As String
        <XmlAttribute()> Public Property IsAllDayEvent As Boolean
        <XmlAttribute()> Public Property TimeZone As String
        <XmlAttribute()> Public Property StartTimeZone As String
        <XmlAttribute()> Public Property EndTimeZone As String
        <XmlAttribute()> Public Property Start As DateTime
        <XmlAttribute()> Public Property [End] As DateTime
        <XmlAttribute()> Public Property OriginalStart As DateTime
        <XmlAttribute()> Public Property Sensitivity As Sensitivity
        <XmlAttribute()> Public Property LegacyFreeBusyStatus As LegacyFreeBusyStatus = LegacyFreeBusyStatus.Busy
        <XmlAttribute()> Public Property MyResponseType As MeetingResponseType = MeetingResponseType.Organizer
        <XmlAttribute()> Public Property ReminderMinutesBeforeStart As Integer = 15
        <XmlAttribute()> Public Property LastModifiedTime As DateTime
        <XmlElement("Category")> Public Property Categories As New List(Of String)
        Public Property Organizer As RecipientData
        <XmlElement("RequiredAttendee")> Public Property RequiredAttendees As New List(Of RecipientData)
        <XmlElement("OptionalAttendee")> Public Property OptionalAttendees As New List(Of RecipientData)
        Public Property Recurrence As RecurrenceData
        Public Property LastOccurrence As OccurrenceData
        <XmlElement("Exception")> Public Property Exceptions As New List(Of AppointmentData)
        <XmlElement("DeletedOccurrence")> Public Property DeletedOccurrences As New List(Of OccurrenceData)
        ''' <summary>The recurring master of an exception.</summary>
        Friend Master As AppointmentData

        Friend Overrides Function CreateItem() As Item
            Return New Appointment()
        End Function

        Friend Overrides Function Find(ByVal Id As String) As ItemData
            For Each exception As AppointmentData In Exceptions
                exception.Master = Me
                If exception.Id = Id Then Return exception
            Next
            Return MyBase.Find(Id)
        End Function
    End Class

End Namespace
