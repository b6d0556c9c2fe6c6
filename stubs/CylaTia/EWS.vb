' Stand-in for the host's EWS schema classes and calendar/contact helpers.

Imports PriraTo
Imports PriraTo.DAVLIB

Namespace CylaTia.Protocols.EWS

    ' ---- Schema enums ----

    ' Same numbering as Microsoft.Exchange.WebServices.Data.Sensitivity.
    Public Enum SensitivityChoicesType
        Normal = 0
        Personal = 1
        [Private] = 2
        Confidential = 3
    End Enum

    ' Same numbering as Microsoft.Exchange.WebServices.Data.BodyType.
    Public Enum BodyTypeType
        HTML = 0
        Text = 1
    End Enum

    ' Same numbering as Microsoft.Exchange.WebServices.Data.AppointmentType.
    Public Enum CalendarItemTypeType
        APPOINTMENT = 0
        OCCURRENCE = 1
        EXCEPTION = 2
        RECURRINGMASTER = 3
    End Enum

    ' Same numbering as Microsoft.Exchange.WebServices.Data.MailboxType.
    Public Enum MailboxTypeType
        Unknown = 0
        OneOff = 1
        Mailbox = 2
        PublicFolder = 3
        PublicGroup = 4
        ContactGroup = 5
        Contact = 6
    End Enum

    ' Same numbering as Microsoft.Exchange.WebServices.Data.MeetingResponseType.
    Public Enum ResponseTypeType
        Unknown = 0
        Organizer = 1
        Tentative = 2
        Accept = 3
        Decline = 4
        NoResponseReceived = 5
    End Enum

    ' Same numbering as Microsoft.Exchange.WebServices.Data.LegacyFreeBusyStatus.
    Public Enum LegacyFreeBusyType
        Free = 0
        Tentative = 1
        Busy = 2
        OOF = 3
        WorkingElsewhere = 4
        NoData = 5
    End Enum

    ' Same numbering as Microsoft.Exchange.WebServices.Data.DayOfTheWeek.
    Public Enum DayOfWeekType
        Sunday = 0
        Monday = 1
        Tuesday = 2
        Wednesday = 3
        Thursday = 4
        Friday = 5
        Saturday = 6
        Day = 7
        Weekday = 8
        WeekendDay = 9
    End Enum

    ' Same numbering as Microsoft.Exchange.WebServices.Data.DayOfTheWeekIndex.
    Public Enum DayOfWeekIndexType
        First = 0
        Second = 1
        Third = 2
        Fourth = 3
        Last = 4
    End Enum

    Public Enum MonthNamesType
        January = 0
        February = 1
        March = 2
        April = 3
        May = 4
        June = 5
        July = 6
        August = 7
        September = 8
        October = 9
        November = 10
        December = 11
    End Enum

    Public Enum TransitionTargetKindType
        Period = 0
        Group = 1
    End Enum

    Public Enum EmailAddressKeyType
        EmailAddress1 = 0
        EmailAddress2 = 1
        EmailAddress3 = 2
    End Enum

    Public Enum PhysicalAddressKeyType
        Business = 0
        Home = 1
        Other = 2
    End Enum

    Public Enum PhoneNumberKeyType
        ''' <summary>
        ''' The EWS schema's PhoneNumberKeyType has many more keys, such as AssistantPhone, CarPhone
        ''' and HomeFax. This stub has only five, numbered 0 to 4 in its own order.
        ''' </summary>
        BusinessPhone = 0
        HomePhone = 1
        MobilePhone = 2
        BusinessFax = 3
        Pager = 4
    End Enum

    Public Enum ImAddressKeyType
        ''' <summary>
        ''' Only ImAddress1 exists in this stub; the EWS schema also defines ImAddress2 and
        ''' ImAddress3.
        ''' </summary>
        ImAddress1 = 0
    End Enum

    ''' <summary>Names the contact field that EWSItemContact.SetPhysicalAddress writes.</summary>
    Public Enum DictionaryURIType
        PhysicalAddressBusinessStreet
        PhysicalAddressBusinessFax
        PhysicalAddressHomeStreet
        PhysicalAddressOtherStreet
        PhysicalAddressFax
    End Enum

    ' ---- Schema data classes ----

    Public Class CalendarItemType
        ''' <summary>
        ''' In the EWS schema, CalendarItemType and ContactItemType both extend ItemType. In this
        ''' stub neither has a base class, and each carries only the fields listed here.
        ''' </summary>
        Public Property UID As String
        Public Property Subject As String
        Public Property Location As String
        Public Property Body As BodyType
        Public Property MimeContent As MimeContentType
        Public Property Categories As String()
        Public Property Sensitivity As SensitivityChoicesType
        Public Property SensitivitySpecified As Boolean
        Public Property IsAllDayEvent As Boolean
        Public Property TimeZone As String
        Public Property StartTimeZone As TimeZoneDefinitionType
        Public Property EndTimeZone As TimeZoneDefinitionType
        Public Property MeetingTimeZone As TimeZoneType
        Public Property Start As Date
        Public Property StartSpecified As Boolean
        Public Property [End] As Date
        Public Property EndSpecified As Boolean
        Public Property CalendarItemType1 As CalendarItemTypeType
        Public Property IsRecurring As Boolean
        Public Property Recurrence As RecurrenceType
        Public Property LastOccurrence As OccurrenceInfoType
        Public Property ModifiedOccurrences As OccurrenceInfoType()
        Public Property DeletedOccurrences As DeletedOccurrenceInfoType()
        Public Property Organizer As SingleRecipientType
        Public Property RequiredAttendees As AttendeeType()
        Public Property OptionalAttendees As AttendeeType()
        Public Property LegacyFreeBusyStatus As LegacyFreeBusyType
        Public Property LegacyFreeBusyStatusSpecified As Boolean
        Public Property LastModifiedTime As Date
        Public Property ReminderMinutesBeforeStart As Integer
        Public Property MyResponseType As ResponseTypeType
        Public Property MyResponseTypeSpecified As Boolean
        Public Property AppointmentState As Integer
        Public Property IsMeeting As Boolean
        Public Property IsMeetingSpecified As Boolean
        Public Property IsCancelled As Boolean
        Public Property IsCancelledSpecified As Boolean
        ''' <summary>
        ''' This stub has MeetingRequestWasSentSpecified but no MeetingRequestWasSent flag, which
        ''' the EWS CalendarItemType element carries.
        ''' </summary>
        Public Property MeetingRequestWasSentSpecified As Boolean
        Public Property HasAttachments As Boolean
        Public Property Attachments As AttachmentType()
    End Class

    Public Class BodyType
        Public Property BodyType1 As BodyTypeType
        Public Property Value As String
    End Class

    Public Class MimeContentType
        Public Property CharacterSet As String
        Public Property Value As String
    End Class

    Public Class ItemIdType
        Public Property Id As String
        Public Property ChangeKey As String
    End Class

    Public Class OccurrenceInfoType
        Public Property ItemId As ItemIdType
        Public Property Start As Date
        Public Property [End] As Date
        Public Property OriginalStart As Date
    End Class

    Public Class DeletedOccurrenceInfoType
        Public Property Start As Date
    End Class

    Public Class EmailAddressType
        Public Property Name As String
        Public Property EmailAddress As String
        Public Property MailboxType As MailboxTypeType
    End Class

    Public Class SingleRecipientType
        Public Property Item As EmailAddressType
    End Class

    Public Class AttendeeType
        Public Property Mailbox As EmailAddressType
        Public Property ResponseType As ResponseTypeType
        Public Property ResponseTypeSpecified As Boolean
    End Class

    Public Class AttachmentIdType
        Public Property Id As String
        Public Property RootItemId As String
        Public Property RootItemChangeKey As String
    End Class

    Public Class AttachmentType
        Public Property AttachmentId As AttachmentIdType
        Public Property Name As String
        Public Property Size As Integer
        Public Property IsInline As Boolean
        Public Property IsInlineSpecified As Boolean
        Public Property LastModifiedTime As Date
        Public Property LastModifiedTimeSpecified As Boolean
    End Class

    Public Class FileAttachmentType
        Inherits AttachmentType
        Public Property Content As Byte()
    End Class

    ' Time zones

    Public Class TimeZoneType
        Public Property TimeZoneName As String
    End Class

    Public Class TimeZoneDefinitionType
        Public Property Id As String
        Public Property Name As String
        Public Property Periods As PeriodType()
        Public Property TransitionsGroups As ArrayOfTransitionsType()
        Public Property Transitions As ArrayOfTransitionsType
    End Class

    Public Class PeriodType
        Public Property Id As String
        Public Property Name As String
        ''' <summary>xs:duration, e.g. -PT60M.</summary>
        Public Property Bias As String
    End Class

    Public Class ArrayOfTransitionsType
        Public Property Id As String
        Public Property Items As TransitionType()
    End Class

    Public Class TransitionType
        Public Property [To] As TransitionTargetType
    End Class

    Public Class RecurringDayTransitionType
        Inherits TransitionType
        Public Property TimeOffset As String
        Public Property Month As Integer
        Public Property DayOfWeek As String
        Public Property Occurrence As Integer
    End Class

    Public Class TransitionTargetType
        Public Property Kind As TransitionTargetKindType
        Public Property Value As String
    End Class

    ' Recurrence

    Public Class RecurrenceType
        ''' <summary>The pattern.</summary>
        Public Property Item As RecurrencePatternBaseType
        ''' <summary>The range.</summary>
        Public Property Item1 As RecurrenceRangeBaseType
    End Class

    Public MustInherit Class RecurrencePatternBaseType
    End Class

    Public MustInherit Class IntervalRecurrencePatternBaseType
        Inherits RecurrencePatternBaseType
        Public Property Interval As Integer
    End Class

    Public Class DailyRecurrencePatternType
        Inherits IntervalRecurrencePatternBaseType
    End Class

    Public Class WeeklyRecurrencePatternType
        Inherits IntervalRecurrencePatternBaseType
        ''' <summary>Day names separated by spaces.</summary>
        Public Property DaysOfWeek As String
        Public Property FirstDayOfWeek As String
    End Class

    Public Class AbsoluteMonthlyRecurrencePatternType
        Inherits IntervalRecurrencePatternBaseType
        Public Property DayOfMonth As Integer
    End Class

    Public Class RelativeMonthlyRecurrencePatternType
        Inherits IntervalRecurrencePatternBaseType
        Public Property DaysOfWeek As DayOfWeekType
        Public Property DayOfWeekIndex As DayOfWeekIndexType
    End Class

    Public Class AbsoluteYearlyRecurrencePatternType
        Inherits RecurrencePatternBaseType
        Public Property DayOfMonth As Integer
        Public Property Month As MonthNamesType
    End Class

    Public Class RelativeYearlyRecurrencePatternType
        Inherits RecurrencePatternBaseType
        Public Property DaysOfWeek As DayOfWeekType
        Public Property DayOfWeekIndex As DayOfWeekIndexType
        Public Property Month As MonthNamesType
    End Class

    Public MustInherit Class RecurrenceRangeBaseType
        Public Property StartDate As Date
    End Class

    Public Class NoEndRecurrenceRangeType
        Inherits RecurrenceRangeBaseType
    End Class

    Public Class EndDateRecurrenceRangeType
        Inherits RecurrenceRangeBaseType
        Public Property EndDate As Date
    End Class

    Public Class NumberedRecurrenceRangeType
        Inherits RecurrenceRangeBaseType
        Public Property NumberOfOccurrences As Integer
    End Class

    ' Contacts

    Public Class ContactItemType
        Public Property DisplayName As String
        Public Property GivenName As String
        Public Property MiddleName As String
        Public Property Surname As String
        Public Property Nickname As String
        Public Property CompleteName As CompleteNameType
        Public Property CompanyName As String
        Public Property Department As String
        Public Property AssistantName As String
        Public Property BusinessHomePage As String
        Public Property Notes As String
        Public Property Birthday As Date
        Public Property Sensitivity As SensitivityChoicesType
        Public Property Photo As Byte()
        Public Property EmailAddresses As EmailAddressDictionaryEntryType()
        Public Property PhysicalAddresses As PhysicalAddressDictionaryEntryType()
        Public Property PhoneNumbers As PhoneNumberDictionaryEntryType()
        Public Property ImAddresses As ImAddressDictionaryEntryType()
    End Class

    Public Class CompleteNameType
        Public Property Title As String
    End Class

    Public Class EmailAddressDictionaryEntryType
        Public Property Key As EmailAddressKeyType
        Public Property Value As String
        Public Property Name As String
        Public Property RoutingType As String
        Public Property MailboxType As MailboxTypeType
        Public Property MailboxTypeSpecified As Boolean
    End Class

    Public Class PhysicalAddressDictionaryEntryType
        Public Property Key As PhysicalAddressKeyType
        Public Property Street As String
        Public Property City As String
        Public Property State As String
        Public Property CountryOrRegion As String
        Public Property PostalCode As String
    End Class

    Public Class PhoneNumberDictionaryEntryType
        Public Property Key As PhoneNumberKeyType
        Public Property Value As String
    End Class

    Public Class ImAddressDictionaryEntryType
        Public Property Key As ImAddressKeyType
        Public Property Value As String
    End Class

    ' ---- Helpers ----

    Public NotInheritable Class EWSUtility
        Public Shared Function IsValidEmailAddress(ByVal address As String) As Boolean
            Return Not String.IsNullOrEmpty(address) AndAlso System.Text.RegularExpressions.Regex.IsMatch(address, "^[^@\s<>()""]+@[^@\s<>()""]+\.[^@\s<>()""]+$")
        End Function

        Public Shared Function GetEMailAddress(ByVal address As String, ByVal name As String, ByVal mailboxType As MailboxTypeType?, ByVal flag As Boolean) As EmailAddressType
            Return New EmailAddressType() With {.EmailAddress = address, .Name = name, .MailboxType = If(mailboxType, MailboxTypeType.Unknown)}
        End Function

        ''' <summary>A new change key each call.</summary>
        Public Shared Function GetCurrentChangeKey() As String
            Return Convert.ToBase64String(Guid.NewGuid().ToByteArray())
        End Function
    End Class

    ''' <summary>Writes a contact's keyed fields as store properties, one property an entry.</summary>
    Public NotInheritable Class EWSItemContact
        Public Shared Function GetEmailDisplayName(ByVal name As String, ByVal address As String) As String
            Return If(String.IsNullOrEmpty(name), address, name & " (" & address & ")")
        End Function

        Public Shared Function PhysicalAddressIsPopulated(ByVal address As PhysicalAddressDictionaryEntryType) As Boolean
            Return Not (String.IsNullOrEmpty(address.Street) AndAlso String.IsNullOrEmpty(address.City) AndAlso String.IsNullOrEmpty(address.State) AndAlso String.IsNullOrEmpty(address.PostalCode) AndAlso String.IsNullOrEmpty(address.CountryOrRegion))
        End Function

        Public Shared Sub AddPhoneNumber(ByVal list As List(Of PhoneNumberDictionaryEntryType), ByVal key As PhoneNumberKeyType, ByVal number As String)
            If Not String.IsNullOrEmpty(number) Then list.Add(New PhoneNumberDictionaryEntryType() With {.Key = key, .Value = number})
        End Sub

        Public Shared Sub SetEmailAddresses(ByVal storeItem As StoreItem, ByVal id As String, ByVal entries As EmailAddressDictionaryEntryType(), ByVal flag As Boolean)
            If entries Is Nothing Then Return
            For Each entry As EmailAddressDictionaryEntryType In entries
                storeItem.SetProperty(id, "PR_EMAIL" & (CInt(entry.Key) + 1) & "_ADDRESS", entry.Value, -1)
            Next
        End Sub

        Private Shared ReadOnly PhoneProperties As String() = {"PR_BUSINESS_TELEPHONE_NUMBER", "PR_HOME_TELEPHONE_NUMBER", "PR_MOBILE_TELEPHONE_NUMBER", "PR_BUSINESS_FAX_NUMBER", "PR_PAGER_TELEPHONE_NUMBER"}

        Public Shared Sub SetPhoneNumbers(ByVal storeItem As StoreItem, ByVal id As String, ByVal entries As PhoneNumberDictionaryEntryType(), ByVal flag As Boolean)
            If entries Is Nothing Then Return
            For Each entry As PhoneNumberDictionaryEntryType In entries
                storeItem.SetProperty(id, PhoneProperties(entry.Key), entry.Value, -1)
            Next
        End Sub

        ''' <summary>The address of the kind that field names, as street;city;state;postal code;country.</summary>
        Public Shared Sub SetPhysicalAddress(ByVal storeItem As StoreItem, ByVal id As String, ByVal entries As PhysicalAddressDictionaryEntryType(), ByVal field As DictionaryURIType, ByVal flag As Boolean)
            Dim key As PhysicalAddressKeyType
            Select Case field
                Case DictionaryURIType.PhysicalAddressBusinessStreet : key = PhysicalAddressKeyType.Business
                Case DictionaryURIType.PhysicalAddressHomeStreet : key = PhysicalAddressKeyType.Home
                Case DictionaryURIType.PhysicalAddressOtherStreet : key = PhysicalAddressKeyType.Other
                Case Else : Return
            End Select
            If entries Is Nothing Then Return
            For Each entry As PhysicalAddressDictionaryEntryType In entries
                If entry.Key = key Then
                    Dim text As String = String.Join(";", entry.Street, entry.City, entry.State, entry.PostalCode, entry.CountryOrRegion)
                    storeItem.SetProperty(id, "PR_" & key.ToString().ToUpperInvariant() & "_ADDRESS", TransferEncoding.EncodeMIMEHeader(text, "UTF-8", False, False), -1)
                End If
            Next
        End Sub

        Public Shared Sub SetIMAddresses(ByVal storeItem As StoreItem, ByVal id As String, ByVal entries As ImAddressDictionaryEntryType(), ByVal flag As Boolean)
            If entries Is Nothing Then Return
            For Each entry As ImAddressDictionaryEntryType In entries
                storeItem.SetProperty(id, "PR_IM_ADDRESS" & (CInt(entry.Key) + 1), entry.Value, -1)
            Next
        End Sub
    End Class

    Public Class EWSItemBase

        ''' <summary>The start zone of a calendar item and its bias at the item's start.</summary>
        Public Class CalendarItemTimeZoneInfo
            Public Sub New(ByVal item As CalendarItemType, ByVal flag As Boolean)
                StartTime = New ZoneTime()
                If item.StartTimeZone Is Nothing Then Return
                StartTime.TimeZoneId = item.StartTimeZone.Id
                Dim bias As Integer
                If GetTimeZoneBias(item.StartTimeZone, item.Start, item.StartTimeZone.Id, bias) Then StartTime.Bias = -bias
            End Sub

            Public ReadOnly Property StartTime As ZoneTime

            Public Class ZoneTime
                Public Property TimeZoneId As String
                ''' <summary>Minutes to add to UTC for zone-local time.</summary>
                Public Property Bias As Integer
            End Class

            ''' <summary>Minus the UTC offset in minutes at that date: from the system zone of that id, else the definition's first period.</summary>
            Public Shared Function GetTimeZoneBias(ByVal zone As TimeZoneDefinitionType, ByVal [date] As Date, ByVal timeZoneId As String, ByRef bias As Integer) As Boolean
                If TimeZoneBias.GetTimeZoneBiasById([date], timeZoneId, bias) Then Return True
                If zone Is Nothing OrElse zone.Periods Is Nothing OrElse zone.Periods.Length = 0 Then Return False
                bias = CInt(System.Xml.XmlConvert.ToTimeSpan(zone.Periods(0).Bias).TotalMinutes)
                Return True
            End Function
        End Class

        ''' <summary>PR_HTML for an HTML body.</summary>
        Public Shared Sub SetCylaTiaBodyProperty(ByVal storeItem As StoreItem, ByVal id As String, ByVal body As BodyType, ByVal flag As Boolean)
            If body IsNot Nothing AndAlso body.BodyType1 = BodyTypeType.HTML AndAlso Not String.IsNullOrEmpty(body.Value) Then
                storeItem.SetProperty(id, "PR_HTML", body.Value, -1)
            End If
        End Sub

        ''' <summary>The pattern's kind and fields, and the range's kind and fields, as PR_BNP_Recurrence* properties.</summary>
        Public Shared Sub SetCylaTiaRecurrenceProperties(ByVal pattern As RecurrencePatternBaseType, ByVal range As RecurrenceRangeBaseType, ByVal storeItem As StoreItem, ByVal id As String, ByVal tzInfo As CalendarItemTimeZoneInfo)
            For Each part As Object In New Object() {pattern, range}
                If part Is Nothing Then Continue For
                Dim kind As String = part.GetType().Name
                storeItem.SetProperty(id, If(TypeOf part Is RecurrencePatternBaseType, "PR_BNP_RecurrencePattern", "PR_BNP_RecurrenceRange"), kind.Substring(0, kind.IndexOf("Recurrence")), -1)
                For Each field As Reflection.PropertyInfo In part.GetType().GetProperties()
                    storeItem.SetProperty(id, "PR_BNP_Recurrence" & field.Name, field.GetValue(part, Nothing), -1)
                Next
            Next
        End Sub
    End Class

    Public Class EWSItemCalendar

        Public Class TimeZones
            ''' <summary>The system zone of that id, or Nothing.</summary>
            Public Shared Function GetTimeZone(ByVal id As String) As InteropTimeZoneInfo
                Dim zone As TimeZoneInfo = TimeZoneBias.FindSystemZone(id)
                Return If(zone Is Nothing, Nothing, New InteropTimeZoneInfo(zone))
            End Function
        End Class

        ''' <summary>The bias of a UTC offset as xs:duration in minutes: +01:00 gives -PT60M.</summary>
        Public Shared Function FormatBiasFromOffset(ByVal offset As TimeSpan) As String
            Dim minutes As Integer = -CInt(offset.TotalMinutes)
            Return If(minutes < 0, "-", "") & "PT" & Math.Abs(minutes) & "M"
        End Function

        Public Shared Sub AddRecurrentDayTransition(ByVal transitions As List(Of TransitionType), ByVal kind As TransitionTargetKindType, ByVal target As String, ByVal changeDate As Date, ByVal occurrence As Integer)
            transitions.Add(New RecurringDayTransitionType() With {
                .To = New TransitionTargetType() With {.Kind = kind, .Value = target},
                .TimeOffset = "PT" & changeDate.Hour & "H" & changeDate.Minute & "M",
                .Month = changeDate.Month,
                .DayOfWeek = changeDate.DayOfWeek.ToString(),
                .Occurrence = occurrence})
        End Sub

        ''' <summary>The week of the month a change day falls in; the fifth is the last, -1.</summary>
        Public Shared Function GetOccurrenceFromChangeDay(ByVal changeDay As Integer) As Integer
            Dim occurrence As Integer = (changeDay - 1) \ 7 + 1
            Return If(occurrence = 5, -1, occurrence)
        End Function

        Public Shared Function GetTimeZoneAttribute(ByVal item As CalendarItemType) As String
            If item.StartTimeZone Is Nothing OrElse String.IsNullOrEmpty(item.StartTimeZone.Id) Then Return ""
            Return "TZID=" & item.StartTimeZone.Id
        End Function

        ''' <summary>Adds the item as the master VEVENT.</summary>
        Public Shared Function GenerateVCALENDAR(ByVal cal As VCalendar, ByVal item As CalendarItemType, ByVal uid As String) As Boolean
            SetVEventProperties(cal.AddSection("VEVENT", -1), item, uid, If(item.StartTimeZone Is Nothing, "", item.StartTimeZone.Id))
            Return True
        End Function

        ''' <summary>
        ''' Writes the item's fields to the VEVENT. A UTC date is written as UTC; any other is the
        ''' zone-local time of tzid; an all-day date is a DATE.
        ''' </summary>
        Public Shared Sub SetVEventProperties(ByVal section As VDataSection, ByVal item As CalendarItemType, ByVal uid As String, ByVal tzid As String)
            section.SetValue("UID", uid, "", False, False)
            If Not String.IsNullOrEmpty(item.Subject) Then section.SetValue("SUMMARY", VDataSection.EscapeVDataValue(item.Subject), "", False, False)
            If Not String.IsNullOrEmpty(item.Location) Then section.SetValue("LOCATION", VDataSection.EscapeVDataValue(item.Location), "", False, False)
            If item.Body IsNot Nothing AndAlso Not String.IsNullOrEmpty(item.Body.Value) Then
                section.SetValue("DESCRIPTION", VDataSection.EscapeVDataValue(If(item.Body.BodyType1 = BodyTypeType.HTML, modStrings.StripTags(item.Body.Value, True), item.Body.Value)), "", False, False)
            End If
            Dim parameters As String = ""
            If item.StartSpecified Then section.SetValue("DTSTART", FormatDate(item.Start, item.IsAllDayEvent, tzid, parameters), parameters, False, False)
            If item.EndSpecified Then section.SetValue("DTEND", FormatDate(item.End, item.IsAllDayEvent, tzid, parameters), parameters, False, False)
            Select Case item.Sensitivity
                Case SensitivityChoicesType.Personal, SensitivityChoicesType.Private : section.SetValue("CLASS", "PRIVATE", "", False, False)
                Case SensitivityChoicesType.Confidential : section.SetValue("CLASS", "CONFIDENTIAL", "", False, False)
            End Select
            If item.IsRecurring AndAlso item.Recurrence IsNot Nothing Then section.SetValue("RRULE", FormatRecurrenceRule(item.Recurrence), "", False, False)
            For Each deleted As DeletedOccurrenceInfoType In If(item.DeletedOccurrences, {})
                Dim value As String = FormatDate(deleted.Start, item.IsAllDayEvent, tzid, parameters)
                section.AddValue("EXDATE" & If(parameters = "", "", ";" & parameters), value)
            Next
            If item.Organizer IsNot Nothing AndAlso item.Organizer.Item IsNot Nothing Then
                section.SetValue("ORGANIZER", "mailto:" & item.Organizer.Item.EmailAddress, "CN=""" & item.Organizer.Item.Name & """", False, False)
            End If
            For Each attendee As AttendeeType In If(item.RequiredAttendees, {})
                AddAttendee(section, attendee, "REQ-PARTICIPANT")
            Next
            For Each attendee As AttendeeType In If(item.OptionalAttendees, {})
                AddAttendee(section, attendee, "OPT-PARTICIPANT")
            Next
        End Sub

        Private Shared Function FormatDate(ByVal value As Date, ByVal allDay As Boolean, ByVal tzid As String, ByRef parameters As String) As String
            Dim local As Boolean = value.Kind <> DateTimeKind.Utc AndAlso Not String.IsNullOrEmpty(tzid)
            parameters = If(allDay, "VALUE=DATE", If(local, "TZID=" & tzid, ""))
            Return VDataUtility.FormatVDataDate(value, allDay, 0, local)
        End Function

        Private Shared Sub AddAttendee(ByVal section As VDataSection, ByVal attendee As AttendeeType, ByVal role As String)
            Dim parameters As String = ";CN=""" & attendee.Mailbox.Name & """;ROLE=" & role
            If attendee.ResponseTypeSpecified Then
                Select Case attendee.ResponseType
                    Case ResponseTypeType.Accept, ResponseTypeType.Organizer : parameters &= ";PARTSTAT=ACCEPTED"
                    Case ResponseTypeType.Tentative : parameters &= ";PARTSTAT=TENTATIVE"
                    Case ResponseTypeType.Decline : parameters &= ";PARTSTAT=DECLINED"
                    Case Else : parameters &= ";PARTSTAT=NEEDS-ACTION"
                End Select
            End If
            section.AddValue("ATTENDEE" & parameters, "mailto:" & attendee.Mailbox.EmailAddress)
        End Sub

        Private Shared Function FormatDays(ByVal day As DayOfWeekType) As String
            Select Case day
                Case DayOfWeekType.Day : Return "SU,MO,TU,WE,TH,FR,SA"
                Case DayOfWeekType.Weekday : Return "MO,TU,WE,TH,FR"
                Case DayOfWeekType.WeekendDay : Return "SA,SU"
                Case Else : Return day.ToString().Substring(0, 2).ToUpperInvariant()
            End Select
        End Function

        ''' <summary>The RRULE value of a pattern and its range.</summary>
        Private Shared Function FormatRecurrenceRule(ByVal recurrence As RecurrenceType) As String
            Dim rule As New List(Of String)
            Dim pattern As RecurrencePatternBaseType = recurrence.Item
            If TypeOf pattern Is DailyRecurrencePatternType Then
                rule.Add("FREQ=DAILY")
            ElseIf TypeOf pattern Is WeeklyRecurrencePatternType Then
                rule.Add("FREQ=WEEKLY")
                Dim days As IEnumerable(Of String) = CType(pattern, WeeklyRecurrencePatternType).DaysOfWeek.Split(" "c).Select(Function(d) FormatDays(CType([Enum].Parse(GetType(DayOfWeekType), d), DayOfWeekType)))
                rule.Add("BYDAY=" & String.Join(",", days))
            ElseIf TypeOf pattern Is AbsoluteMonthlyRecurrencePatternType Then
                rule.Add("FREQ=MONTHLY")
                rule.Add("BYMONTHDAY=" & CType(pattern, AbsoluteMonthlyRecurrencePatternType).DayOfMonth)
            ElseIf TypeOf pattern Is RelativeMonthlyRecurrencePatternType Then
                Dim relative As RelativeMonthlyRecurrencePatternType = CType(pattern, RelativeMonthlyRecurrencePatternType)
                rule.Add("FREQ=MONTHLY")
                rule.Add("BYDAY=" & FormatDays(relative.DaysOfWeek))
                rule.Add("BYSETPOS=" & If(relative.DayOfWeekIndex = DayOfWeekIndexType.Last, -1, CInt(relative.DayOfWeekIndex) + 1))
            ElseIf TypeOf pattern Is AbsoluteYearlyRecurrencePatternType Then
                Dim yearly As AbsoluteYearlyRecurrencePatternType = CType(pattern, AbsoluteYearlyRecurrencePatternType)
                rule.Add("FREQ=YEARLY")
                rule.Add("BYMONTH=" & (CInt(yearly.Month) + 1))
                rule.Add("BYMONTHDAY=" & yearly.DayOfMonth)
            ElseIf TypeOf pattern Is RelativeYearlyRecurrencePatternType Then
                Dim relative As RelativeYearlyRecurrencePatternType = CType(pattern, RelativeYearlyRecurrencePatternType)
                rule.Add("FREQ=YEARLY")
                rule.Add("BYMONTH=" & (CInt(relative.Month) + 1))
                rule.Add("BYDAY=" & FormatDays(relative.DaysOfWeek))
                rule.Add("BYSETPOS=" & If(relative.DayOfWeekIndex = DayOfWeekIndexType.Last, -1, CInt(relative.DayOfWeekIndex) + 1))
            End If
            If TypeOf pattern Is IntervalRecurrencePatternBaseType Then rule.Add("INTERVAL=" & CType(pattern, IntervalRecurrencePatternBaseType).Interval)
            If TypeOf recurrence.Item1 Is NumberedRecurrenceRangeType Then
                rule.Add("COUNT=" & CType(recurrence.Item1, NumberedRecurrenceRangeType).NumberOfOccurrences)
            ElseIf TypeOf recurrence.Item1 Is EndDateRecurrenceRangeType Then
                rule.Add("UNTIL=" & VDataUtility.FormatVDataDate(CType(recurrence.Item1, EndDateRecurrenceRangeType).EndDate, False, 0, False))
            End If
            Return String.Join(";", rule)
        End Function
    End Class

    Public NotInheritable Class AppoiontmentBiasInfo
        ''' <summary>The date plus bias minutes: a zone-local time, not UTC.</summary>
        Public Shared Function ToLocalTime(ByVal [date] As Date, ByVal bias As Integer) As Date
            Return DateTime.SpecifyKind([date].AddMinutes(bias), DateTimeKind.Unspecified)
        End Function
    End Class

End Namespace
