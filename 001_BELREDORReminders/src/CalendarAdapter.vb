' Two adapters put the day view and the week view of one frmReminder form behind the same
' ICalendar interface, so a caller can select, read, clear, dismiss and add events without knowing
' which view is active. DailyCalendar forwards each request to the form's reminder-grid methods
' (dgvReminder). WeeklyCalendar forwards to the form's meeting methods or runs named script
' functions in the page loaded in webWeekCalendar. Both keep only the form reference given to the
' constructor. Most members wrap the form call in Try, log any exception with LogData, and then
' let a function return its type's default value. EventArg is a plain holder for one event's
' identifying fields.
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Common

''' <summary>
''' Day-view adapter: each member maps one ICalendar request onto a day-view method of the form.
''' </summary>
Public Class DailyCalendar
    Implements ICalendar

    ''' <summary>
    ''' Every member reads this reference without a null check, so the form passed to New must be
    ''' set before any call.
    ''' </summary>
    Private _CalendarForm As frmReminder
    Public Property CalendarForm() As frmReminder Implements ICalendar.CalendarForm
        Get
            Return _CalendarForm
        End Get
        Set(ByVal value As frmReminder)
            _CalendarForm = value
        End Set
    End Property

    Public Sub New(ByVal calForm As frmReminder)

        CalendarForm = calForm
    End Sub

    ''' <summary>
    ''' Fixed True; this constant is what tells this adapter apart from WeeklyCalendar, which
    ''' returns False.
    ''' </summary>
    Public Function IsDayView() As Boolean Implements ICalendar.IsDayView
        Return True
    End Function

    Public Sub DisplayEvent() Implements ICalendar.DisplayEvent
        Try
            CalendarForm.DisplayReminder(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' If the form call throws, the error is logged and the function falls through to return False,
    ''' the Boolean default.
    ''' </summary>
    Public Function IsEventSelected() As Boolean Implements ICalendar.IsEventSelected
        Try
            Return CalendarForm.IsRmdExist()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Forwards the id, type and remote server id, which defaults to 0, together with a fixed date
    ''' and a False flag, to the form's clear-by-id routine.
    ''' </summary>
    Public Sub ClearEventByID(ByVal eventID As Long, eventType As Int16, Optional ByVal remoteServerID As Long = 0) Implements ICalendar.ClearEventByID
        Try
            CalendarForm.ClearReminderByReminderID(eventID, #1/1/1900#, eventType, False, remoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' After a logged exception this returns 0, so a caller gets the same value for a failure as
    ''' for an id of 0.
    ''' </summary>
    Public Function GetEventID() As Long Implements ICalendar.GetEventID
        Try
            Return CalendarForm.GetDayViewReminderID()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function GetRemoteServerID() As Long Implements ICalendar.GetRemoteServerID
        Try
            Return CalendarForm.GetDayViewRemoteServerID()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Neither eventID nor eventType is used here; the form clears whichever reminder it currently
    ''' holds.
    ''' </summary>
    Public Sub DeleteEvent(ByVal eventID As Long, eventType As Int16) Implements ICalendar.DeleteEvent
        Try
            CalendarForm.ClearReminder()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function GetSelectedEventText() As String Implements ICalendar.GetSelectedEventText
        Try
            Return CalendarForm.GetSelectedEventText()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Sub AddMeetings(ByVal eveList As List(Of Reminder), Optional ByVal remoteServerID As Long = 0) Implements ICalendar.AddMeetings
        Try
            CalendarForm.UpdateEventInDailyView(eveList, remoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Not wrapped in Try, so an exception from the add-reminder form reaches the caller.
    ''' </summary>
    Public Sub UpdateReminder(frm As frmAddReminder) Implements ICalendar.UpdateReminder
        frm.UpdateReminder()
    End Sub

    ''' <summary>
    ''' Reloads the project menus with the form's own TaskKey, so the key comes from the form and
    ''' not from the caller.
    ''' </summary>
    Public Sub ClearEventCompleted() Implements ICalendar.ClearEventCompleted
        Try
            CalendarForm.LoadProjectMenus(CalendarForm.TaskKey)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function GetAndSetRowIndex() As Int16 Implements ICalendar.GetAndSetRowIndex
        Try
            Return CalendarForm.GetAndSetRowIndex()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function GetSelReminderDate() As String Implements ICalendar.GetSelReminderDate
        Try
            Return CalendarForm.GetDayViewReminderDate()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function GetEventType() As Short Implements ICalendar.GetEventType
        Try
            Return CalendarForm.GetDayEventType()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Sub SelectRow(eventID As Long, eventType As String, Optional remoteServerID As Long = 0) Implements ICalendar.SelectRow

    End Sub

    Public Sub UnselectRow(eventID As Long, eventType As String, Optional remoteServerID As Long = 0) Implements ICalendar.UnselectRow

    End Sub

    ''' <summary>
    ''' Boxes the Visible flag of the grid's child control at index 1; this is not wrapped in Try,
    ''' so a grid with fewer than two child controls makes the indexer throw to the caller.
    ''' </summary>
    Public Function IsScrollShowingInList() As Object Implements ICalendar.IsScrollShowingInList
        Return CalendarForm.dgvReminder.Controls.Item(1).Visible

    End Function

    Public Sub FocusList() Implements ICalendar.FocusList

        Try
            CalendarForm.dgvReminder.Focus()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub DismissEvent(eventID As Long, eventType As String, Optional remoteServerID As Long = 0) Implements ICalendar.DismissEvent
        Try
            CalendarForm.DismissDayEvent(eventID, eventType, remoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class

''' <summary>
''' Week-view adapter: many members call JavaScript functions in webWeekCalendar's document by name,
''' so those names must match the functions defined in the loaded page.
''' </summary>
Public Class WeeklyCalendar
    Implements ICalendar

    Private _CalendarForm As frmReminder
    Public Property CalendarForm() As frmReminder Implements ICalendar.CalendarForm
        Get
            Return _CalendarForm
        End Get
        Set(ByVal value As frmReminder)
            _CalendarForm = value
        End Set
    End Property

    Public Sub New(ByVal calForm As frmReminder)

        CalendarForm = calForm

    End Sub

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

    Public Sub ClearEventByID(ByVal eventID As Long, eventType As Int16, Optional ByVal remoteServerID As Long = 0) Implements ICalendar.ClearEventByID
        Try
            CalendarForm.DeleteMeeting(eventID, eventType, remoteServerID)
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

    Public Function GetRemoteServerID() As Long Implements ICalendar.GetRemoteServerID
        Try
            Return CalendarForm.GetRemoteServerID()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Always passes 0 as the remote server id, whereas ClearEventByID forwards the caller's value
    ''' to the same form method.
    ''' </summary>
    Public Sub DeleteEvent(ByVal eventID As Long, eventType As Int16) Implements ICalendar.DeleteEvent
        Try
            CalendarForm.DeleteMeeting(eventID, eventType, 0)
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

    Public Sub AddMeetings(ByVal eveList As List(Of Reminder), Optional ByVal remoteServerID As Long = 0) Implements ICalendar.AddMeetings
        Try
            CalendarForm.AddEvents(eveList, remoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub UpdateReminder(frm As frmAddReminder) Implements ICalendar.UpdateReminder
        frm.UpdateReminderInWeeklyCalendar()
    End Sub

    Public Sub ClearEventCompleted() Implements ICalendar.ClearEventCompleted
        Try
            CalendarForm.DeleteEventCompleted()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Always returns -1 without consulting the form.
    ''' </summary>
    Public Function GetAndSetRowIndex() As Short Implements ICalendar.GetAndSetRowIndex
        Return -1
    End Function

    Public Function GetSelReminderDate() As String Implements ICalendar.GetSelReminderDate
        Try
            ' The page script returns the active event's date as text; an empty or Nothing result
            ' means no event is active and the week's start date is used instead.
            Dim activeEventDate As String = CalendarForm.webWeekCalendar.Document.InvokeScript("getactiveeventdate")
            Dim dtSel As Date = Now.Date
            If (String.IsNullOrEmpty(activeEventDate)) Then
                dtSel = CalendarForm.WcStartDate
            Else
                ' Parsed with the culture supplied by DATE_CONVERTOR; .Date drops any time part.
                dtSel = ConvertDateString(DATE_CONVERTOR.GetCultureInfo(), activeEventDate).Date
            End If
            ' Dates before today are moved forward to the current moment: if the active event
            ' falls yesterday, dtSel becomes Now, including the time of day, so this method never
            ' returns a past day.
            If (dtSel < Now.Date) Then dtSel = Now
            Return ConvertFullDate(dtSel)
        Catch ex As Exception
            LogData(ex)
        End Try
        ' Reached only after an exception has been logged.
        Return String.Empty
    End Function

    Public Function GetEventType() As Short Implements ICalendar.GetEventType
        Try
            Return CalendarForm.GetWeeklyEventType()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Sub SelectRow(eventID As Long, eventType As String, Optional remoteServerID As Long = 0) Implements ICalendar.SelectRow
        Try
            ' eventType arrives as text and is turned into a Short through Val: "2" gives 2, and
            ' text with no leading number such as "x" gives 0. The form then builds the element id
            ' that the page script selects.
            Me.CalendarForm.webWeekCalendar.Document.InvokeScript("selecteventinweek", New String() {CalendarForm.GetEventDivID(eventID, CShort(Val(eventType)), remoteServerID)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub UnselectRow(eventID As Long, eventType As String, Optional remoteServerID As Long = 0) Implements ICalendar.UnselectRow
        Try
            ' The browser control may already be disposed while the form is closing, so the script
            ' runs only while it still exists. It deselects every event, whatever eventID is
            ' passed.
            If (Not Me.CalendarForm.webWeekCalendar.IsDisposed) Then
                Me.CalendarForm.webWeekCalendar.Document.InvokeScript("deselectallevent")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function IsScrollShowingInList() As Object Implements ICalendar.IsScrollShowingInList
        ' Returns the raw script result as Object without conversion, unlike the day view, which
        ' returns a boxed Boolean.
        Return CalendarForm.webWeekCalendar.Document.InvokeScript("checkscrollbarexists")
    End Function

    Public Sub FocusList() Implements ICalendar.FocusList
        Try
            Me.CalendarForm.webWeekCalendar.Document.InvokeScript("focusbody")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub DismissEvent(eventID As Long, eventType As String, Optional remoteServerID As Long = 0) Implements ICalendar.DismissEvent
        Try
            CalendarForm.DismissWeeklyEvent(eventID, eventType, remoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub PrintTask()

        Console.WriteLine(Me.CalendarForm.webWeekCalendar.Document.Body.InnerHtml)
    End Sub
End Class


''' <summary>
''' Holds one event's date as text, its id, type, title, WeekID and remote server id; it has no
''' behaviour of its own.
''' </summary>
Class EventArg
    Public Property EventDate As String
    Public Property EventID As Long
    Public Property EventType As Short
    Public Property EventTitle As String
    Public Property WeekID As Short
    Public Property RemoteServerID As Long
End Class
