Imports System.Net
Imports BELREDOR.Common

Partial Public Class AddMeeting
    ''' <summary>
    ''' Shows the read-only view of the opened event (title, time, description, creator and
    ''' approver) in the page's event_display box, with the edit icon when directModify allows it.
    ''' evName and evTime replace the stored title and time when given.
    ''' </summary>
    Private Sub ShowEventDisplay(ByVal directModify As Boolean, ByVal evName As String, ByVal evTime As String)
        Try
            If _eventArg Is Nothing Then Exit Sub
            If String.IsNullOrEmpty(evName) Then evName = _eventArg.TaskName
            If String.IsNullOrEmpty(evTime) Then
                evTime = ReminderActions.GetTimeFirstDateFormat(_eventArg.StartDate)
                If _eventArg.FinishDate.Year > 1900 AndAlso _eventArg.FinishDate <> _eventArg.StartDate Then
                    evTime &= " - " & ReminderActions.GetTimeFirstDateFormat(_eventArg.FinishDate)
                End If
            End If
            Dim html As New System.Text.StringBuilder
            html.Append("<div id='calendar-display-view' class='calendar-display-view'>")
            html.AppendFormat("<div class='ev-title'>{0}</div>", WebUtility.HtmlEncode(evName))
            html.AppendFormat("<div class='ev-when'>{0}</div>", WebUtility.HtmlEncode(evTime))
            If Not String.IsNullOrEmpty(_eventArg.Description) Then
                html.AppendFormat("<div class='ev-detail white-space-pre'>{0}</div>", WebUtility.HtmlEncode(_eventArg.Description))
            End If
            If _eventArg.CreatedBy > 0 Then html.AppendFormat("<div class='ev-who'>{0}</div>", GetUserHtml(_eventArg.CreatedBy, "clear-margin-left"))
            If _eventArg.AssigneeID > 0 AndAlso _eventArg.AssigneeID <> _eventArg.CreatedBy Then
                html.AppendFormat("<div class='ev-who'>{0}</div>", GetUserHtml(_eventArg.AssigneeID, "clear-margin-left"))
            End If
            ' A task's notes hold its activity (submitted, approved, rejected, with the comments).
            If _reminderType = ModRemind.ReminderType.Task Then html.Append(GetActivityHtml(_eventArg.Notes))
            html.Append("</div>")
            SetHeaderTitle()
            webMeeting.Document.InvokeScript("seteventdisplayhtml", New String() {html.ToString()})
            webMeeting.Document.InvokeScript("toggleeventdisplay", New String() {"1"})
            ToggleEditEventIcon(directModify)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
