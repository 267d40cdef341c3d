' Wires the reminder, calendar, notes and task features into the host through IModule. The first
' Init stores the host and plugin id; the second Init reads `_pluginHost`, so it must run after
' the first. The second Init opens the database, starts timers, attaches event handlers and loads
' settings, then raises module-ready. Incoming packets arrive at OnReceived, which routes messages
' by their numeric cmd attribute (or, for unknown commands, by marker attributes) and IQs by
' file-transfer attributes. Most work goes to shared helpers such as ReminderActions and
' MeetingSyncActions through module-wide state like PHost, PLUGIN_ID, OTDB and OM_DB_PATH, and
' Close, SignOff and ClearAll stop timers and detach handlers.
Imports BELREDOR.Plugin
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.File

Public Class ReminderModule
    Implements IModule

#Region " Variables "
    ''' <summary>
    ''' Host reference kept from the first Init so the second Init, which receives only paths, can
    ''' copy it back into the shared PHost.
    ''' </summary>
    Private _pluginHost As IPluginHost
#End Region

#Region " Other Variables "
    ''' <summary>
    ''' Shared flag filled from the host during the second Init; it keeps its False default until
    ''' then.
    ''' </summary>
    Public Shared DISPLAY_MOBILE_STATUS_ONLINE As Boolean = False
#End Region

#Region " Constructor "
    Sub New()

    End Sub
#End Region

#Region " Private Methods "
    ''' <summary>
    ''' Replaces the meeting tab image in the temp folder: any existing file of that name is deleted
    ''' before the embedded resource is written again, so a stale copy is not left in place. It
    ''' relies on APP_TEMP_PATH, which the second Init sets before calling this.
    ''' </summary>
    Private Sub CreatePluginImage()
        Try
            ' GetMeetingFileName's result is converted with CStr, so the same name is used for
            ' both the delete check and the embed call.
            Dim fName As String = CStr(GetMeetingFileName())
            Dim fPath As String = System.IO.Path.Combine(APP_TEMP_PATH, fName)
            If System.IO.File.Exists(fPath) Then System.IO.File.Delete(fPath)
            HtmlHelper.EmbedImageToSourcePath(My.Resources.tab_meeting_n, fName, True)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region " IModule Interface"
#Region " Init "
    ''' <summary>
    ''' First stage of start-up: stores the host and plugin id in shared state and picks the sync
    ''' server implementation from the host's reported server version. Any exception is logged and
    ''' the remaining assignments are skipped.
    ''' </summary>
    Public Sub Init(pluginHost As BELREDOR.Plugin.IPluginHost, pluginID As String, Optional arg1 As String = "", Optional arg2 As String = "") Implements BELREDOR.Plugin.IModule.Init
        Try
            _pluginHost = pluginHost
            PHost = pluginHost
            PLUGIN_ID = pluginID

            'if server version above 1.9.17 .. use remote sync server class
            If pluginHost.IsAbove1_9_17Server() Then
                ISYNC_SERVER = New SocketSyncServer
            Else
                ISYNC_SERVER = New ApiSyncServer
            End If

            'check settingops, if new users only then return true
            AM_NEW_USER = _pluginHost.IsAmNewUser()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Second stage of start-up, which depends on `_pluginHost` from the first Init. Steps run in
    ''' order, because later ones use values set by earlier ones. For example, CreatePluginImage
    ''' needs APP_TEMP_PATH, and LoadDefaultSettings needs the open OTDB.
    ''' </summary>
    Public Sub Init(ByVal appDataPath As String, ByVal omDBPath As String, ByVal omLogDBPath As String, ByVal emojipath As String, ByVal savechatlog As Boolean, ByVal savelogclient As Boolean, tempAppdataPath As String, isEnableLogAndFileStorage As Boolean) Implements BELREDOR.Plugin.IModule.Init
        Try
            PHost = _pluginHost
            I_SYNC_TASK = TaskActions.GetBuiltInSyncTask(PHost, PLUGIN_ID)
            ' Close runs first so a repeated Init stops the previous scheduler timer and
            ' SyncCompleted handler before new ones are started.
            Close()
            OM_DB_PATH = omDBPath
            ' OTDB is passed to OpenDBConnection; the calls below that query OTDB rely on it being
            ' set by this call.
            TaskActions.OpenDBConnection(appDataPath, OTDB)
            ReminderActions.Init()
            APP_DATA_PATH = appDataPath
            APP_TEMP_PATH = System.IO.Path.Combine(appDataPath, "Temp")
            CALENDAR_PATH = System.IO.Path.Combine(appDataPath, "CalendarFiles")
            ' The reminder scheduler starts before handlers are attached; OnSyncCompleted restarts
            ' it after each sync.
            ReminderScheduler.StartTimer()
            DISPLAY_MOBILE_STATUS_ONLINE = _pluginHost.IsDisplayMobileStatusOnline()
            ' AddHandlers detaches before attaching, so calling Init twice does not register each
            ' handler twice.
            AddHandlers()
            CreatePluginImage()
            CreateDir(CALENDAR_PATH)
            ReminderActions.SetOTValues()
            Dim intervalKey As String = "DELETEFINISHEDMEETINGS"
            ' Registers ReminderDeleteTimer.StartTimer in the shared interval queue under a fixed
            ' key with the Short value 10; ClearAll disposes this queue at sign-off.
            Common.ToDoIntervalTask.Add(intervalKey, AddressOf ReminderDeleteTimer.StartTimer, 10S)

            ' The converter is always Gregorian here; only the IS_PERSIAN_CALENDAR flag changes
            ' with the language, and LoadDefaultSettings may change it again from saved settings.
            IS_PERSIAN_CALENDAR = False     '' initial setting
            DATE_CONVERTOR = New GregorianDateConvertor
            If IsPersianLanguage() Then
                IS_PERSIAN_CALENDAR = True
            End If

            ' Runs last so the saved user calendar settings override the language-based default
            ' set just above.
            LoadDefaultSettings()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

        ' Set outside the Try, so the module is marked ready and the event is raised even when a
        ' step above threw and was logged.
        IS_MODULE_READY = True
        EventHandlers.RaiseModuleReady()
    End Sub

    ''' <summary>
    ''' Loads the saved "user_calendars" JSON-style setting into UserCalendarSettings and derives
    ''' two flags from it. With no saved value, leave-accept notify stays True and the calendar flag
    ''' keeps the value from Init.
    ''' </summary>
    Private Sub LoadDefaultSettings()
        Try
            IS_LEAVE_ACCEPT_NOTIFY = True
            Dim settingsValue As String = New OTSettings().GetSettingValue(OTDB, "user_calendars")
            Dim usrCalSettings As UserCalendarSettings = Nothing
            If Not String.IsNullOrEmpty(settingsValue) Then
                usrCalSettings = ToClassObject(Of UserCalendarSettings)(settingsValue)
                If usrCalSettings IsNot Nothing Then
                    ' Only a non-null settings object reaches here; ICal is dereferenced without a
                    ' check, so a missing ICal throws and is logged, leaving
                    ' IS_LEAVE_ACCEPT_NOTIFY True.
                    IS_LEAVE_ACCEPT_NOTIFY = usrCalSettings.ICal.LeaveAcceptNotify
                    ' Reset before the language check: a non-Persian UI always ends with the
                    ' Gregorian flag, whatever the saved calendar type says.
                    IS_PERSIAN_CALENDAR = False     '' initial setting
                    If IsPersianLanguage() Then
                        ' With a Persian UI but no saved calendar type, the method exits with the
                        ' flag still False from the reset above.
                        If usrCalSettings.CalendarType Is Nothing Then Exit Sub
                        ' The saved type is compared with the localized text for "persian", so the
                        ' match depends on ChangeLanguageForText returning the same string that
                        ' was saved.
                        If usrCalSettings.CalendarType.Equals(ChangeLanguageForText("persian")) Then
                            IS_PERSIAN_CALENDAR = True
                        Else
                            IS_PERSIAN_CALENDAR = False
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' SyncCompleted handler; restarting the scheduler after each sync lets reminders pick up
    ''' meetings the sync just wrote.
    ''' </summary>
    Private Sub OnSyncCompleted()
        Try
            ReminderScheduler.StartTimer()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

