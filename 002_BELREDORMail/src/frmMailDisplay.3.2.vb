' Fills the mail display's To panel (FLPanelUsers) and CC panel (FLPanelCCUsers) with name labels
' built by GetUserLabel from recipient strings. An entry is either a numeric user ID, resolved
' through GetUser, or a plain name, optionally followed by "|R". "|R" marks the recipient as read
' and gives a dark-gray label instead of FORE_COLOR. Panel routing compares each name with the
' ";"-delimited strings ToUsers, TogUsers and _tusers; TogUsers is rewritten in place.
' RemoveSeparatorInLastControl edits whatever label is currently last in each panel, so its effect
' depends on being called after the panels are filled.
Imports System.Drawing.Imaging

Imports BELREDOR.Plugin
Imports BELREDOR.Packet
Imports BELREDOR.Common
Imports BELREDOR.Common.Template
Imports BELREDOR.User
Imports BELREDOR.User.UserServices

Partial Public Class frmMailDisplay
    Inherits Details
    Implements IMailForm

    ''' <summary>
    ''' Adds one inbox recipient to the To panel. Blank or whitespace-only input adds nothing, and
    ''' any exception, such as a lookup failure, is logged instead of thrown.
    ''' </summary>
    Private Sub AddMailInboxNameToListView(ByVal st As String)
        Try
            Dim s As String = st.Trim

            If String.IsNullOrEmpty(s) Then
                Exit Sub
            End If

            Dim _user As UserInfo
            ' A numeric entry is looked up by ID, and the label shows the user name.
            If IsNumeric(s) Then
                _user = Nothing
                _user = GetUser(CInt(s))
                If _user IsNot Nothing Then
                    FLPanelUsers.Controls.Add(GetUserLabel(_user.Name, System.Drawing.Color.Black))
                End If
            Else
                _user = GetUserByName(s)
                ' For a name entry, the user is shown only when found and when their ID is not
                ' listed in _tusers. Prefixing ";" lets the first entry match the ";id;" test
                ' below.
                Dim offlines As String = _tusers
                If Not offlines.StartsWith(";") Then
                    offlines = ";" & offlines
                End If


                If _user IsNot Nothing AndAlso Not offlines.Contains(";" & _user.UserId & ";") Then
                    FLPanelUsers.Controls.Add(GetUserLabel(s, System.Drawing.Color.Black))
                End If

            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one CC recipient by numeric ID. CInt receives the untrimmed st, and a non-numeric value
    ''' throws and is only logged, so no label is added.
    ''' </summary>
    Private Sub AddMailInboxNameCCListView(ByVal st As String)
        Try
            Dim s As String
            s = st.Trim
            If String.IsNullOrEmpty(s) Then Exit Sub
            Dim _user As UserInfo
            _user = GetUser(CInt(st))
            If _user IsNot Nothing Then
                FLPanelCCUsers.Controls.Add(GetUserLabel(_user.Name, System.Drawing.Color.Black))
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Splits "id-or-name|flag" entries into four label lists: To unread, To read, CC unread and CC
    ''' read. Example: ToUsers "Bob;", TogUsers "Bob;" and entries {"12|R", "Bob"}, where ID 12
    ''' resolves to Ann and _tusers contains entry 12. "12|R" goes to CC read, because Ann is not in
    ''' ToUsers. "Bob" goes to To unread, because ";Bob;" is in both ToUsers and TogUsers.
    ''' </summary>
    Private Sub AddMailSentUsersToFlowLayoutPanel(ByVal usersList As List(Of String))
        Try
            Dim lstOnlineUsers As New List(Of String)
            Dim lstOfflineUsers As New List(Of String)
            Dim lstOnlineCCUsers As New List(Of String)
            Dim lstOfflineCCUsers As New List(Of String)
            Dim reValue As Boolean = False
            Dim _reValue As Boolean = False
            ' Wraps TogUsers in ";" so the Contains(";" + u + ";") tests below match its first and last
            ' name. This runs before the empty-list exit, so TogUsers is normalised even when
            ' nothing is shown.
            If Not Microsoft.VisualBasic.Right(TogUsers, 1).Equals(";") Then TogUsers += ";"
            If Not Microsoft.VisualBasic.Left(TogUsers, 1).Equals(";") Then TogUsers = ";" + TogUsers
            If usersList.Count = 0 Then Exit Sub
            For Each user As String In usersList
                If Not String.IsNullOrEmpty(user.Trim) Then
                    ' arr(0) is an ID or a name. arr(1), when present, is the read flag, and only
                    ' an exact "R" counts as read.
                    Dim arr() As String = user.Split(CChar("|"))
                    Dim u As String = String.Empty
                    If IsNumeric(arr(0)) Then
                        Dim ui As UserInfo = GetUser(CLng(arr(0)))
                        If ui IsNot Nothing Then
                            u = ui.Name
                        End If
                    Else
                        u = arr(0)
                    End If
                    Dim isRead As Boolean = False
                    If arr.Length > 1 Then
                        If arr(1) = "R" Then
                            isRead = True
                        End If
                    End If
                    ' An entry belongs to CC unless ToUsers is the all-users value, contains "(",
                    ' or already lists the name as a ";"-delimited entry. Outside CC, the name
                    ' must also be in TogUsers to be shown.
                    If Not IsContiainAllUsers(ToUsers) AndAlso Not ToUsers.Contains("(") AndAlso Not ((";" & ToUsers).Contains(";" & u & ";")) Then
                        If isRead Then
                            ' The raw first field must match a whole ";"-delimited entry of _tusers.
                            If (";" & _tusers & ";").Contains(";" & arr(0) & ";") AndAlso Not u.Equals("") Then
                                lstOfflineCCUsers.Add(u)
                            Else
                                reValue = True
                            End If
                        Else
                            If (";" & _tusers & ";").Contains(";" & arr(0) & ";") AndAlso Not u.Equals("") Then
                                lstOnlineCCUsers.Add(u)
                            Else
                                ' An unresolved ID (u empty) or an ID absent from _tusers is not
                                ' listed here but sets reValue. With the non-empty check below,
                                ' that still triggers the _tusers pass.
                                reValue = True
                            End If
                        End If
                    Else
                        If isRead Then
                            If TogUsers.Contains(";" + u + ";") AndAlso Not u.Equals("") Then
                                lstOfflineUsers.Add(u)
                            Else
                                _reValue = True
                            End If
                        Else
                            If TogUsers.Contains(";" + u + ";") AndAlso Not u.Equals("") Then
                                lstOnlineUsers.Add(u)
                            Else
                                _reValue = True
                            End If
                        End If
                    End If

                End If
            Next
            ' Every non-numeric, non-empty _tusers entry is appended to the To panel's dark-gray
            ' list, so names stored there are shown even when usersList did not include them. A
            ' name can therefore be added twice if it also passed the checks above.
            If reValue OrElse Not _tusers.Equals("") Then
                _tusers.Split(CChar(";")).Where(Function(u)
                                                     Return Not IsNumeric(u) AndAlso Not u.Equals("")
                                                 End Function).ToList.ForEach(Sub(u)
                                                                                  lstOfflineUsers.Add(u)
                                                                              End Sub)

            End If
            ' After the normalisation above, TogUsers is at least ";" and never empty, so this
            ' branch always runs. Every non-empty TogUsers entry not found in ToUsers is added to
            ' the CC list.
            If _reValue OrElse Not TogUsers.Equals("") Then
                TogUsers.Split(CChar(";")).Where(Function(user) Not user.Equals("") AndAlso Not ((";" & ToUsers).Contains(";" & user & ";"))).ToList.ForEach(Sub(u)
                                                                                                                                     lstOnlineCCUsers.Add(u)
                                                                                                                                 End Sub)

            End If

            ' Suspending layout lets the four AddRange calls reflow each panel once at
            ' ResumeLayout rather than per batch. Labels appear in list order: unread before read
            ' in each panel.
            FLPanelUsers.SuspendLayout()
            FLPanelCCUsers.SuspendLayout()
            If lstOnlineUsers.Count > 0 Then
                FLPanelUsers.Controls.AddRange(lstOnlineUsers.Select(Function(user)
                                                                         Return GetUserLabel(user, FORE_COLOR)
                                                                     End Function).ToArray)
            End If

            If lstOfflineUsers.Count > 0 Then
                FLPanelUsers.Controls.AddRange(lstOfflineUsers.Select(Function(user)
                                                                          Return GetUserLabel(user, Color.DarkGray)
                                                                      End Function).ToArray)
            End If

            If lstOnlineCCUsers.Count > 0 Then
                FLPanelCCUsers.Controls.AddRange(lstOnlineCCUsers.Select(Function(user)
                                                                             Return GetUserLabel(user, FORE_COLOR)
                                                                         End Function).ToArray)
            End If

            If lstOfflineCCUsers.Count > 0 Then
                FLPanelCCUsers.Controls.AddRange(lstOfflineCCUsers.Select(Function(user)
                                                                              Return GetUserLabel(user, Color.DarkGray)
                                                                          End Function).ToArray)
            End If
            FLPanelUsers.ResumeLayout()
            FLPanelCCUsers.ResumeLayout()
        Catch ex As Exception
            Func.LogData(ex)
        End Try


    End Sub
    ''' <summary>
    ''' Strips every ";" from the text of the last label in each panel, not only a trailing one. If
    ''' the last control is not a Label, the cast throws and the error is only logged.
    ''' </summary>
    Private Sub RemoveSeparatorInLastControl()
        Try
            If FLPanelUsers.Controls.Count > 0 Then
                Dim u As Label = CType(FLPanelUsers.Controls(FLPanelUsers.Controls.Count - 1), Label)
                u.Text = Replace(u.Text, ";", "")
            End If
            If FLPanelCCUsers.Controls.Count > 0 Then
                Dim u As Label = CType(FLPanelCCUsers.Controls(FLPanelCCUsers.Controls.Count - 1), Label)
                u.Text = Replace(u.Text, ";", "")

            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Adds a single sent-mail recipient and uses the same CC-versus-To test as
    ''' AddMailSentUsersToFlowLayoutPanel. Unlike that method, it does not check TogUsers or _tusers
    ''' before showing the label.
    ''' </summary>
    Private Sub AddMailSentNameToListView(ByVal st As String)
        Try
            If st.Trim <> "" Then
                Dim tmptusers() As String

                Dim username As String
                tmptusers = _tusers.Split(CChar(";"))

                Dim members() As String = st.Split(CChar("|"))

                If IsNumeric(members(0)) Then
                    Dim User As UserInfo = GetUser(CLng(members(0)))
                    If User IsNot Nothing Then
                        username = User.Name
                    Else
                        ' An unknown ID ends the call without adding a label or extending
                        ' usersname.
                        Exit Sub
                    End If
                Else
                    username = members(0)
                End If
                Dim labelColor As Color
                labelColor = FORE_COLOR
                ' Any "|R" substring selects the read color, so "Ann|R" turns dark gray while
                ' "Ann" and "Ann|U" keep FORE_COLOR.
                If st.Contains("|") AndAlso st.Contains("|R") Then
                    labelColor = Color.DarkGray
                End If


                'Check display vao footer r mi display vao users
                If Not IsContiainAllUsers(ToUsers) AndAlso Not ToUsers.Contains("(") AndAlso Not ((";" & ToUsers).Contains(";" & username & ";")) Then
                    FLPanelCCUsers.Controls.Add(GetUserLabel(username, labelColor))
                Else
                    FLPanelUsers.Controls.Add(GetUserLabel(username, labelColor))
                End If
                ' usersname accumulates across calls as a comma-separated list with a trailing
                ' comma, e.g. "Ann,Bob," after two calls.
                usersname &= username & ","
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

End Class
