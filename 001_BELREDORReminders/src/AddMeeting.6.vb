' Builds the HTML fragments and browser-script calls behind an event and leave-request form, and
' keeps the form's height within the screen. Attendee faces, notify-user lists, verdict badges and
' weekday names are built from the current meeting's users and from the form-level fields
' _serverMeetingID, _source, _remoteServerID, _eventArg and ULeaveSettings. Default approvers and
' notify users are pushed into the embedded page through webMeeting.Document.InvokeScript, so the
' page must be loaded before those methods run. Each method except HtmlText catches and logs its
' exceptions through LogData, so a failing function returns its type's default value instead of
' throwing.
Imports BELREDOR.Common
Imports BELREDOR.User
Imports BELREDOR.OMDB
Imports BELREDOR.Plugin
Imports OM.Packet
Imports BELREDOR.Leave.Admin

Partial Public Class AddMeeting
Inherits Plugin.Details

#Region " Friend field "
#End Region

    ''' <summary>
    ''' Builds at most five face images, the assignee first and then the meeting's users, skipping
    ''' the creator and repeated IDs. requiredCount counts every distinct person found, including
    ''' those over the cap or without a photo, and countLoop counts only the images written; the gap
    ''' becomes a "+N" marker.
    ''' </summary>
    Private Function GetEventFacesHtml(assigneeID As Long, assigneeName As String, createdBy As Long) As String
        Try
            Dim pMeetingUsers As New OTProjectTaskUsers()
            Dim users As List(Of OTProjectTaskUserArgs)
            Dim deptPath As String = UserServices.GetDepartmentImagePath()
            Dim faceBuilder As New Text.StringBuilder()

            Dim countLoop As Integer = 0
            Dim requiredCount As Integer = 0

            Dim distinctUsers As New List(Of Long)()
            ' The assignee counts only when a photo path is found, and joins distinctUsers only
            ' when it has an ID, so a name-only assignee cannot block a later user entry.
            If assigneeID > 0 OrElse Not String.IsNullOrEmpty(assigneeName) Then
                Dim assigneeImagePath As String = GetEventFacePhoto(assigneeID, assigneeName)
                If Not String.IsNullOrEmpty(assigneeImagePath) Then
                    faceBuilder.AppendFormat("<img class='ev-face' src='{0}' title='{1}' />", HtmlText(assigneeImagePath), HtmlText(assigneeName))
                    countLoop += 1
                    requiredCount += 1
                    If assigneeID > 0 Then
                        distinctUsers.Add(assigneeID)
                    End If
                End If
            End If

            ' Users are fetched for this single meeting ID, scoped by the form's source and remote
            ' server.
            users = pMeetingUsers.GetProjectTaskUsers(OTDB, New Long() {_serverMeetingID}, _source, _remoteServerID)
            If users IsNot Nothing Then
                For Each pUser As OTProjectTaskUserArgs In users
                    If pUser.UserID <> createdBy AndAlso Not distinctUsers.Contains(pUser.UserID) Then
                        distinctUsers.Add(pUser.UserID)
                        requiredCount += 1

                        ' The cap of five includes the assignee. A user past the cap still raises
                        ' requiredCount, so it shows up in the "+N" total.
                        If countLoop < 5 Then

                            Dim imagePath As String
                            ' Department entries (type "D") share the one department image rather
                            ' than a per-user photo.
                            If pUser.Type = "D" Then
                                imagePath = deptPath
                            Else
                                imagePath = GetEventFacePhoto(pUser.UserID, pUser.Key)
                            End If

                            If Not String.IsNullOrEmpty(imagePath) Then
                                faceBuilder.AppendFormat("<img class='ev-face' src='{0}' title='{1}' />", HtmlText(imagePath), HtmlText(pUser.Key))
                                countLoop += 1
                            End If
                        End If
                    End If
                Next
            End If

            ' No image at all yields an empty string, even if users were found without photos.
            If faceBuilder.Length = 0 Then Return String.Empty

            ' Example: an assignee with a photo plus seven other distinct users with photos gives
            ' countLoop 5 and requiredCount 8, so "+3" is appended.
            If requiredCount > countLoop Then faceBuilder.AppendFormat("<span class='ev-face-more'>+{0}</span>", requiredCount - countLoop)
            Return faceBuilder.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' OT-task sources and remote servers have no local user record, so the photo is looked up by
    ''' display name; otherwise the local user is resolved by ID.
    ''' </summary>
    Private Function GetEventFacePhoto(userID As Long, displayName As String) As String
        Try
            If ModRemind.IsOTTask(_source) OrElse _remoteServerID > 0 Then Return UserServices.GetUserPhotoPath(Nothing, displayName)
            Return UserServices.GetUserPhotoPath(UserServices.GetUser(userID), "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Makes text fit both element content and single-quoted attribute values; null or empty input
    ''' is returned unchanged.
    ''' </summary>
    Private Shared Function HtmlText(value As String) As String
        If String.IsNullOrEmpty(value) Then Return value
        ' Apostrophes are always written as &#39; because the markup built in this class quotes
        ' attributes with single quotes.
        Return System.Net.WebUtility.HtmlEncode(value).Replace("'", "&#39;")
    End Function

    ''' <summary>
    ''' Dates with a year of 1900 or earlier are treated as unset, and each falls back to the other.
    ''' Weekday names follow the current culture, e.g. a Monday start and a Wednesday finish give
    ''' "Monday - Wednesday".
    ''' </summary>
    Private Function GetLeaveDayNames() As String
        Try
            Dim sd As Date = _eventArg.StartDate
            Dim fd As Date = _eventArg.FinishDate
            If sd.Year <= 1900 Then sd = fd
            If fd.Year <= 1900 Then fd = sd
            ' Both dates are unset, so there is no day to name.
            If sd.Year <= 1900 Then Return String.Empty

            If sd.Date = fd.Date Then Return sd.ToString("dddd")

            Return String.Format("{0} - {1}", sd.ToString("dddd"), fd.ToString("dddd"))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Maps the leave state to a CSS class and localized text: 1 approved, 2 declined, 3 cancelled,
    ''' and any other value, including 0, awaiting approval. Declined and cancelled share the
    ''' "ev-no" style.
    ''' </summary>
    Private Function GetLeaveVerdictBadge(leaveState As Short) As String
        Try
            Dim cls As String
            Dim verdictDesc As String

            Select Case leaveState
                Case 1
                    cls = "ev-ok"
                    verdictDesc = ChangeLanguageForText("Approved")
                Case 2
                    cls = "ev-no"
                    verdictDesc = ChangeLanguageForText("Declined")
                Case 3
                    cls = "ev-no"
                    verdictDesc = ChangeLanguageForText("Cancelled")
                Case Else
                    cls = "ev-wait"
                    verdictDesc = ChangeLanguageForText("Awaiting approval")
            End Select

            Return String.Format("<span class='ev-badge {0}'>{1}</span>", cls, verdictDesc)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds a comma-separated list of the meeting's notify users, excluding the creator.
    ''' Departments use the shared department image, and people are rendered by GetUserHtml.
    ''' </summary>
    Private Function GetNotifyUsersHtml(createdBy As Long) As String
        Try
            Dim pMeetingUsers As New OTProjectTaskUsers()
            Dim users As List(Of OTProjectTaskUserArgs)
            Dim pUser As OTProjectTaskUserArgs
            Dim usersBuilder As New Text.StringBuilder()
            Dim deptPath As String = UserServices.GetDepartmentImagePath()

            Dim i As Short = 0
            Dim total As Short
            Dim separator As String
            Dim exClass As String
            users = pMeetingUsers.GetProjectTaskUsers(OTDB, New Long() {_serverMeetingID}, _source, _remoteServerID)
            If users IsNot Nothing AndAlso users.Count > 0 Then
                separator = ", "
                exClass = " clear-margin-left"
                ' The creator is removed before total is taken, so the "last item has no
                ' separator" check lines up with what is actually emitted.
                users = users.Where(Function(u) u.UserID <> createdBy).ToList()

                total = users.Count
                For Each pUser In users
                    i += 1
                    ' Example: three users get ", ", ", " and then an empty separator.
                    If i = total Then separator = String.Empty
                    ' The leading "clear-margin-left" class stays until something has been
                    ' written. If the first user renders empty in GetUserHtml, the next entry
                    ' still receives it.
                    If i > 1 AndAlso usersBuilder.Length > 0 Then exClass = String.Empty

                    If pUser.Type = "D" Then
                        usersBuilder.AppendFormat("<img class='circle-photo approved{3}' src='{1}' /> {0}{2}",
                                                  HtmlText(pUser.Key), HtmlText(deptPath), separator, exClass)
                    Else
                        usersBuilder.Append(GetUserHtml(pUser.UserID, exClass, separator, pUser.Key, _remoteServerID, _source))
                    End If
                Next
            End If

            Return usersBuilder.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' For OT-task or remote sources the supplied display name is used as is. For local users the
    ''' name comes from the user record, and the current user is shown as the localized "Me". An
    ''' empty name, for example an unknown local user, produces an empty string.
    ''' </summary>
    Private Function GetUserHtml(userID As Long, Optional exClass As String = "", Optional separator As String = "",
                                 Optional displayName As String = "", Optional remoteServerID As Long = 0, Optional source As String = "") As String
        Try
            Dim disPlayHtml As String = String.Empty
            Dim imagePath As String
            Dim pUser As UserInfo
            Dim name As String
            If ModRemind.IsOTTask(source) OrElse remoteServerID > 0 Then
                name = displayName
                imagePath = UserServices.GetUserPhotoPath(Nothing, name)
            Else
                pUser = UserServices.GetUser(userID)
                imagePath = UserServices.GetUserPhotoPath(pUser, "")
                If pUser IsNot Nothing Then
                    name = pUser.Name
                    If pUser.UserId = UserServices.GetCurrentUserID() Then name = ChangeLanguageForText("Me")
                End If
            End If

            If Not String.IsNullOrEmpty(name) Then disPlayHtml = String.Format("<img class='circle-photo approved {3}' src='{1}' /> {0}{2}",
                                            HtmlText(name), HtmlText(imagePath), separator, exClass)

            Return disPlayHtml
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Hands the current event and leave settings to the shared ReminderActions builder;
    ''' totalWorkingDays is passed by reference straight through to it.
    ''' </summary>
    Private Function GetLeaveOnHtml(ByRef totalWorkingDays As String) As String
        Try
            Return ReminderActions.GetLeaveOnHtml(_eventArg, ULeaveSettings, totalWorkingDays, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Chooses and applies a default approver for a new leave request. When no configured approver
    ''' other than the current user exists, the request becomes self-approved: the current user is
    ''' the assignee and the page hides the approver choice.
    ''' </summary>
    Public Sub SetDefaultApprover(Optional ByRef defaultApprover As Long = 0)
        Try
            Dim lastApprover As Long
            Dim isSelfApproval As Boolean
            Dim validApproverCount As Short

            ' Existing meetings, preset tasks and leaves started elsewhere keep their own
            ' approver, so nothing is defaulted and the page is not toggled.
            If ServerMeetingID > 0 OrElse _defaultPTaskArg IsNot Nothing OrElse _isOriginatedLeave Then Exit Sub

            Dim currentUserID = UserServices.GetCurrentUserID()
            ' Only approvers other than the current user count toward deciding between a chosen
            ' approver and self-approval.
            If ULeaveSettings IsNot Nothing Then validApproverCount = ULeaveSettings.Approvers.Where(
                                                                      Function(a) a <> currentUserID).Count()
            If ULeaveSettings IsNot Nothing AndAlso validApproverCount > 0 Then
                ' Because validApproverCount is above zero, First always finds a match. A manager
                ' may still be picked as their own approver when listed first.
                defaultApprover = ULeaveSettings.Approvers.First(Function(a) a <> currentUserID OrElse PHost.IsAmManager())

                ' The last-used approver is looked up only when there is more than one approver to
                ' choose from.
                If ULeaveSettings.Approvers.Count > 1 Then
                    lastApprover = (New OTProjectTask()).GetLastLeaveApprover(OTDB, currentUserID)
                    If lastApprover > 0 AndAlso (lastApprover <> currentUserID OrElse PHost.IsAmManager()) Then
                        defaultApprover = lastApprover
                    End If
                End If

                ' The precedence is: first the first configured approver the user may choose, then the last-used
                ' approver, then the preset assignee. Each later rule overrides the earlier one.
                ' The assignee wins only if it is a configured approver, is not the current user,
                ' and still resolves to a user.
                If _defaultAssignee > 0 AndAlso
                   _defaultAssignee <> currentUserID AndAlso
                   ULeaveSettings.Approvers.Where(Function(a) a = _defaultAssignee).Count > 0 AndAlso
                   UserServices.GetUser(_defaultAssignee) IsNot Nothing Then
                    defaultApprover = _defaultAssignee
                End If
                If defaultApprover > 0 Then SetAssignee(defaultApprover, "", "")
            Else
                isSelfApproval = True
                SetAssignee(UserServices.GetCurrentUserID(), "", "")
            End If

            ' The script receives the inverted self-approval flag, so the approver UI is shown
            ' whenever a real approver was set up.
            webMeeting.Document.InvokeScript("toggleapprover", New String() {CBit(Not isSelfApproval)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the notify users from the current user's previous leave request. If there are none,
    ''' the page list is left untouched rather than cleared.
    ''' </summary>
    Public Sub SetDefaultLeaveNotifyUsers()
        Try
            Dim modPTaskU As New OTProjectTaskUsers()
            Dim lastNUserIDs As List(Of Long) = modPTaskU.GetLastLeaveNotifyUsers(OTDB, UserServices.GetCurrentUserID(), 0)
            If lastNUserIDs Is Nothing OrElse lastNUserIDs.Count = 0 Then Exit Sub

            ' IDs that no longer match a user from GetAllUsers are silently dropped.
            Dim userArgs As UserInfo() = (From u In UserServices.GetAllUsers() Where lastNUserIDs.Contains(u.UserId) Select u).ToArray()
            If userArgs IsNot Nothing AndAlso (From u In userArgs Select u).Count > 0 Then
                webMeeting.Document.InvokeScript("clearfollowers")
                For Each u In userArgs
                    ' The final argument is 0 here, whereas the approver-based overload passes 1.
                    webMeeting.Document.InvokeScript("addfollowertolist",
                        New String() {u.Name, u.UserId, UserServices.GetUserPhotoPath(u, ""), String.Empty, 0})
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the page's notify list from the leave settings groups that apply to approverID:
    ''' departments first, then individual users. When no group applies, it falls back to the
    ''' previous request's users. If leave settings are missing, it exits before the list is
    ''' cleared.
    ''' </summary>
    Public Sub SetDefaultLeaveNotifyUsers(approverID As Long)
        Try
            Dim notifyGroups As String()
            Dim departs As New List(Of String)()
            Dim nUserIDs As New List(Of Long)()

            Dim groupArgs As List(Of GroupInfo) = UserServices.GetGroupList()
            Dim deptPath As String = UserServices.GetDepartmentImagePath()
            If ULeaveSettings Is Nothing Then Exit Sub

            notifyGroups = (From nz In ULeaveSettings.NotifyUsers Where nz.AppliedApprovers.Contains(approverID) Select nz.Users).ToArray()

            webMeeting.Document.InvokeScript("clearfollowers")
            If notifyGroups IsNot Nothing AndAlso
               (From g In notifyGroups Select g).Count > 0 Then

                ' All matching groups feed the same two lists, so duplicates across groups are
                ' removed below.
                For Each groupStr In notifyGroups
                    ConvertNotifyUsers(groupStr, departs, nUserIDs)
                Next

                If departs IsNot Nothing AndAlso departs.Count > 0 Then
                    departs = departs.Distinct().ToList()
                    ' Only departments that still exist in the group list are shown.
                    groupArgs = groupArgs.Where(Function(g) departs.Contains(g.Groupname)).ToList()
                    For Each g As GroupInfo In groupArgs
                        webMeeting.Document.InvokeScript("addfollowertolist", New String() {g.Groupname, g.Groupname, deptPath, "D", 1})
                    Next
                End If

                If nUserIDs IsNot Nothing AndAlso nUserIDs.Count > 0 Then
                    nUserIDs = nUserIDs.Distinct().ToList()
                    Dim userArgs As UserInfo() = (From u In UserServices.GetAllUsers() Where nUserIDs.Contains(u.UserId) Select u).ToArray()
                    If userArgs IsNot Nothing AndAlso (From u In userArgs Select u).Count > 0 Then
                        For Each u In userArgs
                            webMeeting.Document.InvokeScript("addfollowertolist",
                                New String() {u.Name, u.UserId, UserServices.GetUserPhotoPath(u, ""), String.Empty, 1})
                        Next
                    End If

                    ' Listed users for whom IsUserLeaveAllowed fails for this approver are passed
                    ' on to RequestDeniedUser after the list is filled.
                    Dim deniedUserIDs As Long() = (From nID In nUserIDs Where
                                                  Not ModLeaveAdmin.IsUserLeaveAllowed(approverID, nID) Select nID).ToArray()
                    If deniedUserIDs IsNot Nothing AndAlso (From rID In deniedUserIDs Select rID).Count > 0 Then
                        RequestDeniedUser(deniedUserIDs, False)
                    End If
                End If
            Else
                SetDefaultLeaveNotifyUsers()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the department or user ID appears in any notify group that applies to
    ''' approverID. Each group is parsed into fresh lists, so matches never carry over between
    ''' groups. With no leave settings the query throws, which is logged, and the result is False.
    ''' </summary>
    Public Function IsDefaultNotifyUser(approverID As Long, Optional userID As Long = 0, Optional department As String = "") As Boolean
        Try
            Dim notifyGroups As String() = (From nz In ULeaveSettings.NotifyUsers
                                        Where nz.AppliedApprovers.Contains(approverID) Select nz.Users).ToArray()

            If notifyGroups IsNot Nothing AndAlso
               (From g In notifyGroups Select g).Count > 0 Then
                Dim nUserIDs As List(Of Long)
                Dim departs As List(Of String)

                For Each groupStr In notifyGroups
                    departs = New List(Of String)()
                    nUserIDs = New List(Of Long)()

                    ConvertNotifyUsers(groupStr, departs, nUserIDs)

                    If Not String.IsNullOrEmpty(department) AndAlso
                       departs IsNot Nothing AndAlso departs.Count > 0 AndAlso
                       departs.Contains(department) Then
                        Return True
                    End If

                    If userID > 0 AndAlso
                       nUserIDs IsNot Nothing AndAlso nUserIDs.Count > 0 AndAlso
                       nUserIDs.Contains(userID) Then
                        Return True
                    End If
                Next
            End If

            Return False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Parses "value||type" entries separated by commas and appends them to the caller's lists.
    ''' Type "D" adds a department name, and any other type parses the value as a user ID. Example:
    ''' "Sales||D,42||P" adds "Sales" and 42.
    ''' </summary>
    Private Sub ConvertNotifyUsers(users As String, departments As List(Of String), nUsers As List(Of Long))
        Try
            If String.IsNullOrEmpty(users) Then Exit Sub

            Dim notifyUsers As String() = Split(users, ",")
            If (From nu In notifyUsers Select nu).Count > 0 Then
                For Each nus As String In notifyUsers
                    Dim groupAr As String() = Split(nus, "||")
                    ' An entry without "||" throws here, and the catch ends parsing with earlier
                    ' entries already added.
                    Select Case groupAr(1)
                        Case "D"
                            departments.Add(groupAr(0))
                        Case Else
                            nUsers.Add(CLng(groupAr(0)))
                    End Select
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the thread that raised the leave event. The load is posted to the form's UI thread,
    ''' and a disposed form is skipped because BeginInvoke would fail on it.
    ''' </summary>
    Private Sub OnUserLeave(eDetail As OTProjectTaskArgs)
        Try
            If IsDisposed Then Exit Sub

            ' The leave requested in LoadMeeting() has come: it is shown as a stored one is.
            BeginInvoke(New MethodInvoker(Sub() LoadMeeting(eDetail)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuManagerUser_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuManagerUser.Click
        Try
            ' The menu does nothing until mnuUserType.Tag holds a user type, which is what the
            ' script toggles.
            If String.IsNullOrEmpty(mnuUserType.Tag) Then Exit Sub

            mnuManagerUser.Checked = Not mnuManagerUser.Checked
            webMeeting.Document.InvokeScript("toggleusertype", New String() {mnuUserType.Tag})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region " Edit Event "
    ''' <summary>
    ''' Marks the form as editing. Only leave events reload their details, and other reminder types
    ''' just keep the flag.
    ''' </summary>
    Public Sub EditEvent()
        Try
            _isEditEvent = True

            Select Case _reminderType
                Case ModRemind.ReminderType.LeaveEvent
                    LoadLeaveDetailsAfterUserSettings()
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region " Window resize "
    ''' <summary>
    ''' Sizes the form to the page body height plus a fixed allowance: 95 for existing meetings or
    ''' ID -1, and 70 otherwise. If the script value does not parse, cHeight stays 0. Example: a 600
    ''' body on a new meeting gives 670.
    ''' </summary>
    Public Sub ResetFormHeight()
        Try
            If Not TopLevel OrElse
               WindowState = FormWindowState.Maximized Then Exit Sub

            Dim cHeight As Long
            Long.TryParse(webMeeting.Document.InvokeScript("getbodyheight"), cHeight)
            Dim newHeight As Long = cHeight + IIf(_serverMeetingID > 0 OrElse _serverMeetingID = -1, 95, 70)

            Dim workingHeight As Integer = Screen.FromControl(Me).WorkingArea.Height
            ' Content taller than the screen caps the height and drops the minimum to
            ' MIN_FORM_HEIGHT. Otherwise the minimum equals the content height, so the user cannot
            ' shrink the form below its content.
            If newHeight > workingHeight Then
                newHeight = workingHeight
                MinimumSize = New Size(MinimumSize.Width, MIN_FORM_HEIGHT)
            Else
                MinimumSize = New Size(MinimumSize.Width, newHeight)
            End If

            FitToWorkingArea(newHeight)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clamps the form's height and top so it lies inside the current screen's working area. It
    ''' acts only on a top-level form in the normal state and calls SetBounds only when something
    ''' changes.
    ''' </summary>
    Public Sub FitToWorkingArea(Optional desiredHeight As Integer = 0)
        Try
            If Not TopLevel OrElse
               WindowState <> FormWindowState.Normal Then Exit Sub

            Dim wa As Rectangle = Screen.FromControl(Me).WorkingArea
            Dim newHeight As Integer = If(desiredHeight > 0, desiredHeight, Height)

            If newHeight > wa.Height Then
                ' The minimum is lowered first because Windows Forms will not let Height go below
                ' MinimumSize.
                If MinimumSize.Height > wa.Height Then
                    MinimumSize = New Size(MinimumSize.Width, MIN_FORM_HEIGHT)
                End If
                newHeight = wa.Height
            End If

            Dim newTop As Integer = Top
            ' Example: a working area from 0 to 1040 with Top 500 and a height of 700 gives 1200,
            ' so the form moves up to 340.
            If newTop + newHeight > wa.Bottom Then newTop = wa.Bottom - newHeight
            If newTop < wa.Top Then newTop = wa.Top

            If newTop <> Top OrElse
               newHeight <> Height Then
                SetBounds(Left, newTop, Width, newHeight)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region " Adjustment "
    ''' <summary>
    ''' Forwards the tab layout change to the page script, skipping it while no document is loaded.
    ''' </summary>
    Private Sub AddMeeting_SetMoveTabNotification(className As String, newTabCount As Integer, containsMoreTab As Boolean, containsNewTab As Boolean) Handles Me.SetMoveTabNotification
        Try
            If webMeeting.Document Is Nothing Then Exit Sub
            webMeeting.Document.InvokeScript("setmovetabclassname", New String() {className, newTabCount})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

End Class
