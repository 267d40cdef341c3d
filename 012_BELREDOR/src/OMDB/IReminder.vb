' Declares the data-access contract for reminders. Every member takes an OMRepository as its first
' argument, so the caller supplies the repository on each call. Lookups go by reminder ID, user,
' date or date range, message ID, arg1, or module type plus ID. Updates and deletes mostly go by a
' string key, with other members using message IDs, module or arg1. Lookups by ID, message ID,
' arg1, module or key return one Reminder, while the user- and date-based ones return lists.
Imports BELREDOR.OMDB.DTO

Namespace OMDB
Public Interface IReminder

    Function GetReminders(ByVal omdb As OMRepository, ByVal userID As Long) As List(Of Reminder)
    Function GetReminder(ByVal omdb As OMRepository, ByVal reminderID As Long) As Reminder
    ''' <summary>
    ''' This overload takes a user and a single date and returns a list, unlike the ID overload
    ''' above.
    ''' </summary>
    Function GetReminder(ByVal omdb As OMRepository, ByVal userID As Long, ByVal dt As Date) As List(Of Reminder)
    ''' <summary>
    ''' Range overload: takes DateTime bounds instead of a single Date and also returns a list.
    ''' </summary>
    Function GetReminder(ByVal omdb As OMRepository, ByVal userID As Long, ByVal startDate As DateTime, ByVal endDate As DateTime) As List(Of Reminder)
    Function GetReminderByMessageID(ByVal omdb As OMRepository, ByVal messageID As String) As Reminder
    Function GetReminderByArg1(ByVal omdb As OMRepository, ByVal arg1 As String) As Reminder
    Function GetReminderByModuleID(ByVal omdb As OMRepository, ByVal moduleType As String, ByVal moduleID As Long) As Reminder
    Function GetOfflineReminder(ByVal omdb As OMRepository, ByVal userID As Long) As List(Of Reminder)
    Function GetReminderforDate(ByVal omdb As OMRepository, ByVal userID As Long, ByVal key As String) As Reminder
    Function GetReminderforValue(ByVal omdb As OMRepository, ByVal userID As Long, ByVal key As String) As Reminder
    Function GetActiveReminderCount(ByVal omdb As OMRepository, ByVal userID As Long) As Long
    Function AddReminder(ByVal omdb As OMRepository, ByVal userID As Long, ByVal remind As Reminder) As Long
    Function UpdateIsSentInReminder(ByVal omdb As OMRepository, ByVal key As String) As Boolean
    Function UpdateDateInReminder(ByVal omdb As OMRepository, ByVal key As String, ByVal newkey As String) As Boolean
    Function UpdateReminder(ByVal omdb As OMRepository, ByVal userID As Long, ByVal key As String, ByVal remind As Reminder) As Boolean
    Function UpdateReminderSnoozeTime(ByVal omdb As OMRepository, ByVal key As String, ByVal snoozeTime As DateTime) As Boolean
    ''' <summary>
    ''' Batch overload that takes an array of message IDs instead of one key and applies a single
    ''' snooze time to them.
    ''' </summary>
    Function UpdateReminderSnoozeTime(ByVal omdb As OMRepository, ByVal messageIDs() As String, ByVal snoozeTime As DateTime) As Boolean
    Sub ClearAllReminderSnoozeTimes(ByVal omdb As OMRepository)
    Sub DeleteOldReminder(ByVal omdb As OMRepository, ByVal userID As Long, ByVal dt As Date)
    Sub DeleteReminder(ByVal omdb As OMRepository, ByVal userID As Long, ByVal key As String, ByVal reminderID As Long)
    Sub DeleteReminderByModuleID(ByVal omdb As OMRepository, ByVal userID As Long, ByVal moduleType As String, ByVal moduleID As Long)
    Sub DeleteReminderByArg1(ByVal omdb As OMRepository, ByVal userID As Long, ByVal arg1 As String)
    Sub MoveReminderToNotes(ByVal omdb As OMRepository, ByVal curUserID As Long)
End Interface
End Namespace
