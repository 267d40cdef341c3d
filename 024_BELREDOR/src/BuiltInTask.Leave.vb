Imports OutputCalendar

''' <summary>
''' The leave members of ITask over the OutputCalendar task table (leaves are tasks of source "le"; Flag
''' is the leave type, BeneficiaryID the approver, LeaveStatus the approval state), and the calendar form
''' of a task that GetCalendarTasks and GetLeave send.
''' </summary>
Partial Public Class BuiltInTask

    Public Shared Function GetCalendarTaskReponse(t As OTProjectTaskArgs, users As OTProjectTaskUserArgs()) As CalendarTasks
        Return New CalendarTasks With {.task_id = t.TaskID, .project_id = CStr(t.ProjectID), .task_type_id = t.TaskTypeID, .task_number = t.TaskNumber, .name = t.TaskName,
            .chatroom_key = t.ChatRoomKey, .groupchat_key = t.GroupChatKey, .description = t.Description, .duration = t.Duration, .task_status_id = t.TaskStatusID,
            .SortOrder = t.SortOrder, .task_status = t.TaskStatus, .start_date = UTCFormatDate3(t.StartDate), .finish_date = UTCFormatDate3(t.FinishDate),
            .estimated_hours = t.EstimatedHours, .is_closed = CShort(DbCommon.CBit(t.IsClosed)), .parent_task_id = t.ParentTaskID, .notes = t.Notes,
            .worked_hours = t.WorkedHours, .is_parent = CShort(DbCommon.CBit(t.IsParent)), .has_comments = CShort(DbCommon.CBit(t.HasComments)),
            .has_attachments = CShort(DbCommon.CBit(t.HasAttachments)), .created_by = t.CreatedBy, .created_date = UTCFormatDate3(t.CreatedDate),
            .last_updated_by = t.ModifiedBy, .last_updated_date = UTCFormatDate3(t.ModifiedDate), .task_priority = t.TaskPriority, .assignee_id = t.AssigneeID,
            .repeat = t.Repeat, .order_id = t.SortOrder, .percentage_complete = CShort(t.PercentageComplete), .source = t.Source, .attachment_files = t.AttachmentFiles,
            .notify_message = t.NotifyMessage,
            .followers = If(users, {}).Select(Function(u) New ProjectTaskUserResponse With {.user_id = u.UserID, .type = u.Type, .key = u.Key}).ToArray()}
    End Function

    Public Function GetLeave(eventID As Long, Optional isRemoteServer As Boolean = False) As String Implements ITask.GetLeave
        Dim t = New OTProjectTask().GetProjectTask(eventID)
        If t Is Nothing Then Return String.Empty
        Return WebAPIHelper.SerializeObjectToString(GetCalendarTaskReponse(t, New OTProjectTaskUsers().GetProjectTaskUserList({eventID}).ToArray()))
    End Function

    ''' <summary>The user's leaves that have not ended before endDate (today when not given).</summary>
    Public Function GetLeaveByUserID(userID As Long, Optional endDate As Date = #1/1/1900#, Optional clientTimeZone As String = "") As String Implements ITask.GetLeaveByUserID
        Dim fromDate = If(endDate.Year > 1900, endDate, Today)
        Dim leaves = New OTProjectTask().GetLeaveList(userID, fromDate, Date.MaxValue.AddDays(-2), "", Nothing, clientTimeZone)
        Dim users = New OTProjectTaskUsers().GetProjectTaskUserList(leaves.Select(Function(l) l.TaskID).ToArray())
        Return WebAPIHelper.SerializeObjectToString(leaves.Select(Function(l) GetCalendarTaskReponse(l, users.Where(Function(u) u.TaskID = l.TaskID).ToArray())).ToList())
    End Function

    ''' <summary>The leaves of the report: the followers' leaves in the date range with the asked status, type and duration.</summary>
    Private Function GetReportLeaves(d As LeaveSummaryDetails, ByRef startDate As Date, ByRef endDate As Date) As List(Of OTProjectTaskArgs)
        startDate = UTCFormatDate(d.StartDate)
        endDate = UTCFormatDate(d.EndDate)
        Dim users = If(d.Followers, New List(Of Long)).ToArray()
        If users.Length = 0 Then Return New List(Of OTProjectTaskArgs)
        Return New OTProjectTask().GetLeaveList(0, startDate, endDate, "", users, d.ClientTimeZone).Where(
            Function(l) (d.LeaveStatus = 0 OrElse l.LeaveStatus = CStr(d.LeaveStatus)) AndAlso
                        (String.IsNullOrEmpty(d.LeaveType) OrElse d.LeaveType = "0" OrElse CStr(l.Flag) = d.LeaveType) AndAlso
                        (d.Duration = 0 OrElse l.Duration = d.Duration)).ToList()
    End Function

    Private Shared Function GetReportSettings() As CalendarSettings
        Dim ser As String = New OTSettings().GetSettingValue("CalendarSettings")
        If String.IsNullOrEmpty(ser) Then Return LeaveActions.AddDefaultCalendarSettings()
        Return ToClassObject(Of CalendarSettings)(ser)
    End Function

    ''' <summary>One row per user and leave type: the days and the time off taken.</summary>
    Public Function GetLeaveSummaryReport(summaryDetails As LeaveSummaryDetails) As String Implements ITask.GetLeaveSummaryReport
        Dim startDate, endDate As Date
        Dim leaves = GetReportLeaves(summaryDetails, startDate, endDate)
        Dim allUsers = gLS.GetUserNameList(leaves.SelectMany(Function(l) {l.CreatedBy, l.BeneficiaryID}).Distinct().ToArray())
        Dim calSettings = GetReportSettings()
        Dim leaveTypes = LeaveActions.GetLeaveTypes()
        summaryDetails.LeaveReports = New List(Of LeaveSummaryReport)
        For Each g In leaves.GroupBy(Function(l) (l.CreatedBy, l.Flag))
            Dim sumDays As Decimal = 0
            Dim sumPermission As TimeSpan = TimeSpan.Zero
            Dim leaveTypeName As String = String.Empty
            For Each l In g
                Dim eventOn = "", days = "", permission = "", approverName = ""
                ConvertEventDetalis(allUsers, calSettings, leaveTypes, l, leaveTypeName, eventOn, days, permission, approverName, startDate, endDate, summaryDetails.ClientTimeZone)
                sumDays += Val(days)
                If Not String.IsNullOrEmpty(permission) Then
                    Dim hm = Split(permission, ":")
                    sumPermission += New TimeSpan(CInt(Val(hm(0))), If(hm.Length > 1, CInt(Val(hm(1))), 0), 0)
                End If
            Next
            Dim user = allUsers.FirstOrDefault(Function(u) u.UserID = g.Key.CreatedBy)
            summaryDetails.LeaveReports.Add(GetSummaryHtmlRow(If(user Is Nothing, String.Empty, user.DisplayName), leaveTypeName, sumDays, sumPermission))
        Next
        Return WebAPIHelper.SerializeObjectToString(summaryDetails)
    End Function

    ''' <summary>One row per leave: who, type, when, submitted on, days or time off, reason and approver.</summary>
    Public Function GetLeaveDetailsReport(summaryDetails As LeaveSummaryDetails) As String Implements ITask.GetLeaveDetailsReport
        Dim startDate, endDate As Date
        Dim leaves = GetReportLeaves(summaryDetails, startDate, endDate)
        Dim allUsers = gLS.GetUserNameList(leaves.SelectMany(Function(l) {l.CreatedBy, l.BeneficiaryID}).Distinct().ToArray())
        Dim calSettings = GetReportSettings()
        Dim leaveTypes = LeaveActions.GetLeaveTypes()
        summaryDetails.LeaveDetailReports = New List(Of LeaveDetailReport)
        For Each l In leaves.OrderBy(Function(x) x.StartDate)
            Dim leaveTypeName = "", eventOn = "", days = "", permission = "", approverName = ""
            ConvertEventDetalis(allUsers, calSettings, leaveTypes, l, leaveTypeName, eventOn, days, permission, approverName, startDate, endDate, summaryDetails.ClientTimeZone)
            Dim leave = l
            Dim user = allUsers.FirstOrDefault(Function(u) u.UserID = leave.CreatedBy)
            summaryDetails.LeaveDetailReports.Add(New LeaveDetailReport With {.ID = l.TaskID, .Name = If(user Is Nothing, String.Empty, user.DisplayName), .Type = leaveTypeName,
                .Date = eventOn, .SubmittedOn = l.CreatedDate.ToShortDateString(), .Days = days, .TimeOff = permission, .Reason = l.Description, .ApprovedBy = approverName})
        Next
        Return WebAPIHelper.SerializeObjectToString(summaryDetails)
    End Function
End Class
