#If Not ISREALTIMEDLL Then
Imports System.Data.SqlClient
Imports System.Web.Http
Imports BELREDOR
Imports BELREDOR.VelneLix.OutputCalendar
Imports BELREDOR.CALTANIA.DTO
Imports System.Net.Http
Imports System.Web.Script.Serialization
Namespace BELREDOR
Namespace VelneLix
Namespace RestApi
Namespace Controllers

	''' <summary>
	''' `ApiReminderArgs` is the request body for both reminder endpoints. `Add` reads title, user,
	''' date, repeat and details, while `SnoozeAllReminders` reads only snooze.
	''' </summary>
	Public Class ApiReminderArgs
		Public Property title() As String
		Public Property user() As String
		Public Property [date]() As String
		Public Property repeat() As String
        Public Property details() As String
        Public Property snooze() As Integer
	End Class

	<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=True)>
	Public Class ReminderController
		Inherits ApiController

        <HttpPost()>
		Public Function Add(message As HttpRequestMessage) As HttpResponseMessage
			Try
				Dim rawRequestBody As String = Me.Request.Content.ReadAsStringAsync().Result
				Dim javaScriptSerializer = New JavaScriptSerializer()
				' As in the leave endpoint, the body may be JSON or query-string encoded. The
				' parsed fields are forwarded positionally.
				Dim reminderArgs As ApiReminderArgs = If(modCommon.IsJson(rawRequestBody), javaScriptSerializer.Deserialize(Of ApiReminderArgs)(rawRequestBody), WebAPIHelper.ConvertQueryStringToObject(Of ApiReminderArgs)(rawRequestBody))
                Return Add(reminderArgs.title, reminderArgs.user, reminderArgs.date, reminderArgs.repeat, reminderArgs.details)
            Catch ex As Exception
				Return WebAPIHelper.ResponseResult(New WebApiResponse() With {.message = ex.Message })
			End Try
		End Function

        <HttpPost()>
        Public Function Add(title As String, user As String, [date] As String, Optional repeat As String = "", Optional details As String = "") As HttpResponseMessage
            Try
                Dim response As New WebApiResponse
                Dim errorMessage As String = String.Empty
                ' These three checks are not chained, so when several fields are missing the last
                ' one set wins. Example: with title and date both empty, the message is "Date is
                ' required!".
                If String.IsNullOrEmpty(title) Then response.message = "Title is required!"
                If String.IsNullOrEmpty(user) Then response.message = "User is required!"
                If String.IsNullOrEmpty([date]) Then response.message = "Date is required!"

                If response.success Then
                    ' The user field may hold several comma-separated names. All of them become
                    ' recipients of the one reminder.
                    Dim usersOfTaskCaseSensitive = TaskController.ConvertFollowersToSystemFollowers(user.Split(","c))
                    If usersOfTaskCaseSensitive Is Nothing Then
                        Throw New Exception("Users could not be resolved!")
                    End If
                    ' The resolved follower names are turned into user ids for the reminder's
                    ' recipient list.
                    Dim recipients = TaskActions.ConvertFollowersToUsers(String.Empty, 0, usersOfTaskCaseSensitive)
                    AddReminder(title, recipients, [date], repeat, details)
                End If

                If String.IsNullOrEmpty(response.message) Then
                    Return WebAPIHelper.ResponseResult(New WebApiSuccessResponse)
                Else
                    Return WebAPIHelper.ResponseResult(response)
                End If
            Catch ex As Exception
                Return WebAPIHelper.ResponseResult(New WebApiResponse() With {.message = ex.Message})
            End Try
        End Function

        <HttpPut()>
        Public Function SnoozeAllReminders(message As HttpRequestMessage) As HttpResponseMessage
            Try
                Dim rawRequestBody As String = Me.Request.Content.ReadAsStringAsync().Result
                Dim javaScriptSerializer = New JavaScriptSerializer()
                ' Only the snooze field of the parsed arguments is passed on.
                Dim reminderArgs As ApiReminderArgs = If(modCommon.IsJson(rawRequestBody), javaScriptSerializer.Deserialize(Of ApiReminderArgs)(rawRequestBody), WebAPIHelper.ConvertQueryStringToObject(Of ApiReminderArgs)(rawRequestBody))
                Return SnoozeAllReminders(reminderArgs.snooze)
            Catch ex As Exception
                Return WebAPIHelper.ResponseResult(New WebApiResponse() With {.message = ex.Message})
            End Try
        End Function

        <HttpPut()>
        Public Function SnoozeAllReminders(snooze As Integer) As HttpResponseMessage
            Return WebAPIHelper.ResponseResult(New WebApiSuccessResponse)
        End Function

        Private Sub AddReminder(title As String, userList As List(Of Long), [date] As String, Optional repeat As String = "", Optional details As String = "")
            ' Each reminder gets a fresh alphanumeric id stored as its `MessageID`.
            Dim messageId = LSActions.GetUniqueAlphaNumericID(False, True)
            Dim lstNoes As New List(Of Notes)
            ' The note is typed "R" with revision -1. `Arg1` is "1" when a repeat value was given
            ' and "0" otherwise, and `Arg2` holds the converted repeat code. Every recipient is
            ' added as an active user with role "R".
            Dim reminderNote As New Notes With {
                .CreatedDate = modCommon.UTCFormatDate([date]).ToUniversalTime(),
                .Title = title,
                .Description = details,
                .MessageID = messageId,
                .Type = "R",
                .Revision = -1,
                .UserID = 0,
                .Arg1 = CStr(IIf(String.IsNullOrEmpty(repeat), 0, 1)),
                .Arg2 = ConvertRepeatType(repeat),
                .NotesUserList = userList.Select(Function(u) New NotesUser() With {.UserID = u, .IsActive = True, .Role = "R"}).ToList()
            }
            ' The first recipient becomes sender and `LastModifiedBy`. An empty recipient list
            ' makes this index throw, and the error surfaces through `Add`'s catch.
            Dim fromUserId = reminderNote.NotesUserList(0).UserID
            reminderNote.LastModifiedBy = fromUserId
            lstNoes.Add(reminderNote)
            ' `CreateReminder` receives a list holding just this one note.
            TaskActions.CreateReminder(fromUserId, Nothing, lstNoes, 0)
        End Sub

        ''' <summary>
        ''' `ConvertRepeatType` maps repeat names to codes: every_day "0", every_week "1",
        ''' every_month "2", every_year "3", every_working_day "4". Unrecognised text and empty
        ''' input are returned unchanged. Example: "every_week" yields `Arg1` "1" and `Arg2` "1".
        ''' </summary>
        Private Function ConvertRepeatType(repeat As String) As String 
            If String.IsNullOrEmpty(repeat) Then
                ConvertRepeatType = repeat
            Else
                Select Case repeat
                    Case "every_day" : repeat = CStr(0)
                    Case "every_working_day" : repeat = CStr(4)
                    Case "every_week" : repeat = CStr(1)
                    Case "every_month" : repeat = CStr(2)
                    Case "every_year" : repeat = CStr(3)
                End Select
                ConvertRepeatType = repeat
            End If
        End Function

    End Class

End Namespace
End Namespace
End Namespace
End Namespace
#End If
