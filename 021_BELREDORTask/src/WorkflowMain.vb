Namespace Global.BELREDOR.Workflow
    ''' <summary>
    ''' The task list's workflow window (Actions.OpenWorkflow), which no folder holds: the workflows stored in the
    ''' task database (om_workflow) with their trigger, action and state.
    ''' </summary>
    Public Class WorkflowMain
        Inherits Form

        Private ReadOnly _grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}

        Public Sub New()
            Text = "Workflow"
            Size = New Size(640, 400)
            Controls.Add(_grid)
            _grid.DataSource = Global.BELREDOR.Task.ModCommon.OTDB.SelectWith("select workflow_name as Name, when_type as [When], condition_type as Condition, action_type as Action, case when is_active=1 then 'Yes' else 'No' end as Active from om_workflow order by workflow_name")
        End Sub

        Public Sub SetMeActive()
            If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
            Activate()
        End Sub

        Public Sub CloseMe()
            Close()
        End Sub
    End Class
End Namespace
