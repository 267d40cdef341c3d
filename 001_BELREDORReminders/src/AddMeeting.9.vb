' Drives the meeting and leave form's embedded web page from host code: methods build HTML
' fragments or call page scripts through webMeeting.Document.InvokeScript, while ULeaveSettings
' supplies leave types, approvers and notify-user lists. SetDefaultApprover picks an approver and
' applies it through SetAssignee. SetDefaultLeaveNotifyUsers fills the follower list from the
' approver's settings entries, which ConvertNotifyUsers parses, or from the current user's last
' leave notify list. EditEvent sets the edit flag and, for reminder type 10, loads leave options
' into the page. Every method catches its own exceptions and logs them through LogData rather than
' throwing.
Imports BELREDOR
Imports BELREDOR.Common
Imports BELREDOR.User
Imports BELREDOR.Plugin

Partial Public Class AddMeeting : Inherits BELREDOR.Plugin.Details


#Region "Html Helper"
    ''' <summary>
    ''' Embeds three status images and sends the leave type list to the page. If an event argument
    ''' exists, _reminderType is 10, PercentageComplete is 0, and the event either has no server ID
    ''' or was created by the current user, it also preselects the saved status, duration and hour
    ''' options. Otherwise it only shows the event display.
    ''' </summary>
    Private Sub LoadLeaveDetailsAfterUserSettings()
        Try
            Dim leaveTypeListStr As New System.Text.StringBuilder
            HtmlHelper.EmbedImageToSourcePath(My.Resources.thumbs_up_fill, "thumbs_up_fill.png", True)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.thumbs_down_fill, "thumbs_down_fill.png", True)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.block_red, "block_red.png", True)

            For Each lt As LeaveTypeArgs In ULeaveSettings.LeaveTypes
                ' Each type is written as 'Id^Name;', so types 3 'Annual' and 5 'Sick' build
                ' '3^Annual;5^Sick;'.
                leaveTypeListStr.AppendFormat("{0}^{1};", lt.Id, lt.Name)
            Next
            ' Cuts the trailing ';' so the page receives '3^Annual;5^Sick'. The length guard keeps
            ' Remove from running on an empty builder when there are no leave types.
            If leaveTypeListStr.Length > 0 Then leaveTypeListStr.Remove(leaveTypeListStr.Length - 1, 1)

            webMeeting.Document.InvokeScript("setleavetypeoptions", {leaveTypeListStr.ToString})

            If Not _eventArg Is Nothing Then
                If _reminderType = 10 Then
                    If _eventArg.PercentageComplete = 0 AndAlso _
                        (_serverMeetingID = 0 OrElse _eventArg.CreatedBy = UserServices.GetCurrentUserID) Then
                        Dim selectedStartHour, selectedFinishHour As Int16
                        Dim isStartFinish As Boolean

                        ' Duration 1 and any value other than 2 leave both hour flags at 0 and
                        ' isStartFinish False; only duration 2 derives them.
                        Select Case _eventArg.Duration
                            Case 1
                            Case 2
                                ' A year of 1900 on one end is replaced by the other end's value,
                                ' so a range missing its start or finish collapses to a single day
                                ' before the dates are compared.
                                If _eventArg.StartDate.Year = 1900 Then _eventArg.StartDate = _eventArg.FinishDate
                                If _eventArg.FinishDate.Year = 1900 Then _eventArg.FinishDate = _eventArg.StartDate

                                ' Same-day range: a start hour of 9 sets the start flag, any other
                                ' non-zero hour sets the finish flag, and a midnight start sets
                                ' neither. For example, a 13:00 start gives flags 0 and 1.
                                If _eventArg.StartDate.[Date] = _eventArg.FinishDate.[Date] Then
                                    If _eventArg.StartDate.Hour > 0 Then
                                        If _eventArg.StartDate.Hour = 9 Then
                                            selectedStartHour = 1
                                        Else
                                            selectedFinishHour = 1
                                        End If
                                    End If
                                Else
                                    ' Multi-day range: the start flag follows a 15:00 start and
                                    ' the finish flag a 09:00 finish, each checked on its own. So
                                    ' 15:00 on one day to 09:00 on a later day gives 1 and 1.
                                    isStartFinish = True

                                    If _eventArg.StartDate.Hour > 0 Then
                                        If _eventArg.StartDate.Hour = 15 Then
                                            selectedStartHour = 1
                                        End If
                                    End If

                                    If _eventArg.FinishDate.Hour > 0 Then
                                        If _eventArg.FinishDate.Hour = 9 Then
                                            selectedFinishHour = 1
                                        End If
                                    End If
                                End If
                        End Select
                        ' The values are passed in this order: status, duration, start flag,
                        ' finish flag, multi-day bit. Numeric values become strings through
                        ' implicit conversion into the String array.
                        webMeeting.Document.InvokeScript("selectleaveoptions", New String() {_eventArg.TaskStatusID, _eventArg.Duration,
                                                                                selectedStartHour, selectedFinishHour,
                                                                                CBit(isStartFinish)})

                        ' Only events that already have a server ID show the event display on this
                        ' path; new events keep the selected options and return without it.
                        If _serverMeetingID > 0 Then
                            Me.ShowEventDisplay(True, "", "")
                        End If
                        Return
                    End If

                    ' Reached when the event is not in the editable state tested above, so the
                    ' display is shown without any options being preselected.
                    Me.ShowEventDisplay(True, "", "")
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds follower markup from the task users stored for _serverMeetingID, leaving out the
    ''' creator. Type 'D' entries share the department image, and other entries go through
    ''' GetUserHtml. Entries are joined with ', ' except the last one. The result is an empty string
    ''' when there are no users or on failure.
    ''' </summary>
    Private Function GetNotifyUsersHtml(createdBy As Long) As String
        Dim _html As String = ""
        Dim usr As OTProjectTaskUserArgs
        Try
            Dim leaveNUsersArg As New OTProjectTaskUsers
            Dim sb As New System.Text.StringBuilder
            Dim departmentImagePath As String = UserServices.GetDepartmentImagePath()
            Dim notifyUsersArg As List(Of OTProjectTaskUserArgs) = leaveNUsersArg.GetProjectTaskUsers(OTDB, {_serverMeetingID}, _source, _remoteServerID)
            Dim ind As Int16

            If Not notifyUsersArg Is Nothing AndAlso notifyUsersArg.Count > 0 Then
                Dim separator As String = ", "
                Dim exClassName As String = " clear-margin-left"

                ' Filtering happens before counting, so the separator logic only counts the users
                ' that remain.
                notifyUsersArg = (From tsu In notifyUsersArg Where tsu.UserID <> createdBy).ToList
                Dim count As Int16 = notifyUsersArg.Count

                For Each usr In notifyUsersArg
                    ind += 1
                    ' With 3 users, entries 1 and 2 get ', ' and entry 3 gets nothing.
                    If ind = count Then
                        separator = String.Empty
                    End If
                    ' Only the first written entry keeps ' clear-margin-left'. If the first user
                    ' renders as empty text, the next entry still gets the class because sb is
                    ' still empty.
                    If ind > 1 AndAlso sb.Length > 0 Then
                        exClassName = String.Empty
                    End If

                    If usr.Type = "D" Then
                        sb.AppendFormat("<img class='circle-photo approved{3}' src='{1}' /> {0}{2}", System.Net.WebUtility.HtmlEncode(usr.Key), departmentImagePath, separator, exClassName)
                    Else
                        sb.Append(GetUserHtml(usr.UserID, exClassName, separator, usr.Key, _remoteServerID, _source))
                    End If
                Next
            End If

            _html = sb.ToString
        Catch ex As Exception
            LogData(ex)
        End Try

        Return _html
    End Function

    ''' <summary>
    ''' Returns an image-plus-name fragment. For OT-sourced tasks or a remote server, the given
    ''' display name is used and the photo is looked up by that name. Otherwise the user is loaded
    ''' by ID, and the current user is shown as the translated 'Me'. An unresolved or empty name
    ''' gives an empty string.
    ''' </summary>
    Private Function GetUserHtml(userID As Long, Optional exClass As String = "", Optional separator As String = "", Optional displayName As String = "", Optional remoteServerID As Long = 0, Optional source As String = "") As String
        Dim _html As String = ""
        Dim username, uPhotoPath As String
        Dim UserArg As UserInfo

        Try
            _html = String.Empty
            If IsOTTask(source) OrElse remoteServerID > 0 Then
                username = displayName
                uPhotoPath = UserServices.GetUserPhotoPath(Nothing, username)
            Else
                UserArg = UserServices.GetUser(userID)
                uPhotoPath = UserServices.GetUserPhotoPath(UserArg, "")
                If Not UserArg Is Nothing Then
                    username = UserArg.Name
                    If UserArg.UserId = UserServices.GetCurrentUserID Then
                        username = ChangeLanguageForText("Me")
                    End If
                End If
            End If

            If Not String.IsNullOrEmpty(username) Then
                _html = String.Format("<img class='circle-photo approved {3}' src='{1}' /> {0}{2}", System.Net.WebUtility.HtmlEncode(username), uPhotoPath, separator, exClass)
            End If

            Return _html
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Delegates to ReminderActions.GetLeaveOnHtml with the current event and leave settings,
    ''' passing the caller's ByRef totalWorkingDays straight through. It returns an empty string if
    ''' that call throws.
    ''' </summary>
    Private Function GetLeaveOnHtml(ByRef totalWorkingDays As String) As String
        Dim _html As String = ""

        Try
            _html = ReminderActions.GetLeaveOnHtml(_eventArg, ULeaveSettings, totalWorkingDays, False)
        Catch ex As Exception
            LogData(ex)
        End Try

        Return _html
    End Function
#End Region

#Region "Add Meeting, Task, Leave..."
    ''' <summary>
    ''' Runs only for a new leave: no ServerMeetingID, no default project task, and not an
    ''' originated leave. When the settings list an approver other than the current user, the chosen
    ''' approver is applied and also returned through the ByRef parameter. Otherwise the current
    ''' user becomes the assignee, and the approver toggle receives the negated flag.
    ''' </summary>
    Public Sub SetDefaultApprover(Optional ByRef defaultApprover As Long = 0)
        Dim _selectDefaultManagerFlag As Boolean
        Dim _managerCount As Int16

        Try
            If ServerMeetingID > 0 OrElse Not _defaultPTaskArg Is Nothing OrElse _isOriginatedLeave Then Return

            Dim cUserID As Long = UserServices.GetCurrentUserID

            If Not ULeaveSettings Is Nothing Then _managerCount = (From ma In ULeaveSettings.Approvers Where ma <> cUserID).Count
            If Not ULeaveSettings Is Nothing AndAlso _managerCount > 0 Then
                ' Precedence runs from the first approver the user may choose, to the last used
                ' approver (only when several exist), to _defaultAssignee if it is a listed
                ' approver and GetUser resolves it.
                defaultApprover = (From ma In ULeaveSettings.Approvers Where ma <> cUserID OrElse PHost.IsAmManager).First

                If ULeaveSettings.Approvers.Count > 1 Then
                    Dim lastApprover As Long = New OTProjectTask().GetLastLeaveApprover(OTDB, cUserID)
                    ' A last approver of 0, or the current user when PHost.IsAmManager is False,
                    ' is ignored, and the earlier choice stands.
                    If lastApprover > 0 AndAlso (lastApprover <> cUserID OrElse PHost.IsAmManager) Then
                        defaultApprover = lastApprover
                    End If
                End If

                If _defaultAssignee > 0 AndAlso _defaultAssignee <> cUserID Then
                    Dim managerFlag As Boolean = (From ma In ULeaveSettings.Approvers Where ma = _defaultAssignee).Count > 0

                    If managerFlag Then
                        Dim userArg As User.UserInfo = User.UserServices.GetUser(_defaultAssignee)
                        If Not userArg Is Nothing Then
                            defaultApprover = _defaultAssignee
                        End If
                    End If
                End If

                ' The positive-ID check keeps SetAssignee from receiving a zero or negative
                ' approver ID.
                If defaultApprover > 0 Then
                    Me.SetAssignee(defaultApprover, "", "")
                End If
            Else
                _selectDefaultManagerFlag = True
                Me.SetAssignee(UserServices.GetCurrentUserID, "", "")
            End If

            ' This is sent from both branches, so the page's approver control follows whether an
            ' approver list was usable.
            webMeeting.Document.InvokeScript("toggleapprover", New String() {CBit(Not _selectDefaultManagerFlag)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restores followers from the current user's last leave notify list. It returns without
    ''' touching the page when there is no history. Existing followers are cleared only when at
    ''' least one stored ID matches a known user.
    ''' </summary>
    Public Sub SetDefaultLeaveNotifyUsers()
        Try
            Dim leaveNUsersArg As New OTProjectTaskUsers
            Dim iLastLeaveNUsers As List(Of Long) = leaveNUsersArg.GetLastLeaveNotifyUsers(OTDB, UserServices.GetCurrentUserID, 0)
            If iLastLeaveNUsers Is Nothing OrElse iLastLeaveNUsers.Count = 0 Then Return

            ' Stored IDs with no matching user are dropped silently here. The approver overload
            ' instead passes such IDs to RequestDeniedUser.
            Dim defaultNUsers As UserInfo() = (From u In UserServices.GetAllUsers Where iLastLeaveNUsers.Contains(u.UserId)).Select(Function(u) u).ToArray
            If (Not defaultNUsers Is Nothing AndAlso defaultNUsers.Count > 0) Then
                webMeeting.Document.InvokeScript("clearfollowers")

                For Each usr As UserInfo In defaultNUsers
                    webMeeting.Document.InvokeScript("addfollowertolist", New String() {usr.Name, usr.UserId, UserServices.GetUserPhotoPath(usr, ""), String.Empty, 0})
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills followers from the NotifyUsers entries whose ID equals approverID. Departments are
    ''' added before users, and both are added with a final argument of 1. Followers are cleared
    ''' before the fallback runs, so if no entry matches and there is no last-used history, the list
    ''' ends up empty. Missing leave settings exit before anything is cleared.
    ''' </summary>
    Public Sub SetDefaultLeaveNotifyUsers(approverID As Long)
        Try
            Dim sDefaultApprovers As String() = Nothing
            Dim sApprover As String
            Dim departmentImagePath As String

            Dim nUsers As New List(Of Long)
            Dim nDepartments As New List(Of String)

            Dim groupList As List(Of GroupInfo) = UserServices.GetGroupList()
            departmentImagePath = UserServices.GetDepartmentImagePath

            If ULeaveSettings Is Nothing Then Exit Sub
            sDefaultApprovers = (From n In ULeaveSettings.NotifyUsers Where n.ID = approverID Select n.Users).ToArray
            webMeeting.Document.InvokeScript("clearfollowers")

            'group selection
            If sDefaultApprovers Is Nothing OrElse sDefaultApprovers.Count = 0 Then
                SetDefaultLeaveNotifyUsers()
            Else
                ' Several settings entries for the same approver build up in the shared lists, and
                ' Distinct later removes the repeats.
                For Each sApprover In sDefaultApprovers
                    ConvertNotifyUsers(sApprover, nDepartments, nUsers)
                Next

                'department selection
                If nDepartments Is Nothing OrElse nDepartments.Count = 0 Then
                Else
                    nDepartments = nDepartments.Distinct.ToList
                    ' Department names that are not in the group list are dropped, so only known
                    ' groups are added, each with type 'D'.
                    groupList = (From d In groupList Where nDepartments.Contains(d.Groupname)).ToList

                    For Each dprt As GroupInfo In groupList
                        webMeeting.Document.InvokeScript("addfollowertolist", New String() {dprt.Groupname, dprt.Groupname, _
                                                                               departmentImagePath, "D", 1})
                    Next
                End If

                'user selection
                If nUsers Is Nothing OrElse nUsers.Count = 0 Then
                Else
                    nUsers = nUsers.Distinct.ToList
                    Dim dNUsers As UserInfo() = (From u In UserServices.GetAllUsers Where nUsers.Contains(u.UserId)).Select(Function(u) u).ToArray
                    If Not dNUsers Is Nothing AndAlso dNUsers.Count > 0 Then
                        For Each usr As UserInfo In dNUsers
                            webMeeting.Document.InvokeScript("addfollowertolist", New String() {usr.Name, usr.UserId, UserServices.GetUserPhotoPath(usr, ""), String.Empty, 1})
                        Next
                    End If

                    ' IDs found in the settings but absent from GetAllUsers go to
                    ' RequestDeniedUser with False. For example, settings 4, 7 and 9 with known
                    ' users 4 and 9 send {7}.
                    Dim delayedUser() As Long = (From em In nUsers Where Not dNUsers.Any(Function(u) u.UserId = em)).ToArray
                    If delayedUser IsNot Nothing AndAlso delayedUser.Count > 0 Then
                        RequestDeniedUser(delayedUser, False)
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks each settings entry for approverID on its own, testing the department before the
    ''' user. An empty department or a userID of 0 or less skips that test. No match, or an
    ''' exception, returns False, which is the Boolean default.
    ''' </summary>
    Public Function IsDefaultNotifyUser(approverID As Long,
                                        Optional userID As Long = 0,
                                        Optional department As String = "") As Boolean
        Try
            Dim sDefaultApprovers As String() = Nothing
            Dim nDepartments As List(Of String)
            Dim nUsers As List(Of Long)

            sDefaultApprovers = (From n In ULeaveSettings.NotifyUsers Where n.ID = approverID Select n.Users).ToArray

            If Not sDefaultApprovers Is Nothing AndAlso sDefaultApprovers.Count > 0 Then
                For Each sApprover In sDefaultApprovers
                    nDepartments = New List(Of String)
                    nUsers = New List(Of Long)
                    ConvertNotifyUsers(sApprover, nDepartments, nUsers)

                    If Not String.IsNullOrEmpty(department) AndAlso nDepartments IsNot Nothing AndAlso _
                        nDepartments.Count > 0 AndAlso nDepartments.Contains(department) Then
                        Return True
                    ElseIf userID > 0 AndAlso nUsers IsNot Nothing AndAlso nUsers.Count > 0 AndAlso nUsers.Contains(userID) Then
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
    ''' Parses a comma-separated list of 'value||type' pairs into the two lists the caller owns.
    ''' Type 'D' adds the value as a department name, and any other type adds CLng(value) as a user
    ''' ID. For example, 'Sales||D,42||U' adds 'Sales' and 42.
    ''' </summary>
    Private Sub ConvertNotifyUsers(users As String, departments As List(Of String), nUsers As List(Of Long))
        Try
            ' Nothing or empty input leaves both lists unchanged.
            If String.IsNullOrEmpty(users) Then Exit Sub

            Dim sNUsers As String() = Split(users, ",")
            If sNUsers.Count > 0 Then
                Dim sDetails As String()

                For Each s As String In sNUsers
                    ' An entry without '||', or a user value that is not numeric, throws. The
                    ' exception is logged, the remaining entries are skipped, and entries already
                    ' added stay in the lists.
                    sDetails = Split(s, "||")

                    Select Case sDetails(1)
                        Case "D"    'Department
                            departments.Add(sDetails(0))
                        Case Else
                            nUsers.Add(CLng(sDetails(0)))
                    End Select
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' BeginInvoke queues RemindLeaveValidation on the thread that owns the form and returns at
    ''' once; the call is skipped after the form is disposed.
    ''' </summary>
    Private Sub OnUserLeave(eDetail As OTProjectTaskArgs)
        Try
            If Me.IsDisposed Then Exit Sub

            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Me.RemindLeaveValidation(eDetail)
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing while mnuUserType has no tag. Otherwise it flips the check mark and passes the
    ''' tag to the page's 'toggleusertype'.
    ''' </summary>
    Private Sub mnuManagerUser_Click(sender As Object, e As EventArgs) Handles mnuManagerUser.Click
        Try
            If String.IsNullOrEmpty(mnuUserType.Tag) Then Return
            mnuManagerUser.Checked = Not mnuManagerUser.Checked
            webMeeting.Document.InvokeScript("toggleusertype", New String() {mnuUserType.Tag})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Always sets the edit flag; only reminder type 10 then loads the leave options into the page.
    ''' </summary>
    Public Sub EditEvent()
        Try
            _isEditEvent = True

            Select Case _reminderType
                Case 10
                    LoadLeaveDetailsAfterUserSettings()
            End Select

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sizes a top-level, non-maximized form to the page body: the height from 'getbodyheight' plus
    ''' 95 when _serverMeetingID is positive or -1, and plus 70 otherwise. For example, a body of
    ''' 500 on a saved event gives 595. A non-numeric result parses to 0, leaving only the padding.
    ''' Raising MinimumSize as well keeps the window from being shrunk below that height.
    ''' </summary>
    Public Sub ResetFormHeight()
        Try
            If Not Me.TopLevel OrElse Me.WindowState = FormWindowState.Maximized Then Exit Sub

            Dim height As Long
            Long.TryParse(webMeeting.Document.InvokeScript("getbodyheight"), height)
            height += IIf(_serverMeetingID > 0 OrElse _serverMeetingID = -1, 95, 70)

            Me.MinimumSize = New Size(Me.MinimumSize.Width, height)
            Me.Height = height
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passes only className and newTabCount to the page, and skips the call while webMeeting has
    ''' no document.
    ''' </summary>
    Private Sub AddMeeting_SetMoveTabNotification(className As String, newTabCount As Integer, containsMoreTab As Boolean, containsNewTab As Boolean) Handles Me.SetMoveTabNotification
        Try
            If webMeeting.Document Is Nothing Then Return

            webMeeting.Document.InvokeScript("setmovetabclassname", New String() {className, newTabCount})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

End Class
