' Adapts the ICalendar contract to the monthly view of a reminder form, so shared reminder logic
' can drive that view without knowing how it is drawn. Most members hand the call to a method on
' the stored frmReminder. Others call JavaScript functions in its webWeekCalendar browser control
' through Document.InvokeScript. The form passed to the constructor is the only state kept, and
' every delegating member depends on it. Most members catch exceptions and pass them to LogData
' instead of letting them reach the caller.
Imports System.Windows.Forms
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Common
Imports BELREDOR.OMDB


Public Class MonthlyCalendar : Implements ICalendar

    ''' <summary>
    ''' Set once by the constructor; members read it without a null check.
    ''' </summary>
    Property CalendarForm As frmReminder

    Sub New(ByVal calForm As frmReminder)
        CalendarForm = calForm
    End Sub

    ''' <summary>
    ''' Always False, which marks this implementation as the month view rather than a day view.
    ''' </summary>
    Public Function IsDayView() As Boolean Implements ICalendar.IsDayView
        Return False
    End Function

    Public Sub DisplayEvent() Implements ICalendar.DisplayEvent
        Try
            CalendarForm.DisplayEvent(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function IsEventSelected() As Boolean Implements ICalendar.IsEventSelected
        Try
            Return CalendarForm.IsEventSelected()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Makes the same DeleteMeeting call as DeleteEvent, so both interface members act alike here.
    ''' </summary>
    Public Sub ClearEventByID(ByVal eventID As Long, ByVal eventType As Short) Implements ICalendar.ClearEventByID
        Try
            CalendarForm.DeleteMeeting(eventID, eventType)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function GetEventID() As Long Implements ICalendar.GetEventID
        Try
            Return CalendarForm.GetMeetingID()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Calls the add-reminder form's month-specific update method instead of going through
    ''' CalendarForm.
    ''' </summary>
    Public Sub UpdateReminder(ByVal frm As frmAddReminder) Implements ICalendar.UpdateReminder
        Try
            frm.UpdateReminderInMonthlyCalendar()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub DeleteEvent(ByVal eventID As Long, ByVal eventType As Short) Implements ICalendar.DeleteEvent
        Try
            CalendarForm.DeleteMeeting(eventID, eventType)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function GetSelectedEventText() As String Implements ICalendar.GetSelectedEventText
        Try
            Return CalendarForm.GetMeetingText()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Sub AddMeetings(ByVal eveList As System.Collections.Generic.List(Of Reminder)) Implements ICalendar.AddMeetings
        Try
            CalendarForm.UpdateCalendarMonthView(eveList)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ClearEventCompleted() Implements ICalendar.ClearEventCompleted
        Try
            CalendarForm.DeleteEventCompleted()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a fixed -1, because this view keeps no row index to set.
    ''' </summary>
    Public Function GetAndSetRowIndex() As Short Implements ICalendar.SetRowIndex
        Return -1
    End Function

    Public Function GetSelReminderDate() As String Implements ICalendar.GetSelReminderDate
        Try
            ' Asks the page script for the active event's date as text.
            Dim dateValue As String = CStr(CalendarForm.webWeekCalendar.Document.InvokeScript("getactiveeventdate"))
            Dim selDate As Date = Now.Date
            ' With no active event, falls back to the form's WcStartDate.
            If String.IsNullOrEmpty(dateValue) = True Then
                selDate = CalendarForm.WcStartDate
            Else
                selDate = CDate(dateValue).Date
            End If

            ' Past dates are raised to the current moment, time of day included. For example, an
            ' active event dated yesterday yields Now, not yesterday.
            If selDate < Now.Date Then selDate = Now

            Return ConvertFullDate(selDate)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return String.Empty
    End Function

    Public Function GetEventType() As Short Implements ICalendar.GetEventType
        Try
            Return CalendarForm.GetWeeklyEventType()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The event type arrives as text and is turned into a Short with Val. For example, "2" becomes
    ''' 2 and non-numeric text becomes 0. The form maps the ID and type to the element ID that the
    ''' script selects.
    ''' </summary>
    Public Sub SelectRow(ByVal eventID As Long, ByVal eventType As String) Implements ICalendar.SelectRow
        Try
            CalendarForm.webWeekCalendar.Document.InvokeScript("selecteventinweek",
                                                New String() {CalendarForm.GetEventDivID(eventID, CShort(Val(eventType)))})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ignores both arguments and clears every selection in the page, but only while the browser
    ''' control is still undisposed.
    ''' </summary>
    Public Sub UnselectRow(ByVal eventID As Long, ByVal eventType As String) Implements ICalendar.UnselectRow
        Try
            If CalendarForm.webWeekCalendar.IsDisposed = False Then
                CalendarForm.webWeekCalendar.Document.InvokeScript("deselectallevent")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function IsScrollShowingInList() As Object Implements ICalendar.IsScrollShowingInList
        ' Returns the script's raw result without converting it.
        Return CalendarForm.webWeekCalendar.Document.InvokeScript("checkscrollbarexists")
    End Function

    Public Sub FocusList() Implements ICalendar.FocusList
    End Sub

    ''' <summary>
    ''' Passes the event type text on unchanged, unlike SelectRow, which converts it.
    ''' </summary>
    Public Sub DismissEvent(ByVal eventID As Long, ByVal eventType As String) Implements ICalendar.DismissEvent
        Try
            CalendarForm.DismissMonthlyEvent(eventID, eventType)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
