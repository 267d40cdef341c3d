Imports BELREDOR.Packet
Imports System.Text
''' <summary>
''' Builds the reply to a user-sync request, which lists users as text filtered by a date taken from
''' the message body.
''' </summary>
Public Class CSSyncUsersAction
    Public Shared Sub RequestUsersFromApplicationServer(aServer As ApplicationServer, m As protocol.client.Message)
        Try
            Dim lastModified As Date = #1900-01-01#
            Dim bodyDate As Date

            ' An empty or unparsable body keeps the fixed default date. A parsed value is
            ' converted to local time and cut to the start of its day, so any time of day in the
            ' request is ignored.
            If Not String.IsNullOrEmpty(m.Body) AndAlso Date.TryParse(m.Body, bodyDate) Then
                lastModified = bodyDate.ToLocalTime.Date
            End If

            Dim userList As BELREDOR.CALTANIA.DTO.User() = gLS.GetUserList(lastModified)
            Dim sb As New StringBuilder
            ' Each user becomes one record of seven "^"-separated fields ended by a line feed, so
            ' reordering these appends changes what each field position means to the receiver.
            For Each u As BELREDOR.CALTANIA.DTO.User In userList
                sb.Append(u.DisplayName).Append("^")
                sb.Append(u.GroupName).Append("^")
                sb.Append(u.Email).Append("^")
                sb.Append(u.MobilePhone).Append("^")
                sb.Append(u.Role).Append("^")
                sb.Append(u.LoginName).Append("^")
                sb.Append(u.Password).Append(vbLf)
            Next

            ' Drops the last record's trailing line feed. With no users the body stays empty.
            If sb.Length > 0 Then
                sb.Remove(sb.Length - 1, 1)
            End If

            Dim m2 As New protocol.client.Message
            m2.Type = protocol.client.MessageType.Response
            m2.SetAttribute("mt", 5)
            m2.SetAttribute("cmd", 85)
            m2.Body = sb.ToString
            aServer.Send(m2)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub
End Class
