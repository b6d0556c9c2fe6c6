' Stand-in for the host's PriraTo libraries (strings, MIME headers, time zones, vCalendar data);
' written from the plug-in's callers.

Namespace PriraTo

    Public Module modStrings
        Public Function StripTags(ByVal text As String, ByVal flag As Boolean) As String
            Throw New NotImplementedException()
        End Function
    End Module

    Public NotInheritable Class TransferEncoding
        ''' <summary>RFC 2047 encoded-word (base64) when the text is not plain printable ASCII, else the text.</summary>
        Public Shared Function EncodeMIMEHeader(ByVal text As String, ByVal charset As String, ByVal flag1 As Boolean, ByVal flag2 As Boolean) As String
            If String.IsNullOrEmpty(text) OrElse text.All(Function(c) c >= " "c AndAlso c <= "~"c) Then Return text
            Return "=?" & charset & "?B?" & Convert.ToBase64String(System.Text.Encoding.GetEncoding(charset).GetBytes(text)) & "?="
        End Function
    End Class

    Public NotInheritable Class TimeZoneBias
        ''' <summary>True, with bias = minus the zone's UTC offset at that date in minutes, when id names a system zone.</summary>
        Public Shared Function GetTimeZoneBiasById(ByVal [date] As Date, ByVal id As String, ByRef bias As Integer) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class InteropTimeZoneInfo
        Public Property StandardUtcOffset As TimeSpan
        Public Property DaylightUtcOffset As TimeSpan
        ''' <summary>Day of the month on which daylight time starts.</summary>
        Public Property DaylightChangeDay As Integer
        ''' <summary>Day of the month on which standard time starts.</summary>
        Public Property StandardChangeDay As Integer

        Public Function GetDaylightChanges(ByVal year As Integer) As System.Globalization.DaylightTime
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace

Namespace PriraTo.DAVLIB

    Public Class VCalendar
        ''' <summary>The first VEVENT.</summary>
        Public ReadOnly Property Master As VDataSection
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Function AddSection(ByVal name As String, ByVal index As Integer) As VDataSection
            Throw New NotImplementedException()
        End Function

        Public Function Serialise(ByVal flag1 As Boolean, ByVal flag2 As Boolean) As String
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class VDataSection
        Public Sub SetValue(ByVal name As String, ByVal value As String, ByVal parameters As String, ByVal flag1 As Boolean, ByVal flag2 As Boolean)
            Throw New NotImplementedException()
        End Sub

        Public Sub AddValue(ByVal name As String, ByVal value As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Function UnEscapeVDataValue(ByVal text As String) As String
            Throw New NotImplementedException()
        End Function
    End Class

    Public NotInheritable Class VDataUtility
        Public Shared Function FormatVDataDate(ByVal [date] As Date, ByVal allDay As Boolean, ByVal offsetMinutes As Long, ByVal local As Boolean) As String
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
