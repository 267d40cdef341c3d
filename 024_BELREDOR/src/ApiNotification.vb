Imports BELREDOR.ValvaTec

Public Class ApiNotification

    ''' <summary>
    ''' Builds one notification as nested divs whose class names (notify_container, notify,
    ''' nickname, msg_time, sep, msg_body) match rules in the chat-room log stylesheet of
    ''' ChatRoomsController. The name, message and color text go into the markup unchanged.
    ''' </summary>
    Public Shared Function GetNotificationMessage(displayName As String, displayDate As DateTime, message As String, color As String, Optional dvID As String = "", Optional displayTime As Boolean = True) As String
        Dim bkcolor As String = String.Empty
        If Not String.IsNullOrEmpty(color) Then
            bkcolor = String.Format("background-color:{0}", color)
        End If
        ' An empty dvID leaves the outer div without an id attribute; a value such as "n1" becomes
        ' " id='n1' ".
        If Not String.IsNullOrEmpty(dvID) Then
            dvID = String.Format(" id='{0}' ", dvID)
        End If
        Return "<div " + dvID + " class='notify_container' >" +
               "<div class='notify' style='" + bkcolor + "'>" &
               IIf(String.IsNullOrEmpty(displayName), "", "<span class='nickname'>" & displayName & ": </span>") &
               "<div class='msg_time'>" & IIf(displayTime, ToFullDateTimeFormat(displayDate), "") &
               ("</div>" + "<div class='sep'></div><div class='msg_body'>" + message + "</div></div></div><br />")
    End Function
End Class
