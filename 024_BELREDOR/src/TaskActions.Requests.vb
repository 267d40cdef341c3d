Imports BELREDOR.OMSockets

Partial Public Class TaskActions
    ''' <summary>
    ''' Runs one request of the plug-ins' task sync (020 BuiltInTaskSocketSync: mt 5, cmd 118, "tasktype") and answers on
    ''' the same message with its "success" and "source", as 021 TaskSyncActions.ProcessMessage reads the answer.
    ''' </summary>
    Public Shared Sub Process(u As BELREDOR.OMUser.MUser, c As XmppConnection, m As BELREDOR.Packet.protocol.client.Message,
            tasktype As String, userid As Long, source As String, date_created As String, arg1 As String, arg2 As String,
            taskid As Long, taskname As String, startdate As String, finishdate As String, taskstatusid As Long, assigneeid As Long,
            followers As String, projectid As Long, projectname As String, percentagecomplete As Short, taskpriority As Short, description As String,
            isclosed As Short, assigneename As String, groupchatkey As String, attachmentFiles As String, username As String, password As String, repeat As String,
            duration As Long, duplicategroupchatkey As String, taskmode As String, taskkey As String, bRemote As Boolean, createdby As Long, notifyMsg As String, notes As String)
        Dim result As String = String.Empty
        Dim success As Boolean = True
        Dim pluginID As String = GetPluginID(source)
        Try
            Dim syncDate As Date = #1/1/1900#
            If Not String.IsNullOrEmpty(date_created) Then syncDate = UTCFormatDate(date_created)
            Select Case tasktype
                Case "TASK"
                    result = CalendarActions.GetOTTasks(pluginID, userid, source, syncDate, Nothing, "", bRemote)
                Case "PROJECT"
                    result = CalendarActions.GetOTProjects(pluginID, userid, source, syncDate)
                Case "DELETEDTASK"
                    result = CalendarActions.GetDeletedTasks(pluginID, userid, source, syncDate)
                Case "ADDTASK"
                    If String.IsNullOrEmpty(startdate) Then startdate = "1900-01-01"
                    If String.IsNullOrEmpty(finishdate) Then finishdate = "1900-01-01"
                    result = AddTask(userid, taskid, taskname, UTCFormatDate(startdate), UTCFormatDate(finishdate), taskstatusid, assigneeid, followers,
                                     projectid, projectname, percentagecomplete, taskpriority, description, isclosed, source, assigneename, groupchatkey,
                                     attachmentFiles, repeat, duration, "", duplicategroupchatkey, createdby, notifyMsg, False, m.Id)
                Case "UPDATETASKSTATUS"
                    success = UpdateTaskStatus(userid, taskid, source, taskstatusid, isclosed, projectid, c, notes)
                    ' The plug-ins match this answer to their pending status change by the task id (021 Actions.OnUpdateTaskStatusResponse, 001 MeetingSyncActions).
                    m.Id = CStr(taskid)
                Case "UPDATESORTORDER"
                    success = UpdateTaskSortOrder(userid, taskid, source, arg1, projectid)
                Case "DELETETASK"
                    result = DeleteTask(CStr(userid), CStr(taskid), source, projectid, groupchatkey)
                Case "SIGNIN"
                    result = CalendarActions.SigninOTUser(pluginID, userid, CLng(Val(arg1)), arg2)
                Case "SIGNOUT"
                    result = CalendarActions.SignoutOTUser(pluginID, userid)
                Case "SYNCOT"
                    SyncPlugin(userid, followers, source, projectname, arg1)
                Case "OTMAPUSERS"
                    result = CalendarActions.GetOTMapUsers(pluginID, userid, arg1)
                Case "OTTOOMMAPUSERS"
                    result = CalendarActions.GetOTOMMapUsers(pluginID, userid, arg1)
            End Select
        Catch ex As Exception
            success = False
            result = ex.Message
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
        m.Body = result
        m.SetAttribute("success", If(success, "1", "0"))
        m.SetAttribute("source", source)
        m.Swap()
        c.Send(m)
    End Sub
End Class
