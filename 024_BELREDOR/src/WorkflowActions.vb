Imports System.Net.Http
Imports System.Web.Http
Imports LINQtoCSV
Imports Newtonsoft.Json
Imports BELREDOR.Packet
Imports BELREDOR.ValvaTec.Func

''' <summary>
''' Handles workflow requests that arrive as messages. It dispatches on the "wftype" attribute,
''' writes the result back into the same message with a "success" flag, and sends follower sync
''' notifications through SyncPlugin.
''' </summary>
Public Class WorkflowActions

    ''' <summary>
    ''' Reads the body twice: once as a loose object for field lookups through TaskActions.GetVal,
    ''' and once as WorkflowDateArgs for the two date strings.
    ''' </summary>
    Public Shared Sub Process(u As BELREDOR.OMUser.MUser, c As BELREDOR.OMSockets.XmppConnection, m As BELREDOR.Packet.protocol.client.Message)
        Dim p_ As Object
        Try
            p_ = ToClassObject(Of Object)(m.Body)
            Dim argsDate = ToClassObject(Of WorkflowDateArgs)(m.Body)
            Dim userID As Long
            Dim wfType As String = String.Empty
            Dim syncDate As String = String.Empty
            Dim workflowID As Long
            Dim workflowName = String.Empty
            Dim description = String.Empty
            Dim conditionType = String.Empty
            Dim conditionMessage = String.Empty
            Dim whenType = String.Empty
            Dim startDate = String.Empty
            Dim repeat = String.Empty
            Dim actionType = String.Empty
            Dim actionMessage = String.Empty
            Dim isActive As Boolean = True
            wfType = m.GetAttribute("wftype")
            ' For these three types the handlers read the raw body themselves, so no fields are
            ' extracted and userID stays 0.
            If wfType <> "TESTAPIWORKFLOW" AndAlso wfType <> "ALLWORKFLOWS" AndAlso wfType <> "WORKFLOWDETAILS" Then
                userID = TaskActions.GetVal(p_, "user_id", 0)
                ' A Nothing result from ReplaceUniversalFormat is turned into an empty string, so
                ' the empty-string date defaults in the second overload apply.
                syncDate = ReplaceUniversalFormat(argsDate.sync_date)
                If syncDate Is Nothing Then syncDate = String.Empty
                workflowID = TaskActions.GetVal(p_, "workflow_id", 0)
                workflowName = TaskActions.GetVal(p_, "workflow_name")
                description = TaskActions.GetVal(p_, "description", String.Empty)

                conditionType = TaskActions.GetVal(p_, "condition_type", String.Empty)
                conditionMessage = TaskActions.GetVal(p_, "condition_message", String.Empty)
                whenType = TaskActions.GetVal(p_, "when_type", String.Empty)
                actionType = TaskActions.GetVal(p_, "action_type", String.Empty)
                actionMessage = TaskActions.GetVal(p_, "action_message", String.Empty)

                startDate = ReplaceUniversalFormat(argsDate.start_date)
                If startDate Is Nothing Then startDate = String.Empty
                repeat = TaskActions.GetVal(p_, "repeat", String.Empty)
                ' True is passed as the fallback for "active", matching the initial value of
                ' isActive.
                isActive = TaskActions.GetVal(p_, "active", True)
            End If
            Process(u, c, m, wfType, userID, syncDate, workflowID, workflowName, description, conditionType, conditionMessage, whenType, actionType, startDate, repeat, actionMessage, isActive)
        Catch ex As Exception
            ' An exception here stops the second overload from running, so the sender gets no
            ' reply; the error is only logged.
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the handler for the given type, then sends m back on c with either the result or an
    ''' error. The reply is attempted whether or not the handler succeeded.
    ''' </summary>
    Public Shared Function Process(ByVal u As BELREDOR.OMUser.MUser, ByVal c As BELREDOR.OMSockets.XmppConnection, ByVal m As BELREDOR.Packet.protocol.client.Message, ByVal type As String, ByVal userID As Long, Optional ByVal syncDate As String = "", Optional ByVal workflowID As Long = 0, Optional ByVal workflowName As String = "", Optional ByVal description As String = "", Optional ByVal conditionType As String = "", Optional ByVal conditionMessage As String = "", Optional ByVal whenType As String = "", Optional ByVal actionType As String = "", Optional ByVal startDate As String = "", Optional ByVal repeat As String = "", Optional ByVal actionMessage As String = "", Optional ByVal isActive As Boolean = True) As HttpResponseMessage
        Dim errString As String = String.Empty
        Dim Result As String = String.Empty
        Try
            ' A sync date of 1900-01-01 is used whenever none is supplied.
            Dim _syncDate As New Date(1900, 1, 1)
            Dim _pluginID As String = GetPluginID()
            If Not String.IsNullOrEmpty(syncDate) Then _syncDate = UTCFormatDate(syncDate)
            ' The type is compared case-insensitively. An unknown type leaves Result empty, and
            ' the reply goes out with success "1" and an empty body. A Nothing type throws here
            ' and produces an error reply.
            Select Case type.ToUpper()
                Case "WORKFLOW"
                    Result = CalendarActions.GetWorkflows(userID, _syncDate)
                Case "DELETEDWORKFLOW"
                    ' This branch converts the raw string with ConvertDateString instead of using
                    ' _syncDate, so it supplies its own "1/1/1900" default.
                    If String.IsNullOrEmpty(syncDate) Then
                        syncDate = "1/1/1900"
                    End If
                    Result = CalendarActions.GetDeletedWorkflows(userID, ConvertDateString(syncDate))
                Case "ADDWORKFLOW"
                    If String.IsNullOrEmpty(startDate) Then startDate = "1900-01-01"
                    Result = AddWorkflow(u, c, userID, workflowID, workflowName, description, conditionType, conditionMessage, whenType, actionType, ConvertDateString(startDate), repeat, actionMessage)
                Case "ACTIVEWORKFLOW"
                    Result = UpdateWorkflowActive(u, c, userID, workflowID, isActive)
                Case "DELETEWORKFLOW"
                    Result = DeleteWorkflow(u, c, userID, workflowID)
                Case "TESTAPIWORKFLOW"
                    Result = ProcessTestAPIWorkflow(u, c, m.Body)
                Case "ALLWORKFLOWS"
                    Result = GetAllUsersWorkflows(u, c, m.Body)
                Case "WORKFLOWDETAILS"
                    Result = GetWorkflowDetails(m.Body)
            End Select
        Catch ex As Exception
            ' Any handler failure becomes the message text of the reply instead of propagating.
            errString = ex.Message
        End Try

        Try
            ' Error path: the body is replaced by a serialized WebApiResponse that carries the
            ' message, and "success" is set to "0".
            If Not String.IsNullOrEmpty(errString) Then
                errString = JsonConvert.SerializeObject(New WebApiResponse() With {.message = errString})
                m.SetAttribute("success", "0")
                m.Body = errString
            Else
                ' For every type except WORKFLOW, DELETEWORKFLOW and ALLWORKFLOWS, a plain "true"
                ' result in any letter case is replaced by a serialized empty WebApiResponse. For
                ' example, "True" from ADDWORKFLOW becomes that JSON.
                Select Case type.ToUpper()
                    Case "WORKFLOW", "DELETEWORKFLOW", "ALLWORKFLOWS"
                    Case Else
                        If Result IsNot Nothing AndAlso Result.ToLower() = "true" Then
                            Result = JsonConvert.SerializeObject(New WebApiResponse)
                        End If
                End Select

                m.Body = Result
                m.SetAttribute("success", "1")
            End If
            ' The reply reuses the incoming message object. A Nothing connection throws here, and
            ' the exception is logged.
            c.Send(m)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Function

    Public Shared Function AddWorkflow(ByVal u As BELREDOR.OMUser.MUser, ByVal c As BELREDOR.OMSockets.XmppConnection, ByVal userID As Long, ByVal workflowID As Long, ByVal workflowName As String, ByVal description As String, ByVal conditionType As String, ByVal conditionMessage As String, ByVal whenType As String, ByVal actionType As String, ByVal startDate As Date, ByVal repeat As String, ByVal actionMessage As String) As String
        Dim resp As String
        resp = CalendarActions.AddWorkflow(GetPluginID(), userID, workflowID, workflowName, description, conditionType, conditionMessage, whenType, actionType, startDate, repeat, actionMessage)
        Dim p_ As Object = WebAPIHelper.DeserializeStringToObject(resp)
        Dim _followers As Long = userID
        If workflowID > 0 Then
            _followers = CalendarActions.GetWorkflowCreatedBy(workflowID)
        End If
        ' Only a new workflow tags the sync with "addtask". For example, ID 0 gives "addtask",
        ' while ID 7 gives "" and no wftype attribute is set.
        SyncPlugin(userID, _followers, IIf(workflowID = 0, "addtask", ""))
        If gEnabledWorkflow Then
            ToDoPlugin.ReStart(startDate)
        End If
        Return resp
    End Function

    ''' <summary>
    ''' The creator is looked up before the delete call. That value is passed both to
    ''' CalendarActions.DeleteWorkflow and as the sync recipient. The response echoes the workflow
    ''' ID.
    ''' </summary>
    Public Shared Function DeleteWorkflow(ByVal u As BELREDOR.OMUser.MUser, ByVal c As BELREDOR.OMSockets.XmppConnection, ByVal userID As Long, ByVal workflowID As Long) As String
        Dim resp As New WebApiWorkflowDeleteResponse
        Dim pluginID As String = GetPluginID()
        Dim _followers As Long = CalendarActions.GetWorkflowCreatedBy(workflowID)
        CalendarActions.DeleteWorkflow(pluginID, _followers, workflowID)
        resp.workflow_id = workflowID
        SyncPlugin(userID, _followers)
        Return JsonConvert.SerializeObject(resp)
    End Function

    Public Shared Function UpdateWorkflowActive(ByVal u As BELREDOR.OMUser.MUser, ByVal c As BELREDOR.OMSockets.XmppConnection, ByVal userID As Long, ByVal workflowID As Long, ByVal isActive As Boolean) As String
        Dim resp As New WebApiResponse
        CalendarActions.UpdateWorkflowActive(userID, workflowID, isActive)

        Dim sessionID As String = String.Empty
        If c IsNot Nothing Then
            sessionID = c.SessionId
        End If

        Dim _followers As Long = CalendarActions.GetWorkflowCreatedBy(workflowID)
        SyncPlugin(userID, _followers, sessionId:=sessionID)
        If gEnabledWorkflow Then
            ToDoPlugin.ReStart(New Date(1900, 1, 1))
        End If
        Return JsonConvert.SerializeObject(resp)
    End Function

    ''' <summary>
    ''' Writes and syncs only if the stored error or the new one is non-empty. For example, stored
    ''' "x" with new "" clears the stored error and notifies the user, while stored "" with new ""
    ''' does nothing.
    ''' </summary>
    Public Shared Sub UpdateWorkflowErrorMessage(ByVal userID As Long, ByVal workflowID As Long, ByVal errorMessage As String)
        Dim w As New OutputCalendar.OTWorkflow
        Dim updateError = w.GetErrorMessage(workflowID)

        If Not String.IsNullOrEmpty(updateError) OrElse Not String.IsNullOrEmpty(errorMessage) Then
            CalendarActions.UpdateWorkflowErrorMessage(workflowID, errorMessage)
            SyncPlugin(userID, userID)
        End If
    End Sub

    ''' <summary>
    ''' Builds a headline message from "fromID@gASKEY" carrying the plugin ID, mt 13, cmd 116 and
    ''' the recipients, and feeds it to MessageHandler.ProcessElement with no user or connection.
    ''' Long follower IDs convert implicitly, so 42 becomes "42". Commas become semicolons, so "3,4"
    ''' becomes "3;4".
    ''' </summary>
    Public Shared Sub SyncPlugin(ByVal fromID As Long, ByVal followers As String, Optional ByVal wfType As String = "", Optional ByVal sessionId As String = "")
        Try
            Dim f As Jid = CreateJID(String.Format("{0}@{1}", fromID, gASKEY))
            Dim _msg As New protocol.client.Message
            _msg.From = f
            _msg.Type = protocol.client.MessageType.headline
            _msg.SetAttribute("pluginid", GetPluginID())
            _msg.SetAttribute("mt", 13)
            _msg.SetAttribute("cmd", 116)
            _msg.SetAttribute("dest", followers.Replace(",", ";"))
            If Not String.IsNullOrEmpty(wfType) Then _msg.SetAttribute("wftype", wfType)
            If Not String.IsNullOrEmpty(sessionId) Then _msg.SetAttribute("esid", sessionId)
            MessageHandler.ProcessElement(Nothing, Nothing, _msg)
        Catch ex As Exception
            AppendFile("*** Error in LogNotes: ", ex)
        End Try
    End Sub

    Public Shared Function ProcessTestAPIWorkflow(ByVal u As BELREDOR.OMUser.MUser, ByVal c As BELREDOR.OMSockets.XmppConnection, ByVal apiDetails As String) As String
        Dim resp As New WebApiResponse
        Dim errMsg = String.Empty
        ' Evaluates an "API" condition for the requesting user against the raw body. On failure
        ' the reply carries the condition's message, or "Result Failed!" if it gave none; on
        ' success it carries an empty WebApiResponse.
        If Not ToDoPlugin.CheckWorkflowCondition(u.User_Id, "API", apiDetails, errMsg) Then
            If String.IsNullOrEmpty(errMsg) Then errMsg = "Result Failed!"
            resp.message = errMsg
        End If
        Return JsonConvert.SerializeObject(resp)
    End Function

    ''' <summary>
    ''' The body is a WorkflowDetails request giving department, search value, page index and page
    ''' count. The same object is returned with Workflows filled in, so the request fields are
    ''' echoed back.
    ''' </summary>
    Public Shared Function GetAllUsersWorkflows(ByVal u As BELREDOR.OMUser.MUser, ByVal c As BELREDOR.OMSockets.XmppConnection, ByVal details As String) As String
        Dim Result As String

        Try
            Dim args = ToClassObject(Of WorkflowDetails)(details)
            Dim w As New OutputCalendar.OTWorkflow
            Dim _user() As BELREDOR.CALTANIA.DTO.User
            ' _user is handed to GetDepartmentUsers and then to GetAllWorkflows alongside the
            ' returned user IDs.
            Dim listUsers() As Long = ReportActions.GetDepartmentUsers(gLS.GetUser(u.User_Id), _user, args.Department, True)
            Dim workflows As List(Of OutputCalendar.OTWorkflowArgs)
            workflows = w.GetAllWorkflows(_user, listUsers, args.SValue, args.PIndex, args.PCount)
            If workflows IsNot Nothing AndAlso workflows.Count > 0 Then
                ' is_active is encoded as -1 for active and 0 for inactive. When no workflows are
                ' found, Workflows keeps whatever the request carried.
                args.Workflows = (From wf In workflows Select New OutputCalendar.LimitedWorkflowArgs With {.workflow_id = wf.WorkflowID, .workflow_name = wf.WorkflowName, .condition_type = wf.ConditionType, .when_type = wf.WhenType, .action_type = wf.ActionType, .action_message = wf.ActionMessage, .start_date = UTCFormatDate3(wf.StartDate), .repeat = wf.Repeat, .is_active = IIf(wf.IsActive, -1, 0), .user_name = wf.CreatorName, .error_message = wf.ErrorMessage}).ToList()
            End If

            Result = JsonConvert.SerializeObject(args)
        Catch ex As Exception
            AppendFile(ex)
            ' Rethrowing lets the second Process overload turn the failure into a "success" "0"
            ' reply after logging.
            Throw
        End Try
        Return Result
    End Function

    Public Shared Function GetWorkflowDetails(ByVal details As String) As String
        Dim Result As String
        Try
            Dim Workflow As New OutputCalendar.OTWorkflow
            Dim workflowID As Long
            ' The body is expected to be a bare workflow ID; text that does not parse leaves the
            ' ID at 0.
            Long.TryParse(details, workflowID)
            Dim argsData As OutputCalendar.OTWorkflowArgs = Workflow.GetWorkflow(workflowID)

            Dim _followers As List(Of OutputCalendar.OTWorkflowUserArgs)
            Result = WebAPIHelper.SerializeObjectToString(CalendarActions.AssignWorkflowArgs(argsData, _followers))

        Catch ex As Exception
            AppendFile(ex)
            Throw
        End Try
        Return Result
    End Function

    Public Shared Function GetPluginID() As String
        ' The plugin ID is resolved by the fixed key "BELREDOR.Workflow", and every workflow call
        ' and sync message uses it.
        Return modCommon.GetPluginID("BELREDOR.Workflow")
    End Function

End Class