#Region " OnReceived "
    ''' <summary>
    ''' Routes by exact runtime type: `Is GetType(...)` compares type identity, so a subclass of
    ''' Message or IQ matches neither branch and is ignored.
    ''' </summary>
    Public Sub OnReceived(ByVal e As BELREDOR.Packet.protocol.Element) Implements BELREDOR.Plugin.IModule.OnReceived
        Try
            Dim t As Type = e.GetType
            If t Is GetType(BELREDOR.Packet.protocol.client.Message) Then
                Dim m As Message = TryCast(e, Message)
                ProcessMessage(m)
            ElseIf t Is GetType(BELREDOR.Packet.protocol.client.IQ) Then
                Dim iqPack As IQ = TryCast(e, IQ)
                ProcessIQ(iqPack)
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Central message dispatcher. The numeric cmd attribute selects a case, and unmatched commands
    ''' fall through to attribute-based actions. rsid is parsed once up front and stays 0 when the
    ''' attribute is missing or not numeric.
    ''' </summary>
    Private Sub ProcessMessage(ByVal msg As Message)
        Try
            Dim rsid As Long
            If msg.HasAttribute("rsid") Then
                Long.TryParse(msg.GetAttribute("rsid"), rsid)
            End If
            ' Convert.ToInt32 throws on non-numeric cmd text; the outer Catch logs it and no
            ' branch runs.
            Select Case Convert.ToInt32(msg.GetAttribute("cmd"))
                Case 47
                    ReminderActions.ReminderUser(msg)
                Case 75
                    ' -1 is passed as the last argument here; MoreDelayExecute passes 0 for the
                    ' same call.
                    ISYNC_SERVER.ThreadSynchronizeNotesWithServer(PHost, PLUGIN_ID, OM_DB_PATH, -1)
                Case NotesActions.CAD.SyncNormalNotes
                    NotesActions.ProcessNotesSteps(PLUGIN_ID, OM_DB_PATH, msg)
                Case NotesActions.CAD.SyncSharedNotes
                    NotesActions.ProcessSharedNotesSteps(PLUGIN_ID, OM_DB_PATH, msg)
                Case 117
                    ' Uses the raw message id as the reminder key, unlike the closereminder branch
                    ' below, which builds a key with ToMeetingKey.
                    ReminderActions.ClearReminderDisplay(msg.Id)
                Case 123
                    EventFileWorker.DownloadFileResponse(msg)
                Case Common.Commands.CAD.OTTASK_SYNC
                    MeetingSyncActions.ProcessMessage(msg)
                ' Task sync request. It syncs at once when the sender is the current user (or, for
                ' non-project tasks, when the task type is a leave). Otherwise it queues a
                ' deferred sync under a key such as "TASKSYNC_mt_5" for source "mt" and rsid 5.
                Case 116
                    Dim source As String = msg.GetAttribute("source") : If source Is Nothing Then source = String.Empty
                    Dim key = String.Format("TASKSYNC_{0}_{1}", source, rsid)

                    Dim userId As Long
                    If msg.From IsNot Nothing Then userId = msg.From.User

                    Dim projectName = msg.GetAttribute("projectname")
                    Dim taskType = msg.GetAttribute("tasktype")
                    Dim hasProject As Boolean
                    If Not String.IsNullOrEmpty(projectName) Then
                        ' hasProject becomes True only when CheckProjectNameExists returns False
                        ' for the given name; with no project name it stays False and the
                        ' non-project path is taken.
                        hasProject = Not New OTProject().CheckProjectNameExists(OTDB, projectName, source, 0)
                    End If

                    Dim isLeaveType As Boolean
                    If Not String.IsNullOrEmpty(taskType) Then
                        ' Both "addtask" and "leave" count as leave types, letting a sync from
                        ' another user run immediately instead of being queued.
                        If taskType = "addtask" OrElse taskType = "leave" Then
                            isLeaveType = True
                        End If
                    End If

                    If hasProject Then
                        If userId = User.UserServices.GetCurrentUserID() Then
                            MeetingSyncActions.ThreadSyncTasksBySource(source, rsid)
                        Else
                            ' Arguments are handed to the interval queue as strings, with rsid
                            ' converted by CStr; 30 is the interval value passed to the queue.
                            Common.ToDoIntervalTask.Add(key, AddressOf MeetingSyncActions.ThreadSyncTasksBySource, 30, source, CStr(rsid))
                        End If
                    Else
                        If userId = User.UserServices.GetCurrentUserID() OrElse isLeaveType Then
                            MeetingSyncActions.ThreadSyncTasksExceptProjects(source, rsid)
                        Else
                            Common.ToDoIntervalTask.Add(key, AddressOf MeetingSyncActions.ThreadSyncTasksExceptProjects, 30, source, CStr(rsid))
                        End If
                    End If

                ' The settings-window event is raised before ReminderActions processes the same
                ' message.
                Case Common.Commands.CAD.LEAVE
                    CalendarSettingsEventHandlers.RaiseMessageReceived(msg)
                    ReminderActions.ProcessLeaveSettings(msg)
                Case 153
                    ' Only an empty body triggers the refresh; any other body on command 153 is
                    ' ignored.
                    If msg.Body = String.Empty Then     '' leave_settings_console
                        EventHandlers.RaiseUserLeaves(Nothing, True)
                    End If
                Case Common.Commands.CAD.GetUserCalendars
                    CalendarSettingsEventHandlers.RaiseMessageReceived(msg)
                    ReminderActions.ProcessUserCalendar(msg)
                Case 141
                    ' Body is a comma-separated list of ids; each one triggers a source-less task
                    ' sync. Long.TryParse yields 0 on bad text, and the first zero or unparsable
                    ' entry stops the whole method, skipping the remaining ids.
                    Dim senderId() As String = Split(msg.Body, ",")
                    For Each itm As String In senderId
                        Long.TryParse(itm, rsid)
                        If rsid = 0 Then Exit Sub
                        MeetingSyncActions.ThreadSyncTasksBySource(String.Empty, rsid)
                    Next itm

                Case 149
                    ' A missing or non-numeric body parses to 0, which is passed to
                    ' SnoozeReminders unchanged.
                    Dim snooze As Short : Short.TryParse(msg.Body, snooze)
                    ReminderActions.SnoozeReminders(snooze)
                Case Else
                    ' Marker attributes are tested in this fixed order and only the first one
                    ' present is handled, so a message carrying two markers acts on the earlier
                    ' one.
                    If msg.HasAttribute("opentask") Then
                        ProcessOpenTask(msg)
                    ElseIf msg.HasAttribute("viewevent") Then
                        ProcessViewEvent(msg)
                    ElseIf msg.HasAttribute("opengroupchat") Then
                        Dim source As String = msg.GetAttribute("source")

                        Dim pid As Long : Long.TryParse(msg.GetAttribute("taskid"), pid)
                        ReminderActions.OpenGroupChat(pid, source, Nothing, rsid)
                    ElseIf msg.HasAttribute("newtask") Then
                        ProcessNewTask(msg)
                    ElseIf msg.HasAttribute("selectmenu") Then
                        ReminderActions.ChangeTaskType(msg.GetAttribute("tasktype"), msg.Id)
                    ElseIf msg.HasAttribute("reloadot") Then
                        ReminderActions.SetOTValues()
                    ElseIf msg.HasAttribute("closereminder") Then
                        Dim meetingid As Long
                        Long.TryParse(msg.Id, meetingid)
                        If meetingid = 0 Then Exit Sub
                        ' Unlike command 117, the display key is rebuilt from the numeric id, the
                        ' source attribute and rsid; a non-numeric or zero id ends the method
                        ' first.
                        ReminderActions.ClearReminderDisplay(ToMeetingKey(meetingid, msg.GetAttribute("source"), rsid))
                    ElseIf msg.HasAttribute("updateleavestatus") Then
                        Dim meetingid As Long : Long.TryParse(msg.Id, meetingid)
                        If meetingid = 0 Then Exit Sub

                        ' The body carries the requested leave status as a number; non-numeric
                        ' text becomes 0.
                        Dim type As Long : Long.TryParse(msg.Body, type)
                        ReminderActions.RequestLeaveStatus(meetingid, type)
                    ElseIf msg.HasAttribute("updatestatuscomments") Then
                        Dim meetingid As Long : Long.TryParse(msg.Id, meetingid)
                        If meetingid = 0 Then Exit Sub

                        Dim statusID As Long : Long.TryParse(msg.GetAttribute("statusid"), statusID)
                        ' Both enum values are narrowed to Short for the call; the comment text
                        ' comes from the message body.
                        LeaveActions.UpdateLeaveStatusAndComments(OTDB, PLUGIN_ID, CType(ModPacket.MessageType.OutMessage, Short), CType(BELREDOR.Packet.protocol.ServiceType.UserLeaves, Short), meetingid, statusID, msg.Body, rsid)
                    ElseIf msg.HasAttribute("openleave") Then
                        Dim reminderId As Long : Long.TryParse(msg.Id, reminderId)

                        Dim aId As Long
                        ' Approver id stays 0 when the attribute is absent.
                        If msg.HasAttribute("aid") Then Long.TryParse(msg.GetAttribute("aid"), aId)

                        ' A zero reminder id with an available approver means a quick leave
                        ' request, so a notification is sent instead of opening a window. Any
                        ' other combination opens the leave editor, for reminder id 0 too when no
                        ' approver is available.
                        If reminderId = 0 AndAlso ReminderActions.CheckApproverAvailable(aId) Then
                            ReminderActions.SendQuickLeaveNotification(aId)
                        Else
                            Dim reminderPopUp As Boolean = msg.HasAttribute("popupview")
                            Dim originatedLeave As Boolean = msg.HasAttribute("originatedleave")
                            ' Month view is switched on only when the request came from the
                            ' reminder popup.
                            PHost.SetCalendarMonthView(reminderPopUp)
                            ReminderActions.OpenMeeting(reminderId, CType(ReminderType.Leave, Short), "", "", False, "", Nothing, reminderPopUp, aId, 0, "", rsid, "", originatedLeave, Nothing, 0)
                        End If
                    ElseIf msg.HasAttribute("newreminder") Then
                        Dim ruid As Long
                        If msg.HasAttribute("ruid") Then Long.TryParse(msg.GetAttribute("ruid"), ruid)

                        PHost.SetCalendarMonthView(False)
                        ' Opens a blank meeting (id 0) with the optional ruid, always outside
                        ' month view.
                        ReminderActions.OpenMeeting(0L, CType(ReminderType.Meeting, Short), "", "", False, "", Nothing, False, 0, ruid, "", 0, "", False, Nothing, 0)
                    ElseIf msg.HasAttribute("quickleave") Then
                        ReminderActions.ProcessQuickLeave(msg)
                    ElseIf msg.HasAttribute("openseparatewindow") Then
                        ReminderActions.OpenMonthViewCalendar(False, False)
                    ElseIf msg.HasAttribute("createtask") Then
                        CreateMessageAsTask(msg)
                    ElseIf msg.HasAttribute("eventsasfile") Then
                        ReminderActions.RequestEventsAsFile()
                    End If
            End Select
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles IQs that announce file transfers. Export requests look up the pending transfer by
    ''' its hash and attach a completion handler, which OnFileCompleted then processes and detaches.
    ''' </summary>
    Private Sub ProcessIQ(ByVal iq As IQ)
        Try
            If iq.HasAttribute("notesasfile") OrElse iq.HasAttribute("eventsasfile") OrElse iq.HasAttribute("userleavesasfile") Then
                Dim cHash As String = iq.GetAttribute("hash")

                ' A hash not in FileForms is ignored, so no handler is attached for unknown
                ' transfers.
                If Util.FileForms.ContainsKey(cHash) Then
                    Dim fTransfer As FileTransfer = CType(Util.FileForms.Item(cHash), FileTransfer)
                    AddFileHandlers(fTransfer)
                End If
            ElseIf iq.HasAttribute("downloadcalendarfile") Then
                ' The worker is built from the IQ and the reference is not kept.
                Dim fileWorker As New EventFileWorker(iq)
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region " Close "
    ''' <summary>
    ''' Stops the scheduler and detaches only the SyncCompleted handler; the task event handlers
    ''' stay attached until ClearAll runs at sign-off. The second Init also calls this before
    ''' restarting.
    ''' </summary>
    Public Sub Close() Implements BELREDOR.Plugin.IModule.Close
        Try
            ReminderScheduler.EndTimer()
            RemoveHandler BELREDOR.Plugin.EventHandlers.SyncCompleted, AddressOf OnSyncCompleted
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region " SignOff "
    Public Sub SignOff() Implements BELREDOR.Plugin.IModule.SignOff
        Try
            ' Clearing OTDB first makes GetTabInfo return Nothing from now on.
            OTDB = Nothing

            ' Disposes the shared task queues, stops both timers and detaches all handlers.
            ClearAll()

            ReminderActions.CloseCalendarMonthview()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region " Enabled "
    Public Sub Enabled(ByVal appDataPath As String, Optional arg1 As String = "", Optional arg2 As String = "") Implements BELREDOR.Plugin.IModule.Enabled

    End Sub
