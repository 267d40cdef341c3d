' Holds one setting as an ID, a Type key and two text slots, Value and BigValue. SettingsType
' alongside it is a class of string constants that name the keys. Each constant's text, not its
' name, is the key, and ordinary string comparison is case-sensitive. Editing a constant's text
' breaks the link to anything keyed by the old text, while renaming the constant does not.
Imports BELREDOR
Namespace OMDB.DTO
Public Class Settings

#Region "Property"
    Public Property SettingsID As Long
    Public Property Type As String
    Public Property Value As String
    Public Property BigValue As String
#End Region

End Class

''' <summary>
''' Const values are copied into each compiled caller, so a changed value takes effect only in code
''' rebuilt against it.
''' </summary>
Public Class SettingsType
    Public Const CalendarView As String = "CalendarView"
    Public Const TaskInCalendar As String = "TaskInCalendar"
    Public Const LeaveInCalendar As String = "LeaveInCalendar"
    Public Const TimeOffInCalendar As String = "TimeOffInCalendar"
    Public Const HolidayInCalendar As String = "HolidayInCalendar"
    Public Const MeetingInCalendar As String = "MeetingInCalendar"
    Public Const ReminderInCalendar As String = "ReminderInCalendar"
    Public Const LoadStartupInCalendar As String = "LoadStartupInCalendar"
    Public Const SeparateWindowCalendar As String = "SeparateWindowCalendar"
    Public Const LoadStartupInTaskBoard As String = "LoadStartupInTaskBoard"
    Public Const SeparateWindowTaskBoard As String = "SeparateWindowTaskBoard"
    Public Const GroupAnnouncements As String = "GroupAnnouncements"
    Public Const AutoPlayAnnouncement As String = "AutoPlayAnnouncement"

    ''' <summary>
    ''' Drive, window-position and size keys follow. Each window has its own State, Height, Width,
    ''' Left and Top keys.
    ''' </summary>
    Public Const DriveOrderBy As String = "DriveOrderBy"
    Public Const DriveOrderType As String = "DriveOrderType"
    Public Const DriveMode As String = "DriveMode"
    Public Const DriveKey As String = "DriveKey"

    Public Const CalendarMonthViewStandAlone As String = "CalendarMonthViewStandAlone"
    Public Const CalendarMonthViewWindowState As String = "CalendarMonthViewWindowState"
    Public Const CalendarMonthViewHeight As String = "CalendarMonthViewHeight"
    Public Const CalendarMonthViewWidth As String = "CalendarMonthViewWidth"
    Public Const CalendarMonthViewLeft As String = "CalendarMonthViewLeft"
    Public Const CalendarMonthViewTop As String = "CalendarMonthViewTop"

    Public Const TaskBoardWindowState As String = "TaskBoardWindowState"
    Public Const TaskBoardHeight As String = "TaskBoardHeight"
    Public Const TaskBoardWidth As String = "TaskBoardWidth"
    Public Const TaskBoardLeft As String = "TaskBoardLeft"
    Public Const TaskBoardTop As String = "TaskBoardTop"

    Public Const ReminderWindowState As String = "ReminderWindowState"
    Public Const ReminderHeight As String = "ReminderHeight"
    Public Const ReminderWidth As String = "ReminderWidth"
    Public Const ReminderLeft As String = "ReminderLeft"
    Public Const ReminderTop As String = "ReminderTop"

    ''' <summary>
    ''' These two key texts are lowercase, unlike the others, so an ordinal comparison will not
    ''' match them to "Email" or "Phone".
    ''' </summary>
    Public Const Email As String = "email"
    Public Const Phone As String = "phone"
    Public Const DeviceID As String = "DeviceID"

    Public Const Title As String = "UserTitle"

    ''' <summary>
    ''' From here, several key texts keep checkbox-style names (chkStartup, chkHidePhoto,
    ''' chkFavouriteUsers, chkRecentUsers) that differ from the constant names, so search by the
    ''' text when tracing these settings.
    ''' </summary>
    Public Const WindowStartup As String = "chkStartup"
    Public Const EmojiList As String = "EmojiList"
    Public Const MailSendLastDate As String = "MailSendLastDate"
    Public Const MailReceiveLastDate As String = "MailReceiveLastDate"
    Public Const ReleaseNotesVersion As String = "ReleaseNotesVersion"

    Public Const ProfilePicture As String = "chkHidePhoto"
    Public Const FavouriteTab As String = "chkFavouriteUsers"
    Public Const RecentTab As String = "chkRecentUsers"

    Public Const WindowView As String = "WindowView"

    ''' <summary>
    ''' ChatView is keyed under the text CompactView, not ChatView.
    ''' </summary>
    Public Const ChatView As String = "CompactView"
    Public Const ChatBubbleFontFamily As String = "ChatBubbleFontFamily"
    Public Const ChatBubbleFontSize As String = "ChatBubbleFontSize"
End Class
End Namespace
