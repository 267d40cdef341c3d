' Plain containers for report requests and results, with no behavior of their own. ReportMode and
' ChatSummaryType hold only string constants, and the detail classes expose public fields that
' callers fill and read.
Imports Newtonsoft.Json

Public Class ReportGroupsRooms
    Public Departments() As String
End Class

Public Class ServerRoom
    Public Property Name As String
    Public Property Key As String
End Class

Public Class ReportMode
    ''' <summary>
    ''' Only this value keeps the underscore of its constant name; the other report codes drop it,
    ''' so callers must compare against these constants rather than spelling the codes from the
    ''' names.
    ''' </summary>
    Public Const GROUPS_ROOMS As String = "GROUPS_ROOMS"
    Public Const CHAT_SUMMARY As String = "CHATSUMMARY"
    Public Const ROOM_USERS_CHAT_SUMMARY As String = "ROOMUSERSCHATSUMMARY"
    Public Const USER_WISE_CHAT_SUMMARY As String = "USERWISECHATSUMMARY"
    Public Const USER_DATE_CHAT_SUMMARY As String = "USERDATECHATSUMMARY"
    Public Const DAILY_REPORT As String = "DAILYREPORT"
End Class

Public Class ChatSummaryType
    Public Const DEPARTMENT As String = "D"
    Public Const CHATROOM As String = "C"
    Public Const USER As String = "U"
    Public Const MY_CHATROOM As String = "MC"
End Class

Public Class ChatSummaryDetails
    Public Month As String
    Public Type As String
    Public Value As String
    Public ChildValue As String
    Public TotalVisible As Integer
    Public IsSortSize As Boolean
    Public IsFullLoad As Boolean
    Public ChatLogReports As List(Of ChatLogReportDetails)
    Public LastKey As String
    Public IsDone As Boolean
End Class

Public Class ChatLogReportDetails
    Public K As String
    Public N As String
    Public SC As Integer
    Public RC As Integer
    Public FC As Integer
    Public ID As Long
End Class

''' <summary>
''' Request parameters such as the date range and the result list DailyReports travel together in
''' one instance.
''' </summary>
Public Class DailySummaryDetails
    Public Department As String
    Public UserID As Long
    Public StartDate As String
    Public EndDate As String
    Public LastEndDate As String
    ''' <summary>
    ''' Declared as Short, so any limit above 32767 cannot be stored here.
    ''' </summary>
    Public ScrollLimit As Short
    Public IsDone As Boolean
    Public IsFullLoad As Boolean
    Public IsScrollLoad As Boolean
    Public IsMaxUsers As Boolean

    Public DailyReports As List(Of DailyReportDetails)
End Class

Public Class DailyReportDetails
    Public DT As String     'Date
    Public UN As String     'User Name
    Public LN As String     'Login
    Public LT As String     'Login Time
    Public OT As String     'Logout Time
    Public WD As String     'Working Dur.
    Public BD As String     'Break Dur.
End Class