#End Region

#Region " Disabled "
    Public Sub Disabled() Implements BELREDOR.Plugin.IModule.Disabled

    End Sub
#End Region

#Region " DelayExectute "
    Public Sub DelayExecute() Implements BELREDOR.Plugin.IModule.DelayExecute
        Try
            ' The arguments 0 and True are passed to the leave settings request; the calendar is
            ' loaded again at the end of MoreDelayExecute.
            ReminderActions.RequestLeaveUserSettings(0, True)
            ReminderActions.LoadCalendarStartup()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Later start-up pass that needs a signed-in user and exits at once without one. It repairs
    ''' shared reminder users, runs offline reminders and prunes old ones, then chooses between a
    ''' notes file request and a server note sync, and finally checks notifications and reloads the
    ''' calendar.
    ''' </summary>
    Public Sub MoreDelayExecute() Implements BELREDOR.Plugin.IModule.MoreDelayExecute
        Try
            If User.UserServices.GetCurrentUser Is Nothing Then Exit Sub

            ReminderActions.OMDB.AddMissingSharedReminderUsers(User.UserServices.GetCurrentUserID)
            ReminderActions.DoOfflineReminder()
            DeleteOldReminder()
            Dim dbreqnote As Boolean

            ' The new-user flag is consumed once: it is cleared before checking, so a later call
            ' never repeats the notes file request.
            If AM_NEW_USER Then     '' if empty notes then get from mobile
                AM_NEW_USER = False
                If ReminderActions.OMDB.GetNotesCount = 0 Then
                    ReminderActions.RequestNotesAsFile()
                    dbreqnote = True
                End If
            End If

            ' Server note sync is skipped only when the notes file was requested above, so the
            ' same notes are not fetched two ways.
            If dbreqnote = False Then
                ISYNC_SERVER.ThreadSynchronizeNotesWithServer(PHost, PLUGIN_ID, OM_DB_PATH, 0)
            End If
            ' Runs only when the host reports tasks disabled: without local projects the events
            ' are fetched as a file, otherwise tasks are synced with -1.
            If Not PHost.IsTaskEnabled Then
                Dim hasProjects As Boolean = New OTProject().CheckProjectsExists(OTDB)
                If hasProjects = False Then
                    ReminderActions.RequestEventsAsFile()
                Else
                    MeetingSyncActions.ThreadSyncTasks(-1)
                End If
            End If
            ReminderActions.CheckNotification()
            ReminderActions.LoadCalendarStartup()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub LongDelayExecute() Implements BELREDOR.Plugin.IModule.LongDelayExecute

    End Sub

    ''' <summary>
    ''' Deletes reminders older than two months for the current user, then moves reminders to notes.
    ''' It does nothing when no OM database path was set by the second Init.
    ''' </summary>
    Private Sub DeleteOldReminder()
        Try
            If String.IsNullOrEmpty(OM_DB_PATH) Then Exit Sub

            Dim omDB As BELREDOR.OMDB.OMRepository = New BELREDOR.OMDB.OMRepository(OM_DB_PATH)

            If omDB IsNot Nothing Then
                Dim uid As Long = User.UserServices.GetCurrentUserID
                ' DateAdd subtracts two calendar months from today's date; a day that does not
                ' exist in the target month is clamped, so the 31st becomes the 30th when that
                ' month has 30 days.
                Dim dtMonth As Date = DateAdd(DateInterval.Month, -2, Now.Date)

                omDB.DeleteOldReminder(uid, dtMonth)
                omDB.MoveReminderToNotes(uid)
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region " GetTabInfo "
    ''' <summary>
    ''' Builds chat tab details for a task's group chat key. It returns Nothing when OTDB is not
    ''' open (after SignOff) or when an exception is logged. It returns an empty PluginTabInfo when
    ''' no task matches the key.
    ''' </summary>
    Public Function GetTabInfo(ByVal key As String, Optional includeUsers As Boolean = False) As PluginTabInfo Implements BELREDOR.Plugin.IModule.GetTabInfo
        Try
            If OTDB Is Nothing Then Return Nothing

            Dim groupChatKey As String = TaskActions.ReplaceGroupChatKey(key)
            Dim ptArgs As OTProjectTaskArgs = New OTProjectTask().GetProjectTaskByGroupChatKey(OTDB, groupChatKey)
            Dim pvPTU As OTProjectTaskUsers = New OTProjectTaskUsers()
            Dim ptuArgs As List(Of OTProjectTaskUserArgs)
            Dim pTabInfo As PluginTabInfo = New PluginTabInfo()

            If ptArgs IsNot Nothing Then
                pTabInfo.ChatTabName = ReminderActions.ReplaceHtmlTags(ptArgs.TaskName)
                pTabInfo.ChatHeader = HtmlHelper.ReplaceHtmlCodes(ptArgs.TaskName)
                pTabInfo.ChatSubject = ptArgs.Description
                pTabInfo.CreatedBy = ptArgs.CreatedBy
                pTabInfo.Assignee = ptArgs.AssigneeID
                pTabInfo.AssigneeName = ptArgs.AssigneeName
                pTabInfo.RemoteServerID = ptArgs.RemoteServerID

                ' User list: the task's followers, plus the assignee if not already present, minus
                ' the current user. Remote tasks use "name||id@server" entries; local tasks use
                ' plain ids, e.g. followers 7 and 9 give "7,9".
                If includeUsers Then
                    Dim uList As List(Of Long)
                    Dim uNameList As List(Of String) = New List(Of String)

                    uList = New List(Of Long)
                    ptuArgs = pvPTU.GetProjectTaskUsers(OTDB, New Long() {ptArgs.ServerTaskID}, String.Empty, ptArgs.RemoteServerID)

                    ' ConvertFollowersToUsers fills uNameList through its last argument alongside
                    ' the returned ids.
                    If ptuArgs IsNot Nothing AndAlso ptuArgs.Count > 0 Then uList = TaskActions.ConvertFollowersToUsers(I_SYNC_TASK, ptArgs.ProjectID, ptuArgs, Nothing, ptArgs.RemoteServerID, uNameList)

                    ' A null result from the conversion is replaced so the Contains, Add and
                    ' Remove calls below cannot fail on Nothing.
                    If uList Is Nothing Then uList = New List(Of Long)
                    If ptArgs.AssigneeID > 0 AndAlso Not uList.Contains(ptArgs.AssigneeID) Then
                        uList.Add(ptArgs.AssigneeID)

                        ' The assignee's name entry is added only for remote tasks, since only the
                        ' remote path joins uNameList; e.g. assignee "Ana" with id 42 gives
                        ' "Ana||42@" followed by the current user's server.
                        If ptArgs.RemoteServerID > 0 Then uNameList.Add(String.Format("{0}||{1}@{2}", ptArgs.AssigneeName, ptArgs.AssigneeID, BELREDOR.User.UserServices.GetCurrentUserServer()))
                    End If

                    ' Drops the current user from the id list only; the name list used for remote
                    ' tasks is not filtered here.
                    uList.Remove(User.UserServices.GetCurrentUser().UserId)

                    ' Users stays unset when nobody but the current user remains.
                    If uList.Count > 0 Then
                        Dim uStr As String
                        If ptArgs.RemoteServerID > 0 Then
                            uStr = String.Join(",", uNameList)
                        Else
                            uStr = String.Join(Of Long)(",", uList)
                        End If

                        pTabInfo.Users = uStr
                    End If
                End If
            End If

            Return pTabInfo
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function
#End Region

#Region " GetNotificationCount "
    Public Function GetNotificationCount(ByVal key As String, ByVal arg As String, ByRef css As String) As Object Implements BELREDOR.Plugin.IModule.GetNotificationCount

    End Function
#End Region

#Region " GetOtherInfo "
    Public Function GetOtherInfo() As PluginOtherInfo Implements IModule.GetOtherInfo

    End Function
#End Region

#Region " ClearAll "
    ''' <summary>
    ''' Sign-off cleanup: the shared queues are disposed before the timers stop, so no queued work
    ''' is left when the timers are stopped.
    ''' </summary>
    Private Sub ClearAll()
        Try
            Common.ToDoIntervalTask.Dispose()
            Common.ToDoTask.Dispose()

            ReminderScheduler.EndTimer()
            ReminderDeleteTimer.StopTimer()
            ReminderActions.CloseReminderNotificationPopup()
            RemoveHandlers()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

#End Region

#Region " Private Methods "
#Region " AddHandlers "
    ''' <summary>
    ''' Detaches everything first so repeated calls leave exactly one subscription per event;
    ''' RemoveHandler on a handler that is not attached has no effect.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            RemoveHandlers()

            AddHandler BELREDOR.Plugin.EventHandlers.SyncCompleted, AddressOf OnSyncCompleted

            AddHandler BELREDOR.Plugin.TaskEventHandlers.BeforeTaskSendMessage, AddressOf ReminderActions.OnBeforeSendMessage
            AddHandler BELREDOR.Plugin.TaskEventHandlers.TaskNotification, AddressOf ReminderActions.ProcessTaskNotification
            AddHandler BELREDOR.Plugin.TaskEventHandlers.BeforeDeletedTasks, AddressOf ReminderActions.BeforeDeletedEvents
            AddHandler BELREDOR.Plugin.TaskEventHandlers.EventDeletedFiles, AddressOf EventFileWorker.DeleteEventFiles
            AddHandler BELREDOR.Plugin.TaskEventHandlers.UpdateSyncStatus, AddressOf OnUpdateSyncStatus
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region " RemoveHandlers "
    ''' <summary>
    ''' Must mirror AddHandlers exactly; an event added there but missing here would stay attached
    ''' after sign-off.
    ''' </summary>
    Private Sub RemoveHandlers()
        Try
            RemoveHandler BELREDOR.Plugin.EventHandlers.SyncCompleted, AddressOf OnSyncCompleted

            RemoveHandler BELREDOR.Plugin.TaskEventHandlers.BeforeTaskSendMessage, AddressOf ReminderActions.OnBeforeSendMessage
            RemoveHandler BELREDOR.Plugin.TaskEventHandlers.TaskNotification, AddressOf ReminderActions.ProcessTaskNotification
            RemoveHandler BELREDOR.Plugin.TaskEventHandlers.BeforeDeletedTasks, AddressOf ReminderActions.BeforeDeletedEvents
            RemoveHandler BELREDOR.Plugin.TaskEventHandlers.EventDeletedFiles, AddressOf EventFileWorker.DeleteEventFiles
            RemoveHandler BELREDOR.Plugin.TaskEventHandlers.UpdateSyncStatus, AddressOf OnUpdateSyncStatus
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

    Public Sub SignIn() Implements BELREDOR.Plugin.IModule.SignIn

    End Sub

    Public Sub Disconnect() Implements BELREDOR.Plugin.IModule.Disconnect

    End Sub

