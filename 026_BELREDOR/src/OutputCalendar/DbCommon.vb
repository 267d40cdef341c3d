' Shared, stateless helpers for building database text. They format dates as fixed
' invariant-culture strings, shift dates by a client offset written as hours:minutes, double
' single quotes for SQL literals, and map between nullable booleans and 0/1 integers.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Transactions
Imports System.Globalization

Namespace OutputCalendar
Public Class DbCommon

    ''' <summary>
    ''' The invariant culture and escaped separators keep the digits and the dash and colon
    ''' characters fixed whatever the thread culture is.
    ''' </summary>
    Public Shared Function ConvertFullDate(dt As Date) As String
        Return dt.ToString("yyyy\-MM\-dd HH\:mm\:ss", CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' The time part is the literal 00:00:00, so any time of day is dropped: 14:37 prints as
    ''' midnight.
    ''' </summary>
    Public Shared Function ConvertFullDateEmptyHours(dt As Date) As String
        Return dt.ToString("yyyy\-MM\-dd 00:00:00", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The .000 suffix is literal, so real milliseconds are never written.
    ''' </summary>
    Public Shared Function SyncConvertFullDate(dt As Date) As String
        Return dt.ToString("yyyy\-MM\-dd HH\:mm\:ss\.000", CultureInfo.InvariantCulture)
    End Function
    Public Shared Function ConvertDate(dt As Date) As String
        Return dt.ToString("yyyy\-MM\-dd", CultureInfo.InvariantCulture)
    End Function


    ''' <summary>
    ''' The offset is the negated client offset by default. With "05:30", a start time of 10:15
    ''' without withTimeConvertion is first cut to midnight and becomes 18:30 of the previous day.
    ''' endDate moves only when its year is after 1900, so the default acts as a skip marker.
    ''' Exceptions are logged, not rethrown.
    ''' </summary>
    Public Shared Sub ConvertToZoneDate(clientTimeZone As String, ByRef startDate As Date, Optional ByRef endDate As Date = #1/1/1900#, Optional withTimeConvertion As Boolean = False, Optional negativeTimeZone As Boolean = True)
        Try
            If String.IsNullOrEmpty(clientTimeZone) Then Exit Sub
            Dim timeZone = Split(clientTimeZone, ":")
            Dim hours As Integer
            Integer.TryParse(timeZone(0), hours)
            Dim minutes As Integer
            Integer.TryParse(timeZone(1), minutes)
            ' Minutes take the sign of the hours: "-03:30" gives -3h and -30m, so the offset is
            ' -3h30 before the negativeTimeZone flip.
            If hours < 0 Then minutes = minutes * -1
            If negativeTimeZone Then
                hours = -1 * hours
                minutes = -1 * minutes
            End If
            Dim Offset = New TimeSpan(hours, minutes, 0)
            If withTimeConvertion Then
                startDate = startDate.Add(Offset)
            Else
                startDate = startDate.Date.Add(Offset)
            End If
            If endDate.Year > 1900 Then
                If withTimeConvertion Then
                    endDate = endDate.Add(Offset)
                Else
                    endDate = endDate.Date.Add(Offset)
                End If
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each quote is doubled so the text can sit inside a quoted SQL literal: it's becomes it''s.
    ''' </summary>
    Public Shared Function ToSQL(message As String) As String
        Try
            Return Replace(message, "'", "''")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function CBit(val As Boolean?) As Integer
        If val Is Nothing Then Return 0
        Return IIf(CBool(val), 1, 0)
    End Function

    Public Shared Function CBoolean(val As Integer?) As Boolean
        If val Is Nothing Then Return False
        ' Only exactly 1 maps to True; 0, 2 and Nothing all give False.
        Return IIf(CInt(val) = 1, True, False)
    End Function
End Class
End Namespace
