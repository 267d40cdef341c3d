Namespace BELREDOR.Plugin
Public Class SelectUsersBox

    ''' <summary>
    ''' These values are passed as the image index when rows are added, so each value selects the
    ''' image at that position in the list's image list.
    ''' </summary>
    Enum IMAGE_TYPE
        USER = 0
        MANAGER = 1
        ADMIN = 2
    End Enum

    Public Sub LoadGrid(pluginHost As IPluginHost, selectedUsers As Long())
        Try
            Me.lstUsers.Columns.Clear()
            Me.lstUsers.Items.Clear()
            Dim CH As ColumnHeader
            CH = lstUsers.Columns.Add("User", 200, HorizontalAlignment.Left)
            ' Sorting is turned off so the list keeps the alphabetical order built by the query
            ' below.
            lstUsers.Sorting = SortOrder.None
            Dim allUsers As UserInfo() = pluginHost.GetUsers

            Dim allUsersOrderBy = (From u In allUsers Select u Order By u.DisplayName Ascending).ToList
            For Each aUser In allUsersOrderBy
                Dim lstAdd As ListViewItem = Me.lstUsers.Items.Add(aUser.DisplayName, GetRoleImage(aUser.Role))
                ' The user ID is kept in Tag, which GetSelectedUsers reads back; checking a row
                ' here also fires ItemChecked, which bolds it.
                lstAdd.Tag = aUser.UserID

                ' A Nothing selectedUsers throws here, and the Catch leaves the grid partly
                ' filled.
                If selectedUsers.Contains(aUser.UserID) Then
                    lstAdd.Checked = True
                End If
            Next
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Function IsAllUserSelected() As Boolean
        Return rdoAllUsers.Checked
    End Function

    ''' <summary>
    ''' With All users chosen, the list holds only -1 instead of IDs, so callers must treat -1 as
    ''' every user; on failure Nothing is returned.
    ''' </summary>
    Public Function GetSelectedUsers() As List(Of Long)
        Try
            If rdoAllUsers.Checked Then
                Dim allUser As New List(Of Long)
                allUser.Add(-1)
                Return allUser
            End If

            Return (From u As ListViewItem In lstUsers.CheckedItems Select CType(u.Tag, Long)).ToList
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    Private Sub chkSelectAll_CheckedChanged(sender As Object, e As EventArgs) Handles chkSelectAll.CheckedChanged
        Try
            Dim isAllChecked As Boolean = chkSelectAll.Checked
            ' Each row change raises ItemChecked, so fonts follow the new checked state.
            For Each user As ListViewItem In lstUsers.Items
                user.Checked = isAllChecked
            Next
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub rdoAllUsers_CheckedChanged(sender As Object, e As EventArgs) Handles rdoAllUsers.CheckedChanged, rdoSelectedUsers.CheckedChanged
        ToggleSelectedUsers()
    End Sub

    Private Sub ToggleSelectedUsers()
        Try
            pnlUsers.Visible = rdoSelectedUsers.Checked
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub lstUsers_ItemChecked(sender As Object, e As ItemCheckedEventArgs) Handles lstUsers.ItemChecked
        Dim oldFont As Font = e.Item.Font
        e.Item.Font = New Font(lstUsers.Font, CType(IIf(e.Item.Checked, FontStyle.Bold, FontStyle.Regular), FontStyle))
        ' Only a replaced per-item font is disposed; the list's own font is skipped because the
        ' list still draws with it.
        If oldFont IsNot Nothing AndAlso oldFont IsNot lstUsers.Font Then
            oldFont.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Matching is case sensitive: only "M" and "A" pick an elevated image, while "m", Nothing or
    ''' any other value shows the user image.
    ''' </summary>
    Private Function GetRoleImage(role As String) As IMAGE_TYPE
        Select Case role
            Case "M"
                Return IMAGE_TYPE.MANAGER
            Case "A"
                Return IMAGE_TYPE.ADMIN
            Case Else
                Return IMAGE_TYPE.USER
        End Select
    End Function
End Class
End Namespace
