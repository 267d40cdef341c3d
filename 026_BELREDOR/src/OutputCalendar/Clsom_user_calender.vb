' Reads and writes rows of the om_user_calendar table, where each row holds a calendar id, a user
' id, a text value and a modified date. Queries are built as SQL text and run through OTDB. The
' getters pass the returned DataTable to the private AssignArg overloads, which copy each row into
' an OMUserCalendarArgs. AddUserCalendar decides between an insert and an update before it writes.
Namespace OutputCalendar
Public Class OMUserCalendar
    Public Function GetUserCalendar(calendarID As Long) As OMUserCalendarArgs
        Dim strSQL As String
        strSQL = String.Format("select * from om_user_calendar where calendar_id={0}", calendarID)

        ' Returns Nothing when no row matches, because FirstOrDefault gives Nothing for an empty
        ' sequence of a class type.
        Return AssignArg(OTDB.Select(strSQL))
    End Function
    Public Function GetUserCalendarByUserID(userID As Long) As OMUserCalendarArgs
        Dim strSQL As String
        strSQL = String.Format("select * from om_user_calendar where user_id={0}", userID)

        Return AssignArg(OTDB.Select(strSQL))
    End Function
    Public Function GetUserCalendarList() As List(Of OMUserCalendarArgs)
        Dim strSQL As String
        strSQL = "select * from om_user_calendar"

        Return AssignArgList(OTDB.Select(strSQL))
    End Function
    Public Function GetUserCalendarID(userID As Long) As Long
        Dim strSQL As String
        strSQL = String.Format("select calendar_id from om_user_calendar where user_id={0}", userID)

        Dim dt = OTDB.Select(strSQL)
        ' When the user has no row, FirstOrDefault yields 0 for Int64 instead of raising an error.
        Return (From row In dt
                Select row.Field(Of Int64)("calendar_id")).FirstOrDefault
    End Function
    Private Function AssignArg(dt As DataTable) As OMUserCalendarArgs
        Return (From row In dt
                                       Select AssignArg(row)).FirstOrDefault()
    End Function
    Private Function AssignArgList(dt As DataTable) As List(Of OMUserCalendarArgs)
        Return (From row In dt
                                                Select AssignArg(row)).ToList()
    End Function
    ''' <summary>
    ''' Each column is read by name as an Object and converted to the field's type on assignment.
    ''' </summary>
    Private Function AssignArg(r As DataRow) As OMUserCalendarArgs
        Dim a As New OMUserCalendarArgs
        a.CalendarID = r("calendar_id")
        a.UserID = r("user_id")
        a.Value = r("value")
        a.ModifiedDate = r("modified_date")
        Return a
    End Function
    Public Sub AddUserCalendar(args As OMUserCalendarArgs)
        Dim strSql As String
        strSql = String.Format("select count(*) from om_user_calendar where user_id={0}", args.UserID)
        ' The caller's args object is changed here: its ModifiedDate is overwritten with a stamp
        ' taken from the current UTC time.
        args.ModifiedDate = ConvertFullDate(Now.ToUniversalTime())
        Dim modifiedDate As String = ConvertFullDate(args.ModifiedDate)
        ' Doubling each single quote keeps the text inside its SQL literal, so it's becomes it''s.
        Dim value As String = Replace(args.Value, "'", "''")

        ' OrElse skips the count query when CalendarID is 0, and that case always inserts.
        ' Example: CalendarID 5, UserID 7 and one stored row for user 7 give a count of 1, so
        ' every row of user 7 is updated.
        If args.CalendarID = 0 OrElse OTDB.ExecuteScalar(strSql, DataType.integer) = 0 Then
            strSql = String.Format("INSERT INTO om_user_calendar (user_id, value, modified_date) VALUES  ({0}, '{1}', '{2}') ", args.UserID, value, modifiedDate)
        Else
            strSql = String.Format("update om_user_calendar set value='{1}', modified_date='{2}' where user_id={0} ", args.UserID, value, modifiedDate)
        End If
        OTDB.Execute(strSql)
    End Sub
    Public Sub DeleteUserCalendar(calendarID As Long)
        Dim strSql As String
        strSql = String.Format("DELETE FROM om_user_calendar where calendar_id={0}", calendarID)

        OTDB.Execute(strSql)
    End Sub


End Class

Public Class OMUserCalendarArgs
    Public CalendarID As Long
    Public UserID As Long
    Public Value As String = String.Empty
    Public ModifiedDate As DateTime
End Class
End Namespace
