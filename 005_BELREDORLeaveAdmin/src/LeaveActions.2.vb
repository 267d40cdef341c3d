''' <summary>
''' Builds plugin messages that carry the same mt, cmd and pluginid attributes plus a leavemode
''' attribute naming the operation, and sends them through User.UserServices.SendMessage. The save
''' methods first merge their change into the locally stored "calendar_settings" object through
''' SaveLeaveSettings, then send the caller's pre-serialized body. UpdateLeaveStatus writes the new
''' status to the local task store before sending. Each method reads OTDB and PLUGIN_ID, which
''' LeaveModule's Init overloads set, and logs any exception instead of rethrowing it.
''' </summary>
Public Class LeaveActions

    Public Shared Sub RequestLeaveSettings()
        Try

            ' Both setting rows come back in one call; each is then picked by its Type, and
            ' FirstOrDefault yields Nothing when a row is missing.
            Dim lstArgs = New OTSettings().GetSettingValues(OTDB, {"leave_sync_date", "calendar_settings"})
            Dim syncDate = lstArgs.Where(Function(s) s.Type = "leave_sync_date").Select(Function(s) s.Value).FirstOrDefault()
            Dim calendarSettings = lstArgs.Where(Function(s) s.Type = "calendar_settings").Select(Function(s) s.Value).FirstOrDefault()
            ' With no stored calendar settings the sync date is blanked, so syncdate goes out
            ' empty even if a leave_sync_date row exists.
            If String.IsNullOrEmpty(calendarSettings) Then
                syncDate = String.Empty
            End If
            ' Every message in this class except UpdateLeaveStatus gets a fresh unique Id; From is
            ' the current user's JKey.
            Dim msg As New Packet.protocol.client.Message With {.Type = Packet.protocol.client.MessageType.normal, .Id = Common.Func.GetUniqueAlphaNumericID, .From = User.UserServices.GetCurrentUser.JKey}
            msg.SetAttribute("mt", CInt(Common.eWindowComponent.Plugin))
            msg.SetAttribute("cmd", CInt(Common.ePlugInCommand.GetModuleInfo))
            msg.SetAttribute("pluginid", PLUGIN_ID)
            ' SETTINGS carries no body; the server-side meaning of the request rests on this mode
            ' and the syncdate attribute.
            msg.SetAttribute("leavemode", "SETTINGS")
            msg.SetAttribute("syncdate", syncDate)
            User.UserServices.SendMessage(msg)


        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub SaveLeaveTypes(leaveTypeList As List(Of Plugin.LeaveTypeArgs), leaveTypes As String)
        Try
            Dim msg As New Packet.protocol.client.Message With {.Type = Packet.protocol.client.MessageType.normal, .Id = Common.Func.GetUniqueAlphaNumericID, .From = User.UserServices.GetCurrentUser.JKey}
            msg.SetAttribute("mt", CInt(Common.eWindowComponent.Plugin))
            msg.SetAttribute("cmd", CInt(Common.ePlugInCommand.GetModuleInfo))
            msg.SetAttribute("pluginid", PLUGIN_ID)
            msg.SetAttribute("leavemode", "ADDLEAVETYPES")
            ' The body is the caller's serialized text, sent as is; the typed list is used only
            ' for the local merge below.
            msg.Body = leaveTypes

            ' The local store is updated before sending, and because SaveLeaveSettings logs its
            ' own exceptions, a failed local save does not stop the message from going out.
            SaveLeaveSettings(leaveTypeList:=leaveTypeList)
            User.UserServices.SendMessage(msg)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try

    End Sub

    Public Shared Sub SaveCalendarSettings(calendar As Plugin.CalendarSettings, calendarSettings As String)
        Try
            Dim msg As New Packet.protocol.client.Message With {.Type = Packet.protocol.client.MessageType.normal, .Id = Common.Func.GetUniqueAlphaNumericID, .From = User.UserServices.GetCurrentUser.JKey}
            msg.SetAttribute("mt", CInt(Common.eWindowComponent.Plugin))
            msg.SetAttribute("cmd", CInt(Common.ePlugInCommand.GetModuleInfo))
            msg.SetAttribute("pluginid", PLUGIN_ID)
            msg.SetAttribute("leavemode", "ADDCALENDARSETTINGS")
            ' As with leave types, the string is the wire body and the typed object feeds the
            ' local merge.
            msg.Body = calendarSettings

            SaveLeaveSettings(calendar:=calendar)
            User.UserServices.SendMessage(msg)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try

    End Sub

    Public Shared Sub SaveApprover(approverArg As Plugin.LeaveApproverArgs, approver As String)
        Try
            Dim msg As New Packet.protocol.client.Message With {.Type = Packet.protocol.client.MessageType.normal, .Id = Common.Func.GetUniqueAlphaNumericID, .From = User.UserServices.GetCurrentUser.JKey}
            msg.SetAttribute("mt", CInt(Common.eWindowComponent.Plugin))
            msg.SetAttribute("cmd", CInt(Common.ePlugInCommand.GetModuleInfo))
            msg.SetAttribute("pluginid", PLUGIN_ID)
            msg.SetAttribute("leavemode", "ADDAPPROVER")
            msg.Body = approver

            ' The approver is merged into the stored list before the message is sent; see the
            ' matching rules in SaveLeaveSettings.
            SaveLeaveSettings(approverArg:=approverArg)
            User.UserServices.SendMessage(msg)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try

    End Sub

    Public Shared Sub SaveSelfApproval(isSelfApproval As Boolean)
        Try
            Dim msg As New Packet.protocol.client.Message With {.Type = Packet.protocol.client.MessageType.normal, .Id = Common.Func.GetUniqueAlphaNumericID, .From = User.UserServices.GetCurrentUser.JKey}
            msg.SetAttribute("mt", CInt(Common.eWindowComponent.Plugin))
            msg.SetAttribute("cmd", CInt(Common.ePlugInCommand.GetModuleInfo))
            msg.SetAttribute("pluginid", PLUGIN_ID)
            msg.SetAttribute("leavemode", "UPDATESELFAPPROVAL")
            ' The body here is the Boolean itself rather than a serialized string.
            msg.Body = isSelfApproval

            SaveLeaveSettings(isSelfApproval:=isSelfApproval)
            User.UserServices.SendMessage(msg)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ' For all the settings
    Private Shared Sub SaveLeaveSettings(Optional leaveTypeList As List(Of Plugin.LeaveTypeArgs) = Nothing, Optional ByVal calendar As Plugin.CalendarSettings = Nothing, _
                                         Optional approverArg As Plugin.LeaveApproverArgs = Nothing, Optional ByVal isSelfApproval As Boolean? = Nothing)
        ' Loads the stored calendar_settings object, applies each argument that is not Nothing to
        ' its part, and writes the whole object back; parts whose argument is Nothing keep their
        ' stored values.
        Try
            Dim settings As New OTSettings
            Dim calendarSettings = settings.GetSettingValue(OTDB, "calendar_settings")
            ' Without stored settings there is nothing to merge into, so it returns without
            ' writing; the calling method still sends its message.
            If String.IsNullOrEmpty(calendarSettings) Then Return
            Dim leaveSettings = ToClassObject(Of Plugin.LeaveSettings)(calendarSettings)
            ' save based on the group
            If (leaveTypeList IsNot Nothing) Then leaveSettings.LeaveTypes = leaveTypeList
            If (calendar IsNot Nothing) Then leaveSettings.Calendar = calendar
            ' modify settings data
            If (approverArg IsNot Nothing) Then
                Dim approver As Plugin.LeaveApproverArgs = Nothing
                ' Only a positive ApproverID is looked up; e.g. ID 5 matching a stored entry
                ' updates that entry, while ID 0, or ID 5 with no stored match, leaves approver as
                ' Nothing and the argument is appended.
                If approverArg.ApproverID > 0 Then approver = leaveSettings.Approvers.Where(Function(a) a.ApproverID = approverArg.ApproverID).FirstOrDefault
                If (approver IsNot Nothing) Then
                    ' Only Users and NotifyUsers are copied onto the stored entry; its other
                    ' fields keep their stored values.
                    approver.Users = approverArg.Users
                    approver.NotifyUsers = approverArg.NotifyUsers
                Else
                    ' Approvers must be non-Nothing after deserialization; otherwise the exception
                    ' is logged and nothing is written.
                    leaveSettings.Approvers.Add(approverArg)
                End If
            End If
            ' The full object is re-serialized and stored under the same key, replacing the
            ' previous value.
            settings.AddSetting(OTDB, "calendar_settings", ToObjectToString(leaveSettings))
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Public Shared Sub UpdateLeaveStatus(ByVal eventID As Long, statusID As Long)
        Try
            Dim oSettings As New OTSettings
            ' Unlike the other senders, the message Id is the eventID itself, so the recipient
            ' receives the event being updated in the Id.
            Dim msg As New Packet.protocol.client.Message With {.Type = Packet.protocol.client.MessageType.normal, .Id = eventID, .From = User.UserServices.GetCurrentUser.JKey}
            msg.SetAttribute("mt", CInt(Common.eWindowComponent.Plugin))
            msg.SetAttribute("cmd", CInt(Common.ePlugInCommand.GetModuleInfo))
            msg.SetAttribute("pluginid", PLUGIN_ID)
            msg.SetAttribute("leavemode", "UPDATESTATUS")
            msg.Body = statusID

            Dim oTask As New OTProjectTask
            ' The local task status is written before the message is sent, under the current
            ' user's ID.
            oTask.UpdateLeaveStatus(OTDB, eventID, "le", statusID, User.UserServices.GetCurrentUserID, 0)
            User.UserServices.SendMessage(msg)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub GetLeaveSummaryReport(leaveMode As String, sDate As Date, eDate As String, leaveType As Long, duration As Long, _
                                            leaveStatus As Short, followers As List(Of Long))
        Try
            Dim leaveSummary As New LeaveSummaryDetails
            leaveSummary.StartDate = FormatDateOnly(sDate)
            ' eDate is a String parsed by CDate with the current culture; text that does not parse
            ' throws, which is logged and nothing is sent.
            leaveSummary.EndDate = FormatDateOnly(CDate(eDate))
            leaveSummary.LeaveType = leaveType
            leaveSummary.Duration = duration
            leaveSummary.LeaveStatus = leaveStatus
            leaveSummary.Followers = followers
            ' The client's current offset travels with the date-only strings from FormatDateOnly.
            leaveSummary.ClientTimeZone = Common.Func.GetCurrentOffset()

            Dim msg As New Packet.protocol.client.Message With {.Type = Packet.protocol.client.MessageType.normal, .Id = Common.Func.GetUniqueAlphaNumericID, .From = User.UserServices.GetCurrentUser.JKey}
            msg.SetAttribute("mt", CInt(Common.eWindowComponent.Plugin))
            msg.SetAttribute("cmd", CInt(Common.ePlugInCommand.GetModuleInfo))
            msg.SetAttribute("pluginid", PLUGIN_ID)
            ' The mode comes from the caller, so this one method serves whichever report mode is
            ' passed in.
            msg.SetAttribute("leavemode", leaveMode)
            ' LeaveReports and LeaveDetailReports are never set here, so they are serialized in
            ' their default state.
            msg.Body = ToObjectToString(leaveSummary)

            User.UserServices.SendMessage(msg)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
End Class
