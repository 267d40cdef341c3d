' Handles three client requests about custom groups for the sending user: saving groups, changing
' group members, and sending the groups back. AddCustomGroup and AddCustomGroupUsers read a body
' of records separated by ";", with fields separated by "||" and lists inside a field separated by
' ",". They save the records through gLS, then clear the body, call Swap on the same message and
' send it back as the reply. CustomGroupRequest compares the client's updateddate and refreshdate
' attributes with the dates stored on the company user. It builds a new reply holding the groups
' changed since the client's date and, on a full refresh, the IDs of all the user's groups.
' Exceptions are logged to file and not rethrown.
Imports System.Text
Imports BELREDOR.OMUser


Public Class CustomGroupActions

    ''' <summary>
    ''' Each record reads "id||name||default||userIDs||groupNames||chatroomKeys", and trailing
    ''' fields may be left off. A record with no users, group names or chatroom keys deletes the
    ''' group; any other record saves the group and adds its members. For example, "0||Team||1||5,7"
    ''' saves a default group named Team with users 5 and 7.
    ''' </summary>
    Public Shared Sub AddCustomGroup(ByVal user As User, ByVal companyID As Long, ByVal msg As BELREDOR.Packet.protocol.client.Message)
        Try
            ' The acting user ID comes from the message's From address, not from the user
            ' parameter, and every lookup and save below uses it.
            Dim userID As Long = CType(msg, BELREDOR.Packet.protocol.XElement).From.User
            Dim strArray As String()
            Dim groupName, userIDs, chatroomKeys, groupNameAssignment As String
            Dim strArray2, strArray3, strArray4 As String()
            Dim customGroup As BELREDOR.CALTANIA.DTO.CustomGroup
            Dim customGroupUsers As List(Of BELREDOR.CALTANIA.DTO.CustomGroupUser)
            Dim length As Short
            Dim isDefault As Boolean
            Dim customGroupID As Long
            ' The owned groups are loaded once, before the loop. A group created by an earlier
            ' record in the same body is not in this list, so a later record that names its new ID
            ' is saved as another new group.
            Dim ownedGroups As List(Of BELREDOR.CALTANIA.DTO.CustomGroup) = gLS.GetAllCustomGroups(companyID, userID)

            For Each str As String In Split(msg.Body, ";")
                ' These values are reset for each record so that a short record does not inherit
                ' fields from the record before it.
                groupName = String.Empty
                userIDs = String.Empty
                chatroomKeys = String.Empty
                groupNameAssignment = String.Empty
                isDefault = False
                strArray = Split(str, "||")
                length = CType(strArray.Length, Short)
                ' If the ID text does not parse, TryParse sets customGroupID to 0.
                Long.TryParse(strArray(0), customGroupID)
                ' An ID that is not one of the user's own groups is saved as a new group, so
                ' another user's group is never changed or emptied.
                If ownedGroups Is Nothing OrElse Not ownedGroups.Any(Function(g) g.CustomGroupID = customGroupID) Then customGroupID = 0
                ' The nested checks read only the fields that are present. For example,
                ' "12||Friends" has length 2, which leaves every list empty, so the record goes to
                ' the delete branch.
                If length > 1 Then
                    groupName = strArray(1)
                    If length > 2 Then
                        ' Only the exact text "1" marks the group as default.
                        isDefault = strArray(2).Equals("1")
                        If length > 3 Then
                            userIDs = strArray(3)
                            If length > 4 Then
                                groupNameAssignment = strArray(4)
                                If length > 5 Then
                                    chatroomKeys = strArray(5)
                                End If
                            End If
                        End If
                    End If
                End If

                If String.IsNullOrEmpty(userIDs) AndAlso String.IsNullOrEmpty(groupNameAssignment) AndAlso String.IsNullOrEmpty(chatroomKeys) Then
                    gLS.DeleteCustomGroup(companyID, customGroupID, userID)
                Else
                    customGroup = New BELREDOR.CALTANIA.DTO.CustomGroup()

                    customGroup.CustomGroupID = customGroupID
                    customGroup.CustomGroupName = groupName
                    customGroup.UpdatedDate = Now
                    customGroup.UserID = userID
                    customGroup.CompanyID = companyID
                    customGroup.IsDefault = isDefault

                    ' The ID returned by the save is used for the member rows, so a group that was
                    ' just created gets members under its new ID.
                    customGroupID = gLS.AddCustomGroup(customGroup)

                    ' The arrays are cleared so that a record with an empty list does not reuse
                    ' the split from the previous record.
                    strArray2 = Nothing
                    strArray3 = Nothing
                    strArray4 = Nothing

                    If Not String.IsNullOrEmpty(userIDs) Then
                        strArray2 = Split(userIDs, ",")
                    End If
                    If Not String.IsNullOrEmpty(groupNameAssignment) Then
                        strArray3 = Split(groupNameAssignment, ",")
                    End If
                    If Not String.IsNullOrEmpty(chatroomKeys) Then
                        strArray4 = Split(chatroomKeys, ",")
                    End If

                    customGroupUsers = New List(Of BELREDOR.CALTANIA.DTO.CustomGroupUser)

                    ' Each user ID, group name and chatroom key becomes its own active member row
                    ' with only that one field set. If a user ID is not numeric, CLng throws. That
                    ' ends the whole request in the catch, so earlier records stay saved and no
                    ' reply is sent.
                    If strArray2 IsNot Nothing Then
                        customGroupUsers.AddRange(strArray2.Select(Function(u) New BELREDOR.CALTANIA.DTO.CustomGroupUser() With {.CustomGroupID = customGroupID, .UserID = CLng(u), .IsActive = True}).ToList())
                    End If
                    If strArray3 IsNot Nothing Then
                        customGroupUsers.AddRange(strArray3.Select(Function(g) New BELREDOR.CALTANIA.DTO.CustomGroupUser() With {.CustomGroupID = customGroupID, .GroupName = g, .IsActive = True}).ToList())
                    End If
                    If strArray4 IsNot Nothing Then
                        customGroupUsers.AddRange(strArray4.Select(Function(c) New BELREDOR.CALTANIA.DTO.CustomGroupUser() With {.CustomGroupID = customGroupID, .ChatroomKey = c, .IsActive = True}).ToList())
                    End If

                    gLS.AddCustomGroupUsers(customGroupID, customGroupUsers)
                End If
            Next

            msg.Body = String.Empty
            CType(msg, BELREDOR.Packet.protocol.XElement).Swap()
            user.Send(msg)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Each record reads "id||active||userIDs||groupNames||chatroomKeys". If the active flag is
    ''' missing, the record is treated as active. Active records pass their member rows to
    ''' UpdateCustomGroupUsers; inactive ones pass them to DeleteCustomGroupUsers. Records for
    ''' groups the sender does not own are skipped.
    ''' </summary>
    Public Shared Sub AddCustomGroupUsers(ByVal user As User, ByVal companyID As Long, ByVal msg As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim userID As Long = CType(msg, BELREDOR.Packet.protocol.XElement).From.User
            Dim strArray As String()
            Dim userIDs, chatroomKeys, groupNames As String
            Dim strArray2, strArray3, strArray4 As String()
            Dim customGroupID As Long
            Dim customGroupUsers As List(Of BELREDOR.CALTANIA.DTO.CustomGroupUser)
            Dim length As Short
            Dim isActive As Boolean
            Dim ownedGroups As List(Of BELREDOR.CALTANIA.DTO.CustomGroup) = gLS.GetAllCustomGroups(companyID, userID)

            For Each str As String In Split(msg.Body, ";")
                isActive = True
                userIDs = String.Empty
                groupNames = String.Empty
                chatroomKeys = String.Empty
                strArray = Split(str, "||")
                length = CType(strArray.Length, Short)
                Long.TryParse(strArray(0), customGroupID)
                If length > 1 Then
                    ' The flag is converted to an Integer before CBoolean, so a flag that is not
                    ' numeric throws and ends the request without a reply.
                    isActive = BELREDOR.ValvaTec.Func.CBoolean(CType(strArray(1), Integer))
                    If length > 2 Then
                        userIDs = strArray(2)
                        If length > 3 Then
                            groupNames = strArray(3)
                            If length > 4 Then
                                chatroomKeys = strArray(4)
                            End If
                        End If
                    End If
                End If

                strArray2 = Nothing
                strArray3 = Nothing
                strArray4 = Nothing

                If Not String.IsNullOrEmpty(userIDs) Then
                    strArray2 = Split(userIDs, ",")
                End If
                If Not String.IsNullOrEmpty(groupNames) Then
                    strArray3 = Split(groupNames, ",")
                End If
                If Not String.IsNullOrEmpty(chatroomKeys) Then
                    strArray4 = Split(chatroomKeys, ",")
                End If

                customGroupUsers = New List(Of BELREDOR.CALTANIA.DTO.CustomGroupUser)

                If strArray2 IsNot Nothing Then
                    ' The rows are always built with IsActive True. The record's flag only picks
                    ' which gLS call receives them.
                    customGroupUsers.AddRange(strArray2.Select(Function(u) New BELREDOR.CALTANIA.DTO.CustomGroupUser() With {.CustomGroupID = customGroupID, .UserID = CLng(u), .IsActive = True}).ToList())
                End If
                If strArray3 IsNot Nothing Then
                    customGroupUsers.AddRange(strArray3.Select(Function(g) New BELREDOR.CALTANIA.DTO.CustomGroupUser() With {.CustomGroupID = customGroupID, .GroupName = g, .IsActive = True}).ToList())
                End If
                If strArray4 IsNot Nothing Then
                    customGroupUsers.AddRange(strArray4.Select(Function(c) New BELREDOR.CALTANIA.DTO.CustomGroupUser() With {.CustomGroupID = customGroupID, .ChatroomKey = c, .IsActive = True}).ToList())
                End If

                ' The ownership check comes after parsing, so a bad user ID in a record for a
                ' group the sender does not own still throws and stops the rest of the body.
                If ownedGroups Is Nothing OrElse Not ownedGroups.Any(Function(g) g.CustomGroupID = customGroupID) Then
                    Continue For
                End If

                ' The group's updated date is set to the current time for every record that is
                ' handled, even one whose lists are empty.
                gLS.UpdateCustomGroupUpdatedDate(companyID, userID, customGroupID, Now)

                If isActive Then
                    gLS.UpdateCustomGroupUsers(customGroupID, customGroupUsers)
                Else
                    gLS.DeleteCustomGroupUsers(customGroupID, customGroupUsers)
                End If
            Next

            msg.Body = String.Empty
            CType(msg, BELREDOR.Packet.protocol.XElement).Swap()
            user.Send(msg)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Replies with a new iq message (mt 5, cmd 104) addressed to the sender, echoing the request's
    ''' Id and sid. A date missing on either side defaults to 1900-01-01, and that value marks
    ''' "never set".
    ''' </summary>
    Public Shared Sub CustomGroupRequest(ByVal user As User,
                                         ByVal companyID As Long,
                                         ByVal msg As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim userID As Long = CType(msg, BELREDOR.Packet.protocol.XElement).From.User
            Dim updatedDate As String = msg.GetAttribute("updateddate")
            Dim refreshDate As String = msg.GetAttribute("refreshdate")
            Dim compUser As BELREDOR.CALTANIA.DTO.CompanyUser = gLS.GetCompanyUser(companyID, userID)
            Dim cliUpDate As New DateTime(1900, 1, 1)
            Dim cliRefreshDate As New DateTime(1900, 1, 1)
            Dim srvUpdatedDate As New DateTime(1900, 1, 1)
            Dim srvRefreshDate As New DateTime(1900, 1, 1)

            Dim isFullRefresh As Boolean = False
            Dim customGroupText As New StringBuilder()
            Dim customGroups As List(Of BELREDOR.CALTANIA.DTO.CustomGroup)

            If Not String.IsNullOrEmpty(updatedDate) Then
                cliUpDate = FromStandardDateString(updatedDate)
            End If

            If Not String.IsNullOrEmpty(refreshDate) Then
                cliRefreshDate = FromStandardDateString(refreshDate)
            End If

            If compUser IsNot Nothing Then
                If compUser.CustomGroupUpdatedDate IsNot Nothing Then
                    srvUpdatedDate = CType(compUser.CustomGroupUpdatedDate, DateTime)
                End If
                If compUser.CustomGroupRefreshDate IsNot Nothing Then
                    srvRefreshDate = CType(compUser.CustomGroupRefreshDate, DateTime)
                End If
            End If

            ' Only the exact value "1" asks for a full refresh.
            If msg.HasAttribute("fullrefresh") Then
                If msg.GetAttribute("fullrefresh").Equals("1") Then
                    isFullRefresh = True
                End If
            End If

            Dim responseMsg As New BELREDOR.Packet.protocol.client.Message()
            responseMsg.Id = msg.Id
            responseMsg.Type = BELREDOR.Packet.protocol.client.MessageType.iq
            responseMsg.SetAttribute("mt", 5)
            responseMsg.To = CType(msg, BELREDOR.Packet.protocol.XElement).From
            responseMsg.SetAttribute("cmd", 104)
            responseMsg.SetAttribute("sid", msg.GetAttribute("sid"))

            Try
                ' The dates are compared as ToString text, so dates that differ only below the
                ' displayed precision count as equal. Any difference forces a full refresh, even
                ' when the client's date is newer. Group IDs 3, 8 and 11 give "3;8;11"; if there
                ' are no groups, the text is empty.
                If isFullRefresh OrElse srvRefreshDate.ToString() <> cliRefreshDate.ToString() Then
                    isFullRefresh = True
                    customGroups = gLS.GetAllCustomGroups(companyID, userID)
                    If customGroups IsNot Nothing AndAlso customGroups.Count > 0 Then
                        For Each customGroup As BELREDOR.CALTANIA.DTO.CustomGroup In customGroups
                            customGroupText.AppendFormat("{0};", customGroup.CustomGroupID)
                        Next
                        If customGroupText.Length <> 0 Then
                            customGroupText.Remove(customGroupText.Length - 1, 1)
                        End If
                    End If
                End If

                ' The second test can only be true when the text already differs. When the client
                ' sent no date, 1900-01-01 is passed to GetCustomGroups.
                If srvUpdatedDate.ToString() <> cliUpDate.ToString() OrElse (cliUpDate.Year = 1900 AndAlso srvUpdatedDate.Year > 1900) Then

                    customGroups = gLS.GetCustomGroups(companyID, userID, cliUpDate)

                    If customGroups IsNot Nothing AndAlso customGroups.Count > 0 Then
                        Dim customGroupText2 As New StringBuilder()
                        Dim users As New StringBuilder()
                        Dim groupNames As New StringBuilder()
                        Dim chatroomKeys As New StringBuilder()

                        For Each customGroup As BELREDOR.CALTANIA.DTO.CustomGroup In customGroups
                            Dim customGroupUpdatedDate = customGroup.UpdatedDate

                            ' Each group is written in the same field order that AddCustomGroup
                            ' reads. For example, a group whose only members are users 5 and 7
                            ' ends with "||5,7||||;".
                            customGroupText2.AppendFormat("{0}||{1}||{2}||", customGroup.CustomGroupID, customGroup.CustomGroupName, BELREDOR.ValvaTec.Func.CBit(customGroup.IsDefault))
                            users.Clear()
                            groupNames.Clear()
                            chatroomKeys.Clear()

                            For Each cgu As BELREDOR.CALTANIA.DTO.CustomGroupUser In customGroup.CustomGroupUsers
                                ' One member row can fill several lists. A UserID of 0 or less is
                                ' left out.
                                If cgu.UserID > 0 Then
                                    users.AppendFormat("{0},", cgu.UserID)
                                End If
                                If Not String.IsNullOrEmpty(cgu.GroupName) Then
                                    groupNames.AppendFormat("{0},", cgu.GroupName)
                                End If
                                If Not String.IsNullOrEmpty(cgu.ChatroomKey) Then
                                    chatroomKeys.AppendFormat("{0},", cgu.ChatroomKey)
                                End If
                            Next

                            If users.Length > 0 Then
                                users.Remove(users.Length - 1, 1)
                            End If

                            If groupNames.Length > 0 Then
                                groupNames.Remove(groupNames.Length - 1, 1)
                            End If

                            If chatroomKeys.Length > 0 Then
                                chatroomKeys.Remove(chatroomKeys.Length - 1, 1)
                            End If

                            customGroupText2.AppendFormat("{0}||{1}||{2};", users.ToString(), groupNames.ToString(), chatroomKeys.ToString())
                        Next

                        ' The trailing ";" is removed. The body is set only when at least one
                        ' group was written.
                        If customGroupText2.Length > 0 Then
                            customGroupText2.Remove(customGroupText2.Length - 1, 1)
                            responseMsg.Body = customGroupText2.ToString()
                        End If
                    End If
                End If
            Catch ex As Exception
                ' A failed lookup is logged and no reply is sent.
                BELREDOR.ValvaTec.Func.AppendFile(ex)
                Return
            End Try

            ' The fullrefresh flag and both server dates are always sent, and the dates are
            ' converted with ToUniversalTime before formatting, including the 1900 defaults.
            responseMsg.SetAttribute("fullrefresh", BELREDOR.ValvaTec.Func.CBit(isFullRefresh))

            If isFullRefresh Then
                responseMsg.SetAttribute("customgroups", customGroupText.ToString())
            End If

            responseMsg.SetAttribute("updateddate", ToStandardDateString(srvUpdatedDate.ToUniversalTime()))
            responseMsg.SetAttribute("refreshdate", ToStandardDateString(srvRefreshDate.ToUniversalTime()))

            user.Send(responseMsg)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

End Class
