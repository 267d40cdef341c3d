Imports BELREDOR
Imports OM.Packet
Imports BELREDOR.ValvaTec
Imports BELREDOR.OMLS.Entity
Imports BELREDOR.PluginService
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.CALTANIA
Imports CommonV3 = BELREDOR.ValvaTec.CommonV3
Imports OutputCalendar
Imports OM.Packet.protocol.client

''' <summary>
''' Serves leave-calendar requests that arrive as chat messages: settings, leave types, approvers,
''' status changes, per-user leave lists, today/next-working-day summaries and reports. It also
''' broadcasts leave changes to other users. It keeps the shared sync date and the global
''' next-working-day values up to date.
''' </summary>
Public Class LeaveActions
    ''' <summary>
    ''' Chooses the handler from the "leavemode" attribute, usually places that handler's result in
    ''' the body, then swaps sender and recipient and sends the same message back on the caller's
    ''' connection. An unknown mode is echoed back unchanged. Any exception is logged and nothing is
    ''' sent.
    ''' </summary>
    Public Shared Function Process(u As OMUser.MUser, c As OMSockets.XmppConnection, m As protocol.client.Message)
        Try
            Select Case m.GetAttribute("leavemode")
                Case "SETTINGS"
                    m.Body = GetLeaveSettings(m)
                Case "USERSETTINGS"
                    m.Body = GetLeaveSettingsForUser(u, m)
                ' UPDATESELFAPPROVAL shares the save path with ADDCALENDARSETTINGS, but only
                ' ADDCALENDARSETTINGS replaces the stored settings with the body. Either way the
                ' settings change, so every online user is told to resync.
                Case "ADDCALENDARSETTINGS", "UPDATESELFAPPROVAL"
                    AddCalendarSettings(m)
                    If m.GetAttribute("leavemode") = "ADDCALENDARSETTINGS" Then
                        ' Non-working days and holidays may have changed, so the cached next
                        ' working day is recomputed straight away instead of waiting until it goes
                        ' stale.
                        SetNextWorkingDay()
                    End If
                    SendLeaveSettingsSync(u)
                Case "ADDLEAVETYPES"
                    m.Body = AddLeaveTypes(m)
                    SendLeaveSettingsSync(u)
                Case "ADDAPPROVER"
                    m.Body = AddApprover(m)
                    SendLeaveSettingsSync(u)
                Case "UPDATESTATUS"
                    UpdateLeaveStatus(u, c, m)
                Case "UPDATESTATUSCOMMENTS"
                    UpdateLeaveStatusAndComments(u, c, m)
                Case "USERLEAVES"
                    m.Body = GetUserLeaves(u, m)
                Case "USERLEAVE"
                    m.Body = GetUserLeave(u, m)
                Case "TODAYTOMOLEAVES"
                    ' No assignment to m.Body here, because the handler writes the serialized
                    ' result into m.Body itself.
                    GetTodayTomoLeaves(u, m)
                Case "USERLEAVENOTIFY"
                    Dim IsUseRemoteServer As Boolean = False
                    ' The handler sets the flag when the target user lives on a remote server and
                    ' the message has been forwarded there instead.
                    m.Body = GetUserLeaveNotify(u, m, IsUseRemoteServer)
                    If IsUseRemoteServer Then
                        ' The forwarded message already carries the request, so returning early
                        ' skips the local swap-and-reply.
                        Exit Function
                    End If
                Case "SUMMARYREPORT"
                    m.Body = GetLeaveSummaryReport(u, m)
                Case "DETAILREPORT"
                    m.Body = GetLeaveDetailsReport(u, m)
            End Select
            m.Swap()
            c.Send(m)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty body when the client's cached "syncdate" still matches the stored one, so
    ''' an unchanged client downloads nothing. Otherwise it returns the full serialized settings. On
    ''' an exception it returns Nothing.
    ''' </summary>
    Private Shared Function GetLeaveSettings(m As protocol.client.Message) As String
        Try
            If IsMatchedSyncDate(m) Then
                Return String.Empty
            End If
            Return WebAPIHelper.SerializeObjectToString(GetLeaveSettingsResponse(m))
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function
    ''' <summary>
    ''' Gathers approvers, leave types and calendar settings into one response. It also writes the
    ''' stored sync date onto the request message, so the reply tells the client which version it
    ''' now holds. It is shared by the organisation-wide and the per-user settings requests.
    ''' </summary>
    Private Shared Function GetLeaveSettingsResponse(m As protocol.client.Message) As OutputCalendar.LeaveResponse
        Try
            Dim _leaveResponse As New OutputCalendar.LeaveResponse()
            Dim _omLeaveApprover As New OutputCalendar.OMLeaveApprover()
            Dim _otsettings As New OTSettings()

            Dim _leaveApproverList As List(Of OMLeaveApproverArgs) = _omLeaveApprover.GetLeaveApproverList()
            ' With no approvers, Approvers stays at its default. The list is never set to an empty
            ' list here.
            If _leaveApproverList IsNot Nothing AndAlso _leaveApproverList.Count > 0 Then
                _leaveResponse.Approvers = _leaveApproverList.Select(Function(a) New LeaveApproverArgs() With {
                            .ApproverID = a.ApproverID,
                            .UserID = a.UserID,
                            .Users = CType(a, OMLeaveApproverParentArgs).Users,
                            .NotifyUsers = CType(a, OMLeaveApproverParentArgs).NotifyUsers,
                            .ModifiedDate = modCommon.UTCFormatDate3(a.ModifiedDate),
                            .IsDefault = a.IsDefault
                        }).ToList()
            End If

            _leaveResponse.LeaveTypes = GetLeaveTypes()
            Dim _calSettingValue As String = _otsettings.GetSettingValue("CalendarSettings")
            ' The first request on a system with no stored calendar settings creates and saves the
            ' defaults. This also bumps the sync date.
            If String.IsNullOrEmpty(_calSettingValue) Then
                _leaveResponse.Calendar = AddDefaultCalendarSettings()
            Else
                _leaveResponse.Calendar = ToClassObject(Of OutputCalendar.CalendarSettings)(_calSettingValue)
            End If
            Dim _syncDateValue As String = _otsettings.GetSettingValue("LeaveSyncDate")
            m.SetAttribute("syncdate", _syncDateValue)
            Return _leaveResponse
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function

    ''' <summary>
    ''' Finds the approver user IDs whose Users string covers this user: "-1" covers everyone, or
    ''' the user is listed by ID or by department. Users is a comma-separated list whose entries
    ''' start with an ID or a department name followed by "||".
    ''' </summary>
    Public Shared Function GetLeaveApprovers(userID As Long) As List(Of Long)
        Try
            Dim _deptName = modCommon.gLS.GetUserDepartmentName(userID)
            Dim _leaveApprover As New OutputCalendar.OMLeaveApprover()
            Dim _approverList As List(Of Long) = New List(Of Long)
            Dim _leaveApproverList As List(Of OMLeaveApproverArgs) = _leaveApprover.GetLeaveApproverList()
            ' An empty list is returned, not Nothing, when no approvers are configured.
            If _leaveApproverList Is Nothing OrElse _leaveApproverList.Count = 0 Then
                Return _approverList
            End If
            ' A comma is put in front of Users, so the first entry can be matched the same way as
            ' the others. For example, Users "Sales||D" becomes ",Sales||D" and matches
            ' ",Sales||". User 5 does not match ",15||", because "1" and not a comma comes before
            ' the 5.
            Return _leaveApproverList.Where(Function(a) CType(a, OMLeaveApproverParentArgs).Users = "-1" OrElse ("," + CType(a, OMLeaveApproverParentArgs).Users).Contains(String.Format(",{0}||", userID)) OrElse ("," + CType(a, OMLeaveApproverParentArgs).Users).Contains(String.Format(",{0}||", _deptName))).Select(Function(a) CType(a, OMLeaveApproverParentArgs).UserID).Distinct().ToList()
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function
    ''' <summary>
    ''' Narrows the organisation-wide settings to what one user needs: the approvers covering them,
    ''' everyone this user approves, notify lists of the approvers covering them, plus the shared
    ''' leave types and calendar. The same sync-date check as the organisation-wide request can
    ''' return an empty body.
    ''' </summary>
    Private Shared Function GetLeaveSettingsForUser(u As OMUser.MUser, m As protocol.client.Message) As String
        Try
            If IsMatchedSyncDate(m) Then
                Return String.Empty
            End If
            Dim _userLeaves As New UserLeaveResponse()
            Dim _orgLeave As OutputCalendar.LeaveResponse = GetLeaveSettingsResponse(m)
            Dim _deptName = modCommon.gLS.GetUserDepartmentName(u.User_Id)
            ' Uses the same "-1" / ",id||" / ",department||" matching as GetLeaveApprovers, but
            ' applied to the already-converted approver list.
            _userLeaves.Approvers = _orgLeave.Approvers.Where(Function(a) a.Users = "-1" OrElse ("," + a.Users).Contains(String.Format(",{0}||", u.User_Id)) OrElse ("," + a.Users).Contains(String.Format(",{0}||", _deptName))).Select(Function(a) a.UserID).Distinct().ToList()
            ' Joins the Users strings of every approver record owned by this user, then splits the
            ' result back into entries. An entry from two records therefore shows up twice until
            ' the Distinct below.
            Dim _departments As String() = Split(String.Join(",", _orgLeave.Approvers.Where(Function(a) a.UserID = u.User_Id).Select(Function(a) a.Users).ToArray), ",")
            _userLeaves.ApprovedUsers = String.Join(",", _departments.Distinct().ToArray)
            If _userLeaves.ApprovedUsers Is Nothing Then
                _userLeaves.ApprovedUsers = String.Empty
            End If
            If _orgLeave.Approvers IsNot Nothing AndAlso _orgLeave.Approvers.Count > 0 Then
                ' Only approvers that cover this user and have a non-empty notify list contribute.
                ' Each contributes its own ID together with its notify string.
                _userLeaves.NotifyUsers = _orgLeave.Approvers.Where(Function(a) _userLeaves.Approvers.Contains(a.UserID) AndAlso Not String.IsNullOrEmpty(a.NotifyUsers)).Select(Function(a) New NotifyUsersArgs() With {.ID = a.UserID, .Users = a.NotifyUsers}).ToList()
            End If
            _userLeaves.LeaveTypes = _orgLeave.LeaveTypes
            _userLeaves.Calendar = _orgLeave.Calendar
            Return WebAPIHelper.SerializeObjectToString(_userLeaves)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function
    ''' <summary>
    ''' The stored "LeaveSyncDate" acts as a version stamp for all leave settings. A missing stamp
    ''' is created on the spot, so a fresh system has one to compare against. A request without
    ''' "syncdate" never matches. On an exception the method returns False.
    ''' </summary>
    Private Shared Function IsMatchedSyncDate(m As protocol.client.Message) As Boolean
        Try
            Dim _syncDateValue As String = New OutputCalendar.OTSettings().GetSettingValue("LeaveSyncDate")
            If String.IsNullOrEmpty(_syncDateValue) Then
                _syncDateValue = SaveSyncDate()
            End If
            Dim _syncDateInRequest As String = m.GetAttribute("syncdate")
            If Not String.IsNullOrEmpty(_syncDateInRequest) AndAlso _syncDateValue = _syncDateInRequest Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function

    ''' <summary>
    ''' Leave types are the task statuses stored under source "le". A type counts as default when
    ''' SystemDefined is non-empty, which mirrors the "D" that AddLeaveTypes writes.
    ''' </summary>
    Public Shared Function GetLeaveTypes() As List(Of OutputCalendar.LeaveTypeArgs)
        Try
            Dim _leaveTypeList As List(Of OutputCalendar.OTTaskStatusArgs) = New OutputCalendar.OTTaskStatus().GetTaskStatusList("le")
            Return _leaveTypeList.Select(Function(s) New OutputCalendar.LeaveTypeArgs() With {
                               .Id = s.TaskStatusId,
                               .Name = s.TaskStatusName,
                               .Color = s.BgColor,
                               .IsDefault = IIf(Not String.IsNullOrEmpty(s.SystemDefined), True, False)
                               }).ToList()
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function
    ''' <summary>
    ''' Seeds one approver per admin user. Role "A" becomes a default approver over everyone ("-1").
    ''' Others approve everyone if they are managers for all, otherwise only their own group as
    ''' "GroupName||D". The sync date is then bumped. Nothing is written when there are no admins.
    ''' </summary>
    Private Shared Sub AddDefaultApprover()
        Try
            Dim _allAdmin As BELREDOR.CALTANIA.DTO.User() = modCommon.gLS.GetAdminUserList(modCommon.gCOMPANYID)
            If _allAdmin Is Nothing OrElse _allAdmin.Count() = 0 Then
                Exit Sub
            End If

            Dim _leaveApprover As New OutputCalendar.OMLeaveApprover()
            Dim _approverList As New List(Of OutputCalendar.OMLeaveApproverArgs)
            Dim _approver As OutputCalendar.OMLeaveApproverArgs

            For Each u In _allAdmin
                _approver = New OutputCalendar.OMLeaveApproverArgs()
                _approver.UserID = u.UserID
                Select Case u.Role
                    Case "A"
                        _approver.IsDefault = True
                        CType(_approver, OMLeaveApproverParentArgs).Users = "-1"
                    Case Else
                        If u.IsManagerForAll.GetValueOrDefault() Then
                            CType(_approver, OMLeaveApproverParentArgs).Users = "-1"
                        Else
                            CType(_approver, OMLeaveApproverParentArgs).Users = String.Format("{0}||D", u.GroupName)
                        End If
                End Select
                _approverList.Add(_approver)
            Next
            _leaveApprover.AddDefaultLeaveApprovers(_approverList)
            SaveSyncDate()
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds and stores the starting calendar: office start "09:00 AM", Sunday as the only
    ''' non-working day, department-only viewing off, and DeleteLeave 12. The sync date is bumped so
    ''' clients reload.
    ''' </summary>
    Public Shared Function AddDefaultCalendarSettings() As OutputCalendar.CalendarSettings
        Try
            Dim _otSettings As New OTSettings()
            Dim _calSettings As New OutputCalendar.CalendarSettings()
            _calSettings.OfficeStartTime = "09:00 AM"
            _calSettings.NonWorkingDays = New String() {"Sunday"}
            _calSettings.IsViewDepartmentLeaveOnly = False
            _calSettings.DeleteLeave = 12
            Dim _calSettingsAsXMLString As String = WebAPIHelper.SerializeObjectToString(_calSettings)
            _otSettings.AddSetting("CalendarSettings", _calSettingsAsXMLString)
            SaveSyncDate()
            Return _calSettings
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function
    ''' <summary>
    ''' Loads the stored settings first, so any mode other than ADDCALENDARSETTINGS writes them back
    ''' unchanged after a fresh serialization. Either way the sync date moves forward, which forces
    ''' clients to reload.
    ''' </summary>
    Private Shared Sub AddCalendarSettings(m As protocol.client.Message)
        Try
            Dim _otSettings As New OTSettings()
            Dim _calSettings As CalendarSettings = ToClassObject(Of CalendarSettings)(_otSettings.GetSettingValue("CalendarSettings"))
            Select Case m.GetAttribute("leavemode")
                Case "ADDCALENDARSETTINGS"
                    _calSettings = ToClassObject(Of CalendarSettings)(m.Body)
            End Select

            _otSettings.AddSetting("CalendarSettings", WebAPIHelper.SerializeObjectToString(_calSettings))
            SaveSyncDate()
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The body is an array of leave types. Each becomes a task status under source "le", and
    ''' IsDefault True is stored as SystemDefined "D". The reply is the full list re-read from
    ''' storage, not the input, so it shows what was actually stored.
    ''' </summary>
    Private Shared Function AddLeaveTypes(m As protocol.client.Message) As String
        Try
            Dim _otSettings As New OTSettings()
            Dim _leaveTypes As LeaveTypeArgs() = ToClassObject(Of LeaveTypeArgs())(m.Body)
            Dim _task As New OTTaskStatus()
            Dim _taskStatus As List(Of OutputCalendar.OTTaskStatusArgs) = New List(Of OutputCalendar.OTTaskStatusArgs)
            _taskStatus = _leaveTypes.Select(Function(l) New OutputCalendar.OTTaskStatusArgs() With {
                                               .TaskStatusId = l.Id,
                                               .TaskStatusName = l.Name,
                                               .BgColor = l.Color,
                                               .SystemDefined = IIf(l.IsDefault, "D", ""),
                                               .Source = "le"
                                 }).ToList()
            _task.AddTaskStatus(_taskStatus)
            SaveSyncDate()
            Return WebAPIHelper.SerializeObjectToString(GetLeaveTypes())
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function
    ''' <summary>
    ''' One request both deletes and saves approvers. An existing ApproverID with UserID 0 and empty
    ''' Users means delete. Anything else is passed to AddLeaveApprover, and the ID it returns is
    ''' written back. The reply echoes the request with that ID.
    ''' </summary>
    Private Shared Function AddApprover(m As protocol.client.Message) As String
        Try
            Dim _leaveApprover As New OutputCalendar.OMLeaveApprover()
            Dim _leaveApproverInfo As OMLeaveApproverParentArgs = ToClassObject(Of OMLeaveApproverParentArgs)(m.Body)
            Dim _approver As OMLeaveApproverArgs = New OMLeaveApproverArgs() With {.ApproverID = _leaveApproverInfo.ApproverID, .UserID = _leaveApproverInfo.UserID, .Users = _leaveApproverInfo.Users, .NotifyUsers = _leaveApproverInfo.NotifyUsers}
            If _leaveApproverInfo.ApproverID > 0 AndAlso _leaveApproverInfo.UserID = 0 AndAlso String.IsNullOrEmpty(_leaveApproverInfo.Users) Then
                _leaveApprover.DeleteLeaveApprover(_leaveApproverInfo.ApproverID)
            Else
                _leaveApproverInfo.ApproverID = _leaveApprover.AddLeaveApprover(_approver)
            End If
            SaveSyncDate()
            Return WebAPIHelper.SerializeObjectToString(_leaveApproverInfo)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function
    ''' <summary>
    ''' Stamps the current UTC time as the new settings version and returns it. Every settings write
    ''' calls this, so any client holding an older "syncdate" gets a full reply from the next
    ''' settings request.
    ''' </summary>
    Private Shared Function SaveSyncDate() As String
        Try
            Dim _otSettings As New OTSettings()
            Dim _strSyncDatetime As String = modCommon.UTCFormatDate3(Now.ToUniversalTime)
            _otSettings.AddSetting("LeaveSyncDate", _strSyncDatetime)
            Return _strSyncDatetime
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function

    ''' <summary>
    ''' The message ID carries the leave ID and the body the new status ID. A value that fails to
    ''' parse leaves 0. After the update, plugin followers are synced, and for some statuses
    ''' everyone is told about the user's today/tomorrow leave.
    ''' </summary>
    Private Shared Sub UpdateLeaveStatus(u As OMUser.MUser, c As OMSockets.XmppConnection, m As protocol.client.Message)
        Try
            Dim _task As New OutputCalendar.OTProjectTask()
            Dim _leaveID As Long
            Dim _statusID As Long
            Dim _pluginID As String = m.GetAttribute("pluginid")
            Long.TryParse(m.Id, _leaveID)
            Long.TryParse(m.Body, _statusID)
            _task.UpdateLeaveStatus(u.User_Id, _leaveID, _statusID)
            SendSyncPlugin(u, c, _pluginID, _leaveID)
            SendLeavesToAll(_leaveID, _statusID)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as UpdateLeaveStatus, except the status ID comes from the "statusid" attribute and
    ''' the body is passed on as the comment text.
    ''' </summary>
    Private Shared Sub UpdateLeaveStatusAndComments(u As OMUser.MUser, c As OMSockets.XmppConnection, m As protocol.client.Message)
        Try
            Dim _task As New OutputCalendar.OTProjectTask()
            Dim _leaveID As Long
            Dim _statusID As Long
            Dim _pluginID As String = m.GetAttribute("pluginid")
            Long.TryParse(m.Id, _leaveID)
            Long.TryParse(m.GetAttribute("statusid"), _statusID)
            _task.UpdateLeaveStatusAndComments(u.User_Id, _leaveID, _statusID, m.Body)
            SendSyncPlugin(u, c, _pluginID, _leaveID)
            SendLeavesToAll(_leaveID, _statusID)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only status IDs 1 and 3 trigger a broadcast. The leave's creator is looked up, the global
    ''' leave flag and next working day are refreshed, and then the creator's today/next-working-day
    ''' state goes to all users.
    ''' </summary>
    Private Shared Sub SendLeavesToAll(eventID As Long, statusID As Long)
        Try
            Dim _otTask As New OTProjectTask()
            Select Case statusID
                Case 1, 3
                    Dim createdBy As Long = _otTask.GetCreatedByEventID(eventID)
                    If createdBy > 0 Then
                        CheckLeavesAvailable()
                        CheckAndSendLeavesToAll(createdBy)
                    End If
            End Select
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sends a plugin sync only when the leave has assignees or followers. Follower IDs are
    ''' converted to users for the given plugin and joined with ";". The caller's session ID is
    ''' passed on when a connection exists.
    ''' </summary>
    Private Shared Sub SendSyncPlugin(u As OMUser.MUser, c As OMSockets.XmppConnection, pluginID As String, eventID As Long)
        Try
            Dim _gta As List(Of String) = modCommon.gICalendar.GetTaskAssigneeAndFollowers(u.User_Id, eventID, "le", 0)
            If _gta.Count > 0 Then
                Dim _sessionID As String = String.Empty
                If c IsNot Nothing Then _sessionID = c.SessionId
                TaskActions.SyncPlugin(u.User_Id, String.Join(";", PluginAction.ConvertFollowersToUsers(pluginID, u.User_Id, _gta.ToArray())), "le", "", "leave", _sessionID)
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a headline "getsettings" sync message addressed to every online user ID
    ''' (";"-separated), with leavemode "SYNC". It hands the message to MessageHandler with no
    ''' connection, so delivery goes through the normal message pipeline.
    ''' </summary>
    Public Shared Sub SendLeaveSettingsSync(u As OMUser.MUser)
        Try
            Dim _messageKeyValue As protocol.client.Message = New protocol.client.Message()
            _messageKeyValue.From = u.Jid
            _messageKeyValue.Type = protocol.client.MessageType.headline
            _messageKeyValue.SetAttribute("pluginid", TaskActions.GetPluginID("le"))
            _messageKeyValue.SetAttribute("mt", CInt(PacketMessageType.syncdata))
            _messageKeyValue.SetAttribute("cmd", CInt(MsgAttrs.Command.getsettings))
            _messageKeyValue.SetAttribute("dest", String.Join(";", gOnlineUser.GetOnlineUserIDs()))
            _messageKeyValue.SetAttribute("leavemode", "SYNC")
            MessageHandler.ProcessElement(Nothing, Nothing, _messageKeyValue)
        Catch ex As Exception
            Func.AppendFile("*** Error in LogNotes: ", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Works out which users' leaves the caller may see, then returns the leaves between "sdate"
    ''' and "edate" from the body. Missing dates stay at 1900-01-01. Admins and managers-for-all
    ''' skip the department-only restriction. A chat-room key ("ckey") limits the list to that
    ''' room's members.
    ''' </summary>
    Private Shared Function GetUserLeaves(u As OMUser.MUser, m As protocol.client.Message) As String
        Try
            Dim _currentUser As BELREDOR.CALTANIA.DTO.User = modCommon.gLS.GetUser(u.User_Id)
            Dim _deptName As String
            Dim _isManagerForAll As Boolean
            If Not _currentUser Is Nothing Then
                _deptName = _currentUser.GroupName
                ' Only role "A", or role "M" with IsManagerForAll set, sees beyond the
                ' department-only restriction.
                Select Case _currentUser.Role
                    Case "A"
                        _isManagerForAll = True
                    Case "M"
                        If _currentUser.IsManagerForAll.GetValueOrDefault Then
                            _isManagerForAll = True
                        End If
                End Select
            End If
            ' A user with no record or no group still gets a non-null department name, because it
            ' is passed on below.
            If String.IsNullOrEmpty(_deptName) Then
                _deptName = String.Empty
            End If

            Dim _clientTimezone As String = m.GetAttribute("tz")
            Dim dateRanges = ToClassObject(Of Object)(m.Body)
            Dim _stDate As New Date(1900, 1, 1)
            Dim _endDate As New Date(1900, 1, 1)
            Dim _str_stdate As String = TaskActions.GetVal(dateRanges, "sdate")
            Dim _str_endDate As String = TaskActions.GetVal(dateRanges, "edate")
            Dim _chatRoomKey As String = TaskActions.GetVal(dateRanges, "ckey")
            If Not String.IsNullOrEmpty(_str_stdate) Then
                _stDate = modCommon.UTCFormatDate(_str_stdate)
            End If
            If Not String.IsNullOrEmpty(_str_endDate) Then
                _endDate = modCommon.UTCFormatDate(_str_endDate)
            End If
            Dim _userIDs As Long() = New Long() {}
            Dim _rsUserIDs As Long() = New Long() {}
            Dim _omUserCalendar As New OutputCalendar.OMUserCalendar()
            Dim _userCalendarSettings As UserCalendarSettings = Nothing
            Dim _otSettings As New OTSettings()
            Dim _calendarSettings As CalendarSettings = Nothing
            Dim IsOnlyViewDepartmentLeaves As Boolean
            Dim IsChatRoom As Boolean

            If Not String.IsNullOrEmpty(_chatRoomKey) Then
                IsChatRoom = True
                _rsUserIDs = modCommon.gLS.GetChatRoomUsers(New String() {_chatRoomKey})
            End If

            If Not _isManagerForAll Then
                'Check with enabled "View leave for own department(s) only" feature in a normal user.
                Dim _calSettingValue As String = _otSettings.GetSettingValue("CalendarSettings")
                If Not String.IsNullOrEmpty(_calSettingValue) Then
                    _calendarSettings = ToClassObject(Of CalendarSettings)(_calSettingValue)
                    ' With the department-only option on, the visible users are the caller's
                    ' department. Inside a chat room that set is intersected with the room's
                    ' members. For example, department {1,2,3} and room {2,3,9} gives {2,3}.
                    If Not _calendarSettings Is Nothing AndAlso _calendarSettings.IsViewDepartmentLeaveOnly Then
                        IsOnlyViewDepartmentLeaves = _calendarSettings.IsViewDepartmentLeaveOnly
                        _userIDs = modCommon.gLS.GetUsersID(modCommon.gCOMPANYID, New String() {_deptName})

                        If IsChatRoom Then
                            _userIDs = _userIDs.Where(Function(uid) _rsUserIDs.Contains(uid)).ToArray()
                        End If
                    End If
                End If
            End If
            If Not IsOnlyViewDepartmentLeaves Then
                If IsChatRoom Then
                    ' Without the department restriction, a chat room shows all of its members,
                    ' whatever the user's own calendar selection.
                    _userIDs = _rsUserIDs
                Else
                    ' Otherwise the caller's saved calendar selection decides the users. With no
                    ' saved record the list stays empty.
                    Dim _userCalendar As OutputCalendar.OMUserCalendarArgs = _omUserCalendar.GetUserCalendarByUserID(m.From.User)
                    If Not _userCalendar Is Nothing Then
                        _userCalendarSettings = ToClassObject(Of UserCalendarSettings)(_userCalendar.Value)
                        ' A saved selection with no departments means the caller chose to see
                        ' nobody, so an empty body is returned.
                        If _userCalendarSettings.Departments.Count = 0 Then
                            Return String.Empty
                        End If
                        ' "-1" as the first department means all users the caller has been
                        ' granted, instead of a department lookup.
                        If _userCalendarSettings.Departments(0) = "-1" Then
                            _userIDs = gLS.GetGrantUsers(u.User_Id)
                        Else
                            _userIDs = gLS.GetUsersID(gCOMPANYID, _userCalendarSettings.Departments)
                        End If
                    End If
                End If
            End If

            ' A chat room with no visible members returns an empty body instead of querying
            ' leaves.
            If IsChatRoom AndAlso _userIDs.Count() = 0 Then
                Return String.Empty
            End If
            Return CalendarActions.GetLeaves(u.User_Id, _stDate, _endDate, _deptName, _userIDs, _clientTimezone)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function
    ''' <summary>
    ''' Reply shape for the today/next-working-day summary: D1 lists user IDs on leave today, D2
    ''' those on leave on the next working day.
    ''' </summary>
    Public Class LeaveTodayTomoArgs
        Public D1 As List(Of Long)
        Public D2 As List(Of Long)
    End Class
    ''' <summary>
    ''' Fills m.Body with the D1/D2 lists for the users granted to the caller. Users from a remote
    ''' server see only users synced from that server. For a local user linked to a plugin, the same
    ''' message is also forwarded internally. The method returns no value, so Process sends m.
    ''' </summary>
    Private Shared Function GetTodayTomoLeaves(u As OMUser.MUser, m As protocol.client.Message) As String
        Try
            Dim _clientTimezone As String = m.GetAttribute("tz")
            Dim _userIDs As Long() = New Long() {}
            Dim _lev As List(Of OutputCalendar.UserLeaveArgs)
            Dim _leaveTodayTomoResponse As LeaveTodayTomoArgs
            Dim _currTime As New Date(Now.Ticks)
            _currTime = _currTime.Date

            ' gNextWorkingDay goes stale once the date moves past it. For example, a value
            ' computed on Monday as Tuesday is recomputed on Tuesday, when tomorrow (Wednesday) is
            ' later than Tuesday.
            If _currTime.AddDays(1) > gNextWorkingDay Then
                SetNextWorkingDay()
            End If

            If _clientTimezone Is Nothing Then
                _clientTimezone = String.Empty
            End If
            _userIDs = modCommon.gLS.GetGrantUsers(u.User_Id)

            If u.RemoteServerID > 0 Then
                'View the leaves from local server only.
                _userIDs = _userIDs.Where(Function(gu) PluginAction.GetSyncUsers(TaskActions.GetPluginID("le"), u.RemoteServerID).Contains(gu)).ToArray()
            End If

            ' Entries come back tagged "D1" or "D2". Each user ID is placed in the matching list,
            ' so a user on leave on both days appears in both.
            _lev = CalendarActions.GetLeaveListByTodayTomorrow(_userIDs, gNextWorkingDay, _clientTimezone)
            _leaveTodayTomoResponse = New LeaveTodayTomoArgs() With {
                        .D1 = _lev.Where(Function(le) le.Type = "D1").Select(Function(le) le.UserID).ToList(),
                        .D2 = _lev.Where(Function(le) le.Type = "D2").Select(Function(le) le.UserID).ToList()
                }
            m.Body = WebAPIHelper.SerializeObjectToString(_leaveTodayTomoResponse)
            If u.RemoteServerID = 0 AndAlso PluginAction.IsUserLinkedToPlugin(u.User_Id) Then
                PluginAction.SendInternalMessage(m)
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function
    ''' <summary>
    ''' Resets and recomputes the global gHASLEAVE flag: True when any user (no user filter) has
    ''' leave today or on the next working day. The next working day is refreshed first, so the
    ''' query uses a current date.
    ''' </summary>
    Public Shared Sub CheckLeavesAvailable()
        Try
            gHASLEAVE = False
            SetNextWorkingDay()
            Dim lev As List(Of OutputCalendar.UserLeaveArgs) = CalendarActions.GetLeaveListByTodayTomorrow(Nothing, gNextWorkingDay, "")
            If lev IsNot Nothing AndAlso lev.Count > 0 Then
                gHASLEAVE = True
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Stores in gNextWorkingDay the first day from tomorrow onward that Weekdays counts as a
    ''' working day. It steps forward at most five times. Without stored calendar settings it stays
    ''' tomorrow. For example, with only Sunday non-working, on Saturday Sunday counts 0, so the
    ''' result is Monday.
    ''' </summary>
    Private Shared Sub SetNextWorkingDay()
        Try
            Dim _currTime As New Date(Now.Ticks)
            _currTime = _currTime.Date
            Dim _nextWorkingDay As Date = _currTime.AddDays(1)
            Dim com As New OTSettings()
            Dim _calendarSettings As OutputCalendar.CalendarSettings = Nothing
            Dim _calSettingValue As String = com.GetSettingValue("CalendarSettings")
            Dim isStartDateHoliday As Boolean
            Dim isEndDateHoliday As Boolean
            If Not String.IsNullOrEmpty(_calSettingValue) Then
                _calendarSettings = ToClassObject(Of CalendarSettings)(_calSettingValue)
            End If
            Dim i As Integer = 0
            If Not _calendarSettings Is Nothing Then
                While i < 5
                    ' A one-day range counts 0 when that day is a non-working weekday or a
                    ' holiday.
                    If Weekdays(_calendarSettings, _nextWorkingDay, _nextWorkingDay, isStartDateHoliday, isEndDateHoliday) <= 0 Then
                        _currTime = _nextWorkingDay.Date
                        _nextWorkingDay = _currTime.AddDays(1)
                    Else
                        Exit While
                    End If
                    i = i + 1
                End While
            End If
            gNextWorkingDay = _nextWorkingDay
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the stored calendar settings and defers to the overload. When none are stored, the
    ''' input date comes back unchanged. On an exception the method returns the default Date.
    ''' </summary>
    Public Shared Function GetNextWorkingDay(workingDay As Date) As Date
        Try
            Dim com As New OTSettings()
            Dim _calendarSettings As OutputCalendar.CalendarSettings = Nothing
            Dim _calSettingValue As String = com.GetSettingValue("CalendarSettings")
            If Not String.IsNullOrEmpty(_calSettingValue) Then
                _calendarSettings = ToClassObject(Of CalendarSettings)(_calSettingValue)
            End If
            Return GetNextWorkingDay(_calendarSettings, workingDay)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function
    ''' <summary>
    ''' Unlike SetNextWorkingDay, this checks the given day itself first and returns it, time
    ''' included, if it is a working day. Each skipped day moves to the following midnight. At most
    ''' five days are skipped.
    ''' </summary>
    Public Shared Function GetNextWorkingDay(calSettings As CalendarSettings, workingDay As DateTime) As DateTime
        Try
            Dim _currTime As Date = workingDay
            Dim isStartDateHoliday As Boolean
            Dim isEndDateHoliday As Boolean
            Dim i As Integer = 0
            If Not calSettings Is Nothing Then
                While i < 5
                    If Weekdays(calSettings, _currTime, _currTime, isStartDateHoliday, isEndDateHoliday) <= 0 Then
                        _currTime = _currTime.Date.AddDays(1)
                    Else
                        Exit While
                    End If
                    i = i + 1
                End While
            End If
            Return _currTime
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function
    ''' <summary>
    ''' Mirror of GetNextWorkingDay that steps backwards one day at a time, checking the given day
    ''' first and moving at most five days.
    ''' </summary>
    Public Shared Function GetPreviousWorkingDay(calSettings As CalendarSettings, workingDay As Date) As Date
        Try
            Dim _currTime As Date = workingDay
            Dim isStartDateHoliday As Boolean
            Dim isEndDateHoliday As Boolean
            Dim i As Integer = 0
            If Not calSettings Is Nothing Then
                While i < 5
                    If Weekdays(calSettings, _currTime, _currTime, isStartDateHoliday, isEndDateHoliday) <= 0 Then
                        _currTime = _currTime.Date.AddDays(-1)
                    Else
                        Exit While
                    End If
                    i = i + 1
                End While
            End If
            Return _currTime
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function

    ''' <summary>
    ''' Decides from a leave's dates whether it touches today (D1), the next working day (D2), or
    ''' both, and broadcasts only when it does. Dates are converted to local calendar days first.
    ''' For example, a Mon–Tue leave checked on Monday, with Tuesday as the next working day, sends
    ''' "D1,D2".
    ''' </summary>
    Public Shared Sub SendLeavesToAll(userID As Long, startDate As Date, finishDate As Date)
        Try
            startDate = startDate.ToLocalTime().Date
            finishDate = finishDate.ToLocalTime().Date
            Dim _currentDate As Date = Now.Date
            ' The search starts at tomorrow, because GetNextWorkingDay returns its input day when
            ' that day is already a working day.
            Dim _nextWorkingDay As Date = GetNextWorkingDay(_currentDate.AddDays(1)).Date
            ' Year 1900 marks a missing date, so a leave with only a finish date is treated as
            ' that single day.
            If startDate.Year = 1900 Then
                startDate = finishDate
            End If
            Dim _sendTodayLeave As Boolean = startDate.Year > 1900 AndAlso startDate <= _currentDate AndAlso finishDate >= _currentDate
            Dim _sendTomoLeave As Boolean = finishDate.Year > 1900 AndAlso startDate <= _nextWorkingDay AndAlso finishDate >= _nextWorkingDay
            If _sendTodayLeave OrElse _sendTomoLeave Then
                ' A lone flag picks "D1" or "D2". The combined "D1,D2" is used only when both days
                ' are covered.
                SendLeaveMsgToAll(userID, IIf(_sendTodayLeave AndAlso _sendTomoLeave, "D1,D2", IIf(_sendTodayLeave, "D1", "D2")))
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a "userleavesall" command from the given user with the day codes as its body. With a
    ''' time zone it is sent only on the given connection, and not at all when that connection is
    ''' Nothing. Without one it goes through MessageHandler for general delivery.
    ''' </summary>
    Private Shared Sub SendLeaveMsgToAll(userID As Long, content As String, Optional xConn As OMSockets.XmppConnection = Nothing, Optional clientTimeZone As String = "")
        Try
            Dim _msg As New protocol.client.Message()
            _msg.Type = protocol.client.MessageType.chat
            _msg.From = CreateJID(userID)
            _msg.Body = content
            _msg.SetAttribute("mt", CInt(MsgAttrs.MessageType.cmd))
            _msg.SetAttribute("cmd", CInt(MsgAttrs.Command.userleavesall))
            If Not String.IsNullOrEmpty(clientTimeZone) Then
                _msg.SetAttribute("tz", clientTimeZone)
                If Not xConn Is Nothing Then
                    xConn.Send(_msg)
                End If
            Else
                MessageHandler.ProcessElement(Nothing, Nothing, _msg)
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reports the user's current state for both days: "D1" or "RD1" for today, then "D2" or "RD2"
    ''' for the next working day. Receivers therefore always get a code for each day, even when no
    ''' leave remains.
    ''' </summary>
    Public Shared Sub CheckAndSendLeavesToAll(userID As Long, Optional xConn As OMSockets.XmppConnection = Nothing, Optional clientTimeZone As String = "")
        Try
            ' Uses the global gNextWorkingDay as it stands, so callers that need a fresh value
            ' refresh it first, as SendLeavesToAll does.
            Dim lev As List(Of OutputCalendar.UserLeaveArgs) = CalendarActions.GetLeaveListByTodayTomorrow(New Long() {userID}, gNextWorkingDay, clientTimeZone)
            Dim _leaveTodayTomoResponse As New LeaveTodayTomoArgs()
            Dim _IsTodayLeave As Boolean = lev.Where(Function(le) le.Type = "D1").Count() > 0
            Dim _IsTomoLeave As Boolean = lev.Where(Function(le) le.Type = "D2").Count() > 0

            Dim _contents As New List(Of String)
            If _IsTodayLeave Then
                _contents.Add("D1")
            Else
                _contents.Add("RD1")
            End If
            If _IsTomoLeave Then
                _contents.Add("D2")
            Else
                _contents.Add("RD2")
            End If
            SendLeaveMsgToAll(userID, String.Join(",", _contents.ToArray()), xConn, clientTimeZone)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The message ID carries the leave ID. An unparsable ID becomes 0. The presence of the
    ''' "remoteserver" attribute is passed through to the lookup.
    ''' </summary>
    Private Shared Function GetUserLeave(u As OMUser.MUser, m As protocol.client.Message) As String
        Try
            Dim _resourceID As Long
            Long.TryParse(m.Id, _resourceID)
            Return CalendarActions.GetLeave(_resourceID, m.HasAttribute("remoteserver"))
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns one user's leave details. The date is the next working day when "tooltip" is
    ''' present, and 1900-01-01 otherwise. A request about a user hosted on a remote server is
    ''' forwarded there and isRemoteServer is set, so Process sends no local reply.
    ''' </summary>
    Private Shared Function GetUserLeaveNotify(u As OMUser.MUser, m As protocol.client.Message, ByRef isRemoteServer As Boolean) As String
        Try
            Dim _currentDate As New Date(1900, 1, 1)

            Dim tz As String = m.GetAttribute("tz")
            If m.HasAttribute("tooltip") Then
                _currentDate = gNextWorkingDay
            End If

            Dim _userID As Long = modCommon.UserID(m.To)

            ' The "remoteserver" attribute marks a request that already came from a remote server,
            ' so it is answered locally instead of being forwarded back.
            If Not m.HasAttribute("remoteserver") Then
                Dim usr = modCommon.gLS.GetUser(_userID)
                If Not usr Is Nothing AndAlso usr.RemoteServerID.HasValue AndAlso usr.RemoteServerID > 0 Then
                    m.SetAttribute("rsid", usr.RemoteServerID.ToString)
                    ' Re-addresses the message to that user's ID on the remote server and records
                    ' the server in "rsid". The reply can then be mapped back with
                    ' ConvertRSUsersToLocalUsers.
                    m.To = modCommon.CreateJID(usr.RemoteUserID.Value, gASKEY, "om")
                    PluginAction.SendInternalMessage(m)
                    isRemoteServer = True
                    Exit Function
                End If
            End If

            Return CalendarActions.GetLeaveByUserID(_userID, _currentDate, tz)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function
    Private Shared Function CheckRemoteServerUserAndSend()

    End Function

    ''' <summary>
    ''' Counts the working days in the inclusive range from startDate to endDate, skipping
    ''' configured non-working weekdays and subtracting holidays that fall on working weekdays. Year
    ''' 1900 marks a missing date. The ByRef flags are only ever set to True here, so callers must
    ''' start them False. On an exception the method returns 0.
    ''' </summary>
    Public Shared Function Weekdays(calSettings As CalendarSettings, startDate As Date, endDate As Date, ByRef isStartDateHoliday As Boolean, ByRef isEndDateHoliday As Boolean, Optional reportStartDate As Date = #1/1/1900#, Optional reportEndDate As Date = #1/1/1900#) As Int16
        Dim iWeekdays As Long = 0
        Dim iDow As Integer
        Try
            ' A single missing end takes the other end's value, so a one-sided range counts as one
            ' day.
            If startDate.Year = 1900 Then
                startDate = endDate
            End If
            If endDate.Year = 1900 Then
                endDate = startDate
            End If
            ' A report counts only the days inside its range.
            If reportStartDate.Year > 1900 AndAlso startDate < reportStartDate Then startDate = reportStartDate
            If reportEndDate.Year > 1900 AndAlso endDate > reportEndDate Then endDate = reportEndDate
            Dim iDateDiff As Long
            Dim date1 As Date = Nothing
            ' The difference is inclusive in the loop below. For example, Friday to Monday gives
            ' 3, so days 0 to 3 (four days) are checked.
            iDateDiff = DateDiff(DateInterval.Day, startDate.Date, endDate.Date, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)

            Dim disabledDOWs As New List(Of DayOfWeek)
            ' Day names are matched case-insensitively. Unrecognised names are ignored.
            If Not calSettings Is Nothing AndAlso calSettings.NonWorkingDays.Count > 0 Then
                For Each _dow As String In calSettings.NonWorkingDays
                    Select Case _dow.ToLower
                        Case "sunday"
                            disabledDOWs.Add(DayOfWeek.Sunday)
                        Case "monday"
                            disabledDOWs.Add(DayOfWeek.Monday)
                        Case "tuesday"
                            disabledDOWs.Add(DayOfWeek.Tuesday)
                        Case "wednesday"
                            disabledDOWs.Add(DayOfWeek.Wednesday)
                        Case "thursday"
                            disabledDOWs.Add(DayOfWeek.Thursday)
                        Case "friday"
                            disabledDOWs.Add(DayOfWeek.Friday)
                        Case "saturday"
                            disabledDOWs.Add(DayOfWeek.Saturday)
                    End Select
                Next
            End If
            Dim i As Integer
            ' Example: Friday to Monday with Sunday non-working counts Fri, Sat and Mon, so 3.
            For i = 0 To iDateDiff
                date1 = startDate.AddDays(i)
                iDow = date1.DayOfWeek
                ' Only count this day if it is a weekday.
                If Not disabledDOWs.Contains(iDow) Then
                    iWeekdays += 1
                Else
                    ' A non-working day in the middle of the range sets neither flag. Only the two
                    ' ends are reported.
                    If date1 = startDate Then
                        isStartDateHoliday = True
                    ElseIf date1 = endDate Then
                        isEndDateHoliday = True
                    End If
                End If
            Next i
            If Not calSettings Is Nothing AndAlso calSettings.Holidays.Count > 0 Then
                For Each _holiday In calSettings.Holidays
                    date1 = ConvertDateString(_holiday.HolidayDate)
                    ' Recurring holidays are moved into the current calendar year, whatever year
                    ' the range covers.
                    If _holiday.IsEveryYear Then
                        date1 = New Date(Now.Year, date1.Month, date1.Day)
                    End If
                    ' Only count this day if it is a weekday.
                    If Not disabledDOWs.Contains(date1.DayOfWeek) Then
                        If startDate.Year > 1900 AndAlso endDate.Year > 1900 Then
                            ' Continuing the example, a holiday on Saturday lowers the
                            ' Friday–Monday count from 3 to 2.
                            If startDate.Date <= date1.Date AndAlso endDate.Date >= date1.Date Then
                                iWeekdays -= 1
                            End If
                        ElseIf startDate.Year > 1900 Then
                            If startDate.Date = date1.Date Then
                                iWeekdays -= 1
                            End If
                        ElseIf endDate.Year > 1900 AndAlso date1.Date = endDate.Date Then
                            iWeekdays -= 1
                        End If
                        If date1.Date = startDate.Date Then
                            isStartDateHoliday = True
                        ElseIf date1.Date = endDate.Date Then
                            isEndDateHoliday = True
                        End If
                    End If
                Next
            End If
            Weekdays = iWeekdays
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function
    ''' <summary>
    ''' Rewrites a D1/D2 reply that came from a remote server, replacing the remote user IDs with
    ''' the matching local user IDs for the server named in "rsid". Remote IDs with no local user
    ''' are dropped. For example, remote 7 mapped to local 42 turns D1 {7} into {42}.
    ''' </summary>
    Public Shared Sub ConvertRSUsersToLocalUsers(msg As protocol.client.Message)
        Try
            Dim _leaveTodayTomoResponse As LeaveTodayTomoArgs = ToClassObject(Of LeaveTodayTomoArgs)(msg.Body)
            If _leaveTodayTomoResponse Is Nothing Then
                Exit Sub
            End If
            Dim _userIDs As New List(Of Long)
            Dim _rsid As Long
            Long.TryParse(msg.GetAttribute("rsid"), _rsid)

            ' D1 and D2 are combined, so a single lookup covers users from both lists.
            _userIDs.AddRange(_leaveTodayTomoResponse.D1)
            _userIDs.AddRange(_leaveTodayTomoResponse.D2)
            Dim LeaveUsers As BELREDOR.CALTANIA.DTO.User() = modCommon.gLS.GetUserListByRemoteServerID(_rsid, _userIDs.ToArray())
            _leaveTodayTomoResponse.D1 = LeaveUsers.Where(Function(u) _leaveTodayTomoResponse.D1.Contains(u.RemoteUserID)).Select(Function(u) u.UserID).ToList()
            _leaveTodayTomoResponse.D2 = LeaveUsers.Where(Function(u) _leaveTodayTomoResponse.D2.Contains(u.RemoteUserID)).Select(Function(u) u.UserID).ToList()
            msg.Body = WebAPIHelper.SerializeObjectToString(_leaveTodayTomoResponse)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The body is deserialized as a LeaveSummaryDetails request, and the serialized report comes
    ''' from CalendarActions. On an exception the method returns Nothing.
    ''' </summary>
    Public Shared Function GetLeaveSummaryReport(u As OMUser.MUser, m As protocol.client.Message) As String
        Try
            Dim _leaveSumDetailsReq = ToClassObject(Of LeaveSummaryDetails)(m.Body)
            Return CalendarActions.GetLeaveSummaryReport(_leaveSumDetailsReq)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same LeaveSummaryDetails request shape as the summary report, but returns the
    ''' per-leave detail report.
    ''' </summary>
    Public Shared Function GetLeaveDetailsReport(u As OMUser.MUser, m As protocol.client.Message) As String
        Try
            Dim _leaveDetailsReq = ToClassObject(Of LeaveSummaryDetails)(m.Body)
            Return CalendarActions.GetLeaveDetailsReport(_leaveDetailsReq)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function
End Class
