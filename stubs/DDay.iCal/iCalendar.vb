' Stand-in for the DDay.iCal library (not served on NuGet). Written from the calls in
' 001 OtherCalendars.vb: load an .ics file, expand the events' occurrences in a date range
' (DTSTART/DTEND/DURATION, RRULE FREQ/INTERVAL/COUNT/UNTIL/BYDAY, EXDATE) and read each event's
' organizer, UID, created date, summary and description. Times with a TZID are taken as local time.
' Also the writer side 024's ICalController calls: iCalendar.Create, AddLocalTimeZone, Event.End and
' the Serialization types (Serialization.vb).
Imports System.Globalization
Imports System.IO

Namespace DDay.iCal

    Public Interface IDateTime
        ReadOnly Property Local As Date
    End Interface

    Public Class iCalDateTime
        Implements IDateTime
        Public Sub New(value As Date)
            Local = value
        End Sub
        Public ReadOnly Property Local As Date Implements IDateTime.Local
        Public Shared Widening Operator CType(value As iCalDateTime) As Date
            Return value.Local
        End Operator
    End Class

    Public Class Period
        Public Property StartTime As IDateTime
        Public Property EndTime As IDateTime
    End Class

    Public Class Organizer
        Public Property CommonName As String
        Public Property Value As String
    End Class

    Public Interface IRecurringComponent
        ReadOnly Property UID As String
        ReadOnly Property Summary As String
        ReadOnly Property Description As String
        ReadOnly Property Organizer As Organizer
        ReadOnly Property Created As IDateTime
    End Interface

    Public Class Occurrence
        Public Property Period As Period
        Public Property Source As IRecurringComponent
    End Class

    Public Interface IICalendarCollection
        Function GetOccurrences(startTime As Date, endTime As Date) As IList(Of Occurrence)
    End Interface

    ''' <summary>A VEVENT with its own recurrence rule.</summary>
    Public Class [Event]
        Implements IRecurringComponent
        Public Property UID As String Implements IRecurringComponent.UID
        Public Property Summary As String Implements IRecurringComponent.Summary
        Public Property Description As String Implements IRecurringComponent.Description
        Public Property Organizer As Organizer Implements IRecurringComponent.Organizer
        Public Property Created As IDateTime Implements IRecurringComponent.Created
        Public Property Start As Date
        Public Property Duration As TimeSpan
        ''' <summary>DTEND: set after Start, it fixes the Duration.</summary>
        Public Property [End] As Date
            Get
                Return Start.Add(Duration)
            End Get
            Set(value As Date)
                Duration = value - Start
            End Set
        End Property
        Public Property RRule As Dictionary(Of String, String)
        Public ReadOnly Property ExDates As New List(Of Date)

        Public Function GetOccurrences(startTime As Date, endTime As Date) As IList(Of Occurrence)
            Dim list As New List(Of Occurrence)
            Dim freq As String = Nothing, interval As Integer = 1, count As Integer = Integer.MaxValue
            Dim untilDate As Date = Date.MaxValue, byDay As String() = Nothing
            If RRule IsNot Nothing Then
                RRule.TryGetValue("FREQ", freq)
                If RRule.ContainsKey("INTERVAL") Then interval = Math.Max(1, CInt(RRule("INTERVAL")))
                If RRule.ContainsKey("COUNT") Then count = CInt(RRule("COUNT"))
                If RRule.ContainsKey("UNTIL") Then untilDate = ParseDate(RRule("UNTIL"), Nothing)
                If RRule.ContainsKey("BYDAY") Then byDay = RRule("BYDAY").Split(","c)
            End If
            Dim n As Integer = 0, i As Integer = 0
            Do
                Dim starts As New List(Of Date)
                Select Case freq
                    Case "DAILY" : starts.Add(Start.AddDays(i * interval))
                    Case "WEEKLY"
                        Dim weekStart As Date = Start.AddDays(7 * i * interval)
                        If byDay Is Nothing Then
                            starts.Add(weekStart)
                        Else
                            For d As Integer = 0 To 6
                                Dim dt As Date = weekStart.AddDays(d)
                                If Array.IndexOf(byDay, dt.DayOfWeek.ToString().Substring(0, 2).ToUpperInvariant()) >= 0 Then starts.Add(dt)
                            Next
                        End If
                    Case "MONTHLY" : starts.Add(Start.AddMonths(i * interval))
                    Case "YEARLY" : starts.Add(Start.AddYears(i * interval))
                    Case Else : If i = 0 Then starts.Add(Start)
                End Select
                If starts.Count = 0 Then Exit Do
                For Each s As Date In starts
                    If s < Start Then Continue For
                    If s > untilDate OrElse n >= count OrElse s > endTime Then Return list
                    n += 1
                    If s >= startTime AndAlso Not ExDates.Contains(s) Then
                        list.Add(New Occurrence() With {.Source = Me, .Period = New Period() With {
                            .StartTime = New iCalDateTime(s), .EndTime = New iCalDateTime(s.Add(Duration))}})
                    End If
                Next
                i += 1
            Loop While freq IsNot Nothing
            Return list
        End Function
    End Class

    Public Class iCalendar
        Public ReadOnly Property Events As New List(Of [Event])
        ''' <summary>The time zone AddLocalTimeZone adds (VTIMEZONE); Nothing when none was added.</summary>
        Public Property TimeZone As TimeZoneInfo

        Public Function Create(Of T As {[Event], New})() As T
            Dim ev As New T
            Events.Add(ev)
            Return ev
        End Function

        Public Sub AddLocalTimeZone()
            TimeZone = TimeZoneInfo.Local
        End Sub

        ''' <summary>Reads every VCALENDAR of an .ics file (RFC 5545 text).</summary>
        Public Shared Function LoadFromFile(path As String) As IICalendarCollection
            Dim result As New iCalendarCollection
            Dim cal As iCalendar = Nothing, ev As [Event] = Nothing, depth As Integer = 0
            Dim endDate As Date? = Nothing, allDay As Boolean
            For Each line As String In Unfold(File.ReadAllLines(path))
                Dim colon As Integer = IndexOfValueColon(line)
                If colon < 0 Then Continue For
                Dim head As String() = line.Substring(0, colon).Split(";"c)
                Dim name As String = head(0).ToUpperInvariant(), value As String = line.Substring(colon + 1)
                If name = "BEGIN" Then
                    If value = "VCALENDAR" Then cal = New iCalendar : result.Add(cal)
                    If value = "VEVENT" AndAlso cal IsNot Nothing Then ev = New [Event] : endDate = Nothing : depth = 0 : allDay = False Else If ev IsNot Nothing Then depth += 1
                    Continue For
                End If
                If name = "END" Then
                    If ev IsNot Nothing AndAlso depth > 0 Then
                        depth -= 1
                    ElseIf ev IsNot Nothing AndAlso value = "VEVENT" Then
                        If endDate.HasValue Then ev.Duration = endDate.Value - ev.Start
                        If allDay AndAlso ev.Duration = TimeSpan.Zero Then ev.Duration = TimeSpan.FromDays(1)
                        cal.Events.Add(ev) : ev = Nothing
                    End If
                    Continue For
                End If
                If ev Is Nothing OrElse depth > 0 Then Continue For
                Select Case name
                    Case "UID" : ev.UID = value
                    Case "SUMMARY" : ev.Summary = Unescape(value)
                    Case "DESCRIPTION" : ev.Description = Unescape(value)
                    Case "DTSTART" : ev.Start = ParseDate(value, head) : allDay = value.Length = 8
                    Case "DTEND" : endDate = ParseDate(value, head)
                    Case "DURATION" : ev.Duration = ParseDuration(value)
                    Case "CREATED" : ev.Created = New iCalDateTime(ParseDate(value, head))
                    Case "EXDATE" : For Each v In value.Split(","c) : ev.ExDates.Add(ParseDate(v, head)) : Next
                    Case "RRULE"
                        ev.RRule = New Dictionary(Of String, String)
                        For Each part In value.Split(";"c)
                            Dim kv = part.Split("="c)
                            If kv.Length = 2 Then ev.RRule(kv(0).ToUpperInvariant()) = kv(1).ToUpperInvariant()
                        Next
                    Case "ORGANIZER"
                        ev.Organizer = New Organizer() With {.Value = value}
                        For Each p In head
                            If p.ToUpperInvariant().StartsWith("CN=") Then ev.Organizer.CommonName = p.Substring(3).Trim(""""c)
                        Next
                End Select
            Next
            Return result
        End Function

        Private Shared Iterator Function Unfold(lines As String()) As IEnumerable(Of String)
            Dim current As String = Nothing
            For Each l In lines
                If l.Length > 0 AndAlso (l(0) = " "c OrElse l(0) = ControlChars.Tab) AndAlso current IsNot Nothing Then
                    current &= l.Substring(1)
                Else
                    If current IsNot Nothing Then Yield current
                    current = l
                End If
            Next
            If current IsNot Nothing Then Yield current
        End Function

        ' The first colon outside a quoted parameter value ends the property name and parameters.
        Private Shared Function IndexOfValueColon(line As String) As Integer
            Dim quoted As Boolean
            For i As Integer = 0 To line.Length - 1
                If line(i) = """"c Then quoted = Not quoted
                If line(i) = ":"c AndAlso Not quoted Then Return i
            Next
            Return -1
        End Function

        Private Shared Function Unescape(s As String) As String
            Return s.Replace("\n", vbLf).Replace("\N", vbLf).Replace("\,", ",").Replace("\;", ";").Replace("\\", "\")
        End Function

        Private Shared Function ParseDuration(s As String) As TimeSpan
            Dim m = Text.RegularExpressions.Regex.Match(s.ToUpperInvariant(), "^([+-])?P(?:(\d+)W)?(?:(\d+)D)?(?:T(?:(\d+)H)?(?:(\d+)M)?(?:(\d+)S)?)?$")
            If Not m.Success Then Return TimeSpan.Zero
            Dim g = Function(i As Integer) If(m.Groups(i).Success, CInt(m.Groups(i).Value), 0)
            Dim t As New TimeSpan(g(2) * 7 + g(3), g(4), g(5), g(6))
            Return If(m.Groups(1).Value = "-", t.Negate(), t)
        End Function
    End Class

    Public Class iCalendarCollection
        Inherits List(Of iCalendar)
        Implements IICalendarCollection

        Public Function GetOccurrences(startTime As Date, endTime As Date) As IList(Of Occurrence) Implements IICalendarCollection.GetOccurrences
            Dim list As New List(Of Occurrence)
            For Each c In Me
                For Each e In c.Events
                    list.AddRange(e.GetOccurrences(startTime, endTime))
                Next
            Next
            Return list.OrderBy(Function(o) o.Period.StartTime.Local).ToList()
        End Function
    End Class

    Module DateParsing
        ''' <summary>DATE (yyyyMMdd) or DATE-TIME (yyyyMMddTHHmmss, Z = UTC); the result is local time.</summary>
        Friend Function ParseDate(value As String, head As String()) As Date
            value = value.Trim()
            If value.Length = 8 Then Return Date.ParseExact(value, "yyyyMMdd", CultureInfo.InvariantCulture)
            Dim utc As Boolean = value.EndsWith("Z")
            Dim d As Date = Date.ParseExact(value.TrimEnd("Z"c), "yyyyMMdd'T'HHmmss", CultureInfo.InvariantCulture)
            Return If(utc, DateTime.SpecifyKind(d, DateTimeKind.Utc).ToLocalTime(), d)
        End Function
    End Module
End Namespace
