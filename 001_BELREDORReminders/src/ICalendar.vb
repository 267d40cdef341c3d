' Declares what every calendar view must offer the reminder form. Reminders are loaded in lists,
' then selected, dismissed, cleared or deleted by event ID and event type. A remote server ID,
' which defaults to 0, tells apart events that share an ID.
Imports DDay.iCal

''' <summary>
''' Common methods to all calendar type
''' </summary>
Public Interface ICalendar
    Property CalendarForm As frmReminder
    Function IsDayView() As Boolean
    Sub DisplayEvent()
    Function IsEventSelected() As Boolean
    Sub ClearEventByID(eventID As Long, eventType As Short, Optional remoteServerID As Long = 0)
    Sub ClearEventCompleted()
    Function GetEventID() As Long
    Function GetRemoteServerID() As Long
    Sub AddMeetings(ByVal eveList As List(Of BELREDOR.OMDB.DTO.Reminder), Optional remoteServerID As Long = 0)
    Sub DeleteEvent(eventID As Long, eventType As Short)
    Function GetSelectedEventText() As String
    Function GetAndSetRowIndex() As Int16
    Function GetSelReminderDate() As String
    Function GetEventType() As Short
    ''' <summary>
    ''' Here and in UnselectRow and DismissEvent the event type is a String, whereas ClearEventByID,
    ''' DeleteEvent and GetEventType use Short.
    ''' </summary>
    Sub SelectRow(eventID As Long, eventType As String, Optional remoteServerID As Long = 0)
    Sub UnselectRow(eventID As Long, eventType As String, Optional remoteServerID As Long = 0)
    Function IsScrollShowingInList()
    Sub FocusList()

    Sub DismissEvent(eventID As Long, eventType As String, Optional remoteServerID As Long = 0)
    Sub UpdateReminder(frm As frmAddReminder)
End Interface
