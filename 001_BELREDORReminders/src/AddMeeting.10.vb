' Keeps the embedded web page in step when a user leaves the meeting and after a task has been
' posted. OnUserLeave looks up the departed user and clears any pending denied-manager to-do
' entry. If the meeting exists on the server, it re-adds the user to the assignee, creator or
' follower displays through page scripts. PostTask uses the server meeting ID, the parent key and
' the task source to choose between notifying a parent window, opening a group chat or simply
' closing the form. A non-empty message instead leaves the form open and shows the message through
' UpdateStatus.
Imports Newtonsoft.Json.Linq
Imports BELREDOR.Plugin
Imports BELREDOR.Common

Partial Public Class AddMeeting
    Inherits Plugin.Details

#Region "Receive"
    Public Sub OnUserLeave(message As Packet.protocol.client.Message)
        Dim projectTask = New OTProjectTask()
        Dim projectTaskUser = New OTProjectTaskUsers()
        ' CLng throws on a non-numeric sender, so a bad sender fails here before any lookup.
        Dim uid As Long = CLng(message.From.User)
        Dim taskArgs As OTProjectTaskArgs
        Dim taskUserArgs As List(Of OTProjectTaskUserArgs)

        Dim requestedUser As BELREDOR.User.UserInfo = BELREDOR.User.UserServices.GetUser(uid)
        Dim deniedType As String = String.Empty

        If (requestedUser IsNot Nothing) Then

            Dim RemindType As Short = 0

            ' If TryParse fails, RemindType stays 0, so only a script result equal to the Leave
            ' type triggers AddDeniedUserForLeave.
            Short.TryParse(CStr(webMeeting.Document.InvokeScript("getremindertype")), RemindType)

            If RemindType = ModRemind.ReminderType.Leave Then
                AddDeniedUserForLeave(requestedUser)
            End If

            Dim deniedTaskKey As String = "DENIEDMANAGERUSER_" & CStr(uid)

            ' deniedType becomes "M" only when this key existed, and it is later passed to
            ' addfollowertolist.
            If ToDoTask.CheckTaskExists(deniedTaskKey) Then
                ToDoTask.Remove(deniedTaskKey)
                deniedType = "M"
            End If

            ' A zero ServerMeetingID means there is no server task to read, so no displays are
            ' rebuilt.
            If ServerMeetingID <> 0 Then

                taskArgs = projectTask.GetProjectTask(ModRemind.OTDB, ServerMeetingID, Source, 0)
                If taskArgs IsNot Nothing Then
                    If taskArgs IsNot Nothing Then
                        ' The AssigneeID > 0 test stops an unassigned task (ID 0) from matching a
                        ' user whose ID is 0.
                        If taskArgs.AssigneeID > 0 AndAlso taskArgs.AssigneeID = uid Then
                            webMeeting.Document.InvokeScript("clearassignee")
                            webMeeting.Document.InvokeScript("addassigneetolist", New String() {requestedUser.Name, CStr(requestedUser.UserId), BELREDOR.User.UserServices.GetUserPhotoPath(requestedUser, "")})

                            Dim userHtml As String = GetUserHtml(uid, "clear-margin-left", "", "", 0, "")

                            webMeeting.Document.InvokeScript("addeventdisplayapprover", New String() {userHtml})
                        End If
                        If taskArgs.CreatedBy = uid Then
                            Dim userHtml As String = GetUserHtml(uid, "clear-margin-left", "", "", 0, "")
                            webMeeting.Document.InvokeScript("addeventdisplaycreatedby", New String() {userHtml})
                        End If
                    End If

                    taskUserArgs = projectTaskUser.GetProjectTaskUsers(ModRemind.OTDB, New Long() {ServerMeetingID}, Source, 0)
                    ' The user is re-added as a follower only when a row with a positive UserID
                    ' equal to uid is among the task's users.
                    If taskUserArgs IsNot Nothing AndAlso taskUserArgs.Count > 0 AndAlso taskUserArgs.Where(Function(u) u.UserID > 0 AndAlso u.UserID = uid).FirstOrDefault() IsNot Nothing Then
                        webMeeting.Document.InvokeScript("addfollowertolist", New String() {requestedUser.Name, CStr(requestedUser.UserId), BELREDOR.User.UserServices.GetUserPhotoPath(requestedUser, ""), deniedType, CStr(0)})
                        Dim marginTop As String = GetUserHtml(requestedUser.UserId, "", "", "", 0, "")
                        webMeeting.Document.InvokeScript("appendeventdisplayfollower", New String() {marginTop})
                    End If
                End If
            End If
        End If
    End Sub

#End Region

#Region "Get Assignee and followers from OT"
    Public Sub PostTask(ByVal message As String, projectTask As PostTaskArg)
        If String.IsNullOrEmpty(message) Then
            ' iscreate is read before _parentKey is changed below. It therefore reflects the key
            ' on entry, and it controls SetDetailActiveWindow and the flag sent with the
            ' notification.
            Dim iscreate As Boolean = Not String.IsNullOrEmpty(_parentKey)

            ' For an unsaved, unparented task whose source is not "ot", the parent key is the
            ' project name, which also marks a chat room, or else the assignee's user key.
            If _serverMeetingID = 0 AndAlso String.IsNullOrEmpty(_parentKey) AndAlso (projectTask IsNot Nothing) AndAlso projectTask.source <> "ot" Then
                If Not String.IsNullOrEmpty(projectTask.projectname) Then
                    _parentKey = projectTask.projectname
                    _isChatRoom = True
                Else
                    _parentKey = CStr(TaskActions.MakeUserKey(projectTask.assigneeid))
                End If

                'if assignee is current user
                If projectTask.assigneeid = BELREDOR.User.UserServices.GetCurrentUserID() Then
                    ' A task assigned to the current user gets no parent key, so no notification
                    ' is sent.
                    _parentKey = String.Empty
                End If
            End If

            ' Source "le" clears the parent key even if the branch above has just set it.
            If projectTask IsNot Nothing AndAlso projectTask.source = "le" Then
                _parentKey = String.Empty
            End If


            If Not String.IsNullOrEmpty(_parentKey) Then
                If iscreate Then ModRemind.PHost.SetDetailActiveWindow(_parentKey)
                If projectTask IsNot Nothing Then
                    ReminderActions.SendNotificationToSameUser(projectTask.taskid, _parentKey, projectTask.taskname, projectTask.source, projectTask.assigneename, projectTask.projectname, _isChatRoom, CDate(projectTask.startdate), CDate(projectTask.enddate), projectTask.taskpriority, iscreate, 0, projectTask.description)
                End If
            Else
                ' With no parent key, a saved meeting that has an open parent key opens a group
                ' chat instead, and Return skips the second CloseForm.
                If Not String.IsNullOrEmpty(_openParentKey) AndAlso _serverMeetingID > 0 AndAlso (projectTask IsNot Nothing) Then
                    IsFormClose = True
                    CloseForm(False)
                    ReminderActions.OpenGroupChat(_serverMeetingID, projectTask.source, projectTask, _remoteServerID)
                    Return
                End If
            End If

            IsFormClose = True
            CloseForm(False)
        Else
            ' The form stays open and IsSavePressed is reset, so the user can save again.
            IsSavePressed = False
            UpdateStatus(message)
        End If
    End Sub

    Public Sub UpdateStatus(message As String)
        webMeeting.Document.InvokeScript("updatestatus", New String() {message})
    End Sub

#End Region

End Class
