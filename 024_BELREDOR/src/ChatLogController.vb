Imports System.Web.Http
Imports OMLSDB

''' <summary>
''' Web API controller whose GetChatLogs overloads each fill a new ViewLog with one query and return
''' its GetLogList string.
''' </summary>
<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=True)> Public Class ChatLogController
    Inherits ApiController


    <HttpGet()>
    Public Function GetChatLogs(companyId As Long, userID As Long, chatroomID As Long, searchDate As DateTime) As String

        Dim w As New ViewLog

        ' A positive chatroomID selects the room log; zero or a negative value falls back to the
        ' log for userID.
        if chatroomID > 0 Then
            ' searchDate is passed as both range bounds, so this overload queries a single date.
            w.AppendChatRoomLog(searchDate, searchDate, chatroomID, companyId)
        Else
            w.AppendLog(searchDate, searchDate, userID, companyId)
        End If

        Return w.GetLogList()

    End Function

    <HttpGet()>
    Public Function GetChatLogs(companyId As Long, userID As Long, chatroomID As Long, searchFromDate As DateTime, searchToDate As DateTime) As String

        Dim w As New ViewLog

        ' Same room-or-user choice, but with separate range bounds.
        if chatroomID > 0 Then
            w.AppendChatRoomLog(searchFromDate, searchToDate, chatroomID, companyId)
        Else
            w.AppendLog(searchFromDate, searchToDate, userID, companyId)
        End If

        Return w.GetLogList()

    End Function


    <HttpGet()>
    Public Function GetChatLogs(companyId As Long, userID As Long, searchUserID As Long, messageID As String, startDate As DateTime, totalMessage As Int16) As String

        Dim w As New ViewLog

        ' This AppendLog overload takes a message ID and a message count rather than a date range.
        w.AppendLog(companyId, userID, searchUserID, messageID, startDate, totalMessage)

        Return w.GetLogList()

    End Function

End Class
