Imports TaskActions
Imports BELREDOR.CALTANIA.DTO
Imports Newtonsoft.Json

Partial Public Class ToDoPlugin
  ''' <summary>
  ''' Runs one due workflow (a Notes of ConvertWorkflowToReminder, passed as the thread-pool state): when its condition
  ''' (Arg3, with Arg4 as condition message) holds, the OFFLINEUSERS and LEAVEREPORT conditions send their file to the
  ''' action users ("users" of the action message in Description). The condition's error is stored on the workflow and
  ''' the repeat date is cleared.
  ''' </summary>
  Private Shared Sub SendWorkflowNotification(ByVal state As Object)
    Dim reminder As Notes = CType(state, Notes)
    Try
      Dim errorMessage As String = String.Empty
      Dim actionUsers As String = GetVal(JsonConvert.DeserializeObject(Of Object)(reminder.Description), "users")
      If CheckWorkflowCondition(reminder.UserID, reminder.Arg3, reminder.Arg4, errorMessage) Then
        Select Case reminder.Arg3
          Case "OFFLINEUSERS"
            SendOfflineUsersAsFile(reminder.UserID, reminder.Arg4, actionUsers)
          Case "LEAVEREPORT"
            SendLeaveReportAsFile(reminder, reminder.UserID, reminder.Arg4, actionUsers)
        End Select
      End If
      WorkflowActions.UpdateWorkflowErrorMessage(reminder.UserID, reminder.NoteID, errorMessage)
      UpdateWorkflowRepeatDate(reminder)
    Catch ex As Exception
      AppendFile(ex)
    End Try
  End Sub
End Class
