' Shared helpers that turn loosely typed server responses for projects, tasks, meetings, leaves
' and deletions into argument lists, store them through the OT database classes, and then raise
' TaskEventHandlers events so that listeners reload and notify. GetVal and GetVals are the one way
' fields are read from those responses, and ConvertToDate and UTCFormatDate translate dates on the
' way in and out. Parsing stores first and announces second. ParseTask saves tasks, then their
' users, then the newest modified time under a GetSyncKey setting before raising events, while
' ParseDeleteTask reads the affected rows before deleting them. Key builders and culture-aware
' date formatters keep those string shapes in one place, and DuplicateMeeting combines them to
' clone a stored item with shifted dates.
Imports System.ComponentModel
Imports OM.Packet.util
Imports BELREDOR.User
Imports BELREDOR.OMDB.DTO
Imports System.IO
Imports BELREDOR.OMDB

Namespace BELREDOR.Plugin
''' <summary>
''' Every member is Shared and the class holds no mutable state of its own; persistent state lives
''' in the OTDatabase that callers pass in, in the settings rows named by the Get*Key helpers, and
''' in the current user exposed by UserServices.
''' </summary>
Public Class TaskActions
    ' Sources of the calendar's meetings and leaves (tasks: "" built-in, "ot" external), as MakeTaskKey and CreateGroupChatKey read them.
    Public Const PLUGIN_IDENTIFIER As String = "mt"
    Public Const LE_PLUGIN_ID As String = "le"

    ''' <summary>
    ''' Returns a socket-based ITaskSync for built-in tasks, with only the host and plugin ID set;
    ''' callers talk to it through the interface.
    ''' </summary>
    Public Shared Function GetBuiltInSyncTask(pluginHost As IPluginHost, pluginID As String) As ITaskSync
        Dim sTask As New BuiltInTaskSocketSync()
        DirectCast(sTask, ITaskSync).PluginHost = pluginHost
        DirectCast(sTask, ITaskSync).PluginID = pluginID
        Return sTask
    End Function

    ''' <summary>
    ''' Same as GetBuiltInSyncTask, but the returned sync object also carries the external server
    ''' URL, access token and user ID that it needs to call that server.
    ''' </summary>
    Public Shared Function GetOTSyncTask(pluginHost As IPluginHost, pluginID As String, otURL As String, otToken As String, otUserID As Long) As ITaskSync
        Dim sTask As New OTTaskSync()
        DirectCast(sTask, ITaskSync).PluginHost = pluginHost
        DirectCast(sTask, ITaskSync).PluginID = pluginID
        DirectCast(sTask, ITaskSync).OTUrl = otURL
        DirectCast(sTask, ITaskSync).OTToken = otToken
        DirectCast(sTask, ITaskSync).OTUserID = otUserID
        Return sTask
    End Function

    ''' <summary>
    ''' Reuses the caller's OTDatabase unless it is Nothing or OT.db3 is missing from appPath, in
    ''' which case a new one is built on that path. Because OTDB is ByRef, the caller's variable is
    ''' updated as well as returned. On an exception the error is logged and whatever OTDB already
    ''' held, possibly Nothing, is returned.
    ''' </summary>
    Public Shared Function OpenDBConnection(appPath As String, ByRef OTDB As OTDatabase) As OTDatabase
        Try
            Dim pluginDBPath As String = System.IO.Path.Combine(appPath, "OT.db3")
            If OTDB Is Nothing OrElse Not File.Exists(pluginDBPath) Then
                OTDB = New OTDatabase(pluginDBPath)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return OTDB
    End Function

    ''' <summary>
    ''' Shorthand that makes an empty string the fallback value.
    ''' </summary>
    Public Shared Function GetVal(s As Object, k As String)
        Return GetVal(s, k, "")
    End Function

    ''' <summary>
    ''' Late-bound read of key k from a response item: s(k) must be indexable and its result must
    ''' expose a value member. A missing item, a missing key or any exception during access yields
    ''' d. When the key exists but its value is Nothing, d is written back into the item, so later
    ''' reads of the same key see d too. The return type is Object, so callers rely on implicit
    ''' conversion, e.g. Long.TryParse(GetVal(...)).
    ''' </summary>
    Public Shared Function GetVal(s As Object, k As String, d As Object)
        Try
            If (s Is Nothing OrElse s(k) Is Nothing) Then
                Return d
            End If

            If (s(k).value Is Nothing) Then
                s(k).value = d
            End If

            Return s(k).value
        Catch e As Exception
            Return d
        End Try
    End Function

    ''' <summary>
    ''' Returns the raw child under k (typically an array to iterate) rather than its value; Nothing
    ''' when the item or key is missing. Unlike GetVal it does not catch exceptions.
    ''' </summary>
    Public Shared Function GetVals(s As Object, k As String)
        If (s Is Nothing OrElse s(k) Is Nothing) Then
            Return Nothing
        End If

        Return s(k)
    End Function

    ''' <summary>
    ''' Settings key for the last delete sync. The "ot" source wins over the remote server ID.
    ''' Examples: "sync_delete_date_ot" for OT, "sync_delete_date_5" for remote server 5, and plain
    ''' "sync_delete_date" otherwise.
    ''' </summary>
    Public Shared Function GetDeleteSyncKey(source As String, Optional remoteServerID As Long = 0) As String
        If source = "ot" Then
            Return String.Format("{0}_{1}", "sync_delete_date", source)
        ElseIf remoteServerID > 0 Then
            Return String.Format("{0}_{1}", "sync_delete_date", remoteServerID)
        End If

        Return "sync_delete_date"
    End Function

    ''' <summary>
    ''' Settings key for the last task sync, built by the same rule as GetDeleteSyncKey. ParseTask
    ''' writes the newest task modified time under it, e.g. "sync_date_ot" or "sync_date_5".
    ''' </summary>
    Public Shared Function GetSyncKey(source As String, Optional remoteServerID As Long = 0) As String
        If source = "ot" Then
            Return String.Format("{0}_{1}", "sync_date", source)
        ElseIf remoteServerID > 0 Then
            Return String.Format("{0}_{1}", "sync_date", remoteServerID)
        End If
        Return "sync_date"
    End Function

    ''' <summary>
    ''' Leave-user sync key, suffixed with the remote server ID only when it is positive, e.g.
    ''' "leave_user_sync_date_5".
    ''' </summary>
    Public Shared Function GetLeaveUserSyncDateKey(Optional remoteServerID As Long = 0) As String
        If remoteServerID > 0 Then
            Return String.Format("{0}_{1}", "leave_user_sync_date", remoteServerID)
        End If
        Return "leave_user_sync_date"
    End Function

    ''' <summary>
    ''' Calendar user settings key, suffixed the same way, e.g. "calendar_user_settings_5".
    ''' </summary>
    Public Shared Function GetCalendarUserSettingsKey(Optional remoteServerID As Long = 0) As String
        If remoteServerID > 0 Then
            Return String.Format("{0}_{1}", "calendar_user_settings", remoteServerID)
        End If
        Return "calendar_user_settings"
    End Function

    ''' <summary>
    ''' Reminder lookup key used by GetReminderTime. Task 42 gives "TR42", or "TR42_3" for remote
    ''' server 3.
    ''' </summary>
    Public Shared Function GetReminderKey(taskID As Long, Optional remoteServerID As Long = 0) As String
        Try
            If remoteServerID > 0 Then
                Return String.Format("TR{0}_{1}", taskID, remoteServerID)
            End If
            Return String.Format("TR{0}", taskID)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Date-only values (hour and minute both zero) become "yyyy-MM-dd" in the invariant culture;
    ''' anything with a time goes through Time.ISO_8601Date. Seconds are not checked, so 00:00:30
    ''' still counts as date-only.
    ''' </summary>
    Public Shared Function UTCFormatDate(dt As Date) As String
        If dt.Hour > 0 OrElse dt.Minute > 0 Then
            Return Time.ISO_8601Date(dt)
        End If
        Return dt.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Inverse direction: parses an ISO 8601 string into a DateTime via Time.ISO_8601Date.
    ''' ParseProjects calls ToLocalTime on the result.
    ''' </summary>
    Public Shared Function UTCFormatDate(dt As String) As DateTime
        Return Time.ISO_8601Date(dt)
    End Function

    ''' <summary>
    ''' Fixed "yyyy-MM-dd HH:mm:ss" text in the invariant culture, independent of the user's
    ''' regional settings; ConvertToPostTaskArg uses it for UTC dates.
    ''' </summary>
    Public Shared Function StandardDateFormat(dt As DateTime) As String
        Return dt.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' 'custom function to convert date in specified format for all places
    ''' 'all customization for date formatting must be done by this function
    ''' </summary>
    Public Shared Function DisplayRomeDateFormat(dt As Date) As String
        ' Date part and time part joined by a single space, each formatted by the two helpers
        ' below.
        Return String.Format("{0} {1}", DisplayRomeDateOnlyFormat(dt), DisplayRomeTimeFormat(dt))
    End Function

    ''' <summary>
    ''' Starts from the current culture's short date pattern (the invariant pattern for fa-IR) and
    ''' widens it to two-digit day and month and four-digit year. For en-US, "M/d/yyyy" becomes
    ''' "M/dd/yyyy" and then "MM/dd/yyyy", while "yyyy" stays unchanged because \byy\b needs a word
    ''' boundary right after the second y. On an exception the error is logged and Nothing is
    ''' returned.
    ''' </summary>
    Public Shared Function DisplayRomeDateOnlyFormat(dt As Date) As String
        Try
            Dim dateFormat As String
            If (Global.System.Globalization.CultureInfo.CurrentCulture.Name = "fa-IR") Then
                dateFormat = Global.System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat.ShortDatePattern
            Else
                dateFormat = Global.System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
            End If
            dateFormat = System.Text.RegularExpressions.Regex.Replace(dateFormat, "\bd\b", "dd")
            dateFormat = System.Text.RegularExpressions.Regex.Replace(dateFormat, "\bM\b", "MM")
            ' Lowercase m runs are treated as month and turned into "MM", because in .NET format
            ' strings a lowercase m means minutes.
            dateFormat = dateFormat.Replace("mmm", "MM").Replace("mm", "MM").Replace("m", "MM")
            dateFormat = System.Text.RegularExpressions.Regex.Replace(dateFormat, "\byy\b", "yyyy")
            ' Formatting with the invariant culture means that month names and separators come
            ' from the rewritten pattern, not from the user's culture.
            Return dt.ToString(dateFormat, System.Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Uses the culture's short time pattern with the hour widened to two digits. For en-US, "h:mm
    ''' tt" becomes "hh:mm tt", so 3:05 PM prints as "03:05 PM", with the designator taken from the
    ''' invariant culture.
    ''' </summary>
    Public Shared Function DisplayRomeTimeFormat(dt As Date) As String
        Dim tFormat As String = Global.System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern
        tFormat = System.Text.RegularExpressions.Regex.Replace(tFormat, "\bhh:MM\b", "hh:mm")
        tFormat = System.Text.RegularExpressions.Regex.Replace(tFormat, "\bh:MM\b", "hh:mm")
        tFormat = System.Text.RegularExpressions.Regex.Replace(tFormat, "\bh:mm\b", "hh:mm")
        Return dt.ToString(tFormat, System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Translates the culture's short date pattern into upper-case tokens (DD, MM, YYYY) for a
    ''' client-side formatter. For en-US, "M/d/yyyy" becomes "M/DD/yyyy", then "MM/DD/yyyy", then
    ''' "MM/DD/YYYY". The timeFormat locals in both branches are not used afterwards.
    ''' </summary>
    Public Shared Function SystemDateFormatToRome() As String
        Try
            Dim dateFormat As String
            If (Global.System.Globalization.CultureInfo.CurrentCulture.Name = "fa-IR") Then
                dateFormat = Global.System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat.ShortDatePattern
                Dim timeFormat As String = Global.System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat.ShortTimePattern
            Else
                dateFormat = Global.System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
                Dim timeFormat As String = Global.System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern
            End If
            ' "dd" is replaced before "d" so that a two-letter day becomes "DD" rather than
            ' "DDDD"; since the replacement is upper case, the second Replace finds nothing left
            ' to change.
            dateFormat = dateFormat.Replace("dd", "DD").Replace("d", "DD")
            dateFormat = System.Text.RegularExpressions.Regex.Replace(dateFormat, "\bM\b", "MM")
            ' The order of the year replacements matters: "yyyy" is handled first, so a remaining
            ' "yy" can only come from a two-digit pattern, which is then widened to "YYYY".
            dateFormat = dateFormat.Replace("mmm", "MM").Replace("mm", "MM").Replace("m", "MM").Replace("yyyy", "YYYY").Replace("yy", "YYYY")
            Return dateFormat
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Date tokens from SystemDateFormatToRome plus the culture's time pattern with "tt" turned
    ''' into "A". For en-US the result is "MM/DD/YYYY hh:mm A".
    ''' </summary>
    Public Shared Function SystemFullDateFormatToRome() As String
        Dim timeFormat As String = Global.System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern
        timeFormat = timeFormat.Replace("tt", "A")
        timeFormat = System.Text.RegularExpressions.Regex.Replace(timeFormat, "\bhh:MM\b", "hh:mm")
        timeFormat = System.Text.RegularExpressions.Regex.Replace(timeFormat, "\bh:MM\b", "hh:mm")
        timeFormat = System.Text.RegularExpressions.Regex.Replace(timeFormat, "\bh:mm\b", "hh:mm")
        Return String.Format("{0} {1}", SystemDateFormatToRome(), timeFormat)
    End Function

    ''' <summary>
    ''' Time-only part of SystemFullDateFormatToRome, e.g. "hh:mm A" for en-US.
    ''' </summary>
    Public Shared Function SystemFullTimeFormatToRome() As String
        Dim timeFormat As String = Global.System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern
        timeFormat = timeFormat.Replace("tt", "A")
        timeFormat = System.Text.RegularExpressions.Regex.Replace(timeFormat, "\bhh:MM\b", "hh:mm")
        timeFormat = System.Text.RegularExpressions.Regex.Replace(timeFormat, "\bh:MM\b", "hh:mm")
        timeFormat = System.Text.RegularExpressions.Regex.Replace(timeFormat, "\bh:mm\b", "hh:mm")
        Return String.Format("{0}", timeFormat)
    End Function

    ''' <summary>
    ''' Long overload that always builds an external task key, e.g. 42 gives "Task_42_0".
    ''' </summary>
    Public Shared Function MakeTaskKey(serverTaskID As Long) As String
        Return MakeTaskKey("ot", serverTaskID)
    End Function

    ''' <summary>
    ''' Key shape is "{type}_{id}_{remoteServerID}". For source "mt", arg1 = 7 selects Meeting and
    ''' anything else Reminder; "le" gives Leave, and every other source, including "" and "ot",
    ''' gives Task. For example, ("mt", "42", "7", 3) gives "Meeting_42_3".
    ''' </summary>
    Public Shared Function MakeTaskKey(source As String, serverTaskID As String, Optional arg1 As String = "", Optional remoteServerID As Long = 0) As String
        Dim taskType As String
        Select Case source
            Case "mt"

                If Val(arg1) = 7 Then
                    taskType = "Meeting"
                    ' An unsaved meeting (ID "0") gets the first eight hex characters of a new
                    ' GUID in its place, so each call produces a different key.
                    If serverTaskID = "0" Then serverTaskID = Guid.NewGuid().ToString().Split("-")(0)
                Else
                    taskType = "Reminder"
                End If

            Case "le"
                taskType = "Leave"

            Case Else
                taskType = "Task"
        End Select
        Return String.Format("{0}_{1}_{2}", taskType, serverTaskID, remoteServerID)
    End Function

    ''' <summary>
    ''' Inverse of MakeTaskKey for the Task, Reminder and Meeting prefixes: "Meeting_42_3" returns
    ''' 42 and sets remoteServerID to 3. An ID that does not parse returns 0; when there is no
    ''' second part, remoteServerID keeps the caller's value.
    ''' </summary>
    Public Shared Function TrimTaskKey(taskKey As String, ByRef remoteServerID As Long) As Long
        Try
            Dim iTaskID As Long
            Dim splitKey = Split(taskKey.Replace("Task_", "").Replace("Reminder_", "").Replace("Meeting_", ""), "_")
            Long.TryParse(splitKey(0), iTaskID)
            If splitKey.Length > 1 Then
                Long.TryParse(splitKey(1), remoteServerID)
            End If
            Return iTaskID
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds "{userID}@{server}" from the current user's server, e.g. "15@" followed by that
    ''' server name. On an exception it logs and returns Nothing.
    ''' </summary>
    Public Shared Function MakeUserKey(userID As Long)
        Try
            Dim remoteServerID As String = UserServices.GetCurrentUser().JKey.Server
            Return String.Format("{0}@{1}", userID, remoteServerID)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Removes the "{server}_" prefix that ToGroupChatKey adds, so the two round-trip for the
    ''' current user's server.
    ''' </summary>
    Public Shared Function ReplaceGroupChatKey(gKey As String) As String
        Return gKey.Replace(String.Format("{0}_", UserServices.GetCurrentUser().JKey.Server), "")
    End Function

    ''' <summary>
    ''' Prefixes a stored group chat key with the current user's server and an underscore. Null or
    ''' empty input returns an empty string, so no bare prefix is produced.
    ''' </summary>
    Public Shared Function ToGroupChatKey(gKey As String) As String

        If String.IsNullOrEmpty(gKey) Then Return String.Empty

        Return String.Format("{0}_{1}", UserServices.GetCurrentUser().JKey.Server, gKey)
    End Function

    Private Shared Function CreateRoomKey(taskNumber As Long, projectID As Long) As String
        Return String.Format("OUT{0}S{1}@conference.com", taskNumber, projectID)
    End Function

    ''' <summary>
    ''' Null-safe, case-sensitive test for the external source, so "OT" does not match.
    ''' </summary>
    Public Shared Function IsOTTask(source As String) As Boolean
        If source Is Nothing Then source = String.Empty
        Return source.Equals("ot")
    End Function

    ''' <summary>
    ''' Uses the source date's own month as the target month, e.g. 28 Feb of a common year moved to
    ''' a leap year gives 29.
    ''' </summary>
    Public Shared Function CheckAndConvertToLastMonthDay(sourceDate As DateTime, finalYear As Integer) As Integer
        Try
            Return CheckAndConvertToLastMonthDay(sourceDate, finalYear, sourceDate.Month)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return sourceDate.Day
    End Function


    ''' <summary>
    ''' Keeps month-end anchoring when a date is moved to another month. Only a day that is the last
    ''' of its month is mapped to the last day of the target month, so 31 Jan mapped to April gives
    ''' 30, while 30 Jan stays 30. An invalid year or month makes DaysInMonth throw, which is
    ''' logged, and the source day is returned.
    ''' </summary>
    Public Shared Function CheckAndConvertToLastMonthDay(sourceDate As DateTime, finalYear As Integer, finalMonth As Integer) As Integer
        Try
            If sourceDate.Day = DateTime.DaysInMonth(sourceDate.Year, sourceDate.Month) Then
                Return DateTime.DaysInMonth(finalYear, finalMonth)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return sourceDate.Day
    End Function

#Region " Add or delete User of Task In GroupChat "

    ''' <summary>
    ''' Removes from the task's group chat every follower who was in the old follower list but not
    ''' in the new one. Both lists are expanded to user IDs with ConvertFollowersToUsers, and the
    ''' removed IDs are mapped to display names, which is what RemoveUserFromGroupChat takes. A task
    ''' ID of 0 returns at once.
    ''' </summary>
    Public Shared Sub AddDeleteUserInGroupChat(arg As AddDeleteUserInGroupArgs)
        Try
            If arg.PTaskArg.taskid = 0 Then Return
            Dim groupChatKey As String = String.Empty
            Dim oProjectTask As New OTProjectTask()

            Dim pOldTaskUserArg = arg.ProjectTaskUserArg 'for check old user present in new follower or not
            ' The stored group chat key is looked up with remote server 0 and then given the
            ' current server prefix, matching the form the host uses for group chats.
            groupChatKey = oProjectTask.GetGroupChatKeyByTaskID(arg.OTDB, arg.PTaskArg.taskid, arg.PTaskArg.source, 0)
            If groupChatKey Is Nothing Then groupChatKey = String.Empty
            If Not String.IsNullOrEmpty(groupChatKey) Then groupChatKey = ToGroupChatKey(groupChatKey)

            'OLD USER CHECK
            Dim followerStr As String() = Split(arg.PTaskArg.followers, ",")
            Dim userArg As String() 'convert user id and key from userkey
            Dim mainTaskUserArg As List(Of OTProjectTaskUserArgs)
            mainTaskUserArg = New List(Of OTProjectTaskUserArgs)
            For Each follower As String In followerStr
                If Not String.IsNullOrEmpty(follower) Then
                    userArg = Split(follower, "||")
                    Dim userType = String.Empty
                    If userArg.Length > 1 Then
                        userType = userArg(1)
                    End If

                    Dim taskUserArg As New OTProjectTaskUserArgs
                    If userType = "U" OrElse userType = "" OrElse userType = "M" Then
                        taskUserArg.UserID = Val(userArg(0))
                    Else
                        taskUserArg.Key = userArg(0)
                    End If
                    taskUserArg.Type = userType
                    mainTaskUserArg.Add(taskUserArg)
                End If
            Next


            'convert project user key to user id
            Dim sProjectUsers As List(Of ProjectUserArg) = Nothing
            ' For external tasks the project user list is fetched once here and shared by both
            ' conversions, so an "All User" entry does not trigger two server calls.
            If arg.PTaskArg.source = "ot" Then
                sProjectUsers = arg.ISyncTask.SyncProjectUsersWithServer(arg.ProjectID, "")
            End If
            'convert follower string to user id
            Dim pTaskFollowers As List(Of Long) = ConvertFollowersToUsers(arg.ISyncTask, arg.ProjectID, mainTaskUserArg, sProjectUsers)
            Dim pTaskOldFollowers As List(Of Long) = ConvertFollowersToUsers(arg.ISyncTask, arg.ProjectID, pOldTaskUserArg, sProjectUsers)
            ' Old minus new gives the users to remove; for example, old {3, 5, 8} and new {5, 9}
            ' give {3, 8}.
            Dim oldFollowersOnly = (From f In pTaskOldFollowers
                                   Where Not pTaskFollowers.Contains(f)).ToList()

            Dim followersOnly = (From f In pTaskFollowers
                                Where Not pTaskOldFollowers.Contains(f)).ToList()

            If oldFollowersOnly.Count > 0 Then
                Dim oldUserName = (From u As UserInfo In UserServices.GetUserList
                                  Where oldFollowersOnly.Contains(u.UserId)).Select(Function(u) u.Name).ToList()
                If oldUserName.Count > 0 Then
                    For Each userName In oldUserName
                        arg.PluginHost.RemoveUserFromGroupChat(groupChatKey, userName)
                    Next
                End If
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
#End Region
#Region "Parse Projects && Task"

    ''' <summary>
    ''' Stores the projects and task statuses from one response. An empty response or one carrying a
    ''' "message" field is ignored. Entries whose ID is 0 or does not parse are skipped. Modified
    ''' dates are parsed as ISO 8601 and converted to local time before saving.
    ''' </summary>
    Public Shared Sub ParseProjects(OTDB As OTDatabase, response As Object, Optional remoteServerID As Long = 0)
        Try
            If response Is Nothing OrElse response.count = 0 Then
                Return
            End If
            If Not String.IsNullOrEmpty(GetVal(response, "message")) Then
                Return
            End If

            Dim oProjectArgs As List(Of OTProjectArgs)
            Dim pArg As OTProjectArgs
            Dim oProject As New OTProject()
            Dim projects As Object = GetVals(response, "projects")

            Dim taskStatuses As Object = GetVals(response, "task_status")

            Dim oTaskStatus As New OTTaskStatus()
            Dim oTaskStatusArgs As New List(Of OTTaskStatusArgs)
            Dim taskStatusArg As OTTaskStatusArgs

            'source of the whole response
            Dim source As String = GetVal(response, "source", String.Empty)
            Dim isOT As Boolean = source.Equals("ot")

            'projects
            oProjectArgs = New List(Of OTProjectArgs)
            ' When the response source is "ot", every project takes that source; otherwise each
            ' project supplies its own, and source is overwritten on each pass.
            For Each project As Object In projects
                pArg = New OTProjectArgs()
                Long.TryParse(GetVal(project, "project_id"), pArg.ProjectID)
                If pArg.ProjectID <> 0 Then
                    pArg.ProjectName = GetVal(project, "project_name")
                    pArg.ModifiedDate = UTCFormatDate(GetVal(project, "modified_date").ToString()).ToLocalTime()
                    If Not isOT Then
                        source = GetVal(project, "source")
                    End If
                    pArg.Source = source
                    oProjectArgs.Add(pArg)
                End If
            Next

            oProject.AddProjects(OTDB, oProjectArgs, remoteServerID)

            ' After the loop, source is the response source or, for a non-OT response, the last
            ' project's source. Anything other than "ot" collapses to empty, so statuses are
            ' stored either as external or as built-in.
            If source <> "ot" Then
                source = String.Empty
            End If

            'task status
            For Each statusItem As Object In taskStatuses
                taskStatusArg = New OTTaskStatusArgs()
                Long.TryParse(GetVal(statusItem, "task_status_id"), taskStatusArg.TaskStatusId)
                If taskStatusArg.TaskStatusId <> 0 Then
                    taskStatusArg.TaskStatusName = GetVal(statusItem, "name")
                    taskStatusArg.TextColor = GetVal(statusItem, "text_color")
                    taskStatusArg.BgColor = GetVal(statusItem, "bg_color")
                    ' is_closed is read as a number (CInt) before being turned into a Boolean, so
                    ' a value that is not numeric throws and ends the whole parse via the outer
                    ' Catch.
                    taskStatusArg.IsClosed = DbCommon.CBoolean(CInt(GetVal(statusItem, "is_closed")))
                    taskStatusArg.SystemDefined = GetVal(statusItem, "system_defined")
                    taskStatusArg.ModifiedDate = UTCFormatDate(GetVal(statusItem, "modified_date").ToString()).ToLocalTime
                    taskStatusArg.Source = source
                    oTaskStatusArgs.Add(taskStatusArg)
                End If
            Next

            oTaskStatus.AddTaskStatus(OTDB, oTaskStatusArgs, source, remoteServerID)

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the tasks from one sync response, records the sync point, and announces the result.
    ''' The order is: build args, save the newest modified time under GetSyncKey, save tasks, then
    ''' task users, then raise reload, notifications, assignee refresh, deleted files and after-sync
    ''' events. lastModifiedDate is the caller's previous sync time; a year of 1900 or earlier marks
    ''' a first sync.
    ''' </summary>
    Public Shared Sub ParseTask(OTDB As OTDatabase, response As Object, isFullTasks As Boolean, lastModifiedDate As DateTime, Optional remoteServerID As Long = 0)
        Try
            If response Is Nothing Then Return
            If Not String.IsNullOrEmpty(GetVal(response, "message")) Then
                Return
            End If
            Dim PTasks As Object = GetVals(response, "tasks")
            ' A response without "tasks" leaves PTasks as Nothing, and reading count then throws,
            ' which is caught and logged at the end.
            If PTasks.count = 0 Then Return
            Dim source As String = GetVal(response, "source", String.Empty)
            Dim oProjectTaskArgs As New List(Of OTProjectTaskArgs)
            Dim pTaskArg As OTProjectTaskArgs
            Dim oProjectTask = New OTProjectTask()
            Dim oProjectTaskUser = New OTProjectTaskUsers()
            Dim oProject = New OTProject()

            Dim pTaskSource As String
            Dim lastModifiedTaskDate As Date

            Dim userList As List(Of UserInfo) = UserServices.GetUserList
            Dim IS_OT As Boolean = source.Equals("ot")
            If (userList Is Nothing) Then userList = New List(Of UserInfo)

            ' All stored projects (no date filter) are loaded once so that each task's project
            ' name can be looked up in memory.
            Dim oProjectArg As List(Of OTProjectArgs) = oProject.GetProjectList(OTDB, #1/1/1900#, remoteServerID)

            For Each PTask As Object In PTasks
                pTaskArg = New OTProjectTaskArgs()

                ' As in ParseProjects, an "ot" response fixes the source for every task, and
                ' otherwise each task carries its own, with a missing value treated as empty
                ' (built-in).
                If IS_OT Then
                    pTaskSource = source
                Else
                    pTaskSource = GetVal(PTask, "source")
                    If pTaskSource Is Nothing Then pTaskSource = String.Empty

                End If
                pTaskArg.ServerTaskID = GetVal(PTask, "task_id")
                pTaskArg.TaskName = GetVal(PTask, "name")
                pTaskArg.TaskNumber = GetVal(PTask, "task_number")
                pTaskArg.ProjectID = Val(GetVal(PTask, "project_id"))
                pTaskArg.ProjectName = GetProjectName(oProjectArg, pTaskArg.ProjectID, pTaskSource, remoteServerID)
                pTaskArg.TaskTypeID = Val(GetVal(PTask, "task_type_id"))
                pTaskArg.ChatRoomKey = GetVal(PTask, "chatroom_key")
                pTaskArg.GroupChatKey = GetVal(PTask, "groupchat_key")
                ' Tasks without a group chat key get the OUT{number}S{project} room key, so every
                ' stored task has one.
                If String.IsNullOrEmpty(pTaskArg.GroupChatKey) Then
                    pTaskArg.GroupChatKey = CreateRoomKey(pTaskArg.TaskNumber, pTaskArg.ProjectID)
                End If
                pTaskArg.Description = GetVal(PTask, "description")
                pTaskArg.TaskStatus = GetVal(PTask, "task_status")
                pTaskArg.TaskStatusID = Val(GetVal(PTask, "task_status_id"))
                pTaskArg.StartDate = ConvertToDate(PTask, "start_date")
                pTaskArg.FinishDate = ConvertToDate(PTask, "finish_date")

                pTaskArg.EstimatedHours = Val(GetVal(PTask, "estimated_hours"))
                pTaskArg.IsClosed = GetVal(PTask, "is_closed")
                pTaskArg.ParentTaskID = GetVal(PTask, "parent_task_id")
                pTaskArg.IsParent = GetVal(PTask, "is_parent")
                pTaskArg.CreatedBy = Val(GetVal(PTask, "created_by"))
                pTaskArg.CreatedByName = GetVal(PTask, "created_by_name")
                pTaskArg.AssigneeID = GetVal(PTask, "assignee_id")
                pTaskArg.AssigneeName = GetVal(PTask, "assignee_name")
                ' For built-in tasks on the local server, the assignee name comes from the local
                ' user list rather than the response, and becomes empty when the user is not
                ' found.
                If Not IS_OT AndAlso pTaskArg.AssigneeID > 0 AndAlso remoteServerID = 0 Then
                    pTaskArg.AssigneeName = (From u In userList
                                            Where u.UserId = pTaskArg.AssigneeID).Select(
                                                    Function(u) u.Name).FirstOrDefault
                    If pTaskArg.AssigneeName Is Nothing Then pTaskArg.AssigneeName = String.Empty
                End If
                pTaskArg.CreatedDate = ConvertToDate(PTask, "created_date")
                pTaskArg.ModifiedDate = ConvertToDate(PTask, "last_updated_date")
                ' ConvertToDate returns 1/1/1900 for a missing or invalid date, so such tasks take
                ' their created date as the modified date; this keeps the ordering used for the
                ' sync point meaningful.
                If pTaskArg.ModifiedDate.Year <= 1900 Then pTaskArg.ModifiedDate = pTaskArg.CreatedDate
                pTaskArg.ModifiedBy = Val(GetVal(PTask, "last_updated_by"))
                ' A missing last_updated_by falls back to the creator.
                If pTaskArg.ModifiedBy = 0 Then pTaskArg.ModifiedBy = pTaskArg.CreatedBy
                pTaskArg.ModifiedByName = GetVal(PTask, "last_updated_by_name")
                pTaskArg.PercentageComplete = GetVal(PTask, "percentage_complete")
                pTaskArg.TaskPriority = GetVal(PTask, "task_priority")
                pTaskArg.Source = pTaskSource
                pTaskArg.Followers = ParseFollowers(PTask, pTaskSource)
                pTaskArg.SortOrder = GetVal(PTask, "order_id")
                pTaskArg.AttachmentFiles = GetVal(PTask, "attachment_files")
                pTaskArg.Repeat = GetVal(PTask, "repeat")
                pTaskArg.Duration = Val(GetVal(PTask, "duration", 0))
                pTaskArg.Notes = GetVal(PTask, "notes")
                pTaskArg.RemoteServerID = remoteServerID
                pTaskArg.OriginatedBy = Val(GetVal(PTask, "originated_by"))
                pTaskArg.OriginatedByName = GetVal(PTask, "originated_by_name")
                pTaskArg.NotifyMessage = GetVal(PTask, "notify_message")
                pTaskArg.IsWorkflow = DbCommon.CStrBoolean(GetVal(PTask, "is_workflow"))
                pTaskArg.IsApprovalRequested = DbCommon.CStrBoolean(GetVal(PTask, "is_approval_requested"))

                ' For external tasks, follower keys hold display names (parsed from "id:name"), so
                ' creator and modifier names are looked up among the followers by user ID; the
                ' creator name becomes Nothing when the creator is not a follower.
                If TaskActions.IsOTTask(pTaskSource) Then
                    pTaskArg.CreatedByName = (From u In pTaskArg.Followers
                                             Where u.UserID = pTaskArg.CreatedBy).Select(
                                                 Function(u) u.Key).FirstOrDefault

                    If String.IsNullOrWhiteSpace(pTaskArg.ModifiedByName) Then
                        pTaskArg.ModifiedByName = (From u In pTaskArg.Followers
                                                  Where u.UserID = pTaskArg.ModifiedBy).Select(
                                                  Function(u) u.Key).FirstOrDefault
                    End If
                End If
                oProjectTaskArgs.Add(pTaskArg)
            Next
            If oProjectTaskArgs IsNot Nothing AndAlso oProjectTaskArgs.Count > 0 Then
                'for all type of task for any user
                lastModifiedTaskDate = (From t As OTProjectTaskArgs In oProjectTaskArgs
                                        Order By t.ModifiedDate
                                        Select t.ModifiedDate).FirstOrDefault()

                Dim settings As New OTSettings()


                ' The newest modified time becomes the next sync point. The key uses pTaskSource
                ' from the last task parsed, e.g. "sync_date_ot" for an OT response.
                Dim lastModifiedSyncDate As Date = (From t As OTProjectTaskArgs In oProjectTaskArgs
                                                    Order By t.ModifiedDate Descending
                                                    Select t.ModifiedDate).FirstOrDefault()
                settings.AddSetting(OTDB, GetSyncKey(pTaskSource, remoteServerID), DbCommon.ConvertFullDate(lastModifiedSyncDate))
            End If

            Dim oldTaskJson As String = String.Empty

            ' oldTaskJson is handed to AddProjectTask and checked afterwards; a non-empty value
            ' leads to RaiseEventDeletedFiles below.
            oProjectTask.AddProjectTask(OTDB, oProjectTaskArgs, pTaskSource, oldTaskJson, UserServices.GetCurrentUserID(), remoteServerID)
            oProjectTaskUser.AddProjectTaskUsers(OTDB, oProjectTaskArgs, pTaskSource, remoteServerID)

            TaskEventHandlers.RaiseReloadTasks(oProjectTaskArgs, False, remoteServerID)

            'WORKAROUND: on first sync raise alert only for tasks modified within the last day
            If lastModifiedDate.Year > 1900 OrElse (lastModifiedDate.Year <= 1900 AndAlso DateDiff(DateInterval.Day, lastModifiedTaskDate.Date, Now.Date) <= 1) Then
                RaiseTaskNotificationBySource(oProjectTaskArgs, remoteServerID)
            End If

            ' For external batches, the distinct assignee IDs are sent as a comma list, e.g.
            ' "12,40", so those users can be refreshed.
            If pTaskSource = "ot" AndAlso oProjectTaskArgs.Count > 0 Then
                Dim updateArray As Long() = (From t In oProjectTaskArgs
                                             Select t.AssigneeID).Distinct.ToArray
                TaskEventHandlers.RaiseUpdateOTOMUsers(String.Join(Of Long)(",", updateArray))
            End If

            If Not String.IsNullOrEmpty(oldTaskJson) Then
                TaskEventHandlers.RaiseEventDeletedFiles(oldTaskJson)
            End If
            TaskEventHandlers.RaiseAfterSyncTasks()

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Splits tasks by source and raises one notification event per distinct source, passing the
    ''' remote server ID along.
    ''' </summary>
    Private Shared Sub RaiseTaskNotificationBySource(oTaskArgs As List(Of OTProjectTaskArgs), Optional remoteServerID As Long = 0)
        Try
            Dim sources As String() = (From t In oTaskArgs
                                     Select t.Source).Distinct.ToArray

            For Each source In sources
                Dim sTasks = oTaskArgs.Where(Function(t) t.Source = source).ToList
                If sTasks.Count > 0 Then
                    TaskEventHandlers.RaiseTaskNotification(sTasks, source, remoteServerID)
                End If
            Next

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads a date field; a missing or invalid value yields 1/1/1900. Values with an hour or
    ''' minute are converted to local time, while date-only values are left alone so that the
    ''' calendar day is not shifted by the time zone offset.
    ''' </summary>
    Public Shared Function ConvertToDate(task As Object, key As String) As DateTime
        Try
            Dim tDate As Date = #1/1/1900#
            If (IsDate(GetVal(task, key))) Then
                tDate = GetVal(task, key)
            End If

            If (tDate.Year > 1900) Then
                If tDate.Hour > 0 OrElse tDate.Minute > 0 Then
                    tDate = tDate.ToLocalTime()
                End If
            End If
            Return tDate
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Applies a delete sync for one source. It reads the IDs to delete, the tasks still available
    ''' on the server (with their current assignee), and a new delete sync time from "sync_date". It
    ''' returns early on a "message" field or when there is nothing to delete.
    ''' </summary>
    Public Shared Sub ParseDeleteTask(pluginHost As IPluginHost, OTDB As OTDatabase, response As Object, source As String, Optional remoteServerID As Long = 0)
        Try
            If Not String.IsNullOrEmpty(GetVal(response, "message")) Then
                Return
            End If

            Dim validTaskIds As String = GetVal(response, "sync_date")
            Dim deleteTaskIds As Object = GetVals(response, "task_ids")
            Dim availableTasks As Object = GetVals(response, "available_tasks")

            Dim lDeleteTaskIds As List(Of Long) = ObjectToIntegerArray(deleteTaskIds)

            Dim oProjectTaskArgs As New List(Of OTProjectTaskArgs)
            Dim pTaskArg As OTProjectTaskArgs

            Dim oProjectTask = New OTProjectTask()
            Dim sMyProjectTaskIDs As List(Of OTProjectTaskArgs) = Nothing
            Dim oProjectTasks As List(Of OTProjectTaskArgs) = Nothing
            If lDeleteTaskIds Is Nothing OrElse lDeleteTaskIds.Count = 0 Then Return
            ' Among the available tasks, GetMyProjectTaskIDs picks out stored rows for the current
            ' user; those get an "assignee changed and task not available" notification after the
            ' delete.
            If availableTasks IsNot Nothing Then
                For Each availableTask As Object In availableTasks
                    pTaskArg = New OTProjectTaskArgs()
                    pTaskArg.ServerTaskID = GetVal(availableTask, "task_id")
                    pTaskArg.AssigneeID = GetVal(availableTask, "assignee_id")
                    oProjectTaskArgs.Add(pTaskArg)
                Next
                sMyProjectTaskIDs = oProjectTask.GetMyProjectTaskIDs(OTDB, (From t In oProjectTaskArgs
                                                                Select t.ServerTaskID).ToArray(), source, UserServices.GetCurrentUserID(), remoteServerID)
            End If

            Dim sDeleteTaskIDs As Long() = lDeleteTaskIds.ToArray()

            ' Rows are read before DeleteProjectTask, because afterwards their sources could no
            ' longer be found for the per-source before and after events.
            oProjectTasks = oProjectTask.GetProjectTaskList(OTDB, sDeleteTaskIDs, source, remoteServerID)


            Dim distinctSources() = (From t In oProjectTasks
                                         Select tSource = t.Source).Distinct.ToArray()

            CloseDiscussionChat(pluginHost, OTDB, sDeleteTaskIDs, source)

            Dim pTasks As List(Of OTProjectTaskArgs)
            Dim pTaskIDs As Long()
            If oProjectTasks IsNot Nothing AndAlso oProjectTasks.Count > 0 Then
                For Each src In distinctSources
                    pTasks = (From t In oProjectTasks
                             Where t.Source = src).ToList()

                    pTaskIDs = (From t In pTasks
                             Select t.ServerTaskID).ToArray()
                    If pTaskIDs.Count > 0 Then
                        ' Before-delete events go out per source while the rows still exist.
                        TaskEventHandlers.RaiseBeforeDeletedTasks(pTaskIDs, src, remoteServerID)
                    End If

                Next
            End If

            oProjectTask.DeleteProjectTask(OTDB, sDeleteTaskIDs, source, remoteServerID)
            If Not String.IsNullOrEmpty(validTaskIds) Then
                Dim settings As New OTSettings()
                ' The delete sync time is stored only when the response supplied one, e.g. under
                ' "sync_delete_date_ot"; otherwise the previous value is kept.
                settings.AddSetting(OTDB, GetDeleteSyncKey(source, remoteServerID), DbCommon.ConvertFullDate(Func.ConvertDateString(validTaskIds)))
            End If

            If oProjectTasks IsNot Nothing AndAlso oProjectTasks.Count > 0 Then

                For Each src In distinctSources
                    pTasks = (From t In oProjectTasks
                             Where t.Source = src).ToList()

                    pTaskIDs = (From t In pTasks
                             Select t.ServerTaskID).ToArray()
                    If pTaskIDs.Count > 0 Then
                        TaskEventHandlers.RaiseDeletedTasks(pTaskIDs, src, remoteServerID)
                    End If
                Next
            End If

            If sMyProjectTaskIDs IsNot Nothing AndAlso sMyProjectTaskIDs.Count > 0 Then
                ' Each affected task is flagged and given the new assignee from the available list
                ' (0 when the ID is not found) before the notifications are raised.
                For Each pTask In sMyProjectTaskIDs
                    pTask.IsAssigneeChangedAndTaskNotAvailable = True
                    pTask.AssigneeID = (From t In oProjectTaskArgs
                                         Where t.ServerTaskID = pTask.ServerTaskID).Select(Function(t) t.AssigneeID).FirstOrDefault
                Next
                RaiseTaskNotificationBySource(sMyProjectTaskIDs, remoteServerID)
            End If
            TaskEventHandlers.RaiseAfterDeletedTasks()

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns a list of IDs into Longs. An empty or missing response gives an empty list, but an
    ''' item that is not numeric makes CLng throw, so the whole call logs and returns Nothing.
    ''' </summary>
    Public Shared Function ProcessOTUsers(response As Object) As List(Of Long)
        Try
            Dim userIDs As New List(Of Long)

            If response IsNot Nothing AndAlso response.count > 0 Then
                For Each userItem In response
                    userIDs.Add(CLng(userItem.ToString))
                Next
            End If
            Return userIDs

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Copies each item's text into a list; an empty or missing response gives an empty list.
    ''' </summary>
    Public Shared Function ProcessOTOMUsers(response As Object) As List(Of String)
        Try
            Dim oProjectTask As New OTProjectTask()
            Dim userKeys As New List(Of String)

            If response IsNot Nothing AndAlso response.count > 0 Then
                For Each userItem In response
                    userKeys.Add(userItem.ToString)
                Next
            End If

            Return userKeys
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' parse followers user id to OM user id
    ''' </summary>
    Public Shared Function ParseFollowers(task As Object, source As String) As List(Of OTProjectTaskUserArgs)
        Try
            Dim pTaskUserArg As New List(Of OTProjectTaskUserArgs)
            If IsOTTask(source) Then
                Dim followers As String = GetVal(task, "followers")
                pTaskUserArg = ParseFollowers(GetVal(task, "followers_name"), source, Nothing, followers)
            Else
                Dim objectFollwers As Object = GetVals(task, "followers")
                pTaskUserArg = ParseFollowers(String.Empty, source, objectFollwers)
            End If
            Return pTaskUserArg

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' OT input "12:alpha,15:beta" gives users 12 and 15 with those keys and type OT. followerIDs
    ''' "-1" gives a single placeholder (ID -1, key "All User") that ConvertFollowersToUsers expands
    ''' to all project users. Other sources read user_id, type and key from objects, or else
    ''' "id||type" text.
    ''' </summary>
    Public Shared Function ParseFollowers(followers As String, source As String, Optional objectFollwers As Object = Nothing, Optional followerIDs As String = "") As List(Of OTProjectTaskUserArgs)
        Try
            Dim pTaskUserArg As New List(Of OTProjectTaskUserArgs)
            Dim userArg As String()
            Dim taskUserArg As OTProjectTaskUserArgs
            If IsOTTask(source) Then
                If followerIDs = "-1" Then
                    taskUserArg = New OTProjectTaskUserArgs
                    taskUserArg.UserID = -1
                    taskUserArg.Type = "OT"
                    taskUserArg.Key = "All User"
                    pTaskUserArg.Add(taskUserArg)
                ElseIf Not String.IsNullOrEmpty(followers) Then

                    Dim uKeys As String() = Split(followers, ",")
                    For Each uKey In uKeys
                        userArg = Split(uKey, ":")
                        taskUserArg = New OTProjectTaskUserArgs
                        taskUserArg.UserID = Val(userArg(0))
                        taskUserArg.Type = "OT"
                        If userArg.Length > 1 Then
                            taskUserArg.Key = userArg(1)
                        End If
                        pTaskUserArg.Add(taskUserArg)
                    Next
                End If
            Else
                'parse users from follower object
                If objectFollwers IsNot Nothing Then
                    For Each u In objectFollwers
                        taskUserArg = New OTProjectTaskUserArgs()
                        taskUserArg.UserID = GetVal(u, "user_id")
                        taskUserArg.Type = GetVal(u, "type")
                        taskUserArg.Key = GetVal(u, "key")
                        pTaskUserArg.Add(taskUserArg)
                    Next
                ElseIf Not String.IsNullOrEmpty(followers) Then
                    Dim fNames As String() = Split(followers, ",")
                    For Each fName In fNames
                        userArg = Split(fName, "||")
                        taskUserArg = New OTProjectTaskUserArgs()
                        ' In the text form an empty type means a user ID ("7||" gives user 7), and
                        ' any other type keeps the key ("room1||C"). An entry without "||" makes
                        ' userArg(1) throw, so the whole call logs and returns Nothing.
                        taskUserArg.Type = userArg(1)
                        If String.IsNullOrEmpty(userArg(1)) Then
                            taskUserArg.UserID = Val(userArg(0))
                        Else
                            taskUserArg.Key = userArg(0)
                        End If
                        pTaskUserArg.Add(taskUserArg)
                    Next
                End If
            End If
            Return pTaskUserArg

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function


#Region "Get Project Name From OTDB"


    ''' <summary>
    ''' convert follower (OT user id:user name)to OM user id
    ''' </summary>
    Public Shared Function ConvertFollowersToUsers(iSyncTask As ITaskSync, projectID As Long, pTaskUserArg As List(Of OTProjectTaskUserArgs), Optional projectUsers As List(Of ProjectUserArg) = Nothing, Optional remoteServerID As Long = 0, Optional ByRef usersWithName As List(Of String) = Nothing) As List(Of Long)
        Try
            Dim userIDs As New List(Of Long)
            Dim members As String() = New String() {}
            Dim groups As String() = New String() {}
            Dim pTaskFollowers As New List(Of Long)
            Dim rDomain As String = UserServices.GetCurrentUserServer()
            Dim cUserName As String = UserServices.GetCurrentUserDisplayName()

            If pTaskUserArg IsNot Nothing AndAlso pTaskUserArg.Count > 0 Then

                'realID of user from follower
                pTaskFollowers = (From tu In pTaskUserArg
                                 Where tu.UserID > 0
                                 Select tu.UserID).ToList()

                If remoteServerID > 0 Then
                    usersWithName = (From tu In pTaskUserArg
                                 Where tu.UserID > 0
                                 Select String.Format("{0}||{1}@{2}", tu.Key, tu.UserID, rDomain)).ToList()
                End If

                'realKey of user from follower
                members = (From tu In pTaskUserArg
                                Where tu.Type = "C"
                                Select tu.Key).ToArray()
                groups = (From tu In pTaskUserArg
                                Where tu.Type = "D"
                                Select tu.Key).ToArray()
                ' This replacement comes after the direct IDs were taken, so explicit followers
                ' plus "All User" give all project users, not a union with extra IDs.
                If (From tu In pTaskUserArg
                    Where tu.Type = "OT" AndAlso (tu.Key = "All User" OrElse tu.UserID = -1)).Count > 0 Then
                    'get each user of project
                    If projectUsers Is Nothing Then
                        projectUsers = iSyncTask.SyncProjectUsersWithServer(projectID, "")
                    End If
                    If projectUsers IsNot Nothing AndAlso projectUsers.Count > 0 Then
                        pTaskFollowers = (From u In projectUsers
                                         Select u.user_id).ToList()
                    End If
                End If
            End If
            If pTaskFollowers IsNot Nothing AndAlso pTaskFollowers.Count > 0 Then
                userIDs.AddRange(pTaskFollowers)
            End If
            If members IsNot Nothing AndAlso members.Count > 0 Then
                Dim chatRoomIDs = (From c In UserServices.GetChatRooms
                                    Where members.Contains(c.ChatRoomKey)
                                    Select c.ChatRoomID).ToArray()

                If chatRoomIDs IsNot Nothing AndAlso chatRoomIDs.Count > 0 Then
                    Dim chatRoomUsers = UserServices.GetChatRoomFullUserList(chatRoomIDs)
                    If chatRoomUsers IsNot Nothing AndAlso chatRoomUsers.Count > 0 Then
                        pTaskFollowers = (From u In chatRoomUsers
                                         Select u.ServerUserID).ToList()

                        userIDs.AddRange(pTaskFollowers)
                        ' usersWithName is always assigned here, because a non-empty members array
                        ' means pTaskUserArg was non-empty, and the assignment above ran for the
                        ' same remoteServerID.
                        If remoteServerID > 0 Then
                            usersWithName.AddRange((From u In chatRoomUsers
                                                    Select String.Format("{0}||{1}@{2}", u.UserDisplayName, u.ServerUserID, rDomain)).ToList())
                        End If
                    End If
                End If
            End If

            If groups IsNot Nothing AndAlso groups.Count > 0 Then
                Dim uList = (From u As UserInfo In UserServices.GetUserList
                            Where groups.Contains(u.Groupname)
                            Select u.UserId).ToList

                If uList IsNot Nothing AndAlso uList.Count > 0 Then

                    userIDs.AddRange(uList)
                End If
            End If
            ' Duplicates are removed because one user can appear directly, in a chat room and in a
            ' group; for example, 3 plus room members {3, 7} plus group {7, 9} gives {3, 7, 9}.
            userIDs = (From u In userIDs
                      Distinct).ToList()
            Return userIDs

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

#End Region
    ''' <summary>
    ''' get project name from otdb by task's project id
    ''' </summary>
    Public Shared Function GetProjectName(oProjectArgs As List(Of OTProjectArgs), projectID As Long, source As String, Optional remoteServerID As Long = 0) As String
        Try
            Return (From p As OTProjectArgs In oProjectArgs
                   Where p.Source = source AndAlso p.ProjectID = projectID AndAlso p.RemoteServerID = remoteServerID
                   Select p.ProjectName).FirstOrDefault()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' close all open discussion chatbox of specified tasks' group chat room
    ''' </summary>
    Public Shared Sub CloseDiscussionChat(pluginHost As IPluginHost, OTDB As OTDatabase, aTaskID As Long(), source As String)
        Try

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same conversion as ProcessOTUsers: non-numeric items make the call return Nothing after
    ''' logging.
    ''' </summary>
    Public Shared Function ObjectToIntegerArray(ids As Object) As List(Of Long)
        Try
            Dim validTaskIDs As New List(Of Long)

            If ids IsNot Nothing AndAlso ids.count > 0 Then
                For Each Id In ids
                    validTaskIDs.Add(CLng(Id.ToString))
                Next
            End If

            Return validTaskIDs

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Appends one action to a JSON list of task actions and returns the serialized list. With no
    ''' action, the input is returned unchanged, and empty input starts a new list.
    ''' </summary>
    Public Shared Function ConvertTaskActivity(activities As String, Optional tActionArgs As TaskActionArgs = Nothing) As String
        Try
            If tActionArgs Is Nothing Then Return activities
            Dim actionList As New List(Of TaskActionArgs)
            If Not String.IsNullOrEmpty(activities) Then
                actionList = Func.ToClassObject(Of List(Of TaskActionArgs))(activities)
            End If
            actionList.Add(tActionArgs)

            Return Func.ToObjectToString(actionList)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Only a built-in task (source "") with a server ID, created by someone else and assigned to
    ''' the current user, is ineligible. For example, creator 4, assignee 9 and current user 9 give
    ''' False; every other combination and any exception give True.
    ''' </summary>
    Public Shared Function IsEligibleClosedTaskForCurrentUser(serverTaskID As Long, source As String, createdBy As Long, assigneeID As Long) As Boolean
        Dim isEligible As Boolean = True
        Try
            If serverTaskID > 0 AndAlso source = "" AndAlso createdBy <> assigneeID AndAlso assigneeID = UserServices.GetCurrentUserID Then
                isEligible = False
            End If

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return isEligible
    End Function

    ''' <summary>
    ''' 'convert otTask model to PostTaskArg model
    ''' </summary>
    Public Shared Function ConvertToPostTaskArg(otTaskArg As OTTaskArg) As PostTaskArg
        ' Maps an external task into a post argument for the current user with source "ot". Dates
        ' default to the text form of 1/1/1900 and are otherwise converted to UTC "yyyy-MM-dd
        ' HH:mm:ss"; follower IDs are joined with commas.
        Try
            Dim postArg As New PostTaskArg()

            postArg.userid = UserServices.GetCurrentUserID()
            postArg.taskid = otTaskArg.task_id
            postArg.taskname = otTaskArg.name
            '== must not be null/empty

            postArg.startdate = CStr(#1/1/1900#)

            postArg.enddate = CStr(#1/1/1900#)

            If Not String.IsNullOrEmpty(otTaskArg.start_date) Then
                postArg.startdate = TaskActions.StandardDateFormat(Func.ConvertDateString(otTaskArg.start_date).ToUniversalTime())
            End If
            If Not String.IsNullOrEmpty(otTaskArg.finish_date) Then
                postArg.enddate = TaskActions.StandardDateFormat(Func.ConvertDateString(otTaskArg.finish_date).ToUniversalTime())
            End If

            postArg.taskstatusid = otTaskArg.task_status_id
            postArg.assigneeid = otTaskArg.assignee_id
            postArg.followers = String.Join(Of Long)(",", otTaskArg.followers)
            postArg.projectid = otTaskArg.project_id
            postArg.percentagecomplete = otTaskArg.percentage_complete
            postArg.taskpriority = otTaskArg.task_priority
            postArg.description = otTaskArg.description
            postArg.isclosed = otTaskArg.is_closed
            postArg.source = "ot"

            Return postArg
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Finds or creates the notification entry for a user and appends each non-empty HTML fragment
    ''' to the matching builder, so repeated calls gather one message per recipient. Fields such as
    ''' RoomKey, GroupChatKey and CreatedByName are set only when the entry is created. isNoMerge
    ''' always creates a new entry.
    ''' </summary>
    Public Shared Sub AddNotificationUser(noficationUsers As List(Of NotificationUser), userID As Long, projectName As String, Optional newTaskHtml As String = "", Optional statusChangedHtml As String = "", Optional assigneeChangedHtml As String = "", Optional progressChangedHtml As String = "", Optional assigneeAndTaskNotAvailableHtml As String = "", Optional newTaskAddedHtml As String = "", Optional newTaskAssignedHtml As String = "", Optional newTaskFollowerHtml As String = "", Optional remoteServerID As Long = 0, Optional createdByName As String = "", Optional groupChatKey As String = "", Optional statusSystemDefined As String = "", Optional oTaskArg As OTProjectTaskArgs = Nothing, Optional isNoMerge As Boolean = False)
        Try
            Dim iUser As NotificationUser = Nothing
            If Not isNoMerge Then
                ' Merge rules: with no project name, an entry without a room matches either the
                ' same positive user ID or the same non-empty group chat key; with a project name,
                ' an entry whose room equals that name matches only for the same user.
                iUser = (From n As NotificationUser In noficationUsers
                        Where (String.IsNullOrEmpty(projectName) AndAlso String.IsNullOrEmpty(n.RoomKey) AndAlso n.UserID > 0 AndAlso n.UserID = userID) OrElse
                              (String.IsNullOrEmpty(projectName) AndAlso String.IsNullOrEmpty(n.RoomKey) AndAlso Not String.IsNullOrEmpty(n.GroupChatKey) AndAlso n.GroupChatKey = groupChatKey) OrElse
                              (Not String.IsNullOrEmpty(n.RoomKey) AndAlso Not String.IsNullOrEmpty(projectName) AndAlso n.RoomKey = projectName AndAlso n.UserID = userID)).FirstOrDefault()
            End If
            If iUser Is Nothing Then
                iUser = New NotificationUser
                iUser.UserID = userID
                If oTaskArg IsNot Nothing Then
                    iUser.ServerTaskID = oTaskArg.ServerTaskID
                    iUser.oTaskArg = oTaskArg
                End If
                iUser.RemoteServerID = remoteServerID
                iUser.RoomKey = projectName
                iUser.GroupChatKey = groupChatKey
                iUser.CreatedByName = createdByName
                iUser.StatusSystemDefined = statusSystemDefined
                noficationUsers.Add(iUser)
            End If
            If Not String.IsNullOrEmpty(newTaskHtml) Then
                iUser.NewTasksHtml.Append(newTaskHtml)
            End If
            If Not String.IsNullOrEmpty(newTaskAddedHtml) Then
                iUser.NewTaskAddedHtml.Append(newTaskAddedHtml)
            End If
            If Not String.IsNullOrEmpty(newTaskAssignedHtml) Then
                iUser.NewTaskAssignedHtml.Append(newTaskAssignedHtml)
            End If
            If Not String.IsNullOrEmpty(newTaskFollowerHtml) Then
                iUser.NewTaskFollowerHtml.Append(newTaskFollowerHtml)
            End If
            If Not String.IsNullOrEmpty(statusChangedHtml) Then
                iUser.StatusTaskHtml.Append(statusChangedHtml)
            End If
            If Not String.IsNullOrEmpty(assigneeChangedHtml) Then
                iUser.AssigneeHtml.Append(assigneeChangedHtml)
            End If
            If Not String.IsNullOrEmpty(assigneeAndTaskNotAvailableHtml) Then
                iUser.AssigneeAndTaskNotAvailableHtml.Append(assigneeAndTaskNotAvailableHtml)
            End If
            If Not String.IsNullOrEmpty(progressChangedHtml) Then
                iUser.ProgressHtml.Append(progressChangedHtml)
            End If

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Function CreateGroupChatKey(source As String) As String
        Dim strSource As String = "OT"
        Select Case source
            Case "mt"
                strSource = "MT"

            Case "le"
                strSource = "LE"
        End Select

        Return String.Format("{0}{1}{2}@conference.com", strSource, UserServices.GetCurrentUserID(), Now.ToString("yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture))
    End Function


    ''' <summary>
    ''' Reads user_id and assignee_name pairs and returns them sorted by name. An empty response or
    ''' one carrying "message" gives an empty list.
    ''' </summary>
    Public Shared Function ParseProjectUsers(response As Object) As List(Of ProjectUserArg)
        Try
            Dim pUserArgs As New List(Of ProjectUserArg)

            If response Is Nothing OrElse response.count = 0 Then Return pUserArgs
            If Not String.IsNullOrEmpty(GetVal(response, "message")) Then
                Return pUserArgs
            End If

            Dim pUserArg As ProjectUserArg
            For Each userItem As Object In response
                pUserArg = New ProjectUserArg()
                pUserArg.user_id = GetVal(userItem, "user_id")
                pUserArg.assignee_name = GetVal(userItem, "assignee_name")
                pUserArgs.Add(pUserArg)
            Next

            'aphabetical order
            If pUserArgs.Count > 0 Then
                pUserArgs = (From u In pUserArgs
                             Order By u.assignee_name).ToList
            End If

            Return pUserArgs
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Stored reminder time for an event, looked up by GetReminderKey, e.g. "TR42_3". Source "mt"
    ''' always gets 1/1/1900, as does a missing or deleted reminder.
    ''' </summary>
    Public Shared Function GetReminderTime(OMDB As BELREDOR.OMDB.OMRepository, source As String, eventID As Long, Optional remoteServerID As Long = 0) As DateTime
        Try
            If source = "mt" Then
                Return #1/1/1900#
            End If
            Dim rKey As String = GetReminderKey(eventID, remoteServerID)
            Dim oReminder As Reminder

            Dim reminderTime As Date = #1/1/1900#
            oReminder = OMDB.GetReminderByMessageID(rKey)

            If oReminder IsNot Nothing Then
                If Not oReminder.IsDeleted Then
                    reminderTime = oReminder.ReminderTime
                End If
            End If
            Return reminderTime

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Clones a stored task, meeting or leave as a new item. The new item gets a fresh group chat
    ''' key (the old key is kept as DuplicateGroupChatKey), a copy of the followers, dates moved so
    ''' they are not in the past, and a reminder moved by the same offsets; it is saved with
    ''' ServerTaskID 0 through I_SYNC_TASK.AddTask. A missing source row makes the call return
    ''' without changes.
    ''' </summary>
    Public Shared Sub DuplicateMeeting(I_SYNC_TASK As ITaskSync, OTDB As OTDatabase, OMDB As BELREDOR.OMDB.OMRepository, source As String, serverMeetingID As Long, eventType As Short, Optional remoteServerID As Long = 0)
        Try
            Dim oProjectTask = New OTProjectTask()
            Dim oProjectTaskArg As OTProjectTaskArgs
            Dim newTaskID As String = String.Empty
            Dim sTaskJson As String = String.Empty
            Dim dayDiff As Long
            Dim pDate As Date
            Dim sDate As Date
            Dim hasTimeInStartDate As Boolean = True
            Dim hasTimeInFinishDate As Boolean = True
            oProjectTaskArg = oProjectTask.GetProjectTask(OTDB, serverMeetingID, source, remoteServerID)
            If oProjectTaskArg Is Nothing Then
                Return
            End If

            oProjectTaskArg.DuplicateGroupChatKey = oProjectTaskArg.GroupChatKey
            oProjectTaskArg.GroupChatKey = CreateGroupChatKey(source)

            Dim oProjectTaskUsers = New OTProjectTaskUsers()
            Dim uTaskFollowers As String = ""
            Dim oProjectTaskUsersArg As List(Of OTProjectTaskUserArgs) = oProjectTaskUsers.GetProjectTaskUsers(OTDB, {serverMeetingID}, source, remoteServerID)
            If oProjectTaskUsersArg IsNot Nothing AndAlso oProjectTaskUsersArg.Count > 0 Then
                For Each uTaskUser In oProjectTaskUsersArg
                    ' Followers are written back in the "id||type" or "key||type" form that
                    ' AddDeleteUserInGroupChat and ParseFollowers read, with a user ID used
                    ' whenever it is positive.
                    uTaskFollowers += String.Format("{0}||{1}", IIf(uTaskUser.UserID > 0, uTaskUser.UserID, uTaskUser.Key), uTaskUser.Type) + ","
                Next
            End If

            If Not String.IsNullOrEmpty(uTaskFollowers) AndAlso uTaskFollowers.EndsWith(",") Then
                uTaskFollowers = Left(uTaskFollowers, uTaskFollowers.Length - 1)
            End If

            oProjectTaskArg.TempFollowers = uTaskFollowers

            ' With no start date, the finish moves to today and keeps its hour and minute; dayDiff
            ' stays 0, and sDate holds the original finish for the reminder offset below.
            If oProjectTaskArg.StartDate.Year <= 1900 Then
                pDate = oProjectTaskArg.FinishDate
                sDate = pDate
                oProjectTaskArg.FinishDate = Now()
                oProjectTaskArg.FinishDate = New DateTime(oProjectTaskArg.FinishDate.Year, oProjectTaskArg.FinishDate.Month, oProjectTaskArg.FinishDate.Day, pDate.Hour, pDate.Minute, 0)
                'if repeat is never and past time then move for current hour+1 and current minutes
                If oProjectTaskArg.Repeat = "0" Then
                    If pDate.Date = Now.Date Then
                        ' For a one-off item whose finish time today has already passed, the hour
                        ' becomes the current hour plus one while the minutes are kept; for
                        ' example, 09:30 at 14:10 becomes 15:30.
                        If pDate.TimeOfDay < Now.TimeOfDay Then oProjectTaskArg.FinishDate = New DateTime(oProjectTaskArg.FinishDate.Year, oProjectTaskArg.FinishDate.Month, oProjectTaskArg.FinishDate.Day, Now.Hour, pDate.Minute, 0).AddHours(1)
                    End If
                End If
            Else
                ' The span in days between the original start and finish, reapplied later so that
                ' a multi-day item keeps its length.
                dayDiff = DateDiff(DateInterval.Day, oProjectTaskArg.StartDate, oProjectTaskArg.FinishDate)

                pDate = oProjectTaskArg.FinishDate
                sDate = oProjectTaskArg.StartDate
                ' Date-only flags are taken before any shifting, so that items without a time can
                ' have their time cleared again after being moved to Now.
                If oProjectTaskArg.FinishDate.Hour = 0 AndAlso oProjectTaskArg.FinishDate.Minute = 0 Then
                    hasTimeInFinishDate = False
                End If
                If oProjectTaskArg.StartDate.Hour = 0 AndAlso oProjectTaskArg.StartDate.Minute = 0 Then
                    hasTimeInStartDate = False
                End If

                'FINISH DATE
                If pDate < Now() Then oProjectTaskArg.FinishDate = Now()
                oProjectTaskArg.FinishDate = New DateTime(oProjectTaskArg.FinishDate.Year, oProjectTaskArg.FinishDate.Month, oProjectTaskArg.FinishDate.Day, pDate.Hour, pDate.Minute, 0)
                'if repeat is never and past time then move for current hour+1 and current minutes
                If oProjectTaskArg.Repeat = "0" Then
                    If pDate.Date = Now.Date Then
                        ' Here the test is <=, so a one-off time equal to the current time is also
                        ' pushed forward one hour.
                        If pDate.TimeOfDay <= Now.TimeOfDay Then oProjectTaskArg.FinishDate = New DateTime(oProjectTaskArg.FinishDate.Year, oProjectTaskArg.FinishDate.Month, oProjectTaskArg.FinishDate.Day, Now.Hour, pDate.Minute, 0).AddHours(1)
                    End If
                End If

                'START DATE
                If sDate < Now() Then oProjectTaskArg.StartDate = Now()
                oProjectTaskArg.StartDate = New DateTime(oProjectTaskArg.StartDate.Year, oProjectTaskArg.StartDate.Month, oProjectTaskArg.StartDate.Day, sDate.Hour, sDate.Minute, 0)
                'if repeat is never and past time then move for current hour+1 and current minutes
                If oProjectTaskArg.Repeat = "0" Then
                    If sDate.Date = Now.Date Then
                        If sDate.TimeOfDay <= Now.TimeOfDay Then oProjectTaskArg.StartDate = New DateTime(oProjectTaskArg.StartDate.Year, oProjectTaskArg.StartDate.Month, oProjectTaskArg.StartDate.Day, Now.Hour, sDate.Minute, 0).AddHours(1)
                    End If
                End If
            End If

            ' A zero server ID makes AddTask treat the copy as a new item rather than an update.
            oProjectTaskArg.ServerTaskID = 0
            ' For example, an item from Monday 09:00 to Wednesday 17:00 (dayDiff 2), whose start
            ' moves to today, ends two days after the new start at 17:00.
            If dayDiff > 0 Then
                Dim rminderDate As Date = DateAdd(DateInterval.Day, dayDiff, oProjectTaskArg.StartDate.Date)
                oProjectTaskArg.FinishDate = New DateTime(rminderDate.Year, rminderDate.Month, rminderDate.Day, oProjectTaskArg.FinishDate.Hour, oProjectTaskArg.FinishDate.Minute, 0)
            End If

            If Not hasTimeInStartDate Then
                oProjectTaskArg.StartDate = New DateTime(oProjectTaskArg.StartDate.Year, oProjectTaskArg.StartDate.Month, oProjectTaskArg.StartDate.Day, 0, 0, 0)
            End If
            If Not hasTimeInFinishDate Then
                oProjectTaskArg.FinishDate = New DateTime(oProjectTaskArg.FinishDate.Year, oProjectTaskArg.FinishDate.Month, oProjectTaskArg.FinishDate.Day, 0, 0, 0)
            End If

            ' For non-meeting events, the stored reminder keeps its day offset from the original
            ' start (the finish where there is no start) and its time of day. For example, a
            ' reminder one day before the start at 08:00 becomes 08:00 one day before the new start.
            If (eventType <> 7) Then 'reminder logic for non-meeting events
                Dim reminderDate As Date = GetReminderTime(OMDB, oProjectTaskArg.Source, serverMeetingID, remoteServerID)
                If reminderDate.Year > 1900 Then
                    dayDiff = DateDiff(DateInterval.Day, sDate, reminderDate)
                    pDate = DateAdd(DateInterval.Day, dayDiff, If(oProjectTaskArg.StartDate.Year > 1900, oProjectTaskArg.StartDate, oProjectTaskArg.FinishDate).Date)
                    oProjectTaskArg.ReminderDate = New DateTime(pDate.Year, pDate.Month, pDate.Day, reminderDate.Hour, reminderDate.Minute, 0)
                End If
            End If

            Dim oTaskArgsJson As String = String.Empty
            Dim userID As Long = UserServices.GetCurrentUserID()
            ' Dates are sent through UTCFormatDate, so date-only values go as "yyyy-MM-dd" and
            ' timed values as ISO 8601; the copied followers travel as TempFollowers text.
            I_SYNC_TASK.AddTask(OTDB, userID, oProjectTaskArg.ServerTaskID, oProjectTaskArg.Source, oProjectTaskArg.TaskName, UTCFormatDate(oProjectTaskArg.StartDate), UTCFormatDate(oProjectTaskArg.FinishDate), oProjectTaskArg.TaskStatusID, oProjectTaskArg.AssigneeID, oProjectTaskArg.TempFollowers, oProjectTaskArg.ProjectID, oProjectTaskArg.ProjectName, oProjectTaskArg.PercentageComplete, oProjectTaskArg.TaskPriority, oProjectTaskArg.Description, Func.CBit(oProjectTaskArg.IsClosed), oTaskArgsJson, oProjectTaskArg.AssigneeName, oProjectTaskArg.GroupChatKey, oProjectTaskArg.AttachmentFiles, oProjectTaskArg.Repeat, oProjectTaskArg.Duration, UTCFormatDate(oProjectTaskArg.ReminderDate), oProjectTaskArg.DuplicateGroupChatKey, oProjectTaskArg.RemoteServerID, 0, oProjectTaskArg.NotifyMessage, "")
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Shared Function ToUserID(data As String) As Long
        Dim userID As Long
        Long.TryParse(data.Split("@")(0), userID)
        Return userID
    End Function
End Class
End Namespace
