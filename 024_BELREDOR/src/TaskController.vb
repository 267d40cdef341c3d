Imports System.Web.Http
Imports System.Web.Script.Serialization
Imports BELREDOR.ValvaTec.Commands
Imports BELREDOR.ValvaTec.Func
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.Packet.protocol.client

''' <summary>
''' Exposes tasks over HTTP. GET reads one exported task or the full list from gICalendar. POST and
''' PUT both end in the parameter overload of Add, and PUT also passes a task id. DELETE checks that
''' the task exists before calling TaskActions.DeleteTask. The body-reading overloads parse JSON or
''' query-string text into ApiTaskArgs. Add collects validation errors in a WebApiResponse, and its
''' success flag decides whether TaskActions.AddTask runs. Before that call, followers are
''' translated by ConvertFollowersToSystemFollowers and priority by ConvertPriority.
''' </summary>
<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=True)>
Public Class TaskController
    Inherits System.Web.Http.ApiController

    <HttpGet>
    Public Function GetTask(ByVal id As Long) As System.Net.Http.HttpResponseMessage
        Dim oResponse As New WebApiSingleListResponse
        Dim errMsg As String = String.Empty
        Try
            ' The return value is discarded; the call runs only for its request check, and any
            ' exception it raises becomes the error message.
            APIActions.GetCompanyIDFromHttpRequest(Request)
            Dim oTask = gICalendar.GetExportTask(Val(id))
            If oTask IsNot Nothing Then
                oResponse.row = oTask
            Else
                errMsg = String.Format("{0} task does not exists!", id)
            End If
        Catch ex As Exception
            errMsg = ex.Message
        End Try
        ' An empty errMsg means the task was found and nothing failed; a missing task goes through
        ' the same error path as an exception.
        If String.IsNullOrEmpty(errMsg) Then
            Return WebAPIHelper.ResponseResult(oResponse)
        End If
        Return WebAPIHelper.ResponseResult(New WebApiResponse With {
                                           .message = errMsg
                                           })
    End Function

    <HttpGet>
    Public Function GetAllTasks() As System.Net.Http.HttpResponseMessage
        Dim oResponse As New WebApiListResponse
        Dim errMsg As String = String.Empty
        Try
            APIActions.GetCompanyIDFromHttpRequest(Request)
            ' Returns every exported task with no filtering or paging.
            oResponse.rows = gICalendar.GetExportTaskList()
        Catch ex As Exception
            errMsg = ex.Message
        End Try
        If String.IsNullOrEmpty(errMsg) Then
            Return WebAPIHelper.ResponseResult(oResponse)
        End If
        Return WebAPIHelper.ResponseResult(New WebApiResponse With {
                                           .message = errMsg
                                           })
    End Function

    <HttpPost>
    Public Function Add(ByVal message As System.Net.Http.HttpRequestMessage) As System.Net.Http.HttpResponseMessage
        Try
            Dim strArgs = Request.Content.ReadAsStringAsync().Result
            Dim jss = New JavaScriptSerializer()
            Dim args As ApiTaskArgs
            If IsJson(strArgs) Then
                args = jss.Deserialize(Of ApiTaskArgs)(strArgs)
            Else
                args = WebAPIHelper.ConvertQueryStringToObject(Of ApiTaskArgs)(strArgs)
            End If
            ' taskid is not forwarded, so a POST always goes in with taskid 0 even when the body
            ' carries one.
            Return Add(args.taskname, args.assignee, args.startdate, args.duedate, args.status, args.followers, args.percentage, args.priority, args.description, args.chatroomname)
        Catch ex As Exception
            Return WebAPIHelper.ResponseResult(New WebApiResponse With {
                                       .message = ex.Message
                                       })
        End Try
    End Function

    <HttpPost>
    Public Function Add(ByVal taskname As String, ByVal assignee As String, Optional ByVal startdate As String = "", Optional ByVal duedate As String = "", Optional ByVal status As String = "", Optional ByVal followers As String = "", Optional ByVal percentage As Int16 = 0, Optional ByVal priority As String = "", Optional ByVal description As String = "", Optional ByVal chatroomname As String = "", Optional ByVal taskid As Long = 0) As System.Net.Http.HttpResponseMessage
        Try
            Dim oResponse = New WebApiResponse
            Dim oChatroom = New WebApiChatRoom
            Dim assigneeID As Long = gLS.GetUserID(assignee)
            Dim taskRef As String = String.Empty

            ' The checks run in sequence and each one overwrites message, so only the last failing
            ' check is reported; a missing name plus an unknown assignee reports the assignee.
            If taskid > 0 AndAlso Not CalendarActions.CheckTaskExists(taskid) Then
                oResponse.message = "Task does not exists!"
            End If

            If String.IsNullOrEmpty(taskname) Then
                oResponse.message = "Task Name is required!"
            End If

            ' GetUserID returning 0 is treated as an unknown user.
            If assigneeID = 0 Then
                oResponse.message = String.Format("{0} user does not exists!", assignee)
            End If

            If Not String.IsNullOrEmpty(chatroomname) Then
                Dim ctn = gLS.GetChatRoom(chatroomname)
                If ctn Is Nothing Then
                    oResponse.message = String.Format("{0} chatroom does not exists!", chatroomname)
                Else
                    ' The room name is replaced by its key, and the key is what AddTask receives.
                    chatroomname = ctn.RoomKey
                End If
            End If

            ' AddTask runs only when success is set, but the response below is still chosen by
            ' whether message is empty.
            If oResponse.success Then
                If String.IsNullOrEmpty(startdate) Then
                    ' Missing dates default to 1900-01-01 before they go through UTCFormatDate and
                    ' ToUniversalTime.
                    startdate = "1900-01-01"
                End If

                If String.IsNullOrEmpty(duedate) Then
                    duedate = "1900-01-01"
                End If

                If (followers Is Nothing) Then
                    followers = String.Empty
                End If

                If Not String.IsNullOrEmpty(followers) Then
                    ' A Nothing result signals that the conversion hit a logged exception, so the
                    ' add is aborted; the outer Catch turns this into an error response.
                    followers = ConvertFollowersToSystemFollowers(followers.Split(","c))
                    If followers Is Nothing Then
                        Throw New Exception("Followers could not be resolved!")
                    End If
                End If

                ' taskid is 0 for a new task or the existing id when called from Update.
                TaskActions.AddTask(0, taskid, taskname, UTCFormatDate(startdate).ToUniversalTime, UTCFormatDate(duedate).ToUniversalTime, 0, assigneeID, followers, 0, chatroomname, percentage, ConvertPriority(priority), description, 0, taskRef, "", "", "", "", 0, status, "", 0, "", False, "")
            End If

            If String.IsNullOrEmpty(oResponse.message) Then
                Return WebAPIHelper.ResponseResult(New WebApiSuccessResponse())
            Else
                Return WebAPIHelper.ResponseResult(oResponse)
            End If
        Catch ex As Exception
            Return WebAPIHelper.ResponseResult(New WebApiResponse With {
                                       .message = ex.Message
                                       })
        End Try
    End Function

    <HttpPut>
    Public Function Update(ByVal message As System.Net.Http.HttpRequestMessage) As System.Net.Http.HttpResponseMessage
        Try
            Dim strArgs = Request.Content.ReadAsStringAsync().Result
            Dim jss = New JavaScriptSerializer()
            Dim args As ApiTaskArgs
            If IsJson(strArgs) Then
                args = jss.Deserialize(Of ApiTaskArgs)(strArgs)
            Else
                args = WebAPIHelper.ConvertQueryStringToObject(Of ApiTaskArgs)(strArgs)
            End If
            ' Unlike the POST body handler, this passes args.taskid, so the same Add path updates
            ' an existing task.
            Return Add(args.taskname, args.assignee, args.startdate, args.duedate, args.status, args.followers, args.percentage, args.priority, args.description, args.chatroomname, args.taskid)
        Catch ex As Exception
            Return WebAPIHelper.ResponseResult(New WebApiResponse With {
                                       .message = ex.Message
                                       })
        End Try
    End Function

    <HttpPut>
    Public Function Update(ByVal taskid As Long, ByVal taskname As String, ByVal assignee As String, Optional ByVal startdate As String = "", Optional ByVal duedate As String = "", Optional ByVal status As String = "", Optional ByVal followers As String = "", Optional ByVal percentage As Int16 = 0, Optional ByVal priority As String = "", Optional ByVal description As String = "", Optional ByVal chatroomname As String = "") As System.Net.Http.HttpResponseMessage
        ' Only reorders the arguments, so validation and defaults are identical to Add.
        Return Add(taskname, assignee, startdate, duedate, status, followers, percentage, priority, description, chatroomname, taskid)
    End Function

    <HttpDelete>
    Public Function Delete(ByVal id As Long) As System.Net.Http.HttpResponseMessage
        Dim oResponse = New WebApiResponse
        Try
            ' DeleteTask runs only when this existence check left no message.
            If Not CalendarActions.CheckTaskExists(id) Then
                oResponse.message = "Task does not exists!"
            End If

            If oResponse.success Then
                Dim groupChat As String = String.Empty
                Dim groupID As Long = 0
                TaskActions.DeleteTask(0L, id, groupChat, groupID, "")
            End If
        Catch ex As Exception
            oResponse.message = ex.Message
        End Try
        If String.IsNullOrEmpty(oResponse.message) Then
            Return WebAPIHelper.ResponseResult(New WebApiSuccessResponse())
        End If
        Return WebAPIHelper.ResponseResult(oResponse)
    End Function

    ''' <summary>
    ''' Sorts each follower entry by its suffix. Entries ending "|" or with no known suffix are
    ''' users, "|C" marks chatrooms and "|D" marks devices; the text before the first "|" is kept.
    ''' Users become IDs, chatrooms become room keys with "||C", and devices keep their name with
    ''' "||D". For example, {"ann|", "sales|C", "pad1|D"} gives "7,R1||C,pad1||D" if ann's id is 7
    ''' and the room key is R1. On an exception the error is logged and Nothing is returned.
    ''' </summary>
    Public Shared Function ConvertFollowersToSystemFollowers(aFollowers As String()) As String
        Const SEPERATOR As String = ","
        Try
            Dim Users = New String() {}
            Dim Chatrooms = New String() {}
            Dim Devices = New String() {}
            Dim lstFollowers = New List(Of String)
            If (aFollowers IsNot Nothing) AndAlso (aFollowers.Count > 0) Then
                ' Union removes duplicates, so "ann" and "ann|" produce one user; an entry such as
                ' "a|b" is kept whole as a bare user name.
                Users = (From s In aFollowers Where s.EndsWith("|") Select s.Split("|"c)(0)).Union((From s In aFollowers Where Not (s.EndsWith("|") OrElse s.EndsWith("|C") OrElse s.EndsWith("|D")) Select s)).ToArray()
                Chatrooms = (From s In aFollowers Where s.EndsWith("|C") Select s.Split("|"c)(0)).ToArray()
                Devices = (From s In aFollowers Where s.EndsWith("|D") Select s.Split("|"c)(0)).ToArray()
            End If

            If (Users IsNot Nothing) AndAlso (Users.Count > 0) Then
                ' Convert to userid
                Dim sUsers = gLS.GetUserIDsByName(Users)
                ' User IDs are added without a suffix, which is how they are told apart from rooms
                ' and devices.
                lstFollowers.AddRange(sUsers.Select(Function(u) u.ToString).ToList)
            End If

            If (Chatrooms IsNot Nothing) AndAlso (Chatrooms.Count > 0) Then
                ' Convert to roomkey
                Dim sChatroords = gLS.GetChatRoomKeysByName(Chatrooms)
                lstFollowers.AddRange(sChatroords.Select(Function(c) c & "||C"))
            End If

            If (Devices IsNot Nothing) AndAlso (Devices.Count > 0) Then
                lstFollowers.AddRange(Devices.Select(Function(d) d & "||D"))
            End If

            ' Input with nothing to convert yields an empty string rather than Nothing, so callers
            ' see Nothing only after an exception.
            Return String.Join(SEPERATOR, lstFollowers)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Matching ignores case: HIGH gives 0, LOW gives 2, and anything else, including Nothing or an
    ''' empty string, gives 1.
    ''' </summary>
    Private Shared Function ConvertPriority(priority As String) As Int16
        Try
            If priority Is Nothing Then
                priority = String.Empty
            End If

            Select Case priority.ToUpper
                Case "HIGH"
                    Return 0
                Case "LOW"
                    Return 2
                Case Else
                    Return 1
            End Select
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
        ' Reached only after a logged exception, in which case the result is 0, the HIGH value.
        Return 0
    End Function
End Class

''' <summary>
''' Holds the fields shared by both body formats for Add and Update; the lowercase names match the
''' incoming JSON or query-string keys, and taskid is read only by the Update body handler.
''' </summary>
Public Class ApiTaskArgs
    Public Property taskid As Long
    Public Property taskname As String
    Public Property assignee As String
    Public Property startdate As String
    Public Property duedate As String
    Public Property status As String
    Public Property followers As String
    Public Property percentage As Int16
    Public Property priority As String
    Public Property description As String
    Public Property chatroomname As String

End Class
