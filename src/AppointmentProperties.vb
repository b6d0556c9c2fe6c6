''' <summary>
''' Plain holder for one appointment's values during migration. No setter checks its input. Ranges
''' and consistency, such as EndTime not preceding StartTime, are left to whoever fills and reads
''' it.
''' </summary>
Public Class AppointmentProperties
    ''' <summary>
    ''' Each private field backs exactly one public property of the same name. The getters and
    ''' setters read and write the field directly, so the class keeps no derived or cached state and
    ''' changing one property never changes another.
    ''' </summary>
    Private _Subject As String
    ''' <summary>
    ''' StartTime and EndTime are stored exactly as given. Their DateTime Kind is not checked, and
    ''' TimeZoneName is never applied to them here.
    ''' </summary>
    Private _StartTime As DateTime
    Private _EndTime As DateTime
    Private _TimeZoneName As String
    ''' <summary>
    ''' UID is a free string with no format or uniqueness check, so two instances may carry the same
    ''' UID.
    ''' </summary>
    Private _UID As String
    Private _Notes As String
    ''' <summary>
    ''' Fields without an initializer start at the language defaults: Nothing for strings, 0 for
    ''' numbers, False for flags and DateTime.MinValue for dates.
    ''' </summary>
    Private _AllDay As Boolean = False
    Private _Location As String
    ''' <summary>
    ''' The represented name and email address are set separately, so either may be filled while the
    ''' other stays Nothing.
    ''' </summary>
    Private _SentRepresentingName As String
    Private _SentRepresentingEmailAddress As String
    ''' <summary>
    ''' Both attendee fields hold one string each. The class never splits or parses them, so any
    ''' separator format is set by whoever fills them.
    ''' </summary>
    Private _OptionalAttendees As String
    Private _Attendees As String

    ''' <summary>
    ''' BusyStatus starts at 2 rather than 0, so an appointment whose status is never set still
    ''' carries 2.
    ''' </summary>
    Private _BusyStatus As Integer = 2
    ''' <summary>
    ''' Sensitivity is given an explicit 0, the same value it would get with no initializer.
    ''' </summary>
    Private _Sensitivity As Integer = 0
    ''' <summary>
    ''' ReminderSet and ReminderMinutesBeforeStart do not depend on each other. A minute count is
    ''' kept even while ReminderSet is False.
    ''' </summary>
    Private _ReminderSet As Boolean = False
    Private _ReminderMinutesBeforeStart As Integer = 0
    ''' <summary>
    ''' Offset has no initializer and reads 0 until set. This class fixes no unit for it.
    ''' </summary>
    Private _Offset As Integer

    ' Recurrence Properties
    Private _IsRecurring As Boolean = False
    ''' <summary>
    ''' The recurrence fields are independent values. Setting IsRecurring neither fills nor clears
    ''' any of them. An unset PatternStartDate or PatternEndDate reads as DateTime.MinValue.
    ''' </summary>
    Private _RecurrenceType As Integer
    ''' <summary>
    ''' State, instance and interval read 0 until set. An interval of 0 or below is stored as given.
    ''' </summary>
    Private _RecurrenceState As Integer
    Private _RecurrenceInstance As Integer
    Private _RecurrenceInterval As Integer
    ''' <summary>
    ''' NoEndDate starts False and is not tied to PatternEndDate or Occurrences, so all three may be
    ''' set at once.
    ''' </summary>
    Private _NoEndDate As Boolean
    ''' <summary>
    ''' PatternStartDate is not linked to StartTime, so the two dates can differ.
    ''' </summary>
    Private _PatternStartDate As DateTime
    Private _PatternEndDate As DateTime
    ''' <summary>
    ''' Occurrences reads 0 until set, and nothing here checks it against PatternEndDate.
    ''' </summary>
    Private _Occurrences As Integer
    ''' <summary>
    ''' Day of month and month of year are plain integers with no range check. For example, 31 with
    ''' month 2 is stored as given.
    ''' </summary>
    Private _RecurrenceDayOfMonth As Integer
    Private _RecurrenceMonthOfYear As Integer
    ''' <summary>
    ''' The mask is stored as a single integer, and any bit combination is kept without validation.
    ''' </summary>
    Private _RecurrenceDayOfWeekMask As Integer

    ''' <summary>
    ''' Subject returns Nothing if it was never set, so callers that concatenate or trim it must
    ''' allow for that.
    ''' </summary>
    Public Property Subject() As String
        Get
            Return _Subject
        End Get
        Set(ByVal Value As String)
            _Subject = Value
        End Set
    End Property

    ''' <summary>
    ''' DateTime is a value type, so the getter hands back a copy. Changing the returned value does
    ''' not change the stored StartTime.
    ''' </summary>
    Public Property StartTime() As DateTime
        Get
            Return _StartTime
        End Get
        Set(ByVal Value As DateTime)
            _StartTime = Value
        End Set
    End Property

    ''' <summary>
    ''' EndTime is independent of StartTime. Setting one never moves the other, so a duration is
    ''' only what the caller makes it.
    ''' </summary>
    Public Property EndTime() As DateTime
        Get
            Return _EndTime
        End Get
        Set(ByVal Value As DateTime)
            _EndTime = Value
        End Set
    End Property

    Public Property TimeZoneName() As String
        Get
            Return _TimeZoneName
        End Get
        Set(ByVal Value As String)
            _TimeZoneName = Value
        End Set
    End Property

    Public Property UID() As String
        Get
            Return _UID
        End Get
        Set(ByVal Value As String)
            _UID = Value
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return _Notes
        End Get
        Set(ByVal Value As String)
            _Notes = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting AllDay leaves StartTime and EndTime untouched. Any alignment of the times to day
    ''' boundaries is left to the caller.
    ''' </summary>
    Public Property AllDay() As Boolean
        Get
            Return _AllDay
        End Get
        Set(ByVal Value As Boolean)
            _AllDay = Value
        End Set
    End Property

    Public Property Location() As String
        Get
            Return _Location
        End Get
        Set(ByVal Value As String)
            _Location = Value
        End Set
    End Property

    Public Property SentRepresentingName() As String
        Get
            Return _SentRepresentingName
        End Get
        Set(ByVal Value As String)
            _SentRepresentingName = Value
        End Set
    End Property

    Public Property SentRepresentingEmailAddress() As String
        Get
            Return _SentRepresentingEmailAddress
        End Get
        Set(ByVal Value As String)
            _SentRepresentingEmailAddress = Value
        End Set
    End Property

    Public Property OptionalAttendees() As String
        Get
            Return _OptionalAttendees
        End Get
        Set(ByVal Value As String)
            _OptionalAttendees = Value
        End Set
    End Property

    Public Property Attendees() As String
        Get
            Return _Attendees
        End Get
        Set(ByVal Value As String)
            _Attendees = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter replaces the starting 2 with any integer, including negatives, because it does no
    ''' range check.
    ''' </summary>
    Public Property BusyStatus() As Integer
        Get
            Return _BusyStatus
        End Get
        Set(ByVal Value As Integer)
            _BusyStatus = Value
        End Set
    End Property

    Public Property Sensitivity() As Integer
        Get
            Return _Sensitivity
        End Get
        Set(ByVal Value As Integer)
            _Sensitivity = Value
        End Set
    End Property

    Public Property ReminderSet() As Boolean
        Get
            Return _ReminderSet
        End Get
        Set(ByVal Value As Boolean)
            _ReminderSet = Value
        End Set
    End Property

    ''' <summary>
    ''' Negative minute counts are accepted and stored as given.
    ''' </summary>
    Public Property ReminderMinutesBeforeStart() As Integer
        Get
            Return _ReminderMinutesBeforeStart
        End Get
        Set(ByVal Value As Integer)
            _ReminderMinutesBeforeStart = Value
        End Set
    End Property

    ''' <summary>
    ''' Offset is stored without checking its sign or size against StartTime or TimeZoneName.
    ''' </summary>
    Public Property Offset() As Integer
        Get
            Return _Offset
        End Get
        Set(ByVal Value As Integer)
            _Offset = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting IsRecurring to False leaves every recurrence field holding its last value. Code that
    ''' copies those fields should test IsRecurring first.
    ''' </summary>
    Public Property IsRecurring() As Boolean
        Get
            Return _IsRecurring
        End Get
        Set(ByVal Value As Boolean)
            _IsRecurring = Value
        End Set
    End Property


    Public Property RecurrenceType() As Integer
        Get
            Return _RecurrenceType
        End Get
        Set(ByVal Value As Integer)
            _RecurrenceType = Value
        End Set

    End Property
    Public Property RecurrenceState() As Integer
        Get
            Return _RecurrenceState
        End Get
        Set(ByVal Value As Integer)
            _RecurrenceState = Value
        End Set

    End Property
    Public Property RecurrenceInstance() As Integer
        Get
            Return _RecurrenceInstance
        End Get
        Set(ByVal Value As Integer)
            _RecurrenceInstance = Value
        End Set

    End Property

    Public Property RecurrenceInterval() As Integer
        Get
            Return _RecurrenceInterval
        End Get
        Set(ByVal Value As Integer)
            _RecurrenceInterval = Value
        End Set
    End Property
    ''' <summary>
    ''' NoEndDate does not clear PatternEndDate or Occurrences when set to True, so readers must
    ''' decide which of the three to honor.
    ''' </summary>
    Public Property NoEndDate() As Boolean
        Get
            Return _NoEndDate
        End Get
        Set(ByVal Value As Boolean)
            _NoEndDate = Value
        End Set
    End Property
    Public Property PatternStartDate() As DateTime
        Get
            Return _PatternStartDate
        End Get
        Set(ByVal Value As DateTime)
            _PatternStartDate = Value
        End Set
    End Property

    ''' <summary>
    ''' An unset PatternEndDate reads as DateTime.MinValue. Callers should treat that value as "not
    ''' set" rather than as a real date.
    ''' </summary>
    Public Property PatternEndDate() As DateTime
        Get
            Return _PatternEndDate
        End Get
        Set(ByVal Value As DateTime)
            _PatternEndDate = Value
        End Set
    End Property
    Public Property Occurrences() As Integer
        Get
            Return _Occurrences
        End Get
        Set(ByVal Value As Integer)
            _Occurrences = Value
        End Set
    End Property

    Public Property RecurrenceDayOfMonth() As Integer
        Get
            Return _RecurrenceDayOfMonth
        End Get
        Set(ByVal Value As Integer)
            _RecurrenceDayOfMonth = Value
        End Set
    End Property

    Public Property RecurrenceMonthOfYear() As Integer
        Get
            Return _RecurrenceMonthOfYear
        End Get
        Set(ByVal Value As Integer)
            _RecurrenceMonthOfYear = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the same integer that was last stored, with no bits added or removed.
    ''' </summary>
    Public Property RecurrenceDayOfWeekMask() As Integer
        Get
            Return _RecurrenceDayOfWeekMask
        End Get
        Set(ByVal Value As Integer)
            _RecurrenceDayOfWeekMask = Value
        End Set
    End Property

End Class