#Region " Process Messages "
    ''' <summary>
    ''' Opens an existing task. With an eid attribute it looks the task up by id, source and rsid.
    ''' Otherwise it treats the message id as a group chat key. It exits quietly when no task is
    ''' found.
    ''' </summary>
    Private Sub ProcessOpenTask(ByVal msg As Message)
        Try
            Dim otPT As OTProjectTask = New OTProjectTask()
            Dim pt As OTProjectTaskArgs
            Dim source As String
            Dim tType As Short
            Dim tKey As String
            Dim pKey As String
            Dim pid As String
            Dim fromPlugin As Boolean
            Dim boardview As Boolean = False
            Dim display As Boolean = True

            If msg.HasAttribute("eid") Then
                source = msg.GetAttribute("source")
                If source Is Nothing Then source = String.Empty
                Dim eid As Long
                Dim rsid As Long
                Long.TryParse(msg.GetAttribute("eid"), eid)
                If msg.HasAttribute("rsid") Then Long.TryParse(msg.GetAttribute("rsid"), rsid)
                ' The mere presence of a display attribute hides the window, whatever its value.
                If msg.HasAttribute("display") Then display = False
                pt = otPT.GetProjectTask(OTDB, eid, source, rsid)
            Else
                pid = TaskActions.ReplaceGroupChatKey(msg.Id)
                pt = otPT.GetServerTaskByGroupChatKey(OTDB, pid)
            End If

            If pt Is Nothing Then Exit Sub

            ' Source is re-read from the stored task, so the key and type below follow the
            ' database and not the message.
            source = pt.Source
            tType = ConvertSourceToType(source)

            tKey = TaskActions.MakeTaskKey(source, CStr(pt.ServerTaskID), CStr(tType), pt.RemoteServerID)
            pKey = String.Empty

            fromPlugin = msg.HasAttribute("fromplugin")

            If msg.HasAttribute("openparentkey") Then
                pKey = msg.GetAttribute("openparentkey")
            End If

            PHost.SetCalendarMonthView(False)

            ' CBool throws on text that is not a boolean, which ends the method through the Catch
            ' before anything opens.
            If msg.HasAttribute("taskboard") AndAlso CBool(msg.GetAttribute("taskboard")) = True Then
                boardview = True
                PHost.SetTaskBoardView(True)
            Else
                PHost.SetTaskBoardView(False)
            End If

            ReminderActions.OpenMeeting(pt.ServerTaskID, tKey, tType, False, pt.AssigneeID, pt.ProjectName, pt.Source, "", "", 0, "", False, pKey, "", boardview, display, pt.RemoteServerID, "", False, fromPlugin, Nothing, 0)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens an event by the numeric id in the message, always outside board and month views and
    ''' with display off. A non-numeric id becomes 0 and is passed on unchanged.
    ''' </summary>
    Private Sub ProcessViewEvent(ByVal msg As Message)
        Try
            Dim eid As Long : Long.TryParse(msg.Id, eid)
            Dim source As String = msg.GetAttribute("source")
            Dim tType As Short = ConvertSourceToType(source)
            Dim fromPlugin As Boolean = msg.HasAttribute("fromplugin")
            Dim rsid As Long

            If msg.HasAttribute("rsid") Then Long.TryParse(msg.GetAttribute("rsid"), rsid)
            Dim tKey As String = TaskActions.MakeTaskKey(source, eid.ToString, tType.ToString, rsid)

            PHost.SetCalendarMonthView(False)
            PHost.SetTaskBoardView(False)
            ReminderActions.OpenMeeting(eid, tKey, tType, False, 0, "", source, "", "", 0, "", False, "", "", False, False, rsid, "", False, fromPlugin, Nothing, 0)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a new-task window. Source defaults to "mt", the key is built for task id 0, and the
    ''' board view follows the taskboard attribute.
    ''' </summary>
    Private Sub ProcessNewTask(ByVal msg As Message)
        Try
            Dim source As String = "mt"
            Dim boardview As Boolean = False

            If msg.HasAttribute("source") Then
                source = msg.GetAttribute("source")
            End If

            Dim tType As Short = ConvertSourceToType(source)
            Dim tKey As String = TaskActions.MakeTaskKey(source, CStr(0), CStr(tType), 0)
            Dim tasktype As String = msg.GetAttribute("tasktype")
            Dim fromPlugin As Boolean = msg.HasAttribute("fromplugin")
            Dim projTskId As String = String.Empty
            Dim assignee As Long

            ' msg.Id has two meanings. Without a tasktype it names a user, whose id becomes the
            ' assignee. With a tasktype it is a project name.
            If String.IsNullOrEmpty(tasktype) Then
                assignee = UserID(msg.Id)
            Else
                projTskId = msg.Id
            End If

            ' The assignee attribute overrides the value above. Val returns 0 for non-numeric
            ' text, and a value outside Long range throws.
            If msg.HasAttribute("assignee") Then assignee = CType(Val(msg.GetAttribute("assignee")), Long)
            If msg.HasAttribute("taskboard") AndAlso CBool(msg.GetAttribute("taskboard")) = True Then
                ' Only reached when the attribute already parsed as True, so boardview becomes
                ' True here.
                boardview = CBool(msg.GetAttribute("taskboard"))
                PHost.SetTaskBoardView(True)
            Else
                PHost.SetTaskBoardView(False)
            End If

            PHost.SetCalendarMonthView(False)

            Dim rsid As Long

            ' For a named project, its remote server id is looked up so the new task is created
            ' against that server; an unknown name leaves rsid 0.
            If Not String.IsNullOrEmpty(projTskId) Then
                Dim project As OTProjectArgs = New OTProject().GetProjectByName(OTDB, projTskId, source)

                If project IsNot Nothing Then rsid = project.RemoteServerID 'For remote sever project
            End If

            ReminderActions.OpenMeeting(0, tKey, tType, True, assignee, projTskId, source, "", "", 0, "", False, "", "", boardview, False, rsid, "", False, fromPlugin, Nothing, 0)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' opens a chat message as a new task
    ''' </summary>
    ''' <param name="msg"></param>
    ''' <remarks></remarks>
    Public Shared Sub CreateMessageAsTask(msg As Message)
        Try
            ' With no source attribute an empty source is converted to a task type.
            Dim source As String = ""

            If msg.HasAttribute("source") Then
                source = msg.GetAttribute("source")
            End If

            Dim tType As Short = ConvertSourceToType(source)
            Dim bodyMessage As String = msg.Body
            Dim titleMessage As String = bodyMessage
            Dim owner As Long = User.UserServices.GetCurrentUserID()

            Dim projectname As String
            ' Looks up the status id for status code "O" to use for the new task.
            Dim statusid As Long = New OTTaskStatus().GetTaskStatusID(OTDB, "O", String.Empty, 0)
            Dim parentKey As String = msg.GetAttribute("parentkey")
            Dim isGroupChatTask As Boolean = msg.HasAttribute("chatroom")

            projectname = msg.GetAttribute("projectname")
            If projectname Is Nothing Then projectname = String.Empty

            ''create title
            bodyMessage = Left(bodyMessage, 250)
            ' Body is cut to 250 characters; if that changed nothing the title is cleared,
            ' otherwise the title keeps the full text. A 300-character message gives a
            ' 250-character body and a 300-character title, while a 40-character message gives
            ' that body and an empty title.
            If bodyMessage = titleMessage Then titleMessage = String.Empty

            ''Current user should be an owner for a new task
            owner = CType(msg.To.User, Long)

            ''set the user as assignee
            Dim assigneeID As Long = msg.From.User
            ' The sender becomes the assignee unless the sender is also the owner taken from the
            ' message's To user, in which case the task is left unassigned (0). This owner value
            ' replaces the current user id read above.
            If assigneeID = owner Then assigneeID = 0

            ' The key is built for task id 0, marking a task that does not exist yet.
            Dim key As String = TaskActions.MakeTaskKey(0L)
            ReminderActions.OpenMeeting(0, key, tType, False, owner, projectname, "", bodyMessage, titleMessage, assigneeID, parentKey, isGroupChatTask, "", "", False, False, 0, "", False, False, Nothing, 0)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Exits for any non-empty status, so the notification check runs only when the status is null
    ''' or empty.
    ''' </summary>
    Private Sub OnUpdateSyncStatus(ByVal status As String)
        Try
            If String.IsNullOrEmpty(status) = False Then Exit Sub
            ReminderActions.CheckNotification()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

