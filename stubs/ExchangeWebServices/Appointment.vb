' Stand-in for the EWS Managed API's appointment types; written from the plug-in's callers.

Namespace Microsoft.Exchange.WebServices.Data

    Public Class Appointment
        Inherits Item

        ''' <summary>Any appointment of the mailbox, an exception inside its master included.</summary>
        Public Shared Function Bind(ByVal service As ExchangeService, ByVal id As ItemId) As Appointment
            Dim appointment As New Appointment()
            appointment.Initialise(service, id, "IPM.Appointment")
            appointment.Load()
            Return appointment
        End Function

        Public Property ICalUid As String
        Public Property Subject As String
        Public Property Location As String
        Public Property Categories As New StringList
        Public Property Sensitivity As Sensitivity
        Public Property IsAllDayEvent As Boolean
        Public Property TimeZone As String
        Public Property Start As Date
        Public Property [End] As Date
        Public Property StartTimeZone As TimeZoneInfo
        Public Property EndTimeZone As TimeZoneInfo
        ''' <summary>
        ''' This stub lets callers set AppointmentType, but in the EWS Managed API it is read-only
        ''' and only the server fills it.
        ''' </summary>
        Public Property AppointmentType As AppointmentType
        Public Property Organizer As EmailAddress
        Public Property OptionalAttendees As New AttendeeCollection
        Public Property RequiredAttendees As New AttendeeCollection
        Public Property LegacyFreeBusyStatus As LegacyFreeBusyStatus
        ''' <summary>
        ''' MyResponseType and LastModifiedTime are read-only in the EWS Managed API; here they are
        ''' plain settable properties.
        ''' </summary>
        Public Property MyResponseType As MeetingResponseType
        Public Property LastModifiedTime As Date
        Public Property ReminderMinutesBeforeStart As Integer
        Public Property Recurrence As Recurrence
        ''' <summary>
        ''' LastOccurrence, ModifiedOccurrences and DeletedOccurrences are read-only in the EWS
        ''' Managed API, while this stub lets any caller set them.
        ''' </summary>
        Public Property LastOccurrence As OccurrenceInfo
        Public Property ModifiedOccurrences As OccurrenceInfoCollection
        Public Property DeletedOccurrences As DeletedOccurrenceInfoCollection

        ''' <summary>An exception takes its master's class, uid, zones, all-day flag and organizer.</summary>
        Friend Overrides Sub Fill(ByVal Data As ItemData)
            Dim appointment As AppointmentData = CType(Data, AppointmentData)
            Dim series As AppointmentData = If(appointment.Master, appointment)
            ItemClass = series.ItemClass
            ICalUid = series.ICalUid
            Subject = appointment.Subject
            Location = appointment.Location
            If Body Is Nothing Then Body = New MessageBody() With {.BodyType = BodyType.Text, .Text = ""}
            Categories = New StringList()
            Categories.AddRange(appointment.Categories)
            Sensitivity = appointment.Sensitivity
            IsAllDayEvent = series.IsAllDayEvent
            TimeZone = series.TimeZone
            If Not String.IsNullOrEmpty(series.StartTimeZone) Then StartTimeZone = System.TimeZoneInfo.FindSystemTimeZoneById(series.StartTimeZone)
            If Not String.IsNullOrEmpty(series.EndTimeZone) Then EndTimeZone = System.TimeZoneInfo.FindSystemTimeZoneById(series.EndTimeZone)
            Start = ItemData.LocalTime(appointment.Start)
            [End] = ItemData.LocalTime(appointment.End)
            Organizer = Recipient(Of EmailAddress)(series.Organizer)
            OptionalAttendees = New AttendeeCollection()
            OptionalAttendees.AddRange(appointment.OptionalAttendees.Select(AddressOf Recipient(Of Attendee)))
            RequiredAttendees = New AttendeeCollection()
            RequiredAttendees.AddRange(appointment.RequiredAttendees.Select(AddressOf Recipient(Of Attendee)))
            LegacyFreeBusyStatus = appointment.LegacyFreeBusyStatus
            MyResponseType = appointment.MyResponseType
            ReminderMinutesBeforeStart = appointment.ReminderMinutesBeforeStart
            LastModifiedTime = ItemData.LocalTime(appointment.LastModifiedTime)
            If appointment.Master IsNot Nothing Then
                AppointmentType = AppointmentType.Exception
            ElseIf appointment.Recurrence IsNot Nothing Then
                AppointmentType = AppointmentType.RecurringMaster
                Recurrence = Recurrence.FromData(appointment.Recurrence)
            End If
            If appointment.LastOccurrence IsNot Nothing Then LastOccurrence = Occurrence(appointment.LastOccurrence)
            If appointment.Exceptions.Count > 0 Then
                ModifiedOccurrences = New OccurrenceInfoCollection()
                ModifiedOccurrences.AddRange(appointment.Exceptions.Select(Function(e) Occurrence(New OccurrenceData() With {.Id = e.Id, .Start = e.Start, .End = e.End, .OriginalStart = e.OriginalStart})))
            End If
            If appointment.DeletedOccurrences.Count > 0 Then
                DeletedOccurrences = New DeletedOccurrenceInfoCollection()
                DeletedOccurrences.AddRange(appointment.DeletedOccurrences.Select(Function(d) New DeletedOccurrenceInfo() With {.OriginalStart = ItemData.LocalTime(d.OriginalStart)}))
            End If
        End Sub

        Private Shared Function Recipient(Of T As {EmailAddress, New})(ByVal Data As RecipientData) As T
            If Data Is Nothing Then Return Nothing
            Dim result As New T() With {.Name = Data.Name, .Address = Data.Address, .RoutingType = Data.RoutingType, .MailboxType = Data.MailboxType}
            Dim attendee As Attendee = TryCast(result, Attendee)
            If attendee IsNot Nothing Then attendee.ResponseType = Data.ResponseType
            Return result
        End Function

        Private Shared Function Occurrence(ByVal Data As OccurrenceData) As OccurrenceInfo
            Return New OccurrenceInfo() With {.ItemId = New ItemId(Data.Id), .Start = ItemData.LocalTime(Data.Start), .End = ItemData.LocalTime(Data.End), .OriginalStart = ItemData.LocalTime(Data.OriginalStart)}
        End Function
    End Class

    ' Same numbering as CylaTia.Protocols.EWS.CalendarItemTypeType.
    Public Enum AppointmentType
        [Single] = 0
        Occurrence = 1
        Exception = 2
        RecurringMaster = 3
    End Enum

    ' Same numbering as CylaTia.Protocols.EWS.LegacyFreeBusyType.
    Public Enum LegacyFreeBusyStatus
        Free = 0
        Tentative = 1
        Busy = 2
        OOF = 3
        WorkingElsewhere = 4
        NoData = 5
    End Enum

    ' Same numbering as CylaTia.Protocols.EWS.ResponseTypeType.
    Public Enum MeetingResponseType
        Unknown = 0
        Organizer = 1
        Tentative = 2
        Accept = 3
        Decline = 4
        NoResponseReceived = 5
    End Enum

    ''' <summary>An attendee; ResponseType is Nothing when unknown.</summary>
    Public Class Attendee
        Inherits EmailAddress
        Public Property ResponseType As MeetingResponseType?
    End Class

    Public Class AttendeeCollection
        Inherits List(Of Attendee)
    End Class

    Public Class StringList
        Inherits List(Of String)
    End Class

    Public Class OccurrenceInfo
        Public Property ItemId As ItemId
        Public Property Start As Date
        Public Property [End] As Date
        Public Property OriginalStart As Date
    End Class

    Public Class OccurrenceInfoCollection
        Inherits List(Of OccurrenceInfo)
    End Class

    Public Class DeletedOccurrenceInfo
        Public Property OriginalStart As Date
    End Class

    Public Class DeletedOccurrenceInfoCollection
        Inherits List(Of DeletedOccurrenceInfo)
    End Class

    ''' <summary>A recurrence: the range here, the pattern in the nested class that the instance is.</summary>
    Public MustInherit Class Recurrence
        Public Property StartDate As Date
        ''' <summary>Nothing when the series has no end date.</summary>
        Public Property EndDate As Date?
        ''' <summary>Nothing when the series is not limited by a count.</summary>
        Public Property NumberOfOccurrences As Integer?

        ''' <summary>The pattern the document names, with its range.</summary>
        Friend Shared Function FromData(ByVal Data As RecurrenceData) As Recurrence
            Dim result As Recurrence
            Select Case Data.Pattern
                Case "Daily" : result = New DailyPattern() With {.Interval = Data.Interval}
                Case "Weekly"
                    Dim weekly As New WeeklyPattern() With {.Interval = Data.Interval, .FirstDayOfWeek = Data.FirstDayOfWeek}
                    weekly.DaysOfTheWeek.AddRange(Data.DaysOfTheWeek)
                    result = weekly
                Case "Monthly" : result = New MonthlyPattern() With {.Interval = Data.Interval, .DayOfMonth = Data.DayOfMonth}
                Case "RelativeMonthly" : result = New RelativeMonthlyPattern() With {.Interval = Data.Interval, .DayOfTheWeek = Data.DayOfTheWeek, .DayOfTheWeekIndex = Data.DayOfTheWeekIndex}
                Case "Yearly" : result = New YearlyPattern() With {.Month = Data.Month, .DayOfMonth = Data.DayOfMonth}
                Case Else : result = New RelativeYearlyPattern() With {.Month = Data.Month, .DayOfTheWeek = Data.DayOfTheWeek, .DayOfTheWeekIndex = Data.DayOfTheWeekIndex}
            End Select
            result.StartDate = Data.StartDate
            If Data.EndDateSpecified Then result.EndDate = Data.EndDate
            ' If the data specifies both an end date and a count, this stub keeps both. In the EWS
            ' Managed API, setting EndDate or NumberOfOccurrences clears the other one.
            If Data.NumberOfOccurrencesSpecified Then result.NumberOfOccurrences = Data.NumberOfOccurrences
            Return result
        End Function

        Public Class DailyPattern
            Inherits Recurrence
            ''' <summary>
            ''' The Interval of the daily, weekly, monthly and relative monthly patterns takes any
            ''' value in this stub. The EWS Managed API's interval patterns throw
            ''' ArgumentOutOfRangeException for an interval below one.
            ''' </summary>
            Public Property Interval As Integer
        End Class

        Public Class WeeklyPattern
            Inherits Recurrence
            Public Property Interval As Integer
            Public Property DaysOfTheWeek As New DayOfTheWeekCollection
            Public Property FirstDayOfWeek As DayOfWeek
        End Class

        Public Class MonthlyPattern
            Inherits Recurrence
            Public Property Interval As Integer
            Public Property DayOfMonth As Integer
        End Class

        Public Class RelativeMonthlyPattern
            Inherits Recurrence
            Public Property Interval As Integer
            Public Property DayOfTheWeek As DayOfTheWeek
            Public Property DayOfTheWeekIndex As DayOfTheWeekIndex
        End Class

        Public Class YearlyPattern
            Inherits Recurrence
            Public Property Month As Month
            Public Property DayOfMonth As Integer
        End Class

        Public Class RelativeYearlyPattern
            Inherits Recurrence
            Public Property Month As Month
            Public Property DayOfTheWeek As DayOfTheWeek
            Public Property DayOfTheWeekIndex As DayOfTheWeekIndex
        End Class
    End Class

    ' Same numbering as CylaTia.Protocols.EWS.DayOfWeekType.
    Public Enum DayOfTheWeek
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

    ' Same numbering as CylaTia.Protocols.EWS.DayOfWeekIndexType.
    Public Enum DayOfTheWeekIndex
        First = 0
        Second = 1
        Third = 2
        Fourth = 3
        Last = 4
    End Enum

    ' January = 1: the plug-in subtracts one to get CylaTia.Protocols.EWS.MonthNamesType.
    Public Enum Month
        January = 1
        February = 2
        March = 3
        April = 4
        May = 5
        June = 6
        July = 7
        August = 8
        September = 9
        October = 10
        November = 11
        December = 12
    End Enum

    Public Class DayOfTheWeekCollection
        Inherits List(Of DayOfTheWeek)
    End Class

    Public NotInheritable Class AppointmentSchema
        Public Shared ReadOnly StartTimeZone As New PropertyDefinition("StartTimeZone")
        Public Shared ReadOnly EndTimeZone As New PropertyDefinition("EndTimeZone")
        Public Shared ReadOnly DeletedOccurrences As New PropertyDefinition("DeletedOccurrences")
        Public Shared ReadOnly ModifiedOccurrences As New PropertyDefinition("ModifiedOccurrences")
    End Class

End Namespace
