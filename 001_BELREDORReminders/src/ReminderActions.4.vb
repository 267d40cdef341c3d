' Builds leave and time-off notification cards as HTML, decides who may edit, delete or post in
' admin-only chats, validates calendar entries before they are saved, and stores reminders and
' events before notifying listeners, syncing with the server and restarting the scheduler. Every
' routine catches its own exceptions and logs them through LogData instead of throwing, so callers
' get Nothing, False or whatever value had been reached before the failure. Most checks compare
' record fields against the current user ID and display name from UserServices.
' GetLeaveNotificationHtml calls GetLeaveOnHtml and CheckSelfApproval. AddReminder and
' DuplicateReminder share ConvertFollowersToReminderUser and follow the same order after saving:
' raise the event, start the sync, restart the timer.
Imports BELREDOR.Leave
Imports System.Text
Imports System.Linq
Imports BELREDOR.Plugin
Imports BELREDOR.User
Imports BELREDOR.File
Imports BELREDOR.Common
Imports BELREDOR.Common.Func
Imports BELREDOR.Common.Translation
Imports BELREDOR.Common.Language.CalendarLanguage
Imports System.IO
Imports BELREDOR.OMDB

Partial Friend Class ReminderActions

    ''' <summary>
    ''' Builds one card as nested divs inside notify_container. PercentageComplete works as the
    ''' status: 0 means pending and can show comment and Approve/Decline controls, while any other
    ''' value shows who acted and the notes. uLeaveSettings must not be Nothing, because the lookup
    ''' below would throw and the Catch would make the whole result Nothing.
    ''' </summary>
    Public Shared Function GetLeaveNotificationHtml(ByVal oTaskArg As OTProjectTaskArgs, ByVal uLeaveSettings As UserLeaveSettings, Optional isAssigneeChangedAndTaskNotAvailable As Boolean = False, Optional isQuickLeaveNotification As Boolean = False, Optional amFollower As Boolean = False) As String
        Dim msg As String = Nothing
        Try
            ' Icons are embedded once per call. The filled thumbs are never shown as images here;
            ' they are only passed as arguments to updateleavestatus.
            Dim imgAccept As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.thumbs_up, "thumbs_up.png", True)
            Dim imgReject As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.thumbs_down, "thumbs_down.png", True)
            Dim imgAcceptFill As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.thumbs_up_fill, "thumbs_up_fill.png", True)
            Dim imgRejectFill As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.thumbs_down_fill, "thumbs_down_fill.png", True)
            Dim imgAdd As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.plus_b_18, "plus_b_18.png", True)
            Dim updateBoxBody As String = String.Empty
            Dim userName As String
            Dim by As UserInfo = Nothing

            ' If LeaveTypes is Nothing, or no type has this ID, ltype is Nothing and the Type text
            ' row is skipped. Only the caption is written.
            Dim ltype As LeaveTypeArgs = uLeaveSettings.LeaveTypes?.Where(Function(lt) lt.ID = oTaskArg.LeaveTypeID).FirstOrDefault

            Dim sb As New StringBuilder
            sb.Append("<div class='notify_container notify-task notify-leave'>")
            ' The red left border is the same on every leave card. When the assignee changed and
            ' the task is no longer available, the cursor is set to default.
            sb.AppendFormat("<div class='notify-detail' {0} style='border-left-color:#dc3545;{1}'>", IIf(isAssigneeChangedAndTaskNotAvailable = False, String.Empty, String.Empty), IIf(isAssigneeChangedAndTaskNotAvailable = True, "cursor:default;", ""))
            sb.AppendFormat("<div class='notify-caption clear-margin-top'>{0}</div>", ChangeLanguageForText("Type"))
            If Not ltype Is Nothing Then
                sb.AppendFormat("<div class='notify-text'><span id='leave-color' class='leave-color' style='background-color:{1}'></span>{0}</div>", ltype.Name, ltype.Color)
            End If
            ' overview starts empty and is handed to GetLeaveOnHtml along with the settings.
            ' Whatever it holds afterwards is rendered as the bold line under the time caption.
            Dim overview As String = String.Empty
            Dim timeCaption As String = GetLeaveOnHtml(oTaskArg, uLeaveSettings, overview, False)
            Dim durStr As String
            ' Duration 1 gives "Time Off" and 2 gives "Leave". The word serves as the caption and
            ' as the prefix of the confirmation text passed to the buttons, so Duration 2 yields
            ' "Leave Request Approved".
            Select Case oTaskArg.Duration
                Case 1
                    durStr = "Time Off"
                    Exit Select
                Case 2
                    durStr = "Leave"
                    Exit Select
            End Select
            sb.AppendFormat("<div class='notify-caption'>{0}</div>", ChangeLanguageForText(durStr))
            sb.AppendFormat("<div class='notify-text'>{0}</div>", timeCaption)
            sb.AppendFormat("<div class='notify-text notify-text-bold'>{0}</div>", overview)
            If (Not String.IsNullOrEmpty(oTaskArg.Description)) Then
                sb.AppendFormat("<div class='notify-caption stacked-cap'>{0}</div>", ChangeLanguageForText("Reason"))
                ' User-entered text goes through ReplaceHtmlTags before it is inserted. The
                ' white-space-pre class keeps the text's own line breaks.
                sb.AppendFormat("<div class='notify-text extra-line-height white-space-pre'>{0}</div>", ReplaceHtmlTags(oTaskArg.Description))
            End If

            If (Not String.IsNullOrEmpty(oTaskArg.NotifyMessage)) Then
                Dim uid As Int64 = BELREDOR.User.UserServices.GetCurrentUserID()
                Dim userDipName As String = BELREDOR.User.UserServices.GetCurrentUserDisplayName()

                ' The away message is shown only to the creator or the assignee. The assignee can
                ' match either by ID or by display name.
                If oTaskArg.CreatedBy = uid OrElse oTaskArg.AssigneeID = uid OrElse oTaskArg.AssigneeName = userDipName Then
                    sb.AppendFormat("<div class='notify-caption stacked-cap'>{0}</div>", ChangeLanguageForText("Away Message"))
                    sb.AppendFormat("<div class='notify-text extra-line-height white-space-pre'>{0}</div>", ReplaceHtmlTags(oTaskArg.NotifyMessage))
                End If
            End If


            Select Case oTaskArg.PercentageComplete
                Case 0
                    ' The comment box and the decision buttons appear only in the direct approver
                    ' view: not for followers, not when the task is no longer available, and not
                    ' in the quick notification.
                    If Not amFollower AndAlso Not isAssigneeChangedAndTaskNotAvailable AndAlso Not isQuickLeaveNotification Then
                        sb.Append("<div class='notify-caption comments-arrow' onclick='event.stopPropagation();showapprovercomments(this);'>")
                        sb.AppendFormat("<img src='{0}' /> {1}", imgAdd, ChangeLanguageForText("Add Comment"))
                        sb.Append("</div>")
                        sb.Append("<div class='comments-box'>")
                        sb.AppendFormat("<div class='notify-caption'>{0}</div>", ChangeLanguageForText("Comment"))
                        sb.Append("<div class='notify-text extra-line-height white-space-pre'>")
                        ' The editable comment area calls window.external.CommentsFocusOut with 1
                        ' on focus and 0 on blur, which tells the host about the focus change.
                        ' stopPropagation keeps clicks from bubbling to the enclosing elements.
                        sb.Append("<div tabindex='1' class='approver-comments' contenteditable='true' onclick='event.stopPropagation();' onfocus='window.external.CommentsFocusOut(1);' onblur='window.external.CommentsFocusOut(0);'><pre></pre></div>")
                        sb.Append("</div>")
                        sb.Append("</div>")
                        sb.Append("<div class='notify-buttons'>")
                        ' Arguments to updateleavestatus are the server task ID, status code 1
                        ' (Decline sends 2), the localized confirmation, the filled icon, the
                        ' remote server ID and the click event.
                        sb.AppendFormat("<button class='btn btn-xs btn-success' style='display: inline;' onclick=""javascript: updateleavestatus({2}, 1, '{3}', '{4}', {5}, event);""><img src='{1}' /> {0}</button>", ChangeLanguageForText("Approve"), imgAccept, oTaskArg.ServerTaskID, ChangeLanguageForText(String.Format("{0} Request Approved", durStr)), imgAcceptFill, oTaskArg.RemoteServerID)
                        sb.AppendFormat("<button class='btn btn-xs btn-danger margin-left-5' onclick=""javascript: updateleavestatus({2}, 2, '{3}', '{4}', {5}, event);"" ><img src='{1}' />{0}</button>", ChangeLanguageForText("Decline"), imgReject, oTaskArg.ServerTaskID, ChangeLanguageForText(String.Format("{0} Request Declined", durStr)), imgRejectFill, oTaskArg.RemoteServerID)
                        sb.Append("</div>")
                    End If
                Case Else
                    ' CheckSelfApproval returning True hides the "by" line, for example when the
                    ' creator is also the assignee. The Notes block below is still shown.
                    If Not CheckSelfApproval(uLeaveSettings, oTaskArg) Then
                        ' Records from a remote server carry the modifier's name directly, and
                        ' `by` stays Nothing. Local records look the user up by ModifiedBy. If
                        ' that lookup fails, userName stays Nothing and is rendered as an empty
                        ' name.
                        If (oTaskArg.RemoteServerID > 0) Then
                            userName = oTaskArg.ModifiedByName
                        Else
                            by = BELREDOR.User.UserServices.GetUser(oTaskArg.ModifiedBy)
                            If Not by Is Nothing Then
                                userName = by.Name
                            End If
                        End If

                        Dim userImagePath As String = BELREDOR.User.UserServices.GetUserPhotoPath(by, userName)

                        Dim byText As String
                        ' Status 1 is shown as Approved, 2 as Declined and 3 as Cancelled.
                        Select Case oTaskArg.PercentageComplete
                            Case 1
                                byText = ChangeLanguageForText("Approved By")
                            Case 2
                                byText = ChangeLanguageForText("Declined By")
                            Case 3
                                byText = ChangeLanguageForText("Cancelled By")
                        End Select
                        sb.AppendFormat("<div class='notify-caption'>{0}</div>", byText)
                        sb.AppendFormat("<div class='notify-text notify-assignee'><img class='middle' src=""{1}"">{0}, <span class='small'>{2}</span></div>",
                            ReplaceHtmlTags(If(userName, String.Empty)), userImagePath, ToFullDateTimeFormat2(oTaskArg.ModifiedDate))
                    End If
                    If (Not String.IsNullOrEmpty(oTaskArg.Notes)) Then
                        sb.AppendFormat("<div class='notify-caption stacked-cap'>{0}</div>", ChangeLanguageForText("Comments"))
                        sb.AppendFormat("<div class='notify-text extra-line-height white-space-pre'>{0}</div>", ReplaceHtmlTags(oTaskArg.Notes))
                    End If
            End Select

            ' The first close tag ends notify-detail and the second ends notify_container.
            sb.Append("</div>")

            sb.Append("</div>")
            msg = sb.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
        Return msg
    End Function

    ''' <summary>
    ''' Returns False only when settings exist, at least one approver is configured, and the
    ''' assignee differs from the creator. For example, with AssigneeID 5 and CreatedBy 5 the result
    ''' is True even with approvers; with settings of Nothing it is also True.
    ''' </summary>
    Public Shared Function CheckSelfApproval(ByVal uLeaveSettings As UserLeaveSettings, ByVal oTaskArg As OTProjectTaskArgs) As Boolean
        Dim selfApproval As Boolean
        Try
            If Not uLeaveSettings Is Nothing AndAlso uLeaveSettings.Approvers.Count > 0 AndAlso (oTaskArg.AssigneeID <> oTaskArg.CreatedBy) Then
                selfApproval = False
            Else
                selfApproval = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return selfApproval
    End Function

    ''' <summary>
    ''' Runs only when the task database is open and a user is logged in. It refreshes the
    ''' "Reminder" alert icon and always raises the pending count, including a count of 0.
    ''' </summary>
    Public Shared Sub CheckNotification()
        Try
            If Not OTDB Is Nothing _
                AndAlso UserServices.GetCurrentUserID > 0 Then

                Dim oTask As New OTProjectTask
                ' Passes the IDs of all known users to the pending-count query. If the user list
                ' is Nothing, an empty sequence is passed instead.
                Dim uids As IEnumerable(Of Long) = If(UserServices.GetAllUsers()?.Select(Function(u) u.UserId), Enumerable.Empty(Of Long)())
                Dim count As Short = oTask.GetLeavePendingCount(OTDB, UserServices.GetCurrentUserID, UserServices.GetCurrentUserDisplayName, uids)
                If (count > 0) Then
                    PHost.SetAlertIcon("Reminder", False, False, False, False)
                Else
                    PHost.RemoveAlertIcon("Reminder", False)
                End If
                EventHandlers.RaiseLeaveCountNotify(count)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the shared month-view form if one exists. The ModRemind reference itself is left as
    ''' it is.
    ''' </summary>
    Public Shared Sub CloseCalendarMonthview()
        Try
            If Not ModRemind.CALENDAR_MONTH_VIEW_FORM Is Nothing Then
                ModRemind.CALENDAR_MONTH_VIEW_FORM.Close()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Converts string inputs into a Reminder DTO and then stores it. The saved object goes to
    ''' AddReminderEvent as a one-item list; a server sync is started, and the scheduler timer is
    ''' restarted last.
    ''' </summary>
    Public Shared Sub AddReminder(ByVal messageID As String, ByVal reminderID As Int64, ByVal title As String,
                                  ByVal startDate As String, ByVal followers As String,
                                  ByVal description As String, ByVal reminderType As String, ByVal repeat As String, ByVal repeatAction As String)
        Try

            Dim rObj As New BELREDOR.OMDB.DTO.Reminder
            With rObj
                .ReminderID = reminderID
                .Title = title
                .Details = description
                .Type = reminderType
                ' Commas become semicolons and every "||" is removed, so "7,9||" is stored as
                ' "7;9".
                .Users = ConvertFollowersToReminderUser(followers)
                .Repeat = repeat
                .Repeat_option = repeatAction
                ' startDate is parsed with the culture supplied by DATE_CONVERTOR.
                .ReminderTime = ConvertDateString(DATE_CONVERTOR.GetCultureInfo, startDate)

                ' A reminder is a single moment, so its start, end and sort times all equal the
                ' reminder time.
                .StartTime = .ReminderTime
                .EndTime = .ReminderTime
                .SortTime = .ReminderTime

                .Key = messageID
                ' An ID of 0 means a new reminder: it is inserted (under a key of its own when the caller has
                ' none) and the stored ID is written back before listeners see it. Otherwise the row keyed by messageID is updated.
                If reminderID = 0 Then
                    If String.IsNullOrEmpty(.Key) Then .Key = GetUniqueAlphaNumericID()
                    .ReminderID = OMDB.AddReminder(UserServices.GetCurrentUserID, rObj)
                Else
                    OMDB.UpdateReminder(UserServices.GetCurrentUserID, messageID, rObj)
                End If
            End With

            Dim lst As New List(Of BELREDOR.OMDB.DTO.Reminder)
            lst.Add(rObj)
            RaiseEvent AddReminderEvent(lst)

            ' Sync runs only when the host reports the newer server. Val(reminderType) of 1 syncs
            ' shared notes; any other value, including non-numeric text (which Val reads as 0),
            ' syncs normal notes.
            If PHost.IsAbove1_9_33Server Then
                If Val(reminderType) = 1 Then
                    ISYNC_SERVER.ThreadSynchronizeShareNotesWithServer(PHost, PLUGIN_ID, OM_DB_PATH, False, -1L)
                Else
                    ISYNC_SERVER.ThreadSynchronizeNormalNotesWithServer(PHost, PLUGIN_ID, OM_DB_PATH, False)
                End If
            End If

            ReminderScheduler.StartTimer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same as AddReminder except for storage. With ID 0 the record is inserted under messageID as
    ''' given, with no key generated. A nonzero ID stores nothing, but the event is still raised,
    ''' the sync still runs and the timer still restarts.
    ''' </summary>
    Public Shared Sub DuplicateReminder(ByVal messageID As String, ByVal reminderID As Int64, ByVal title As String,
                                  ByVal startDate As String, ByVal followers As String,
                                  ByVal description As String, ByVal reminderType As String, ByVal repeat As String, ByVal repeatAction As String)
        Try

            Dim rObj As New BELREDOR.OMDB.DTO.Reminder
            With rObj
                .ReminderID = reminderID
                .Title = title
                .Details = description
                .Type = reminderType
                .Users = ConvertFollowersToReminderUser(followers)
                .Repeat = repeat
                .Repeat_option = repeatAction
                .ReminderTime = ConvertDateString(DATE_CONVERTOR.GetCultureInfo, startDate)

                .StartTime = .ReminderTime
                .EndTime = .ReminderTime
                .SortTime = .ReminderTime

                .Key = messageID
                If reminderID = 0 Then
                    .ReminderID = OMDB.AddReminder(UserServices.GetCurrentUserID, rObj)
                End If
            End With

            Dim lst As New List(Of BELREDOR.OMDB.DTO.Reminder)
            lst.Add(rObj)
            RaiseEvent DuplicateReminderEvent(lst)

            If PHost.IsAbove1_9_33Server Then
                If Val(reminderType) = 1 Then
                    ISYNC_SERVER.ThreadSynchronizeShareNotesWithServer(PHost, PLUGIN_ID, OM_DB_PATH, False, -1L)
                Else
                    ISYNC_SERVER.ThreadSynchronizeNormalNotesWithServer(PHost, PLUGIN_ID, OM_DB_PATH, False)
                End If
            End If

            ReminderScheduler.StartTimer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A Nothing input throws inside the Try; the error is logged and Nothing is returned.
    ''' </summary>
    Private Shared Function ConvertFollowersToReminderUser(ByVal users As String) As String
        Dim follow As String = Nothing
        Try
            follow = users.Replace(",", ";").Replace("||", "")
        Catch ex As Exception
            LogData(ex)
        End Try
        Return follow
    End Function


    ''' <summary>
    ''' Returns True unless a rule fails, and puts a localized reason in errorMessage. Checks run in
    ''' this order: past date for new entries, missing dates, then rules by type. If an exception
    ''' occurs, it is logged and the value reached so far is returned.
    ''' </summary>
    Public Shared Function CheckEventValidity(ByVal eventId As Long, ByVal evtType As Short,
                                              ByVal startDate As Date, ByVal finishDate As Date,
                                              ByVal title As String, ByVal description As String,
                                              ByVal isRepeat As String, ByVal assigneeID As String,
                                              ByVal users As String, ByVal duration As String,
                                              ByRef errorMessage As String, ByVal isOriginatedLeave As Boolean) As Boolean
        Dim isValid As Boolean = True
        Try

            ' The original values keep their time of day. Leave entries have their dates truncated
            ' below, but the time-off checks and the overlap query still need the times.
            Dim olstDate As Date = startDate
            Dim oldfinishDate As Date = finishDate
            Dim dur As Short
            Short.TryParse(duration, dur)
            Dim isAddingSameDayLeave As Boolean

            ' The flag is set for every leave, so the past-date check below never applies to leave
            ' entries.
            If (evtType = ReminderType.Leave) Then
                startDate = startDate.Date
                finishDate = finishDate.Date
                isAddingSameDayLeave = True
            End If
            ' A year of 1900 or earlier counts as unset. A date before today is in the past, and
            ' so is a time today that is already over. Midnight today passes because 00:00 is read
            ' as no time: with the clock at 10:00, today 00:00 is accepted and today 09:00 is
            ' rejected. Only entries with isRepeat "0" are refused.
            If eventId = 0 AndAlso Not isAddingSameDayLeave Then
                If startDate.Year > 1900 AndAlso (startDate.Date < Now.Date OrElse
                    ((startDate.Hour > 0 OrElse startDate.Minute > 0) AndAlso startDate < Now)) Then
                    If isRepeat.Equals("0") Then
                        errorMessage = ChangeLanguageForText("You can't add a event to the past")
                        Return False
                    End If
                End If
            End If

            ' Tasks and work items may have no dates. For other types, having either the start
            ' year or the finish year after 1900 is enough.
            If evtType <> ReminderType.Task AndAlso evtType <> ReminderType.Work Then
                If startDate.Year <= 1900 AndAlso finishDate.Year <= 1900 Then
                    If evtType = ReminderType.Leave AndAlso dur = 1 Then
                        errorMessage = ChangeLanguageForText("Please fill date of the event!")
                    Else
                        errorMessage = ChangeLanguageForText("Please fill start date of the event!")
                    End If
                    isValid = False
                    Return isValid
                End If
            End If

            ' Nothing becomes empty before trimming, so the length checks below cannot fail on
            ' Nothing.
            If title Is Nothing Then title = String.Empty
            If description Is Nothing Then description = String.Empty

            title = title.Trim
            description = description.Trim

            Select Case evtType
                Case ReminderType.Event, ReminderType.Holiday, ReminderType.QuickEvent
                    If title.Trim.Length = 0 Then
                        errorMessage = ChangeLanguageForText("Please fill title of the event!")
                        isValid = False
                    End If
                Case ReminderType.Task, ReminderType.Work
                    If title.Trim.Length = 0 Then
                        errorMessage = ChangeLanguageForText("Please fill task name of the event!")
                        isValid = False
                    End If
                Case ReminderType.Leave
                    ' For time off (duration 1), a time of 00:00 on the original start or finish
                    ' counts as missing.
                    If dur = 1 AndAlso olstDate.Hour = 0 AndAlso olstDate.Minute = 0 Then
                        errorMessage = ChangeLanguageForText("Please fill start time of the event!")
                        isValid = False
                    ElseIf dur = 1 AndAlso oldfinishDate.Hour = 0 AndAlso oldfinishDate.Minute = 0 Then
                        errorMessage = ChangeLanguageForText("Please fill end time of the event!")
                        isValid = False
                    End If
                    If isValid Then
                        ' The overlap query runs only after the time checks pass. It receives the
                        ' event ID, the current user, the untruncated dates and the duration.
                        If New OTProjectTask().CheckAlreadyLeaveExists(OTDB, eventId, UserServices.GetCurrentUserID, olstDate, oldfinishDate, dur, 0) Then
                            errorMessage = ChangeLanguageForText("Leave/Time Off already exists!")
                            isValid = False
                        End If
                    End If
                    ' The message depends on isOriginatedLeave: choosing a user when the leave is
                    ' originated for someone, otherwise choosing an approver.
                    If isValid AndAlso String.IsNullOrEmpty(assigneeID) Then
                        If isOriginatedLeave Then
                            errorMessage = ChangeLanguageForText("Please select user!")
                        Else
                            errorMessage = ChangeLanguageForText("Please select approver!")
                        End If
                        isValid = False
                    End If
                Case ReminderType.Application
                    If description.Trim.Length = 0 Then
                        errorMessage = ChangeLanguageForText("Please select any one application!")
                        isValid = False
                    ElseIf Not System.IO.File.Exists(description) Then
                        errorMessage = ChangeLanguageForText("File doesn't exist")
                        isValid = False
                    End If
                Case ReminderType.Url
                    If description.Trim.Length = 0 Then
                        errorMessage = ChangeLanguageForText("Please specify any website address!")
                        isValid = False
                    End If
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
        Return isValid
    End Function
    ''' <summary>
    ''' Starts from the host's manager flag, and the source code then decides. "oc" never allows
    ''' edits. "le" allows the creator while pending and the originator afterwards. An empty source
    ''' goes by statusType. Any other source allows managers, the organizer, the creator or role
    ''' "M".
    ''' </summary>
    Public Shared Function HavePermissionToEdit(ByVal organizer As Int64, ByVal createdBy As Int64,
                                                Optional ByVal source As String = "", Optional percentage As Short? = 0,
                                                Optional ByVal role As String = "", Optional originatedBy As Long = 0,
                                                Optional statusType As String = "", Optional modifiedBy As Long = 0,
                                                Optional assgineeID As Long = 0,
                                                Optional isApprovalRequested As Boolean = False) As Boolean
        Dim havePermission As Boolean
        Try
            havePermission = ModRemind.PHost.IsAmManager()
            Dim currentUserId As Long = UserServices.GetCurrentUserID()
            Select Case source
                Case "oc"
                    havePermission = False
                Case "le"
                    havePermission = False
                    ' A percentage of Nothing counts as pending (0).
                    If percentage Is Nothing Then percentage = 0
                    If percentage = 0 Then
                        If createdBy = currentUserId Then
                            havePermission = True
                        End If
                    ElseIf originatedBy > 0 AndAlso originatedBy = currentUserId Then
                        havePermission = True
                    End If
                Case String.Empty
                    havePermission = False
                    If statusType Is Nothing Then statusType = String.Empty
                    Select Case statusType
                        Case "P"
                            havePermission = False
                        Case "C"
                            ' AndAlso binds tighter than OrElse. Someone other than the creator is
                            ' always refused. The creator is also refused when the assignee is
                            ' someone else and approval was requested; without a request, the
                            ' creator may edit.
                            If assgineeID > 0 AndAlso (assgineeID <> createdBy AndAlso isApprovalRequested = True) OrElse createdBy <> currentUserId Then
                                havePermission = False
                            ElseIf createdBy = currentUserId Then
                                havePermission = True
                            End If
                        Case Else
                            ' havePermission was reset to False above, so the manager flag does
                            ' not count here. Editing is allowed when the current user is the
                            ' organizer or the creator, or when role is "M".
                            If Not (havePermission OrElse (organizer <> currentUserId AndAlso createdBy <> currentUserId AndAlso role <> "M")) Then
                                havePermission = True
                            End If
                    End Select
                Case Else
                    If Not havePermission AndAlso (organizer = currentUserId OrElse createdBy = currentUserId OrElse role = "M") Then
                        havePermission = True
                    End If
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
        Return havePermission
    End Function

    ''' <summary>
    ''' IsAmManagerForAll grants everything. For "le", a pending entry may be deleted by the
    ''' organizer or the creator, but a decided one only by the organizer. For other sources, the
    ''' creator or role "M" may delete, and being organizer alone is not enough.
    ''' </summary>
    Public Shared Function HavePermissionToDelete(ByVal organizer As Int64, ByVal createdBy As Int64,
                                                  Optional ByVal source As String = "", Optional ByVal percentage As Short = 0,
                                                  Optional ByVal role As String = "") As Boolean
        Dim havePermission As Boolean
        Try
            havePermission = ModRemind.PHost.IsAmManagerForAll()
            Dim currentUserId As Long = UserServices.GetCurrentUserID()
            If havePermission = False Then
                If source = "le" Then
                    If percentage = 0 Then
                        If (organizer = currentUserId OrElse createdBy = currentUserId) Then
                            havePermission = True
                        End If
                    ElseIf organizer = currentUserId Then
                        havePermission = True
                    End If
                Else
                    If createdBy = currentUserId OrElse role = "M" Then
                        havePermission = True
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return havePermission
    End Function

    ''' <summary>
    ''' Looks up the room by key and defers to the overload that takes the room. If an exception
    ''' occurs, the function falls through and returns False.
    ''' </summary>
    Public Shared Function ValidateAdminOnlyChat(ByVal roomKey As String) As Boolean
        Try
            Return ValidateAdminOnlyChat(UserServices.GetChatRoom(roomKey))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns True when the room is admin-only and the current user is neither an owner-admin of
    ''' that room nor an admin. A room of Nothing gives False.
    ''' </summary>
    Public Shared Function ValidateAdminOnlyChat(ByVal cRoom As BELREDOR.User.ChatRoomInfo) As Boolean
        Try
            If Not cRoom Is Nothing AndAlso cRoom.AdminOnlyChat AndAlso
                Not OMDB.IsChatRoomOwnerAdminUser(cRoom.ChatRoomKey, UserServices.GetCurrentUserID) AndAlso Not UserServices.IsAmAdmin Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' Passes every task field to I_SYNC_TASK.AddTask, converting the three dates with
    ''' UTCFormatDate and IsClosed with CBit, and passing an empty reminder ID. Only failure raises
    ''' an add response here: False with the exception message.
    ''' </summary>
    Public Shared Sub AddEvent(ByVal pTaskArg As OTProjectTaskArgs)
        Try

            Dim reminderID As String = String.Empty
            Dim uid As Int64 = UserServices.GetCurrentUserID()

            I_SYNC_TASK.AddTask(OTDB, uid, pTaskArg.ServerTaskID, pTaskArg.Source, pTaskArg.TaskName, BELREDOR.Plugin.TaskActions.UTCFormatDate(pTaskArg.StartDate), BELREDOR.Plugin.TaskActions.UTCFormatDate(pTaskArg.FinishDate),
                               pTaskArg.TaskStatusID, pTaskArg.AssigneeID, pTaskArg.TempFollowers, pTaskArg.ProjectID, pTaskArg.ProjectName,
                               pTaskArg.PercentageComplete, pTaskArg.TaskPriority, pTaskArg.Description, CBit(pTaskArg.IsClosed), reminderID, pTaskArg.AssigneeName,
                               pTaskArg.GroupChatKey, pTaskArg.AttachmentFiles, pTaskArg.Repeat, pTaskArg.Duration,
                               BELREDOR.Plugin.TaskActions.UTCFormatDate(pTaskArg.ReminderDate), pTaskArg.DuplicateGroupChatKey, pTaskArg.RemoteServerID, pTaskArg.CreatedBy, pTaskArg.NotifyMessage, pTaskArg.Notes)

            ReminderScheduler.StartTimer()
        Catch ex As Exception
            LogData(ex)
            BELREDOR.Plugin.TaskEventHandlers.RaiseAddResponse(False, Nothing, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing or an empty string is ignored. Any failure to start the process is logged and not
    ''' passed on.
    ''' </summary>
    Public Shared Sub OpenURL(ByVal url As String)
        Try
            If String.IsNullOrEmpty(url) Then Return
            System.Diagnostics.Process.Start(url)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Prefixes the chat room's name with "#", so room "sales" becomes "#sales". It then raises the
    ''' change with type "C" under this plugin's ID.
    ''' </summary>
    Public Shared Sub ChangeTaskType(ByVal mode As String, ByVal key As String)
        Try
            Dim name As String = String.Empty

            name = String.Format("#{0}", UserServices.GetChatRoomName(key))

            BELREDOR.Plugin.TaskEventHandlers.RaiseChangeTaskType(ModRemind.PLUGIN_ID, "C", key, name)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
