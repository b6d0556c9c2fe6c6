' Stand-in for the host's PriraTo libraries (strings, MIME headers, time zones, vCalendar data);
' written from the plug-in's callers.
Imports System.Text

Namespace PriraTo

    Public Module modStrings
        ''' <summary>The text without its tags; with decode, HTML entities become their characters.</summary>
        Public Function StripTags(ByVal text As String, ByVal decode As Boolean) As String
            Dim result As String = System.Text.RegularExpressions.Regex.Replace(If(text, ""), "<[^>]*>", "").Trim()
            Return If(decode, System.Net.WebUtility.HtmlDecode(result), result)
        End Function
    End Module

    Public NotInheritable Class TransferEncoding
        ''' <summary>RFC 2047 encoded-word (base64) when the text is not plain printable ASCII, else the text.</summary>
        Public Shared Function EncodeMIMEHeader(ByVal text As String, ByVal charset As String, ByVal flag1 As Boolean, ByVal flag2 As Boolean) As String
            If String.IsNullOrEmpty(text) OrElse text.All(Function(c) c >= " "c AndAlso c <= "~"c) Then Return text
            Return "=?" & charset & "?B?" & Convert.ToBase64String(Encoding.GetEncoding(charset).GetBytes(text)) & "?="
        End Function
    End Class

    Public NotInheritable Class TimeZoneBias
        ''' <summary>The system zone of that id, or Nothing.</summary>
        Friend Shared Function FindSystemZone(ByVal id As String) As TimeZoneInfo
            If String.IsNullOrEmpty(id) Then Return Nothing
            Try
                Return TimeZoneInfo.FindSystemTimeZoneById(id)
            Catch ex As TimeZoneNotFoundException
                Return Nothing
            End Try
        End Function

        ''' <summary>True, with bias = minus the zone's UTC offset at that date in minutes, when id names a system zone.</summary>
        Public Shared Function GetTimeZoneBiasById(ByVal [date] As Date, ByVal id As String, ByRef bias As Integer) As Boolean
            Dim zone As TimeZoneInfo = FindSystemZone(id)
            If zone Is Nothing Then Return False
            bias = -CInt(zone.GetUtcOffset([date]).TotalMinutes)
            Return True
        End Function
    End Class

    ''' <summary>A system zone as offsets and this year's daylight changes.</summary>
    Public Class InteropTimeZoneInfo
        Private ReadOnly _Zone As TimeZoneInfo

        Friend Sub New(ByVal zone As TimeZoneInfo)
            _Zone = zone
            StandardUtcOffset = zone.BaseUtcOffset
            Dim changes As System.Globalization.DaylightTime = GetDaylightChanges(Now.Year)
            DaylightUtcOffset = zone.BaseUtcOffset + changes.Delta
            DaylightChangeDay = changes.Start.Day
            StandardChangeDay = changes.End.Day
        End Sub

        Public ReadOnly Property StandardUtcOffset As TimeSpan
        Public ReadOnly Property DaylightUtcOffset As TimeSpan
        ''' <summary>Day of the month on which daylight time starts.</summary>
        Public ReadOnly Property DaylightChangeDay As Integer
        ''' <summary>Day of the month on which standard time starts.</summary>
        Public ReadOnly Property StandardChangeDay As Integer

        ''' <summary>Start and end of daylight time in that year; both MinValue when the zone has none.</summary>
        Public Function GetDaylightChanges(ByVal year As Integer) As System.Globalization.DaylightTime
            For Each rule As TimeZoneInfo.AdjustmentRule In _Zone.GetAdjustmentRules()
                If rule.DaylightDelta <> TimeSpan.Zero AndAlso rule.DateStart.Year <= year AndAlso year <= rule.DateEnd.Year Then
                    Return New System.Globalization.DaylightTime(TransitionDate(rule.DaylightTransitionStart, year), TransitionDate(rule.DaylightTransitionEnd, year), rule.DaylightDelta)
                End If
            Next
            Return New System.Globalization.DaylightTime(Date.MinValue, Date.MinValue, TimeSpan.Zero)
        End Function

        Private Shared Function TransitionDate(ByVal transition As TimeZoneInfo.TransitionTime, ByVal year As Integer) As Date
            Dim day As Integer = transition.Day
            If Not transition.IsFixedDateRule Then
                ' The first such weekday of the month, then the week; week 5 is the last one.
                day = 1 + (transition.DayOfWeek - New Date(year, transition.Month, 1).DayOfWeek + 7) Mod 7 + (transition.Week - 1) * 7
                If day > Date.DaysInMonth(year, transition.Month) Then day -= 7
            End If
            Return New Date(year, transition.Month, day) + transition.TimeOfDay.TimeOfDay
        End Function
    End Class

