' The workflow tasks of the task table (om_project_task rows with is_workflow set); caller: 001 ReminderActions.DeleteFinishedMeetings.
Namespace Global.BELREDOR
    Public Class OTWorkflow
        ''' <summary>Deletes the closed workflow tasks that finished more than days ago.</summary>
        Public Sub DeleteFinishedWorkflows(OTDB As OTDatabase, days As Integer)
            OTDB.ExecuteWith("delete from om_project_task where is_workflow=1 and is_closed=1 and finish_date>'1900-01-02' and substr(finish_date,1,10)<@p0", DbCommon.ConvertDate(Now.AddDays(-days)))
        End Sub
    End Class
End Namespace
