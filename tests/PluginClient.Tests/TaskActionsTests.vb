Imports BELREDOR.Plugin
Imports Xunit

Public Class TaskActionsTests
    <Fact>
    Public Sub MakeTaskKey_NamesTheTypeBySourceAndTrimTaskKeyReadsItBack()
        Assert.Equal("Meeting_17_3", TaskActions.MakeTaskKey(TaskActions.PLUGIN_IDENTIFIER, "17", "7", 3))
        Assert.Equal("Reminder_17_0", TaskActions.MakeTaskKey(TaskActions.PLUGIN_IDENTIFIER, "17", "1"))
        Assert.Equal("Leave_8_0", TaskActions.MakeTaskKey(TaskActions.LE_PLUGIN_ID, "8"))
        Dim remoteServerID As Long
        Assert.Equal(42L, TaskActions.TrimTaskKey(TaskActions.MakeTaskKey("", "42", "", 5), remoteServerID))
        Assert.Equal(5L, remoteServerID)
    End Sub

    <Fact>
    Public Sub Weekdays_LeavesOutNonWorkingDaysAndHolidays()
        Dim cal As New CalendarSettings With {.NonWorkingDays = {"Saturday", "sunday"}}
        cal.Holidays.Add(New HolidaysArgs With {.HolidayDate = "2026-12-16"})
        Dim startHoliday, endHoliday As Boolean
        ' Monday 14 to Sunday 20 December 2026: five weekdays, one of them (Wednesday) a holiday.
        Assert.Equal(4S, LeaveActions.Weekdays(cal, #12/14/2026#, #12/20/2026#, startHoliday, endHoliday))
        Assert.False(startHoliday)
        Assert.True(endHoliday)
    End Sub
End Class
