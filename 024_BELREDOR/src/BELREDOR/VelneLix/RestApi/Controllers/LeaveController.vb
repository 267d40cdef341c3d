Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Script.Serialization
Imports BELREDOR
Imports BELREDOR.VelneLix.OutputCalendar

Namespace BELREDOR
Namespace VelneLix
Namespace RestApi
Namespace Controllers

	Public Class ApiLeaveArgs

        Public Property user() As String
        Public Property startdate() As String
        Public Property enddate() As String
        Public Property type() As String
        Public Property duration() As String
        Public Property approver() As String
        Public Property notifyusers() As String
        Public Property reason() As String
        Public Property awaymessage() As String

	End Class

	<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=True)>
	Public Class LeaveController
		Inherits ApiController

		<HttpPost()>
		Public Function Add(message As HttpRequestMessage) As HttpResponseMessage
			Try
				' The body is read synchronously by blocking on `.Result`. It may arrive either as
				' JSON or as a query-string style payload, so both request formats fill the same
				' `ApiLeaveArgs`.
				Dim rawRequestBody As String = Me.Request.Content.ReadAsStringAsync().Result
				Dim javaScriptSerializer = New JavaScriptSerializer()
				' `modCommon.IsJson` picks the parser. Property names in `ApiLeaveArgs` must match
				' the JSON keys or query-string keys exactly, or the field stays unset.
				Dim taskArgs As ApiLeaveArgs = If(modCommon.IsJson(rawRequestBody), javaScriptSerializer.Deserialize(Of ApiLeaveArgs)(rawRequestBody), WebAPIHelper.ConvertQueryStringToObject(Of ApiLeaveArgs)(rawRequestBody))
                ' Delegating to the typed overload means both entry points share one validation
                ' and creation path.
                Return Add(taskArgs.user, taskArgs.startdate, taskArgs.enddate, taskArgs.type, taskArgs.duration, taskArgs.approver, taskArgs.notifyusers, taskArgs.reason, taskArgs.awaymessage)
            Catch ex As Exception
				' Exceptions are turned into a `WebApiResponse` carrying the exception text
				' instead of propagating to the framework.
				Return WebAPIHelper.ResponseResult(New WebApiResponse() With {.message = ex.Message})
			End Try
		End Function

        <HttpPost()>
        Public Function Add(user As String, startdate As String, Optional enddate As String = "", Optional type As String = "", Optional duration As String = "", Optional approver As String = "", Optional notifyusers As String = "", Optional reason As String = "", Optional awaymessage As String = "") As HttpResponseMessage
            Try
                Dim response As New WebApiResponse
                Dim chatRoom = New WebApiChatRoom
                ' A user id of 0 is treated as an unknown user. The later stages run only while
                ' `response.success` still holds.
                Dim userId As Long = modCommon.gLS.GetUserID(user)
                Dim panel As String = "le"
                Dim approverId As Long
                If userId = 0 Then response.message = String.Format("{0} user does not exists!", user)
                If response.success AndAlso String.IsNullOrEmpty(startdate) Then response.message = "Start Date is required!"
                If response.success Then
                    Dim leaveApproversList = LeaveActions.GetLeaveApprovers(userId)
                    If Not String.IsNullOrEmpty(approver) Then
                        approverId = modCommon.gLS.GetUserID(approver)
                        If approverId = 0 Then
                            response.message = String.Format("{0} approver does not exists!", approver)
                        ElseIf leaveApproversList IsNot Nothing AndAlso leaveApproversList.Count > 0 AndAlso leaveApproversList.Where(Function(x) x = approverId).Count() = 0 Then
                            response.message = "Invalid approver!"
                        End If
                    Else
                        'Get last approver
                        If leaveApproversList IsNot Nothing AndAlso leaveApproversList.Count > 0 Then
                            Dim calendarObj = New OutputCalendar.OTProjectTask
                            approverId = calendarObj.GetLastLeaveApprover(userId)
                            If approverId = 0 Then
                                approverId = leaveApproversList(0)
                            End If
                        End If
                        ' With no approver list at all, the user is set as their own approver.
                        If approverId = 0 Then approverId = userId
                    End If
                End If

                Dim leaveStartDate As Date
                Dim leaveEndDate As Date
                Dim leaveTypeId As Long
                Dim leaveDurationType As Short

                If response.success Then

                    ' Both dates are parsed by `modCommon.UTCFormatDate` and stored in UTC before
                    ' validation and saving.
                    leaveStartDate = modCommon.UTCFormatDate(startdate).ToUniversalTime()
                    If String.IsNullOrEmpty(enddate) Then
                        ' A missing end date makes this a single-day leave ending on the start
                        ' date.
                        leaveEndDate = leaveStartDate
                    Else
                        leaveEndDate = modCommon.UTCFormatDate(enddate).ToUniversalTime()
                    End If

                    ' The duration type defaults to 2. Only the exact, case-sensitive value
                    ' "timeoff" switches it to 1; any other text keeps 2.
                    leaveDurationType = 2

                    If Not String.IsNullOrEmpty(duration) Then
                        If duration = "timeoff" Then
                            leaveDurationType = 1

                        End If
                    End If
                    Dim leaveTypes As List(Of OutputCalendar.LeaveTypeArgs) = LeaveActions.GetLeaveTypes()
                    If Not String.IsNullOrEmpty(type) Then
                        ' The leave type is matched by name, ignoring case. `FirstOrDefault`
                        ' yields 0 when nothing matches, and that 0 is reported as an invalid
                        ' type.
                        leaveTypeId = leaveTypes.Where(Function(lt) lt.Name.ToLower() = type.ToLower()).Select(Function(lt) lt.Id).FirstOrDefault()
                        If leaveTypeId = 0 Then
                            response.message = "Invalid type!"
                        End If
                    Else
                        ' With no type given, the default type named "Casual" is used. If no such
                        ' type exists, the id stays 0 and no error is raised here.
                        leaveTypeId = leaveTypes.Where(Function(lt) lt.IsDefault AndAlso lt.Name = "Casual").Select(Function(lt) lt.Id).FirstOrDefault()
                    End If

                    Dim invalidMessage As String = String.Empty
                    ' This check runs even after an invalid type was found. On failure,
                    ' `invalidMessage` replaces any earlier message.
                    If TaskActions.CheckEventValidity(userId, 10, leaveStartDate, leaveEndDate, String.Empty, reason, String.Empty, CStr(approverId), notifyusers, duration, invalidMessage, False) = False Then
                        response.message = invalidMessage
                    End If
                End If

                If response.success Then
                    If notifyusers Is Nothing Then notifyusers = String.Empty
                    ' The requesting user is always appended to the notify list. Example:
                    ' notifyusers "a,b" with user "c" gives {"a","b","c"}.
                    Dim lstNotifyUsers = notifyusers.Split(","c).ToList()
                    If Not lstNotifyUsers.Contains(user) Then
                        lstNotifyUsers.Add(user)
                    End If
                    ' The conversion runs only when notifyusers was non-empty. Otherwise the empty
                    ' string is passed on, and the appended requester does not reach `AddTask`.
                    If Not String.IsNullOrEmpty(notifyusers) Then notifyusers = TaskController.ConvertFollowersToSystemFollowers(lstNotifyUsers.ToArray())
                    ' Nothing from the conversion means some names could not be resolved. The
                    ' exception is caught below and returned as the response message.
                    If notifyusers Is Nothing Then
                        Throw New Exception("Users could not be resolved!")
                    End If
                    ' The leave is saved as a task on panel "le" with the resolved ids, UTC dates
                    ' and duration type. The remaining positional arguments are fixed zeros and
                    ' empty strings.
                    TaskActions.AddTask(userId, 0, String.Empty, leaveStartDate, leaveEndDate, leaveTypeId, approverId, notifyusers, 0, String.Empty, 0, 0, reason, 0, panel, "", "", "", "", leaveDurationType, "", "", 0, awaymessage, False, "")
                End If
                ' A success response is returned only when no stage set a message.
                If String.IsNullOrEmpty(response.message) Then
                    Return WebAPIHelper.ResponseResult(New WebApiSuccessResponse)
                Else
                    Return WebAPIHelper.ResponseResult(response)
                End If
            Catch ex As Exception
                Return WebAPIHelper.ResponseResult(New WebApiResponse() With {.message = ex.Message})
            End Try
        End Function

    End Class

End Namespace
End Namespace
End Namespace
End Namespace
