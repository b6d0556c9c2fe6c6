' Copies an Exchange appointment, read through the EWS Managed API, into a CylaTia store item.
' SetStoreItemProperties first calls GetAppointmentProperties to turn the server object into a
' CalendarItemType. It then writes flat properties (class, subject, location, dates, body, flags)
' and a serialised vCalendar onto the StoreItem. Start, End and recurrence dates are rewritten on
' that CalendarItemType as the method goes, so the recurrence export, vCalendar generation and
' exception comparisons all read the already-shifted values. For recurring masters, each modified
' occurrence is fetched again from the server and added as its own VEVENT, and file attachments
' are embedded as base64 ATTACH values. The time-zone helpers build EWS TimeZoneDefinitionType
' objects from an InteropTimeZoneInfo or a .NET TimeZoneInfo, and SetRecurrenceEndCriteria picks
' the recurrence range.
Option Explicit On
Option Strict Off

Imports System.Collections.Generic
Imports CylaTia.Administration
Imports PriraTo
Imports PriraTo.DAVLIB
Imports Microsoft.Exchange.WebServices.Data
Imports CylaTia.Protocols
Imports CylaTia.Protocols.EWS
Imports CylaTia.Migration
Imports CylaTia.Migration.Wizard

''' <summary>
''' Specialises StoreItemMigrator for calendar items. It overrides the store-item property writer,
''' the property set used for loading, and the item class value; everything else comes from the base
''' class.
''' </summary>
Public Class AppointmentMigrator
    Inherits StoreItemMigrator

    ''' <summary>
    ''' Fills StoreItem for one server appointment keyed by CylaTiaId, passing -1 as the last
    ''' argument of every SetProperty call. The CalendarItemType built first is changed in place, so
    ''' step order matters: time zones are completed before tzInfo is built, Start and End are
    ''' rewritten before the recurrence and vCalendar steps read them, and the UID default is
    ''' applied before GenerateVCALENDAR uses it.
    ''' </summary>
    Protected Overrides Sub SetStoreItemProperties(ByVal StoreItem As CylaTia.StoreItem, ByVal CylaTiaId As String, ByVal ServerItem As Microsoft.Exchange.WebServices.Data.Item)
        ' GetAppointmentProperties takes an Appointment, so ServerItem is narrowed by implicit
        ' conversion under Option Strict Off; the conversion throws if the item is not an
        ' Appointment.
        Dim CalItemType As CylaTia.Protocols.EWS.CalendarItemType = GetAppointmentProperties(ServerItem)

        'Perform initial setup of meeting details
        StoreItem.SetProperty(CylaTiaId, "ME_ITEM_ID", CylaTiaId, -1)
        ' The class string is fixed and does not depend on whether the item has attendees or an
        ' organizer.
        StoreItem.SetProperty(CylaTiaId, "PR_CLASS", "APPOINTMENT.PERSONAL", -1)
        ' When the server gives no UID, this property is left unset. The later fallback to
        ' CylaTiaId only changes the copy used for the vCalendar and does not come back here.
        If Not String.IsNullOrEmpty(CalItemType.UID) Then
            StoreItem.SetProperty(CylaTiaId, "PR_BNP_AppointmentUID", CalItemType.UID, -1)
        End If
        If Not String.IsNullOrEmpty(CalItemType.Location) Then
            ' Location and subject are MIME-header encoded as UTF-8 before they are stored, so
            ' non-ASCII text survives in a header-style property.
            StoreItem.SetProperty(CylaTiaId, "PR_LOCATION", TransferEncoding.EncodeMIMEHeader(CalItemType.Location, "UTF-8", False, False), -1)
        End If
        ' Sensitivity is stored as the integer value of its enum, written as text.
        StoreItem.SetProperty(CylaTiaId, "PR_SENSITIVITY", CInt(CalItemType.Sensitivity).ToString, -1)

        Dim StartUTC As DateTime
        Dim EndUTC As DateTime

        ' The zone name is taken in this order: the item's TimeZone string, then the StartTimeZone
        ' id, then the legacy MeetingTimeZone name below. If none gives a name, it stays empty and
        ' PR_START_DATE_TIMEZONE_NAME is not written.
        Dim TimeZone As String = ""
        If Not String.IsNullOrEmpty(CalItemType.TimeZone) Then
            TimeZone = CalItemType.TimeZone
        ElseIf Not CalItemType.StartTimeZone Is Nothing AndAlso Not String.IsNullOrEmpty(CalItemType.StartTimeZone.Id) Then
            TimeZone = CalItemType.StartTimeZone.Id
        End If

        ' A legacy MeetingTimeZone fills in only those Start or End zone definitions that are
        ' missing, using its name as the id. It is then cleared, so later readers of CalItemType
        ' see only the Start and End zones.
        If Not CalItemType.MeetingTimeZone Is Nothing Then
            If String.IsNullOrEmpty(TimeZone) Then
                TimeZone = CalItemType.MeetingTimeZone.TimeZoneName
            End If

            If CalItemType.EndTimeZone Is Nothing Then
                CalItemType.EndTimeZone = New TimeZoneDefinitionType()
                CalItemType.EndTimeZone.Id = CalItemType.MeetingTimeZone.TimeZoneName
            End If

            If CalItemType.StartTimeZone Is Nothing Then
                CalItemType.StartTimeZone = New TimeZoneDefinitionType()
                CalItemType.StartTimeZone.Id = CalItemType.MeetingTimeZone.TimeZoneName
            End If

            CalItemType.MeetingTimeZone = Nothing
        End If

        ' All-day events skip this fill-in. A timed event that still lacks a zone gets one built
        ' from CalItemType.TimeZone, which is used as both id and display name.
        If Not CalItemType.IsAllDayEvent Then
            'Check we have some sort of timezone information
            If CalItemType.StartTimeZone Is Nothing Then
                ' The parameter is ByRef and the argument is a property, so VB copies the newly
                ' created definition back into CalItemType.StartTimeZone when the call returns;
                ' the end-zone call below works the same way.
                PopulateTimezoneFromID(CalItemType.StartTimeZone, CalItemType.TimeZone, CalItemType.TimeZone)
            End If

            If CalItemType.EndTimeZone Is Nothing Then
                PopulateTimezoneFromID(CalItemType.EndTimeZone, CalItemType.TimeZone, CalItemType.TimeZone)
            End If
        End If

        ' The all-day flag is stored as a Boolean, not as text.
        StoreItem.SetProperty(CylaTiaId, "PR_BNP_AllDayEvent", CalItemType.IsAllDayEvent, -1)

        If Not String.IsNullOrEmpty(CalItemType.Subject) Then
            StoreItem.SetProperty(CylaTiaId, "PR_SUBJECT", TransferEncoding.EncodeMIMEHeader(CalItemType.Subject, "UTF-8", False, False), -1)
        End If

        ' tzInfo is built only after the zone fill-in above, so its StartTime bias and zone id
        ' come from the completed definitions. The same tzInfo is reused for the date shifts, the
        ' recurrence export and every exception.
        Dim tzInfo As EWSItemBase.CalendarItemTimeZoneInfo = New EWSItemBase.CalendarItemTimeZoneInfo(CalItemType, True)
        ' For all-day events, the start is shifted by the start-zone bias alone, and StartUTC
        ' holds that shifted value. For timed events, the server value is converted from the
        ' system local zone to UTC; StartUTC keeps the UTC value, while CalItemType.Start is
        ' replaced by its bias-shifted form. LastOccurrence.Start follows the same rule, except
        ' that for timed items it is left in UTC.
        If CalItemType.IsAllDayEvent Then
            StartUTC = AppoiontmentBiasInfo.ToLocalTime(CalItemType.Start, tzInfo.StartTime.Bias)
            If Not CalItemType.LastOccurrence Is Nothing Then
                CalItemType.LastOccurrence.Start = AppoiontmentBiasInfo.ToLocalTime(CalItemType.LastOccurrence.Start, tzInfo.StartTime.Bias)
            End If

            CalItemType.Start = StartUTC
        Else
            StartUTC = TimeZoneInfo.ConvertTimeToUtc(CalItemType.Start)
            CalItemType.Start = AppoiontmentBiasInfo.ToLocalTime(StartUTC, tzInfo.StartTime.Bias)
            If Not CalItemType.LastOccurrence Is Nothing Then
                CalItemType.LastOccurrence.Start = TimeZoneInfo.ConvertTimeToUtc(CalItemType.LastOccurrence.Start)
            End If
        End If
        ' The end follows the start logic and also uses the start zone's bias, so both ends of an
        ' event move by the same amount even when the end zone differs.
        If CalItemType.IsAllDayEvent Then
            EndUTC = AppoiontmentBiasInfo.ToLocalTime(CalItemType.End, tzInfo.StartTime.Bias)
            If Not CalItemType.LastOccurrence Is Nothing Then
                CalItemType.LastOccurrence.End = AppoiontmentBiasInfo.ToLocalTime(CalItemType.LastOccurrence.End, tzInfo.StartTime.Bias)
            End If

            CalItemType.End = EndUTC
        Else
            EndUTC = TimeZoneInfo.ConvertTimeToUtc(CalItemType.End)
            CalItemType.End = AppoiontmentBiasInfo.ToLocalTime(EndUTC, tzInfo.StartTime.Bias)
            If Not CalItemType.LastOccurrence Is Nothing Then
                CalItemType.LastOccurrence.End = TimeZoneInfo.ConvertTimeToUtc(CalItemType.LastOccurrence.End)
            End If
        End If

        ' The stored start and end are StartUTC and EndUTC, not the rewritten CalItemType values.
        ' GetAppointmentProperties sets both Specified flags to True, so for items it produces
        ' both dates are written.
        If CalItemType.StartSpecified Then StoreItem.SetProperty(CylaTiaId, "PR_START_DATE", StartUTC, -1)
        If CalItemType.EndSpecified Then StoreItem.SetProperty(CylaTiaId, "PR_END_DATE", EndUTC, -1)
        If Not String.IsNullOrEmpty(TimeZone) Then StoreItem.SetProperty(CylaTiaId, "PR_START_DATE_TIMEZONE_NAME", TimeZone, -1)

        ' This default comes after the UID property was written, so only the vCalendar and its
        ' overrides see CylaTiaId as the UID.
        If String.IsNullOrEmpty(CalItemType.UID) Then
            CalItemType.UID = CylaTiaId
        End If

        ' The full body goes to SetCylaTiaBodyProperty first; PR_BODY then receives a separate
        ' text-only copy when the body has a value.
        EWSItemBase.SetCylaTiaBodyProperty(StoreItem, CylaTiaId, CalItemType.Body, True)
        If Not CalItemType.Body Is Nothing AndAlso Not String.IsNullOrEmpty(CalItemType.Body.Value) Then
            ' HTML bodies have their tags stripped and are then unescaped, so PR_BODY holds text.
            ' Any other body type is only unescaped.
            Select Case CalItemType.Body.BodyType1
                Case BodyTypeType.HTML
                    StoreItem.SetProperty(CylaTiaId, "PR_BODY", VDataSection.UnEscapeVDataValue(PriraTo.modStrings.StripTags(CalItemType.Body.Value, True)), -1)
                Case Else
                    StoreItem.SetProperty(CylaTiaId, "PR_BODY", VDataSection.UnEscapeVDataValue(CalItemType.Body.Value), -1)
            End Select
        End If
        'Save an indicator that the item is a recurring meeting
        StoreItem.SetProperty(CylaTiaId, "PR_BNP_IsRecurring", CalItemType.IsRecurring, -1)

        'For recurring meetings update the recurrence information
        If CalItemType.IsRecurring Then
            'For recurring meetings we need to update the start time of the pattern
            Dim origStart As DateTime = CalItemType.Recurrence.Item1.StartDate
            ' The range start is replaced by StartUTC only while SetCylaTiaRecurrenceProperties
            ' runs, and restored afterwards, so GenerateVCALENDAR below still sees the server's
            ' pattern start. Item holds the pattern and Item1 the range, matching how
            ' GetAppointmentProperties fills them.
            CalItemType.Recurrence.Item1.StartDate = StartUTC
            EWSItemBase.SetCylaTiaRecurrenceProperties(CalItemType.Recurrence.Item, CalItemType.Recurrence.Item1, StoreItem, CylaTiaId, tzInfo)

            CalItemType.Recurrence.Item1.StartDate = origStart
        End If

        Dim cal As VCalendar = New VCalendar()

        ' Exceptions, attachments and the PR_BNP_vCalendar property are all produced only when
        ' GenerateVCALENDAR returns True; otherwise the store item gets no vCalendar at all.
        If EWSItemCalendar.GenerateVCALENDAR(cal, CalItemType, CalItemType.UID) = True Then
            If Not CalItemType.ModifiedOccurrences Is Nothing AndAlso CalItemType.IsRecurring Then
                'Process the exceptions 
                'NOTE: UWP from MS is reporting that ModifiedOccurrences has exceptions
                'However they are not defined in Recurrence.ModifiedOccurrences
                Dim modifiedItemDetails As OccurrenceInfoType
                ' Each modified occurrence is fetched again by its id with Appointment.Bind, which
                ' is one server call per exception. The result goes through
                ' GetAppointmentProperties so it can be written as an override VEVENT inside the
                ' same calendar object.
                For Each modifiedItemDetails In CalItemType.ModifiedOccurrences
                    If modifiedItemDetails.ItemId Is Nothing Then Continue For

                    'Iterate through the items and determine the "replaced by item"
                    'NOTE: If we don't have UID in the VEVENT property, the whole vCalendar could be considered invalid by
                    'vCalendar validators ... Outlook parses the vCalendar for MINIMUM requirements so it may get around 
                    'a missing UID

                    Dim modifiedAppointment As Appointment = Appointment.Bind(ServerItem.Service, New ItemId(modifiedItemDetails.ItemId.Id))
                    ' The override section is added before any property check, so every bound
                    ' exception yields one VEVENT. GetAppointmentProperties sets StartSpecified to
                    ' True, so the block below runs for each exception fetched this way.
                    Dim CalItemOverride As VDataSection = cal.AddSection("VEVENT", -1)
                    Dim modifiedItemType As CalendarItemType = GetAppointmentProperties(modifiedAppointment)
                    If modifiedItemType.StartSpecified Then

                        Dim ExceptionTZBias As Integer = 0
                        ' tzid comes from the exception's own time-zone data and becomes the
                        ' parameter of the RECURRENCE-ID value written below.
                        Dim tzid As String = EWSItemCalendar.GetTimeZoneAttribute(modifiedItemType)

                        'Get the timezone bias of the item
                        TimeZoneBias.GetTimeZoneBiasById(modifiedItemType.Start, tzInfo.StartTime.TimeZoneId, ExceptionTZBias)
                        ExceptionTZBias = ExceptionTZBias * -1

                        'Retrieve the original start date and set it as the RECURRENCE_ID
                        Dim originalStart As DateTime = modifiedItemDetails.OriginalStart
                        ' RECURRENCE-ID is the occurrence's original slot, converted to UTC from
                        ' the system local zone and formatted with the master's all-day flag; it
                        ' names the instance of the series that this VEVENT replaces.
                        originalStart = originalStart.ToUniversalTime
                        CalItemOverride.SetValue("RECURRENCE-ID", VDataUtility.FormatVDataDate(originalStart, CalItemType.IsAllDayEvent, 0L, False), tzid, True, False)

                        'Ensure we strip the organizer so that it won't show as a different message
                        'otherwise it may consider these meetings as separate meetings
                        modifiedItemType.Organizer = Nothing

                        'Ensure the subsequent modified start, end date is different to the start and end date
                        'so as to contain the different information ... this is a MUST as outlook uses start and end date of the
                        'pattern to reference it
                        Dim ExceptionDate As DateTime
                        ' The comparison is with the master's Start as rewritten earlier in this
                        ' method. An equal start has StartSpecified cleared instead of being
                        ' converted.
                        If modifiedItemType.Start = CalItemType.Start Then
                            modifiedItemType.StartSpecified = False
                        Else

                            'Convert the exchange start to local UTC (Exchange assumes all times in system timezone to be UTC converted date is stored in db)
                            If modifiedItemType.IsAllDayEvent Then
                                'Time portion for all day events will be 00:00:00 with the Occurrence time time as these need to match for the value to be read, the
                                'dates are used
                                ExceptionDate = AppoiontmentBiasInfo.ToLocalTime(modifiedItemType.Start, tzInfo.StartTime.Bias)
                            Else
                                'Exchange sets ALL occurrence values to the UTC date converted to server local hence ... correct the time back to UTC
                                ExceptionDate = TimeZoneInfo.ConvertTimeToUtc(modifiedItemType.Start)
                            End If

                            ' ExceptionDate is bias-shifted for all-day exceptions and converted
                            ' to UTC for timed ones, the same treatment the master's StartUTC and
                            ' EndUTC received.
                            modifiedItemType.Start = ExceptionDate

                        End If

                        ' The end follows the start rule: if it equals the master's rewritten End
                        ' it is marked unspecified; otherwise it is converted as below.
                        If CalItemType.End = modifiedItemType.End Then
                            modifiedItemType.EndSpecified = False
                        Else

                            'Convert the exchange start to local UTC (Exchange assumes all times in system timezone to be UTC converted date is stored in db)
                            If modifiedItemType.IsAllDayEvent Then
                                'Time portion for all day events will be 00:00:00 with the Occurrence time time as these need to match for the value to be read, the
                                'dates are used
                                ExceptionDate = AppoiontmentBiasInfo.ToLocalTime(modifiedItemType.End, tzInfo.StartTime.Bias)
                            Else
                                'Exchange sets ALL occurrence values to the UTC date converted to server local hence ... correct the time back to UTC
                                ExceptionDate = TimeZoneInfo.ConvertTimeToUtc(modifiedItemType.End)
                            End If

                            modifiedItemType.End = ExceptionDate

                        End If

                        ' The override describes a single instance, so it is flagged as
                        ' non-recurring before its properties are written.
                        modifiedItemType.IsRecurring = False

                        'Clear the subject if set to the same subject as the original
                        If CalItemType.Subject = modifiedItemType.Subject Then modifiedItemType.Subject = ""
                        ' Body and sensitivity follow the subject rule above: a value equal to the
                        ' master's is blanked (body) or reset to Normal (sensitivity), so the
                        ' override holds only values that differ from the series.
                        If CalItemType.Body.Value = modifiedItemType.Body.Value Then modifiedItemType.Body.Value = ""
                        If CalItemType.Sensitivity = modifiedItemType.Sensitivity Then modifiedItemType.Sensitivity = SensitivityChoicesType.Normal

                        'These properte are not toggled
                        modifiedItemType.MeetingRequestWasSentSpecified = False
                        ' Deleted-occurrence data belongs to the series master, so it is removed
                        ' from the exception.
                        modifiedItemType.DeletedOccurrences = Nothing

                        'Add the properties to the VEvent / Clear attributes that will not be set
                        modifiedItemType.Organizer = Nothing

                        'The VEVENT should be fully populated ...
                        EWSItemCalendar.SetVEventProperties(CalItemOverride, modifiedItemType, modifiedAppointment.ICalUid, tzInfo.StartTime.TimeZoneId)
                    End If

                Next
            End If

            'Add attachments
            If CalItemType.HasAttachments Then
                ' Each file attachment becomes an ATTACH value on the master section. The
                ' parameter string is rebuilt from EncodingParameters for each attachment, so one
                ' file's name is never carried into the next. For a file named report.pdf, the key
                ' is ATTACH;ENCODING=BASE64;VALUE=BINARY;X-FILENAME= followed by the MIME-encoded
                ' name in quotes.
                Dim EncodingParameters As String = ";ENCODING=BASE64;VALUE=BINARY"
                Dim AttachmentParameters As String = ""
                ' The cast succeeds for lists built by GetAppointmentProperties, which adds only
                ' FileAttachmentType entries.
                For Each attachmentDetails As FileAttachmentType In CalItemType.Attachments
                    AttachmentParameters = EncodingParameters
                    If Not String.IsNullOrEmpty(attachmentDetails.Name) Then
                        AttachmentParameters &= ";X-FILENAME=" & ControlChars.Quote & TransferEncoding.EncodeMIMEHeader(attachmentDetails.Name, "UTF-8", False, False) & ControlChars.Quote
                    End If
                    ' The raw bytes are base64 encoded into the value, so the vCalendar text
                    ' carries the whole file.
                    cal.Master.AddValue("ATTACH" & AttachmentParameters, Convert.ToBase64String(attachmentDetails.Content))
                Next
            End If

            ' The whole serialised calendar, including any overrides and attachments added above,
            ' is stored as one property.
            StoreItem.SetProperty(CylaTiaId, "PR_BNP_vCalendar", cal.Serialise(True, True), -1)

        End If

    End Sub

    ''' <summary>
    ''' Builds a CalendarItemType from a managed-API Appointment: scalar fields, time-zone
    ''' definitions, SMTP attendees, the recurrence pattern and range, modified and deleted
    ''' occurrences, and loaded file attachments. SetStoreItemProperties calls it for the
    ''' appointment itself and again for each bound exception.
    ''' </summary>
    Private Function GetAppointmentProperties(ByVal Appointment As Microsoft.Exchange.WebServices.Data.Appointment) As CalendarItemType
        Dim LastOccurrence As OccurrenceInfoType
        Dim attendeeList As List(Of AttendeeType)
        Dim currentAttendee As Microsoft.Exchange.WebServices.Data.Attendee
        Dim transferAttendee As AttendeeType
        Dim transferMailbox As EmailAddressType
        Dim apntRecurrence As RecurrenceType
        Dim DayOfWeekList As String
        Dim modifiedItems As List(Of OccurrenceInfoType)
        Dim modifiedItem As OccurrenceInfoType
        Dim modifiedItemid As ItemIdType
        Dim modifiedOccurrenceInfo As OccurrenceInfo
        Dim deletedItems As List(Of DeletedOccurrenceInfoType)
        Dim deletedItem As DeletedOccurrenceInfoType
        Dim deletedOccurrenceInfo As DeletedOccurrenceInfo
        Dim dtOccurrenceDate As DateTime
        Dim tzInfo As EWSItemBase.CalendarItemTimeZoneInfo

        ' The function name serves as the result variable throughout. Properties that may be
        ' missing or not loaded on the server object are read inside Try blocks that leave the
        ' field at its default when the read throws.
        GetAppointmentProperties = New CalendarItemType

        Try
            'Set mimecontent 
            If Not Appointment.MimeContent Is Nothing Then
                GetAppointmentProperties.MimeContent = New MimeContentType()
                GetAppointmentProperties.MimeContent.Value = Appointment.MimeContent.ToString
                GetAppointmentProperties.MimeContent.CharacterSet = Appointment.MimeContent.CharacterSet
            End If
        Catch ex As Exception
            'No mime content available
        End Try

        'Set Categories
        GetAppointmentProperties.Categories = Appointment.Categories.ToArray

        'Set Date test against PR_BNP_AllDayEvent
        GetAppointmentProperties.IsAllDayEvent = Appointment.IsAllDayEvent
        ' The TimeZone string is copied only for timed events, so all-day items reach
        ' SetStoreItemProperties with an empty TimeZone.
        If Not GetAppointmentProperties.IsAllDayEvent Then
            GetAppointmentProperties.TimeZone = Appointment.TimeZone
        End If
        GetAppointmentProperties.UID = Appointment.ICalUid

        GetAppointmentProperties.Subject = Appointment.Subject

        If Not Appointment Is Nothing Then
            GetAppointmentProperties.Body = New CylaTia.Protocols.EWS.BodyType()
            ' The body type enum value is passed to the CylaTia body type through implicit
            ' conversion under Option Strict Off.
            GetAppointmentProperties.Body.BodyType1 = Appointment.Body.BodyType
            GetAppointmentProperties.Body.Value = Appointment.Body.Text
        End If

        GetAppointmentProperties.Location = Appointment.Location

        Try
            ' SensitivitySpecified is set only after the read succeeds, so a failed read leaves
            ' both the value and the flag at their defaults.
            GetAppointmentProperties.Sensitivity = Appointment.Sensitivity
            GetAppointmentProperties.SensitivitySpecified = True
        Catch ex As Exception
            'No sensitivity property available
        End Try

        ' IsRecurring is True only for a series master. CalendarItemType1 receives the
        ' AppointmentType value through implicit enum conversion, and the recurrence block below
        ' tests that value.
        GetAppointmentProperties.IsRecurring = (Appointment.AppointmentType = AppointmentType.RecurringMaster)
        GetAppointmentProperties.CalendarItemType1 = Appointment.AppointmentType

        GetAppointmentProperties.Start = Appointment.Start
        GetAppointmentProperties.StartSpecified = True
        GetAppointmentProperties.End = Appointment.End
        GetAppointmentProperties.EndSpecified = True

        'Set Starttimezone
        If Not Appointment.StartTimeZone Is Nothing Then
            ' The target is a property passed ByRef, so the definition created inside the helper
            ' is copied back into StartTimeZone; the EndTimeZone call works the same way.
            PopulateEWSTimezoneFromSystemTimeZone(GetAppointmentProperties.StartTimeZone, Appointment.StartTimeZone)
        End If

        'Set EndTimezone
        If Not Appointment.EndTimeZone Is Nothing Then
            PopulateEWSTimezoneFromSystemTimeZone(GetAppointmentProperties.EndTimeZone, Appointment.EndTimeZone)
        End If

        ' Organizers with routing type EX are skipped. Because IsMeeting is set further down only
        ' when Organizer is populated, such items are not flagged as meetings.
        If Not Appointment.Organizer Is Nothing AndAlso Not Appointment.Organizer.RoutingType = "EX" Then 'Do not populate EX addresssDetails
            GetAppointmentProperties.Organizer = New SingleRecipientType()
            GetAppointmentProperties.Organizer.Item = EWSUtility.GetEMailAddress(Appointment.Organizer.Address, Appointment.Organizer.Name, Appointment.Organizer.MailboxType, True)
        End If

        ' LastOccurrence is copied with its item id and change key so later steps can shift its
        ' start and end.
        If Not Appointment.LastOccurrence Is Nothing Then
            LastOccurrence = New OccurrenceInfoType()
            Dim LastOccurrenceItemId As New ItemIdType()

            LastOccurrence.End = Appointment.LastOccurrence.End
            LastOccurrenceItemId.ChangeKey = Appointment.LastOccurrence.ItemId.ChangeKey
            LastOccurrenceItemId.Id = Appointment.LastOccurrence.ItemId.UniqueId
            LastOccurrence.ItemId = LastOccurrenceItemId
            LastOccurrence.OriginalStart = Appointment.LastOccurrence.OriginalStart
            LastOccurrence.Start = Appointment.LastOccurrence.Start

            GetAppointmentProperties.LastOccurrence = LastOccurrence
        End If

        ' Only attendees with routing type SMTP are copied. The array is assigned only when at
        ' least one attendee was kept, so a list of non-SMTP attendees leaves OptionalAttendees
        ' unset. Required attendees below follow the same rules.
        If Appointment.OptionalAttendees.Count > 0 Then
            attendeeList = New List(Of AttendeeType)
            For Each currentAttendee In Appointment.OptionalAttendees
                If currentAttendee.RoutingType = "SMTP" Then
                    transferAttendee = New AttendeeType()
                    transferMailbox = New EmailAddressType
                    transferAttendee.Mailbox = transferMailbox
                    transferAttendee.Mailbox.Name = currentAttendee.Name
                    transferAttendee.Mailbox.EmailAddress = currentAttendee.Address
                    If (currentAttendee.MailboxType Is Nothing) Then
                        transferAttendee.Mailbox.MailboxType = MailboxTypeType.Unknown
                    Else
                        transferAttendee.Mailbox.MailboxType = CType(currentAttendee.MailboxType, MailboxTypeType)
                    End If
                    If (currentAttendee.ResponseType) IsNot Nothing Then
                        transferAttendee.ResponseType = currentAttendee.ResponseType
                        ' ResponseTypeSpecified is True only when the response's numeric value is
                        ' nonzero, so a response with value 0 is carried but marked unspecified.
                        transferAttendee.ResponseTypeSpecified = (CInt(currentAttendee.ResponseType) <> 0)
                    Else
                        transferAttendee.ResponseTypeSpecified = False
                    End If
                    attendeeList.Add(transferAttendee)
                End If
            Next
            If attendeeList.Count > 0 Then
                GetAppointmentProperties.OptionalAttendees = attendeeList.ToArray
            End If
        End If
        If Appointment.RequiredAttendees.Count > 0 Then
            attendeeList = New List(Of AttendeeType)
            For Each currentAttendee In Appointment.RequiredAttendees
                If currentAttendee.RoutingType = "SMTP" Then
                    transferAttendee = New AttendeeType()
                    transferMailbox = New EmailAddressType
                    transferAttendee.Mailbox = transferMailbox
                    transferAttendee.Mailbox.Name = currentAttendee.Name
                    transferAttendee.Mailbox.EmailAddress = currentAttendee.Address
                    If (currentAttendee.MailboxType Is Nothing) Then
                        transferAttendee.Mailbox.MailboxType = MailboxTypeType.Unknown
                    Else
                        transferAttendee.Mailbox.MailboxType = CType(currentAttendee.MailboxType, MailboxTypeType)
                    End If
                    If (currentAttendee.ResponseType) IsNot Nothing Then
                        transferAttendee.ResponseType = currentAttendee.ResponseType
                        transferAttendee.ResponseTypeSpecified = (CInt(currentAttendee.ResponseType) <> 0)
                    Else
                        transferAttendee.ResponseTypeSpecified = False
                    End If
                    attendeeList.Add(transferAttendee)
                End If
            Next
            If attendeeList.Count > 0 Then
                GetAppointmentProperties.RequiredAttendees = attendeeList.ToArray()
            End If
        End If

        'Set the FreeBusy Status
        Try
            ' If reading the free/busy status throws, the Specified flag is explicitly False and
            ' the status keeps its default.
            GetAppointmentProperties.LegacyFreeBusyStatus = Appointment.LegacyFreeBusyStatus
            GetAppointmentProperties.LegacyFreeBusyStatusSpecified = True
        Catch ex As Exception
            GetAppointmentProperties.LegacyFreeBusyStatusSpecified = False
        End Try

        GetAppointmentProperties.LastModifiedTime = Appointment.LastModifiedTime
        Try
            ' A failed reminder read leaves ReminderMinutesBeforeStart at its default with no flag
            ' change.
            GetAppointmentProperties.ReminderMinutesBeforeStart = Appointment.ReminderMinutesBeforeStart
        Catch ex As Exception
            'No reminder set
        End Try

        ' MyResponseType is marked specified without a Try, unlike the optional reads above.
        GetAppointmentProperties.MyResponseType = Appointment.MyResponseType
        GetAppointmentProperties.MyResponseTypeSpecified = True

        'Set recurrence 
        'NOTE: Skipping the CalendarItemTypeType.APPOINTMENT at the moment
        If GetAppointmentProperties.CalendarItemType1 = CalendarItemTypeType.RECURRINGMASTER Or GetAppointmentProperties.CalendarItemType1 = CalendarItemTypeType.OCCURRENCE Or GetAppointmentProperties.CalendarItemType1 = CalendarItemTypeType.EXCEPTION Then
            apntRecurrence = New RecurrenceType()
            ' A pattern is built only for the series master; occurrences and exceptions keep an
            ' empty RecurrenceType. Matching is by exact runtime type, and a master whose pattern
            ' is none of the six listed types leaves both Item and Item1 unset.
            If GetAppointmentProperties.IsRecurring = True Or GetAppointmentProperties.CalendarItemType1 = CalendarItemTypeType.RECURRINGMASTER Then
                If Appointment.Recurrence.GetType Is GetType(Microsoft.Exchange.WebServices.Data.Recurrence.DailyPattern) Then
                    Dim dailyPattern As New DailyRecurrencePatternType
                    Dim recDailyProperty As Recurrence.DailyPattern = DirectCast(Appointment.Recurrence, Recurrence.DailyPattern)
                    dailyPattern.Interval = recDailyProperty.Interval

                    apntRecurrence.Item = dailyPattern

                    'Set end criteria
                    SetRecurrenceEndCriteria(Appointment, apntRecurrence.Item1, GetAppointmentProperties)

                ElseIf Appointment.Recurrence.GetType Is GetType(Microsoft.Exchange.WebServices.Data.Recurrence.WeeklyPattern) Then
                    Dim weeklyPattern As New WeeklyRecurrencePatternType
                    Dim recWeeklyProperty As Recurrence.WeeklyPattern = DirectCast(Appointment.Recurrence, Recurrence.WeeklyPattern)
                    weeklyPattern.Interval = recWeeklyProperty.Interval

                    DayOfWeekList = ""
                    ' Days are joined with single spaces; for example, Monday and Wednesday give
                    ' "Monday Wednesday". Each DayOfTheWeek value reaches the Integer parameter
                    ' through implicit conversion.
                    For Each DayValue As DayOfTheWeek In recWeeklyProperty.DaysOfTheWeek
                        If DayOfWeekList.Length > 0 Then DayOfWeekList = DayOfWeekList & " "
                        DayOfWeekList = DayOfWeekList & GetDayOfWeekString(DayValue)
                    Next

                    'DaysOfWeek is not long
                    weeklyPattern.DaysOfWeek = DayOfWeekList

                    'FirstDayOfWeek containts of Sun - Sat (GMT week days)
                    weeklyPattern.FirstDayOfWeek = GetDayOfWeekString(recWeeklyProperty.FirstDayOfWeek)

                    apntRecurrence.Item = weeklyPattern

                    SetRecurrenceEndCriteria(Appointment, apntRecurrence.Item1, GetAppointmentProperties)

                ElseIf Appointment.Recurrence.GetType Is GetType(Microsoft.Exchange.WebServices.Data.Recurrence.MonthlyPattern) Then
                    Dim monthlyPattern As New AbsoluteMonthlyRecurrencePatternType()
                    Dim recMonthlyProperty As Recurrence.MonthlyPattern = DirectCast(Appointment.Recurrence, Recurrence.MonthlyPattern)
                    ' An absolute monthly pattern keeps only the day number and interval; the
                    ' range is filled by SetRecurrenceEndCriteria, as in every branch.
                    monthlyPattern.DayOfMonth = recMonthlyProperty.DayOfMonth
                    monthlyPattern.Interval = recMonthlyProperty.Interval

                    apntRecurrence.Item = monthlyPattern
                    SetRecurrenceEndCriteria(Appointment, apntRecurrence.Item1, GetAppointmentProperties)

                ElseIf Appointment.Recurrence.GetType Is GetType(Microsoft.Exchange.WebServices.Data.Recurrence.RelativeMonthlyPattern) Then
                    Dim relMonthlyPattern As New RelativeMonthlyRecurrencePatternType
                    Dim recRelMonthlyProperty As Recurrence.RelativeMonthlyPattern = DirectCast(Appointment.Recurrence, Recurrence.RelativeMonthlyPattern)
                    ' A relative monthly pattern is kept as a week index plus the day of the week,
                    ' e.g. the second Tuesday, with its interval.
                    relMonthlyPattern.DayOfWeekIndex = recRelMonthlyProperty.DayOfTheWeekIndex
                    relMonthlyPattern.DaysOfWeek = recRelMonthlyProperty.DayOfTheWeek
                    relMonthlyPattern.Interval = recRelMonthlyProperty.Interval

                    apntRecurrence.Item = relMonthlyPattern

                    SetRecurrenceEndCriteria(Appointment, apntRecurrence.Item1, GetAppointmentProperties)

                ElseIf Appointment.Recurrence.GetType Is GetType(Microsoft.Exchange.WebServices.Data.Recurrence.YearlyPattern) Then
                    Dim absoluteYearlyPattern As New AbsoluteYearlyRecurrencePatternType
                    Dim recYearlyProperty As Recurrence.YearlyPattern = DirectCast(Appointment.Recurrence, Recurrence.YearlyPattern)
                    absoluteYearlyPattern.DayOfMonth = recYearlyProperty.DayOfMonth
                    ' The month is stored one lower than the managed API value; for example, March
                    ' (3) is written as 2. The relative yearly branch below does the same.
                    absoluteYearlyPattern.Month = recYearlyProperty.Month - 1

                    apntRecurrence.Item = absoluteYearlyPattern

                    SetRecurrenceEndCriteria(Appointment, apntRecurrence.Item1, GetAppointmentProperties)

                ElseIf Appointment.Recurrence.GetType Is GetType(Microsoft.Exchange.WebServices.Data.Recurrence.RelativeYearlyPattern) Then
                    Dim relYearlyPattern As New RelativeYearlyRecurrencePatternType
                    Dim recRelYearlyProperty As Recurrence.RelativeYearlyPattern = DirectCast(Appointment.Recurrence, Recurrence.RelativeYearlyPattern)
                    relYearlyPattern.Month = recRelYearlyProperty.Month - 1
                    relYearlyPattern.DayOfWeekIndex = recRelYearlyProperty.DayOfTheWeekIndex
                    relYearlyPattern.DaysOfWeek = recRelYearlyProperty.DayOfTheWeek

                    apntRecurrence.Item = relYearlyPattern

                    SetRecurrenceEndCriteria(Appointment, apntRecurrence.Item1, GetAppointmentProperties)
                End If
            End If

            GetAppointmentProperties.Recurrence = apntRecurrence
            ' AppointmentState becomes 3 when there are any attendees and 0 otherwise, counting
            ' all attendees rather than only the SMTP ones kept above.
            GetAppointmentProperties.AppointmentState = -1

            If Appointment.OptionalAttendees.Count + Appointment.RequiredAttendees.Count > 0 Then
                GetAppointmentProperties.AppointmentState = 3
            Else
                GetAppointmentProperties.AppointmentState = 0
            End If

            'Now set modifiedOccurrences
            Try
                ' Modified occurrences are copied with item ids and change keys so
                ' SetStoreItemProperties can fetch each one again. If reading the list throws, the
                ' whole list is skipped.
                If Not Appointment.ModifiedOccurrences Is Nothing AndAlso Appointment.ModifiedOccurrences.Count > 0 Then
                    modifiedItems = New List(Of OccurrenceInfoType)

                    For Each modifiedOccurrenceInfo In Appointment.ModifiedOccurrences
                        modifiedItem = New OccurrenceInfoType
                        modifiedItem.OriginalStart = modifiedOccurrenceInfo.OriginalStart
                        modifiedItem.Start = modifiedOccurrenceInfo.Start
                        modifiedItem.End = modifiedOccurrenceInfo.End

                        modifiedItemid = New ItemIdType
                        modifiedItemid.Id = modifiedOccurrenceInfo.ItemId.UniqueId
                        modifiedItemid.ChangeKey = modifiedOccurrenceInfo.ItemId.ChangeKey
                        modifiedItem.ItemId = modifiedItemid

                        modifiedItems.Add(modifiedItem)
                    Next

                    GetAppointmentProperties.ModifiedOccurrences = modifiedItems.ToArray
                End If
            Catch ex As Exception
                'Rare instances where we have modifiedOccurrences, but these are then invalid (Errror = 'Microsoft.Exchange.WebServices.Data.ServiceObjectPropertyException', Msg = 'The property 'AppointmentReplyTime' is not applicable to this service object.', Source = 'Microsoft.Exchange.WebServices')
            End Try

            'Set deleted occurrences
            Try
                If Not Appointment.DeletedOccurrences Is Nothing AndAlso Appointment.DeletedOccurrences.Count > 0 Then
                    deletedItems = New List(Of DeletedOccurrenceInfoType)

                    For Each deletedOccurrenceInfo In Appointment.DeletedOccurrences
                        deletedItem = New DeletedOccurrenceInfoType
                        ' tzInfo is built from the partly filled result, which already holds
                        ' StartTimeZone from earlier in this method, so the bias reflects the
                        ' series start zone.
                        tzInfo = New EWSItemBase.CalendarItemTimeZoneInfo(GetAppointmentProperties, True)

                        'The deleted occurrence items are UTC based
                        dtOccurrenceDate = TimeZoneInfo.ConvertTimeToUtc(deletedOccurrenceInfo.OriginalStart)

                        'difference between the time of the deleted occurrence and the actual ocurrence is -ve NOT +ve
                        dtOccurrenceDate = AppoiontmentBiasInfo.ToLocalTime(dtOccurrenceDate, tzInfo.StartTime.Bias)

                        'Save the date as it is (microsoft expects us to compare based on date of the ocurrence NOT time
                        deletedItem.Start = DateTime.SpecifyKind(dtOccurrenceDate, DateTimeKind.Unspecified) 'Indiciate to EWS that this corresponds to the original occurrence of the date
                        deletedItems.Add(deletedItem)

                    Next

                    GetAppointmentProperties.DeletedOccurrences = deletedItems.ToArray
                End If
            Catch ex As Exception
                'Rare instances where we have modifiedOccurrences, but these are then invalid (Errror = 'Microsoft.Exchange.WebServices.Data.ServiceObjectPropertyException', Msg = 'The property 'AppointmentReplyTime' is not applicable to this service object.', Source = 'Microsoft.Exchange.WebServices')
            End Try

        Else
            ' Single appointments move from state 0 to 1 only when the user is the organizer; any
            ' other state or response leaves the value unchanged.
            If GetAppointmentProperties.MyResponseType = ResponseTypeType.Organizer AndAlso GetAppointmentProperties.AppointmentState = 0 Then
                GetAppointmentProperties.AppointmentState = 1
            End If
        End If

        'Check if we have a meeting organizer, if so set Ismeeeting to true else false 
        If Not GetAppointmentProperties.Organizer Is Nothing Then
            GetAppointmentProperties.IsMeetingSpecified = True
            GetAppointmentProperties.IsMeeting = True
        End If

        ' Every item built here is marked as not cancelled, whatever the server reports.
        GetAppointmentProperties.IsCancelledSpecified = True
        GetAppointmentProperties.IsCancelled = False

        If Appointment.HasAttachments Then
            Dim attList As List(Of AttachmentType) = New List(Of AttachmentType)
            Dim x As Integer = 0
            For Each att As Microsoft.Exchange.WebServices.Data.Attachment In Appointment.Attachments
                ' The check is on the exact runtime type, so item attachments and other attachment
                ' kinds are skipped.
                If att.GetType Is GetType(Microsoft.Exchange.WebServices.Data.FileAttachment) Then
                    Dim fileAtt As Microsoft.Exchange.WebServices.Data.FileAttachment = DirectCast(att, Microsoft.Exchange.WebServices.Data.FileAttachment)
                    Try
                        ' A failed load is swallowed; the Content check below then drops an
                        ' attachment whose bytes never arrived.
                        fileAtt.Load()
                    Catch ex As Exception
                        'Unable to load attachment 
                    End Try

                    If Not fileAtt.Content Is Nothing Then
                        Dim DestAtt As FileAttachmentType = New FileAttachmentType()

                        DestAtt.AttachmentId = New AttachmentIdType
                        ' Ids are the root item id, a bar, and a counter of attachments kept so
                        ' far; for example, the first two kept files of item ABC get ABC|0 and
                        ' ABC|1.
                        DestAtt.AttachmentId.RootItemId = Appointment.Id.UniqueId
                        ' The root change key comes from EWSUtility.GetCurrentChangeKey rather
                        ' than from the appointment.
                        DestAtt.AttachmentId.RootItemChangeKey = EWSUtility.GetCurrentChangeKey()

                        DestAtt.AttachmentId.Id = DestAtt.AttachmentId.RootItemId & "|" & x
                        x = x + 1

                        DestAtt.IsInlineSpecified = True
                        DestAtt.IsInline = fileAtt.IsInline

                        DestAtt.LastModifiedTimeSpecified = True
                        DestAtt.LastModifiedTime = fileAtt.LastModifiedTime

                        DestAtt.Name = fileAtt.Name

                        DestAtt.Content = fileAtt.Content
                        ' Size is the byte count of the loaded content.
                        DestAtt.Size = DestAtt.Content.Count()

                        attList.Add(DestAtt)
                    End If
                End If
            Next

            ' HasAttachments is set from the server flag, so the array can be empty when no file
            ' attachment loaded.
            GetAppointmentProperties.HasAttachments = True
            GetAppointmentProperties.Attachments = attList.ToArray

        End If

        Return GetAppointmentProperties

    End Function

    ''' <summary>
    ''' Fills a TimeZoneDefinitionType from the InteropTimeZoneInfo found by id. It creates the
    ''' definition when the ByRef argument is Nothing and uses the display name, or the id when the
    ''' name is empty. The definition has a Std period, an optional Dlt period, and one transitions
    ''' group "0" that the top-level Transitions entry points to.
    ''' </summary>
    Function PopulateTimezoneFromID(ByRef timeZone As TimeZoneDefinitionType, ByVal sTimezoneID As String, ByVal sTimeZoneDisplayName As String) As Boolean
        Dim sysTimeZone As InteropTimeZoneInfo = EWSItemCalendar.TimeZones.GetTimeZone(sTimezoneID)

        Dim bHasDlt As Boolean

        Dim mePeriodList As List(Of PeriodType)  'Start populating the EWS TimeZone entity
        Dim meTransitionsGroup As ArrayOfTransitionsType

        ' The daylight rules are read for the current year, not for the appointment's year.
        Dim dtNow As DateTime = Now

        Dim daylightChanges As System.Globalization.DaylightTime = sysTimeZone.GetDaylightChanges(dtNow.Year)

        ' StartStd is the end of daylight time and StartDlt its start. When the two are equal, the
        ' zone is treated as having no daylight period.
        Dim StartStd As DateTime = daylightChanges.End
        Dim StartDlt As DateTime = daylightChanges.Start

        'Check if a Daylight saving exists
        bHasDlt = Not (daylightChanges.End = daylightChanges.Start)

        ' Because the parameter is ByRef, a definition created here replaces the caller's Nothing.
        If timeZone Is Nothing Then
            timeZone = New TimeZoneDefinitionType
        End If

        With timeZone
            .Id = sTimezoneID
            .Name = sTimeZoneDisplayName
            If String.IsNullOrEmpty(.Name) Then
                .Name = .Id
            End If

            'Populate the phases
            mePeriodList = New List(Of PeriodType)

            'Add the first phase
            mePeriodList.Add(New PeriodType() With {.Bias = EWSItemCalendar.FormatBiasFromOffset(sysTimeZone.StandardUtcOffset), .Name = "Standard", .Id = "Std"})

            ' The Dlt period is added only when daylight time exists; its bias comes from the
            ' daylight UTC offset.
            If bHasDlt Then
                mePeriodList.Add(New PeriodType() With {.Bias = EWSItemCalendar.FormatBiasFromOffset(sysTimeZone.DaylightUtcOffset), .Name = "Daylight", .Id = "Dlt"})
            End If

            .Periods = mePeriodList.ToArray()

            'Populate the transitionsGroup
            Dim meTransitionsGroupList As New List(Of ArrayOfTransitionsType)
            ' The id "0" must match the Value of the top-level transition built below, which
            ' targets this group.
            meTransitionsGroup = New ArrayOfTransitionsType
            meTransitionsGroup.Id = "0"

            Dim meTransitionList As New List(Of TransitionType)
            If bHasDlt Then
                ' The daylight transition is added before the standard one. Each uses this year's
                ' change date and an occurrence derived from the zone's change-day value.
                EWSItemCalendar.AddRecurrentDayTransition(meTransitionList, TransitionTargetKindType.Period, "Dlt", StartDlt, EWSItemCalendar.GetOccurrenceFromChangeDay(CInt(sysTimeZone.DaylightChangeDay)))
            End If

            EWSItemCalendar.AddRecurrentDayTransition(meTransitionList, TransitionTargetKindType.Period, "Std", StartStd, EWSItemCalendar.GetOccurrenceFromChangeDay(CInt(sysTimeZone.StandardChangeDay)))
            meTransitionsGroup.Items = meTransitionList.ToArray

            'Add the group value
            meTransitionsGroupList.Add(meTransitionsGroup)

            'Apply the group TransitionGroup value
            .TransitionsGroups = meTransitionsGroupList.ToArray()

            ' The top-level Transitions holds a single entry of kind Group pointing at "0", so the
            ' zone takes its rules from the group built above.
            Dim meTransitions As New ArrayOfTransitionsType
            Dim meTransitionList2 As New List(Of TransitionType)   'Start populating the EWS TimeZone entity
            Dim meTransition As New TransitionType()
            meTransition.To = New TransitionTargetType() With {.Kind = TransitionTargetKindType.Group, .Value = "0"}
            meTransitionList2.Add(meTransition)
            meTransitions.Items = meTransitionList2.ToArray()
            .Transitions = meTransitions
        End With
        Return PopulateTimezoneFromID
    End Function

    ''' <summary>
    ''' Formats a transition's time of day as text: hours and minutes without padding, and seconds
    ''' with one decimal. For example, 02:30:00 gives "PT2H30M0.0S".
    ''' </summary>
    Public Shared Function FormatOffsetTextFromTransition(ByVal ts As System.TimeZoneInfo.TransitionTime) As String
        Dim PTText As String = "PT"

        'Append such that it ends with H'
        PTText = PTText & ts.TimeOfDay.Hour & "H"

        'Appends such that it ends with 'M'
        PTText = PTText & ts.TimeOfDay.Minute & "M"

        'Appends such that it ends with a '.0S'
        PTText = PTText & ts.TimeOfDay.Second.ToString("0.0", System.Globalization.CultureInfo.InvariantCulture) & "S"
        Return PTText
    End Function

    ''' <summary>
    ''' Fills a TimeZoneDefinitionType from a .NET TimeZoneInfo. It creates the definition if the
    ''' ByRef argument is Nothing, uses BaseUtcOffset for the Std period, and adds a Dlt period and
    ''' transitions only from adjustment rules in force now.
    ''' </summary>
    Function PopulateEWSTimezoneFromSystemTimeZone(ByRef timeZone As TimeZoneDefinitionType, ByVal sysTimeZone As TimeZoneInfo) As Boolean
        Dim bHasOnlyStandardTime As Boolean

        If timeZone Is Nothing Then
            timeZone = New TimeZoneDefinitionType
        End If

        With timeZone
            .Id = sysTimeZone.Id
            .Name = sysTimeZone.DisplayName
            If String.IsNullOrEmpty(.Name) Then
                .Name = .Id
            End If

            'Populate the phases
            Dim mePeriodList As List(Of PeriodType)  'Start populating the EWS TimeZone entity
            Dim meTransitionsGroup As ArrayOfTransitionsType

            Dim meRDayTransition As RecurringDayTransitionType
            ' The adjustment rules give the daylight delta and the transition times; a zone
            ' without rules gets only the Std period and an empty transitions group.
            Dim adjustmentRules() As TimeZoneInfo.AdjustmentRule = sysTimeZone.GetAdjustmentRules

            'Populate the phases
            mePeriodList = New List(Of PeriodType)

            'Populate the transitionsGroup
            Dim meTransitionsGroupList As New List(Of ArrayOfTransitionsType)
            meTransitionsGroup = New ArrayOfTransitionsType
            meTransitionsGroup.Id = "0"

            Dim meTransitionList As New List(Of TransitionType)
            'Add the first phase
            mePeriodList.Add(New PeriodType() With {.Bias = EWSItemCalendar.FormatBiasFromOffset(sysTimeZone.BaseUtcOffset), .Name = "Standard", .Id = "Std"})     'Add the PeriodList to the TimeZone values

            If adjustmentRules.Length > 0 Then
                For Each sysAdj In adjustmentRules
                    ' Only rules whose date range strictly contains the current local time are
                    ' used. Each such rule adds a Dlt period and a pair of transitions.
                    If Now > sysAdj.DateStart And Now < sysAdj.DateEnd Then


                        ' The daylight bias is the base offset plus the rule's delta; for example,
                        ' a +1:00 base with a 1:00 delta is formatted from +2:00.
                        mePeriodList.Add(New PeriodType() With {.Bias = EWSItemCalendar.FormatBiasFromOffset(sysTimeZone.BaseUtcOffset + sysAdj.DaylightDelta), .Name = "Daylight", .Id = "Dlt"})

                        'Recurring day within the 'AbsoluteDateStart of the year 
                        'Within the group specify the child phase which will be be activated (daylight) using a TransitionTargetType of Kind = Period 
                        meRDayTransition = New RecurringDayTransitionType() With
                        {
                            .To = New TransitionTargetType() With
                                {
                                .Kind = TransitionTargetKindType.Period,
                                .Value = "Dlt"
                            },
                            .TimeOffset = FormatOffsetTextFromTransition(sysAdj.DaylightTransitionStart),
                            .Month = sysAdj.DaylightTransitionStart.Month,
                            .DayOfWeek = sysAdj.DaylightTransitionStart.DayOfWeek.ToString,
                            .Occurrence = If(sysAdj.DaylightTransitionStart.Week = 5, -1, sysAdj.DaylightTransitionStart.Week)
                        }
                        ' In a .NET transition, week 5 means the last such weekday of the month,
                        ' so it is written as occurrence -1; weeks 1 to 4 pass through unchanged.
                        ' TimeOffset is formatted by FormatOffsetTextFromTransition.
                        meTransitionList.Add(meRDayTransition)

                        'Recurring day within the 'AbsoluteDateStart of the year 
                        'Within the group specify the child phase which will be be activated (Standard) using a TransitionTargetType of Kind = Period 
                        meRDayTransition = New RecurringDayTransitionType() With
                        {
                            .To = New TransitionTargetType() With
                                {
                                .Kind = TransitionTargetKindType.Period,
                                .Value = "Std"
                            },
                            .TimeOffset = FormatOffsetTextFromTransition(sysAdj.DaylightTransitionEnd),
                            .Month = sysAdj.DaylightTransitionEnd.Month,
                            .DayOfWeek = sysAdj.DaylightTransitionEnd.DayOfWeek.ToString,
                            .Occurrence = If(sysAdj.DaylightTransitionEnd.Week = 5, -1, sysAdj.DaylightTransitionEnd.Week)
                        }
                        ' The return to Std uses DaylightTransitionEnd with the same month,
                        ' weekday, occurrence and offset rules as the daylight start.
                        meTransitionList.Add(meRDayTransition)
                    End If
                Next

            End If
            .Periods = mePeriodList.ToArray

            'Apply Item value
            meTransitionsGroup.Items = meTransitionList.ToArray()

            'Add the group value
            meTransitionsGroupList.Add(meTransitionsGroup)

            'Apply the group TransitionGroup value
            .TransitionsGroups = meTransitionsGroupList.ToArray()

            'Apply the Single Transition value
            Dim meTransitions As New ArrayOfTransitionsType
            Dim meTransitionList2 As New List(Of TransitionType)   'Start populating the EWS TimeZone entity
            Dim meTransition As New TransitionType()
            meTransition.To = New TransitionTargetType() With {.Kind = TransitionTargetKindType.Group, .Value = "0"}
            meTransitionList2.Add(meTransition)
            meTransitions.Items = meTransitionList2.ToArray()
            .Transitions = meTransitions

        End With
        Return bHasOnlyStandardTime
    End Function

    ''' <summary>
    ''' Maps a numeric day value to its name. Values 0 to 6 are compared against System.DayOfWeek,
    ''' and the DayOfTheWeek group values Day, Weekday and WeekendDay follow.
    ''' </summary>
    Private Function GetDayOfWeekString(lDay As Integer) As String
        Select Case lDay
            Case System.DayOfWeek.Sunday
                Return "Sunday"
            Case System.DayOfWeek.Monday
                Return "Monday"

            Case System.DayOfWeek.Tuesday
                Return "Tuesday"

            Case System.DayOfWeek.Wednesday
                Return "Wednesday"

            Case System.DayOfWeek.Thursday
                Return "Thursday"

            Case System.DayOfWeek.Friday
                Return "Friday"

            Case System.DayOfWeek.Saturday
                Return "Saturday"

            Case DayOfTheWeek.Day
                Return "Day"

            Case DayOfTheWeek.Weekday
                Return "Weekday"

            Case DayOfTheWeek.WeekendDay
                Return "WeekendDay"

            ' Any other value yields an empty string, which the weekly pattern builder still adds
            ' to its space-separated list.
            Case Else
                Return ""

        End Select
    End Function

    ''' <summary>
    ''' Picks the range type from the server recurrence in a fixed order. No end date and no count
    ''' give an open range. Otherwise a non-null occurrence count of 0 gives an end-date range, and a
    ''' nonzero count gives a numbered range. A null count gives an end date shifted by the zone
    ''' bias.
    ''' </summary>
    Shared Function SetRecurrenceEndCriteria(ByVal Appointment As Microsoft.Exchange.WebServices.Data.Appointment, ByRef range As RecurrenceRangeBaseType, ByRef CalItem As CalendarItemType) As Boolean
        Dim EndDateBias As Integer = 0

        ' The range is open only when the server reports neither an end date nor an occurrence
        ' count.
        If Appointment.Recurrence.EndDate Is Nothing And Appointment.Recurrence.NumberOfOccurrences Is Nothing Then
            Dim NoEndRecur As New NoEndRecurrenceRangeType()

            range = NoEndRecur

        ElseIf Not Appointment.Recurrence.NumberOfOccurrences Is Nothing Then
            ' A count of 0 copies EndDate without any bias shift or end-of-day adjustment, unlike
            ' the null-count branch below.
            If Appointment.Recurrence.NumberOfOccurrences = 0 Then
                'EndDate Recurrence
                Dim EndDateRecur As New EndDateRecurrenceRangeType()

                EndDateRecur.EndDate = Appointment.Recurrence.EndDate
                range = EndDateRecur
            Else
                'Numbered Recurrence
                Dim NumberedRecur As New NumberedRecurrenceRangeType()

                NumberedRecur.NumberOfOccurrences = Appointment.Recurrence.NumberOfOccurrences
                range = NumberedRecur

            End If
        Else

            'EndDate Recurrence
            Dim EndDateRecur As New EndDateRecurrenceRangeType()

            ' TZInfo is built from CalItem, so the bias lookups use the start zone id already
            ' copied onto the CalendarItemType.
            Dim TZInfo As New EWSItemBase.CalendarItemTimeZoneInfo(CalItem, True)

            'Try getting the timezone bias in this manner if we fail check the StartTimeZone and End timezone
            'So as to get the value to put in for the EndDate
            If Not TimeZoneBias.GetTimeZoneBiasById(Appointment.Recurrence.EndDate, TZInfo.StartTime.TimeZoneId, EndDateBias) Then
                If Not CalItem.StartTimeZone Is Nothing Then
                    If EWSItemBase.CalendarItemTimeZoneInfo.GetTimeZoneBias(CalItem.StartTimeZone, CType(Appointment.Recurrence.EndDate, DateTime), TZInfo.StartTime.TimeZoneId, EndDateBias) Then

                        'Convert the exchange start to local UTC (Exchange assumes all times in system timezone to be UTC converted date is stored in db)
                        EndDateRecur.EndDate = AppoiontmentBiasInfo.ToLocalTime(CType(Appointment.Recurrence.EndDate, DateTime), EndDateBias)

                        Dim origEndDate As DateTime = DateTime.SpecifyKind(EndDateRecur.EndDate, DateTimeKind.Utc)
                        ' The shifted date keeps only its day and is moved to 23:59:59, so an end
                        ' of 05:00 becomes 23:59:59 on the same day and the last occurrence falls
                        ' inside the range.
                        EndDateRecur.EndDate = New DateTime(origEndDate.Year, origEndDate.Month, origEndDate.Day, 23, 59, 59)
                    End If
                End If
            Else
                'Convert the exchange start to local UTC (Exchange assumes all times in system timezone to be UTC converted date is stored in db)
                EndDateRecur.EndDate = AppoiontmentBiasInfo.ToLocalTime(CType(Appointment.Recurrence.EndDate, DateTime), EndDateBias)
                Dim origEndDate As DateTime = DateTime.SpecifyKind(EndDateRecur.EndDate, DateTimeKind.Utc)
                EndDateRecur.EndDate = New DateTime(origEndDate.Year, origEndDate.Month, origEndDate.Day, 23, 59, 59)

            End If

            range = EndDateRecur
        End If
        ' The server's pattern start date is set on whichever range was chosen, after the branch
        ' above.
        range.StartDate = Appointment.Recurrence.StartDate
        Return True
    End Function

    ''' <summary>
    ''' Ids plus the start and end time zones and the modified and deleted occurrence lists form the
    ''' set that this override supplies to the base class.
    ''' </summary>
    Public Overrides ReadOnly Property LoadPropertySet() As Microsoft.Exchange.WebServices.Data.PropertySet
        Get
            Return New PropertySet(BasePropertySet.IdOnly, {AppointmentSchema.StartTimeZone, AppointmentSchema.EndTimeZone, AppointmentSchema.DeletedOccurrences, AppointmentSchema.ModifiedOccurrences})
        End Get
    End Property

    ''' <summary>
    ''' The base class receives the fixed value 2 for this migrator.
    ''' </summary>
    Protected Overrides ReadOnly Property ItemClass() As Long
        Get
            Return 2
        End Get
    End Property

End Class