#Region " File Helper "
    ''' <summary>
    ''' Attaches the completion handler; OnFileCompleted detaches it again, pairing one add with one
    ''' remove per transfer.
    ''' </summary>
    Private Sub AddFileHandlers(ByVal fTransfer As FileTransfer)
        Try
            AddHandler fTransfer.FileCompleted, AddressOf OnFileCompleted
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub RemoveFileHandlers(ByVal fTransfer As FileTransfer)
        Try
            If fTransfer Is Nothing Then Exit Sub
            RemoveHandler fTransfer.FileCompleted, AddressOf OnFileCompleted
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Detaches first so this transfer is handled only once. It then passes the downloaded file to
    ''' the processor matching its type and deletes the file. An unknown type is not processed but
    ''' its file is still deleted, and an exception skips the delete.
    ''' </summary>
    Private Sub OnFileCompleted(ByVal fTransfer As FileTransfer)
        Try
            RemoveFileHandlers(fTransfer)

            Dim fPath As String = fTransfer.GetFullPath(New Date(1900, 1, 1))
            Select Case fTransfer.PluginDownloadFileType
                Case "notesasfile"
                    ReminderActions.ProcessNotesFile(fPath)
                Case "eventsasfile"
                    ReminderActions.ProcessEventsFile(fPath)
                Case "userleavesasfile"
                    ' Only the leaves processor is told whether the transfer actually completed;
                    ' the other two get just the path.
                    ReminderActions.ProcessUserLeavesFile(fPath, fTransfer.IsCompleted)
            End Select

            System.IO.File.Delete(fPath)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region
#End Region
End Class
