' Stand-in for the DDay.iCal library (not served on NuGet): its serializer, as 024's ICalController
' calls it (SerializerFactory.Build(...) as IStringSerializer, SerializeToString). Writes an RFC 5545
' VCALENDAR with the local VTIMEZONE (when added) and each VEVENT's UID, summary, description,
' created date, start and end.
Imports System.Globalization
Imports System.Text

Namespace DDay.iCal.Serialization

    Public Class SerializationContext
    End Class

    Public Interface IStringSerializer
        Function SerializeToString(obj As Object) As String
    End Interface

    Namespace iCalendar
        Public Class SerializerFactory
            Public Function Build(objectType As Type, context As SerializationContext) As Object
                If GetType(Global.DDay.iCal.iCalendar).IsAssignableFrom(objectType) Then Return New iCalendarSerializer()
                Return Nothing
            End Function
        End Class

        Public Class iCalendarSerializer
            Implements IStringSerializer

            Public Function SerializeToString(obj As Object) As String Implements IStringSerializer.SerializeToString
                Dim cal = CType(obj, Global.DDay.iCal.iCalendar)
                Dim sb As New StringBuilder
                Dim add = Sub(line As String) sb.Append(line).Append(vbCrLf)
                add("BEGIN:VCALENDAR")
                add("VERSION:2.0")
                add("PRODID:-//DDay.iCal stand-in//EN")
                Dim tzParam As String = String.Empty
                If cal.TimeZone IsNot Nothing Then
                    Dim offset = cal.TimeZone.BaseUtcOffset
                    Dim sOffset = If(offset < TimeSpan.Zero, "-", "+") & offset.Duration().ToString("hhmm")
                    tzParam = ";TZID=" & cal.TimeZone.Id
                    add("BEGIN:VTIMEZONE")
                    add("TZID:" & cal.TimeZone.Id)
                    add("BEGIN:STANDARD")
                    add("DTSTART:19700101T000000")
                    add("TZOFFSETFROM:" & sOffset)
                    add("TZOFFSETTO:" & sOffset)
                    add("END:STANDARD")
                    add("END:VTIMEZONE")
                End If
                For Each ev In cal.Events
                    add("BEGIN:VEVENT")
                    If ev.UID IsNot Nothing Then add("UID:" & Escape(ev.UID))
                    If ev.Summary IsNot Nothing Then add("SUMMARY:" & Escape(ev.Summary))
                    If ev.Description IsNot Nothing Then add("DESCRIPTION:" & Escape(ev.Description))
                    If ev.Created IsNot Nothing Then add("CREATED" & tzParam & ":" & ToText(ev.Created.Local))
                    add("DTSTART" & tzParam & ":" & ToText(ev.Start))
                    add("DTEND" & tzParam & ":" & ToText(ev.End))
                    add("END:VEVENT")
                Next
                add("END:VCALENDAR")
                Return sb.ToString()
            End Function

            Private Shared Function ToText(d As Date) As String
                Return d.ToString("yyyyMMdd'T'HHmmss", CultureInfo.InvariantCulture)
            End Function

            Private Shared Function Escape(s As String) As String
                Return s.Replace("\", "\\").Replace(";", "\;").Replace(",", "\,").Replace(vbCrLf, "\n").Replace(vbLf, "\n")
            End Function
        End Class
    End Namespace
End Namespace
