''' <summary>Leave rules the calendar's leave form (001 AddMeeting) asks of the leave plug-in.</summary>
Public Module ModLeaveAdmin
    ''' <summary>
    ''' A notify user of an approver's rule can be shown at once when the local user list knows the user and the
    ''' server has not deleted it; any other is asked of the server as a denied user.
    ''' </summary>
    Public Function IsUserLeaveAllowed(approverID As Long, userID As Long) As Boolean
        Dim u = BELREDOR.User.UserServices.GetUser(userID)
        Return u IsNot Nothing AndAlso Not u.IsDeletedUser
    End Function
End Module
