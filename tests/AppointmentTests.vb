Imports System.IO
Imports CylaTia.Migration.Exchange
Imports CylaTia.Protocols.EWS
Imports Microsoft.Exchange.WebServices.Data
Imports Xunit

''' <summary>Job 7: appointments become store items with their properties and vCalendar.</summary>
Public Class AppointmentTests

    ''' <summary>
    ''' Reads every .CAL file in the calendar folder and picks the one whose subject line matches in
    ''' full; the trailing newline keeps a subject from matching a longer subject that begins with
    ''' it, and Single throws when no file or more than one file matches.
    ''' </summary>
    Private Shared Function Appointment(ByVal Harness As Harness, ByVal Subject As String) As String
        Return Directory.GetFiles(Harness.Folder("Calendar"), "*.CAL").Select(AddressOf File.ReadAllText).Single(Function(text) text.Contains("PR_SUBJECT: " & Subject & Environment.NewLine))
    End Function

    <Fact>
    Public Sub AppointmentsBecomeStoreItemsWithTheirPropertiesAndVCalendar()
        Dim harness As New Harness()
        harness.Migrate("alice", "alice-pw")
        ' Apart from the folder.class marker, each file must be named by 32 uppercase hex digits
        ' with the .CAL extension.
        Assert.All(Directory.GetFiles(harness.Folder("Calendar")).Where(Function(file) Not file.EndsWith("folder.class")), Sub(file) Assert.Matches("^[0-9A-F]{32}\.CAL$", Path.GetFileName(file)))

        Dim review As String = Appointment(harness, "Budget review")
        ' Store dates are UTC in month/day/year form, while the vCalendar keeps local time with
        ' its zone: 09:00 in Berlin in December (UTC+1) is stored as 08:00. The attendee line
        ' breaks after 75 characters, so ".com" continues on a new line that starts with one
        ' space.
        For Each expected As String In {"PR_START_DATE: 12/17/2026 08:00:00", "PR_END_DATE: 12/17/2026 09:00:00", "PR_START_DATE_TIMEZONE_NAME: Europe/Berlin",
                                        "PR_BODY: Agenda: budget & plans", "PR_BNP_AppointmentUID: a1@example.com", "PR_LOCATION: Room 1", "PR_BNP_IsRecurring: False",
                                        "DTSTART;TZID=Europe/Berlin:20261217T090000", "ORGANIZER;CN=""Alice"":mailto:alice@example.com",
                                        "ATTENDEE;CN=""Bob"";ROLE=REQ-PARTICIPANT;PARTSTAT=ACCEPTED:mailto:bob@example" & vbCrLf & " .com"}
            Assert.Contains(expected, review)
        Next
        Assert.DoesNotContain("legacy", review)

        ' The recurring series keeps its pattern as separate properties, and its first start,
        ' 09:00 Berlin time on Monday 4 January 2027, is again stored as 08:00.
        Dim weekly As String = Appointment(harness, "Weekly sync")
        For Each expected As String In {"PR_START_DATE: 01/04/2027 08:00:00", "PR_BNP_IsRecurring: True", "PR_BNP_RecurrencePattern: Weekly",
                                        "PR_BNP_RecurrenceDaysOfWeek: Monday Wednesday", "PR_BNP_RecurrenceInterval: 1", "PR_BNP_RecurrenceRange: Numbered",
                                        "PR_BNP_RecurrenceNumberOfOccurrences: 10", "PR_BNP_RecurrenceStartDate: 01/04/2027 08:00:00"}
            Assert.Contains(expected, weekly)
        Next
        ' Splitting at each event start gives three parts: the calendar header, the series' event
        ' and its single exception.
        Dim events As String() = weekly.Substring(weekly.IndexOf("PR_BNP_vCalendar: ")).Split({"BEGIN:VEVENT" & vbCrLf}, StringSplitOptions.None)
        Assert.Equal(3, events.Length)
        ' The series event holds the rule with its count, an excluded occurrence on Monday 18
        ' January, and the attachment written inline as a folded base64 value.
        For Each expected As String In {"UID:a2@example.com", "DTSTART;TZID=Europe/Berlin:20270104T090000", "RRULE:FREQ=WEEKLY;BYDAY=MO,WE;INTERVAL=1;COUNT=10",
                                        "EXDATE;TZID=Europe/Berlin:20270118T090000", "ATTACH;ENCODING=BASE64;VALUE=BINARY;X-FILENAME=""agenda.txt"":MS4gU3RhdHVzCjI" & vbCrLf & " uIFBsYW5zCg=="}
            Assert.Contains(expected, events(1))
        Next
        ' The exception is keyed by the occurrence's original start in UTC (09:00 Berlin is 08:00Z
        ' on 13 January), moves one hour later for thirty minutes, carries exactly these lines and
        ' closes the calendar.
        Assert.Equal({"RECURRENCE-ID:20270113T080000Z", "UID:a2@example.com", "SUMMARY:Weekly sync (moved)", "DTSTART:20270113T090000Z",
                      "DTEND:20270113T093000Z", "END:VEVENT", "END:VCALENDAR"}, events(2).Trim().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries))

        ' An all-day item is stored from midnight to the next midnight and written with a
        ' date-only DTSTART.
        Dim allDay As String = Appointment(harness, "Christmas Eve")
        For Each expected As String In {"PR_BNP_AllDayEvent: True", "PR_START_DATE: 12/24/2026 00:00:00", "PR_END_DATE: 12/25/2026 00:00:00", "DTSTART;VALUE=DATE:20261224"}
            Assert.Contains(expected, allDay)
        Next
        ' 10:00 in New York in December (UTC-5) is stored as 15:00 UTC, and this item is written
        ' with CLASS:PRIVATE.
        Dim newYork As String = Appointment(harness, "Call with New York")
        For Each expected As String In {"PR_START_DATE: 12/18/2026 15:00:00", "PR_START_DATE_TIMEZONE_NAME: America/New_York", "DTSTART;TZID=America/New_York:20261218T100000", "CLASS:PRIVATE"}
            Assert.Contains(expected, newYork)
        Next
    End Sub

    <Fact>
    Public Sub TheRegistryOptionLogsTheAppointmentsProperties()
        Dim harness As New Harness()
        ' registry.txt in the data directory is written before the run; each of the four calendar
        ' items is then logged with its properties, while contact logging, a separate switch,
        ' stays off.
        File.WriteAllText(Path.Combine(harness.DataDirectory, "registry.txt"), "Services\Migration\Log CAL Properties=1" & vbLf)
        Dim log As String = harness.Migrate("alice", "alice-pw")
        Assert.Equal(4, Text.RegularExpressions.Regex.Matches(log, "Importing appointment:").Count)
        Assert.Contains("Property name: Subject : Budget review", log)
        Assert.DoesNotContain("Importing contact:", log)
    End Sub

    <Fact>
    Public Sub RecurrenceRangeIsOpenNumberedOrEndsOnTheLastSecondOfItsDay()
        ' range goes in as Nothing and comes back set, so the method assigns its argument; each
        ' later call replaces it with the range type that fits the current criteria. With neither
        ' a count nor an end date, the range is open and starts on the pattern's start date.
        Dim range As RecurrenceRangeBaseType = Nothing
        Dim item As New CalendarItemType() With {.StartTimeZone = New TimeZoneDefinitionType() With {.Id = "America/New_York"}, .Start = New Date(2027, 1, 4, 9, 0, 0)}
        Dim series As New Appointment() With {.Recurrence = New Recurrence.DailyPattern() With {.StartDate = New Date(2027, 1, 4)}}

        AppointmentMigrator.SetRecurrenceEndCriteria(series, range, item)
        Assert.IsType(Of NoEndRecurrenceRangeType)(range)
        Assert.Equal(New Date(2027, 1, 4), range.StartDate)

        ' A count without an end date is numbered, not open.
        series.Recurrence.NumberOfOccurrences = 10
        AppointmentMigrator.SetRecurrenceEndCriteria(series, range, item)
        Assert.Equal(10, CType(range, NumberedRecurrenceRangeType).NumberOfOccurrences)

        ' When a count and an end date are both set, the count still decides.
        series.Recurrence.EndDate = New Date(2027, 2, 3)
        AppointmentMigrator.SetRecurrenceEndCriteria(series, range, item)
        Assert.Equal(10, CType(range, NumberedRecurrenceRangeType).NumberOfOccurrences)

        ' A count of zero selects the end-date range but leaves the end date as given, midnight on
        ' 2027-02-03; only a missing count moves it.
        series.Recurrence.NumberOfOccurrences = 0
        AppointmentMigrator.SetRecurrenceEndCriteria(series, range, item)
        Assert.Equal(New Date(2027, 2, 3), CType(range, EndDateRecurrenceRangeType).EndDate)

        ' Without a count the end moves by the zone's bias (New York: 05:00), then to the last second of that day.
        series.Recurrence.NumberOfOccurrences = Nothing
        AppointmentMigrator.SetRecurrenceEndCriteria(series, range, item)
        Assert.Equal(New Date(2027, 2, 3, 23, 59, 59), CType(range, EndDateRecurrenceRangeType).EndDate)
        ' Only the end moves by the zone's bias; the start date stays as it was.
        Assert.Equal(New Date(2027, 1, 4), range.StartDate)
    End Sub

    <Fact>
    Public Sub ZoneDefinitionsHaveAStandardPeriodAndADaylightPeriodWithItsTransitionsWhereTheZoneHasOne()
        Dim berlin As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById("Europe/Berlin")
        ' Takes the Berlin rule in force now, so the expected daylight bias and transition months
        ' follow the system's current zone data.
        Dim current As TimeZoneInfo.AdjustmentRule = berlin.GetAdjustmentRules().Single(Function(r) Now > r.DateStart AndAlso Now < r.DateEnd)
        Dim zone As TimeZoneDefinitionType = Nothing
        Dim migrator As New AppointmentMigrator()

        ' Bias is the negated UTC offset in minutes: Berlin (UTC+1) gives -PT60M, and a UTC-5 zone
        ' gives PT300M.
        migrator.PopulateEWSTimezoneFromSystemTimeZone(zone, berlin)
        Assert.Equal("Europe/Berlin", zone.Id)
        Assert.Equal({"Std -PT60M", "Dlt -PT" & (60 + current.DaylightDelta.TotalMinutes) & "M"}, zone.Periods.Select(Function(p) p.Id & " " & p.Bias))
        ' The single transition group switches to daylight at the rule's start transition and back
        ' to standard at its end, each with its offset text and month; the top-level transition
        ' list has one entry, whose target is "0".
        Assert.Equal({"Dlt " & AppointmentMigrator.FormatOffsetTextFromTransition(current.DaylightTransitionStart) & " " & current.DaylightTransitionStart.Month,
                      "Std " & AppointmentMigrator.FormatOffsetTextFromTransition(current.DaylightTransitionEnd) & " " & current.DaylightTransitionEnd.Month},
                     zone.TransitionsGroups.Single().Items.Cast(Of RecurringDayTransitionType).Select(Function(t) t.To.Value & " " & t.TimeOffset & " " & t.Month))
        Assert.Equal("0", zone.Transitions.Items.Single().To.Value)

        zone = Nothing
        ' A zone without daylight saving takes its display name as Name and gets one standard
        ' period and an empty transition group.
        migrator.PopulateEWSTimezoneFromSystemTimeZone(zone, TimeZoneInfo.CreateCustomTimeZone("Test/Standard", TimeSpan.FromHours(-5), "Standard zone", "Standard"))
        Assert.Equal({"Test/Standard", "Standard zone"}, {zone.Id, zone.Name})
        Assert.Equal({"Std PT300M"}, zone.Periods.Select(Function(p) p.Id & " " & p.Bias))
        Assert.Empty(zone.TransitionsGroups.Single().Items)

        ' A fixed-date rule at 02:30:15 gives PT2H30M15.0S. Under German culture the decimal
        ' separator is a comma, so this checks that the seconds use a period regardless of
        ' culture. The Finally block restores the culture for later code on this thread.
        Dim transition As TimeZoneInfo.TransitionTime = TimeZoneInfo.TransitionTime.CreateFixedDateRule(New Date(1, 1, 1, 2, 30, 15), 4, 1)
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal("PT2H30M15.0S", AppointmentMigrator.FormatOffsetTextFromTransition(transition))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

End Class
