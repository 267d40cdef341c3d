Imports System.IO
Imports System.Threading
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Reminders
Imports Xunit

Public Class OtherCalendarsTests
    ' An .ics file added as an other calendar (by its file URL) is read into month events: one per
    ' occurrence of its recurring event, with the organizer, summary and description.
    <Fact>
    Public Sub IcsFileIsReadIntoEvents()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "cal-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim ics As String = Path.Combine(dir, "team.ics")
        Dim monday As Date = Date.Today.AddDays(-((Date.Today.DayOfWeek + 6) Mod 7))
        IO.File.WriteAllText(ics, String.Join(vbCrLf, "BEGIN:VCALENDAR", "BEGIN:VEVENT", "UID:standup-1",
            "SUMMARY:Stand-up", "DESCRIPTION:Daily\, short", "ORGANIZER;CN=Ann Lee:mailto:ann@example.com",
            "DTSTART:" & monday.ToString("yyyyMMdd") & "T090000", "DTEND:" & monday.ToString("yyyyMMdd") & "T091500",
            "RRULE:FREQ=DAILY;COUNT=3", "END:VEVENT", "END:VCALENDAR", ""))

        ModRemind.APP_TEMP_PATH = dir
        Dim received As List(Of Reminder) = Nothing
        Dim done As New ManualResetEvent(False)
        Dim handler As EventHandlers.UserLeavesEventHandler =
            Sub(lst, completed)
                If lst IsNot Nothing AndAlso lst.Count > 0 Then received = lst : done.Set()
            End Sub
        AddHandler EventHandlers.UserLeaves, handler
        Try
            OtherCalendars.GetThreadEvents(monday, monday.AddDays(6))
            SpinWait.SpinUntil(Function() ModRemind.OTHER_CALENDAR_EVENTS IsNot Nothing, 5000)
            OtherCalendars.RefreshICSFile(New UserCalendarDetailArgs With {.Key = "other1", .URL = New Uri(ics).AbsoluteUri, .IsActive = True, .Color = "#E91E63"})
            Assert.True(done.WaitOne(10000), "no events were read from the .ics file")
        Finally
            RemoveHandler EventHandlers.UserLeaves, handler
        End Try

        Assert.Equal(3, received.Count)
        Assert.All(received, Sub(r)
                                 Assert.Equal("Stand-up", r.Title)
                                 Assert.Equal("Daily, short", r.Details)
                                 Assert.Equal("Ann Lee", r.ReminderUserName)
                                 Assert.Equal(CStr(ModRemind.ReminderType.OtherCalendar), r.Type)
                             End Sub)
        Assert.Equal(monday.AddHours(9), received(0).StartTime)
        Assert.Equal(monday.AddDays(2).AddHours(9).AddMinutes(15), received(2).EndTime)
        Assert.Equal("other1", received(0).HostIp)
    End Sub

    ' A timed event that starts at midnight keeps its end on its own day.
    <Fact>
    Public Sub EventFromMidnightEndsOnItsDay()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "cal-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim ics As String = Path.Combine(dir, "night.ics")
        IO.File.WriteAllText(ics, String.Join(vbCrLf, "BEGIN:VCALENDAR", "BEGIN:VEVENT", "UID:backup-1", "SUMMARY:Backup",
            "DTSTART:" & Date.Today.ToString("yyyyMMdd") & "T000000", "DTEND:" & Date.Today.ToString("yyyyMMdd") & "T013000", "END:VEVENT", "END:VCALENDAR", ""))

        ModRemind.APP_TEMP_PATH = dir
        Dim received As List(Of Reminder) = Nothing
        Dim done As New ManualResetEvent(False)
        Dim handler As EventHandlers.UserLeavesEventHandler =
            Sub(lst, completed)
                If lst IsNot Nothing AndAlso lst.Any(Function(r) r.HostIp = "night1") Then received = lst.Where(Function(r) r.HostIp = "night1").ToList() : done.Set()
            End Sub
        AddHandler EventHandlers.UserLeaves, handler
        Try
            OtherCalendars.GetThreadEvents(Date.Today, Date.Today)
            SpinWait.SpinUntil(Function() ModRemind.OTHER_CALENDAR_EVENTS IsNot Nothing, 5000)
            OtherCalendars.RefreshICSFile(New UserCalendarDetailArgs With {.Key = "night1", .URL = New Uri(ics).AbsoluteUri, .IsActive = True, .Color = "#E91E63"})
            Assert.True(done.WaitOne(10000), "no events were read from the .ics file")
        Finally
            RemoveHandler EventHandlers.UserLeaves, handler
        End Try

        Assert.Equal({Date.Today, Date.Today.AddMinutes(90)}, {received.Single().StartTime, received.Single().EndTime})
    End Sub
End Class
