#Region "USING"

Imports BELREDOR
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.ValvaTec.Commands
Imports BELREDOR.Packet.protocol.xControls
Imports System.Text
Imports BELREDOR.Logic

#End Region

Namespace BELREDOR.VelneLix
    ''' <summary>
    ''' Synchronises users with the contact server in both directions. It requests users, imports
    ''' the contact server's reply into gLS, and answers the server's requests with local users
    ''' changed since a given day.
    ''' </summary>
    Public Class SyncUsersAction

#Region "PUBLIC"

        Public Shared Sub RequestUsersToContactServer()
            Try
                ' The "SU" setting is sent as the request body; a missing setting becomes an empty
                ' body.
                Dim sSettings As String = BELREDOR.VelneLix.SettingsHelper.GetSettingValue("SU")
                If sSettings Is Nothing Then sSettings = String.Empty
                Dim Message As BELREDOR.Packet.protocol.client.Message = New BELREDOR.Packet.protocol.client.Message()
                Message.Type = BELREDOR.Packet.protocol.client.MessageType.admin
                'Request to sync user < mt = "5" cmd = "84" > < body />
                Message.SetAttribute("mt", MESSAGE_TYPE.SYSTEM_COMMAND)
                Message.SetAttribute("cmd", CAD.SYNC_USER)
                Message.Body = sSettings
                modCommon.gCSCon.SendToCS(Message)
            Catch ex As Exception
                BELREDOR.ValvaTec.Func.AppendFile(ex)
            End Try
        End Sub

        Public Shared Sub ResponseUsersFromContactServer(ByVal m As client.Message)
            Try
                Dim arrUsers, arrUser As String()
                ' One user per LF-separated line, with fields separated by ^ in SyncUserDetail
                ' order, for example "Ann^Sales^a@x^555^admin^ann^pw".
                arrUsers = m.Body.Split(CChar(vbLf))
                Dim tUser As BELREDOR.CALTANIA.DTO.User

                Dim intCompanyID As Long = modCommon.gCOMPANYID
                For Each item As String In arrUsers
                    ' Each line needs all seven fields. A shorter line raises an exception that
                    ' ends the import at that line, because the only catch is outside the loop.
                    arrUser = item.Split("^"c)
                    tUser = New BELREDOR.CALTANIA.DTO.User()
                    tUser.CompanyID = intCompanyID
                    tUser.LoginName = arrUser(CInt(SyncUserDetail.LoginName))
                    ' An existing user is loaded so stored values not carried in the line are
                    ' kept. Otherwise only CompanyID and LoginName are set on a new DTO.
                    If modCommon.gLS.CheckUserNameExists(tUser.LoginName) Then
                        tUser = modCommon.gLS.GetUser(tUser.LoginName)
                    End If

                    ' Lines with an empty login name are skipped.
                    If Not String.IsNullOrEmpty(tUser.LoginName) Then
                        tUser.Active = True
                        tUser.DisplayName = arrUser(CInt(SyncUserDetail.DisplayName))
                        If String.IsNullOrEmpty(tUser.DisplayName) Then tUser.DisplayName = tUser.LoginName
                        ' A blank group becomes "Others", so the GroupName test below always
                        ' passes and every imported user ends up in a group.
                        If String.IsNullOrEmpty(arrUser(CInt(SyncUserDetail.GroupName))) Then arrUser(CInt(SyncUserDetail.GroupName)) = "Others"
                        tUser.GroupName = arrUser(CInt(SyncUserDetail.GroupName))
                        tUser.Gender = String.Empty
                        tUser.Email = arrUser(CInt(SyncUserDetail.Email))
                        tUser.Role = arrUser(CInt(SyncUserDetail.Role))
                        tUser.Password = arrUser(CInt(SyncUserDetail.Password))
                        tUser.MobilePhone = arrUser(CInt(SyncUserDetail.MobilePhone))

                        If Not String.IsNullOrEmpty(tUser.GroupName) Then
                            Dim tGroup As BELREDOR.CALTANIA.DTO.Group = modCommon.gLS.GetGroup(intCompanyID, tUser.GroupName)
                            If tGroup IsNot Nothing Then
                                tUser.GroupId = tGroup.GroupID
                            Else
                                ' An unknown group is created with GroupID 0, and the ID returned
                                ' by AddGroup is assigned to the user.
                                tGroup = New BELREDOR.CALTANIA.DTO.Group()
                                tGroup.GroupID = 0
                                tGroup.CompanyID = intCompanyID
                                tGroup.GroupName = tUser.GroupName
                                tUser.GroupId = modCommon.gLS.AddGroup(tGroup)
                            End If
                        End If

                        ' Existence is checked again here instead of reusing the earlier result.
                        If Not modCommon.gLS.CheckUserNameExists(tUser.LoginName) Then
                            tUser.CreatedDate = Now
                            ' A new user whose email is already taken is added with an empty
                            ' email. Existing users use the overload that also takes their login
                            ' name.
                            If modCommon.gLS.CheckEmailExists(tUser.Email) Then
                                tUser.Email = String.Empty
                            End If
                            modCommon.gLS.AddUser(tUser)
                        Else
                            If modCommon.gLS.CheckEmailExists(tUser.LoginName, tUser.Email) Then
                                tUser.Email = String.Empty
                            End If
                            modCommon.gLS.UpdateUser(tUser, True)
                        End If
                    End If
                Next
            Catch ex As Exception
                BELREDOR.ValvaTec.Func.AppendFile(ex)
            End Try
        End Sub

        Public Shared Sub SendUsersToContactServer(ByVal m As client.Message)
            Try
                ' If the body is empty or not a date, the cutoff stays at 1900-01-01, which in
                ' practice selects all users.
                Dim dtLastUpdate As Date = New Date(1900, 1, 1)
                Dim dtBody As Date
                If Not String.IsNullOrEmpty(m.Body) AndAlso Date.TryParse(m.Body, dtBody) Then
                    ' The parsed time is converted to local time and then truncated to midnight,
                    ' so the whole starting day is included.
                    dtLastUpdate = dtBody.ToLocalTime()
                    dtLastUpdate = dtLastUpdate.Date
                End If
                Dim users As BELREDOR.CALTANIA.DTO.User() = modCommon.gLS.GetUserList(dtLastUpdate)
                Dim sb As StringBuilder = New StringBuilder()
                For Each user As BELREDOR.CALTANIA.DTO.User In users
                    ' This field order matches SyncUserDetail (DisplayName 0 through Password 6),
                    ' which is the same layout ResponseUsersFromContactServer parses.
                    sb.Append(user.DisplayName).Append("^")
                    sb.Append(user.GroupName).Append("^")
                    sb.Append(user.Email).Append("^")
                    sb.Append(user.MobilePhone).Append("^")
                    sb.Append(user.Role).Append("^")
                    sb.Append(user.LoginName).Append("^")
                    sb.Append(user.Password).Append(vbLf)
                Next
                ' Drops the trailing line feed. An empty user list gives an empty body.
                If sb.Length > 0 Then sb.Remove(sb.Length - 1, 1)
                Dim Message As BELREDOR.Packet.protocol.client.Message = New BELREDOR.Packet.protocol.client.Message()
                Message.Type = BELREDOR.Packet.protocol.client.MessageType.admin
                'Response to sync user < mt = "5" cmd = "85" > < body />
                Message.SetAttribute("mt", MESSAGE_TYPE.SYSTEM_COMMAND)
                Message.SetAttribute("cmd", CAD.RES_SYNC_USER)
                Message.Body = sb.ToString()
                modCommon.gCSCon.SendToCS(Message)
            Catch ex As Exception
                BELREDOR.ValvaTec.Func.AppendFile(ex)
            End Try
        End Sub

#End Region

#Region "ENUMERATION"

        ''' <summary>
        ''' Positions of the fields within one ^-separated user line, shared by the sending and
        ''' parsing sides.
        ''' </summary>
        Public Enum SyncUserDetail
            DisplayName = 0
            GroupName = 1
            Email = 2
            MobilePhone = 3
            Role = 4
            LoginName = 5
            Password = 6
        End Enum

#End Region

    End Class
End Namespace
