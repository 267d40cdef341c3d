Imports Newtonsoft.Json

''' <summary>
''' CAD.UserCalendar: the other calendars a user shows (OutputCalendar.UserCalendarSettings, kept as JSON in
''' om_user_calendar). Modes as the calendar client reads them: LIST answers the stored list,
''' ADD stores the calendar of the body (a UserCalendarDetailArgs), ACTIVE its shown flag, DELETE removes the calendar
''' whose key is the message id, SETTINGS the user's own settings of the body (a UserCalendarMySettings: the iCal link,
''' its events and the leave-accept notice, the departments, the calendar type); ADD, ACTIVE, DELETE and SETTINGS are echoed back.
''' </summary>
Public NotInheritable Class UserCalendarActions

    Public Shared Sub Process(CUser As BELREDOR.OMUser.User, c As BELREDOR.OMSockets.XmppConnection, msg As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim db As New OutputCalendar.OMUserCalendar()
            Dim stored As OutputCalendar.OMUserCalendarArgs = db.GetUserCalendarByUserID(CUser.User_Id)
            Dim settings As OutputCalendar.UserCalendarSettings = Nothing
            If stored IsNot Nothing AndAlso Not String.IsNullOrEmpty(stored.Value) Then settings = ToClassObject(Of OutputCalendar.UserCalendarSettings)(stored.Value)
            If settings Is Nothing Then settings = New OutputCalendar.UserCalendarSettings

            Select Case msg.GetAttribute("mode")
                Case "LIST"
                    msg.Body = JsonConvert.SerializeObject(settings)
                Case "ADD"
                    Dim cal As OutputCalendar.UserCalendarDetailArgs = ToClassObject(Of OutputCalendar.UserCalendarDetailArgs)(msg.Body)
                    If cal Is Nothing Then Return
                    settings.Calendars.RemoveAll(Function(x) x.Key = cal.Key)
                    settings.Calendars.Add(cal)
                    Save(db, stored, CUser.User_Id, settings)
                Case "ACTIVE"
                    Dim cal As OutputCalendar.UserCalendarDetailArgs = ToClassObject(Of OutputCalendar.UserCalendarDetailArgs)(msg.Body)
                    Dim shown = settings.Calendars.FirstOrDefault(Function(x) cal IsNot Nothing AndAlso x.Key = cal.Key)
                    If shown Is Nothing Then Return
                    shown.IsActive = cal.IsActive
                    Save(db, stored, CUser.User_Id, settings)
                Case "DELETE"
                    settings.Calendars.RemoveAll(Function(x) x.Key = msg.Id)
                    Save(db, stored, CUser.User_Id, settings)
                Case "SETTINGS"
                    Dim mine As OutputCalendar.UserCalendarMySettings = ToClassObject(Of OutputCalendar.UserCalendarMySettings)(msg.Body)
                    If mine Is Nothing Then Return
                    settings.ICal = mine.ICal
                    settings.Departments = mine.Departments
                    settings.CalendarType = mine.CalendarType
                    Save(db, stored, CUser.User_Id, settings)
                Case Else
                    Return
            End Select
            msg.Swap()
            c.Send(msg)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Private Shared Sub Save(db As OutputCalendar.OMUserCalendar, stored As OutputCalendar.OMUserCalendarArgs, userID As Long, settings As OutputCalendar.UserCalendarSettings)
        db.AddUserCalendar(New OutputCalendar.OMUserCalendarArgs With {.CalendarID = If(stored Is Nothing, 0, stored.CalendarID), .UserID = userID, .Value = JsonConvert.SerializeObject(settings)})
    End Sub
End Class