End Namespace

Namespace PriraTo.DAVLIB

    ''' <summary>A VCALENDAR: its sections in order.</summary>
    Public Class VCalendar
        Private ReadOnly _Sections As New List(Of VDataSection)

        ''' <summary>The first VEVENT.</summary>
        Public ReadOnly Property Master As VDataSection
            Get
                Return _Sections.Find(Function(s) s.Name = "VEVENT")
            End Get
        End Property

        ''' <summary>A new section at index, or at the end for -1.</summary>
        Public Function AddSection(ByVal name As String, ByVal index As Integer) As VDataSection
            Dim section As New VDataSection(name)
            _Sections.Insert(If(index < 0, _Sections.Count, index), section)
            Return section
        End Function

        ''' <summary>The calendar's text, lines longer than 75 characters folded.</summary>
        Public Function Serialise(ByVal flag1 As Boolean, ByVal flag2 As Boolean) As String
            Dim lines As New List(Of String) From {"BEGIN:VCALENDAR", "VERSION:2.0"}
            For Each section As VDataSection In _Sections
                lines.Add("BEGIN:" & section.Name)
                lines.AddRange(section.Lines)
                lines.Add("END:" & section.Name)
            Next
            lines.Add("END:VCALENDAR")
            Dim text As New StringBuilder()
            For Each line As String In lines
                text.Append(line.Substring(0, Math.Min(75, line.Length)))
                For start As Integer = 75 To line.Length - 1 Step 74
                    text.Append(vbCrLf & " ").Append(line.Substring(start, Math.Min(74, line.Length - start)))
                Next
                text.Append(vbCrLf)
            Next
            Return text.ToString()
        End Function
    End Class

    ''' <summary>One section's content lines, "NAME;PARAMETERS:value".</summary>
    Public Class VDataSection
        Friend ReadOnly Name As String
        Private ReadOnly _Names As New List(Of String)
        Private ReadOnly _Values As New List(Of String)

        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Friend ReadOnly Property Lines As IEnumerable(Of String)
            Get
                Return _Names.Select(Function(n, i) n & ":" & _Values(i))
            End Get
        End Property

        ''' <summary>Replaces the value of that name, or adds it.</summary>
        Public Sub SetValue(ByVal name As String, ByVal value As String, ByVal parameters As String, ByVal flag1 As Boolean, ByVal flag2 As Boolean)
            Dim index As Integer = _Names.FindIndex(Function(n) n = name OrElse n.StartsWith(name & ";"))
            ' RFC 5545 3.2.19: a UTC date-time (ending in Z) takes no TZID parameter.
            If value Like "*Z" AndAlso parameters Like "TZID=*" Then parameters = ""
            Dim fullName As String = If(String.IsNullOrEmpty(parameters), name, name & ";" & parameters)
            If index < 0 Then
                AddValue(fullName, value)
            Else
                _Names(index) = fullName
                _Values(index) = value
            End If
        End Sub

        ''' <summary>Adds a value; the name may carry parameters.</summary>
        Public Sub AddValue(ByVal name As String, ByVal value As String)
            _Names.Add(name)
            _Values.Add(value)
        End Sub

        Friend Shared Function EscapeVDataValue(ByVal text As String) As String
            Return text.Replace("\", "\\").Replace(";", "\;").Replace(",", "\,").Replace(vbCrLf, "\n").Replace(vbLf, "\n")
        End Function

        Public Shared Function UnEscapeVDataValue(ByVal text As String) As String
            Return System.Text.RegularExpressions.Regex.Replace(text, "\\([\\;,nN])", Function(m) If(m.Groups(1).Value.ToLowerInvariant() = "n", vbCrLf, m.Groups(1).Value))
        End Function
    End Class

    Public NotInheritable Class VDataUtility
        ''' <summary>yyyyMMdd for all day; else the date shifted by the offset, with Z unless local.</summary>
        Public Shared Function FormatVDataDate(ByVal [date] As Date, ByVal allDay As Boolean, ByVal offsetMinutes As Long, ByVal local As Boolean) As String
            If allDay Then Return [date].ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
            Return [date].AddMinutes(offsetMinutes).ToString("yyyyMMdd'T'HHmmss", Globalization.CultureInfo.InvariantCulture) & If(local, "", "Z")
        End Function
    End Class

End Namespace
