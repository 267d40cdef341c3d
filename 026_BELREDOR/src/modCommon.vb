Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Globalization

Public Module modCommon

    ''' <summary>
    ''' Set by OpenCalendarDBConnection; it stays as it was if opening throws.
    ''' </summary>
    Public OTDB As OutputCalendar.OTDatabase
    Public TRACELOG As Boolean = False

    ''' <summary>
    ''' Copies the template database to dbPath only when the target file is missing. A failed copy
    ''' is logged and the open is still attempted, and any other failure is logged without throwing.
    ''' </summary>
    Public Sub OpenCalendarDBConnection(dbPath As String)
        Try
            Dim dbPathDir = Path.GetDirectoryName(dbPath)
            ' The template is looked up relative to the folder that holds dbPath.
            Dim dbPathMaster = Path.Combine(dbPathDir, "Plugins\OutputTask\OutputTask.db3")
            Try
                If File.Exists(dbPathMaster) AndAlso Not File.Exists(dbPath) Then File.Copy(dbPathMaster, dbPath)
            Catch ex As Exception
                DebugLog.Write(ex)
            End Try
            OTDB = New OutputCalendar.OTDatabase(dbPath)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Generate is called twenty times and only the last result is returned.
    ''' </summary>
    Public Function RandomPassword() As String
        Dim password As String = String.Empty
        Dim numOfGen As Integer = 20
        Dim rng As New RandomKeyGenerator
        With rng
            .KeyLetters = "abcdefghijklmnopqrstuvwxyz"
            .KeyNumbers = "0123456789"
            .KeyChars = 6
        End With
        For i As Integer = 1 To numOfGen
            password = rng.Generate()
        Next
        Return password
    End Function

    Public Function CStrToBoolean(val As String) As Boolean
        If val Is Nothing Then
            Return False
        End If
        ' The comparison ignores case, so "True" and "TRUE" give True, while "1", "yes" or an
        ' empty string give False.
        Return IIf(val.ToLower() = "true", True, False)
    End Function

    Public Function RemoveHTMLTag(html As String) As String
        Try
            If String.IsNullOrEmpty(html) Then
                Return html
            End If
            ' Only the exact "<br>", "<BR>", "<p>" and "<P>" forms become CRLF. Variants such as
            ' "<br/>" are removed by the regex without adding a line break.
            html = html.Replace("<br>", Chr(13) & Chr(10)).Replace("<BR>", Chr(13) & Chr(10)).Replace("<p>", Chr(13) & Chr(10)).Replace("<P>", Chr(13) & Chr(10)).Replace("&nbsp;", " ")
            ' The lazy pattern removes each tag separately instead of everything between the first
            ' "<" and the last ">".
            Return Regex.Replace(html, "<.*?>", "").Trim
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Never returns Nothing for a Nothing input; it returns an empty string instead.
    ''' </summary>
    Public Function CTrim(val As String) As String
        Try
            If val Is Nothing Then Return String.Empty
            Return val.Trim()
        Catch
            Return val
        End Try
    End Function

    Public Function ConvertDateString(sdt As String) As DateTime
        Try
            Dim retDT As DateTime
            ' When parsing fails, TryParse leaves retDT at DateTime.MinValue, and that value is
            ' returned.
            DateTime.TryParse(sdt, CultureInfo.InvariantCulture, DateTimeStyles.None, retDT)
            Return retDT
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    Public Sub ConvertDateTimeStringAndAssign(sdt As String, ByRef dt As DateTime)
        Try
            ' On a failed parse TryParse sets dt to DateTime.MinValue, overwriting the caller's
            ' value.
            DateTime.TryParse(sdt, CultureInfo.InvariantCulture, DateTimeStyles.None, dt)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Function CreateRoomKey(source As String, taskNumber As Long) As String
        Dim key = "OT"
        Select Case source
            Case "mt"
                key = source.ToUpper()
        End Select
        Return String.Format("{2}{0}S{1}@conference.com", taskNumber, Now.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture), key)
    End Function

End Module
