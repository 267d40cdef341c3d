' Fills two flow-layout panels on the add-mail form with name labels for a sent mail's recipients:
' one panel for direct recipients and one for copied ones. Each entry is an "id|R" or "name"
' string. Numeric ids are resolved to names through UserServices, and an R part marks the
' recipient as having read the mail, which shows in dark gray instead of the template color. The
' ToUsers text decides which panel a name goes to, while _tusers and TogUsers decide which names
' are kept. RemoveSeparatorInLastControl strips semicolons from the last label in each panel, so
' it only has an effect once labels are in place.
Imports BELREDOR.User
Imports System.Windows.Forms
Imports BELREDOR.Packet.Prot
Imports BELREDOR.Common

Partial Public Class frmAddMail
    Inherits BELREDOR.Plugin.Details

#Region "ToUser"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Add User Sent Mail 
    ''' </summary>
    Private Sub AddMailSentUsersToFlowLayoutPanel(ByVal usersList As List(Of String))
        Try
            Dim toLabels = New List(Of String)()
            Dim ccLabels = New List(Of String)()
            Dim dataLabel = New List(Of String)()
            Dim readccLabels = New List(Of String)()

            Dim isToExist As Boolean = False
            Dim isCCExist As Boolean = False

            ' Wraps TogUsers in semicolons so every name can be matched as ";name;". For example,
            ' "Ann;Bob" becomes ";Ann;Bob;", and an empty value becomes a single ";".
            If Not Microsoft.VisualBasic.Right(TogUsers, 1).Equals(";") Then
                TogUsers += ";"
            End If

            If Not Microsoft.VisualBasic.Left(TogUsers, 1).Equals(";") Then
                TogUsers = ";" + TogUsers
            End If

            ' The wrapping above has already changed TogUsers when this returns on an empty list.
            If usersList.Count = 0 Then Return
            For Each user As String In usersList
                If Not String.IsNullOrEmpty(user.Trim) Then
                    Dim userData As String() = user.Split("|"c)
                    Dim userName As String = String.Empty
                    Dim isRead As Boolean = False

                    ' A numeric first part is an id looked up through UserServices. An unknown id
                    ' leaves userName empty, and the empty-name checks below then keep that entry
                    ' out of every label list.
                    If IsNumeric(userData(0)) Then
                        Dim iUser = UserServices.GetUser(userData(0))
                        If iUser IsNot Nothing Then
                            userName = iUser.Name
                        End If
                    Else
                        userName = userData(0)
                    End If

                    ' Only an exact second part "R" marks the entry as read; "5" or "5|X" stay
                    ' unread.
                    If (userData.Length > 1 AndAlso userData(1) = "R") Then
                        isRead = True
                    End If

                    ' Chr(59) is ';'. The entry counts as copied unless ToUsers covers all users,
                    ' holds a "(", or lists the name. For example, with ToUsers "Ann;Bob;" the
                    ' test looks for ";Bob;" in ";Ann;Bob;", finds it, and sends Bob to the direct
                    ' branch.
                    If Not IsContiainAllUsers(ToUsers) AndAlso Not ToUsers.Contains("(") AndAlso Not ("" & Microsoft.VisualBasic.Chr(59) & ToUsers).Contains("" & Microsoft.VisualBasic.Chr(59) & "" & userName & "" & Microsoft.VisualBasic.Chr(59)) Then
                        If isRead Then
                            ' Copied entries are matched by their raw first part (the id) against
                            ' _tusers, not by resolved name. A miss only sets isCCExist.
                            If (";" & _tusers & ";").Contains(";" & userData(0) & ";") AndAlso Not userName.Equals("") Then
                                readccLabels.Add(userName)
                            Else
                                isCCExist = True
                            End If
                        Else
                            If (";" & _tusers & ";").Contains(";" & userData(0) & ";") AndAlso Not userName.Equals("") Then
                                ccLabels.Add(userName)
                            Else
                                isCCExist = True
                            End If
                        End If
                    Else
                        If isRead Then
                            ' Direct entries are matched by resolved name against the wrapped
                            ' TogUsers. A miss only sets isToExist.
                            If TogUsers.Contains(";" & userName & ";") AndAlso Not userName.Equals("") Then
                                dataLabel.Add(userName)
                            Else
                                isToExist = True
                            End If

                        Else
                            If TogUsers.Contains(";" & userName & ";") AndAlso Not userName.Equals("") Then
                                toLabels.Add(userName)
                            Else
                                isToExist = True
                            End If

                        End If

                    End If
                End If
            Next

            ' Non-numeric names in _tusers that the loop gave no copied label are added as unread
            ' copied labels. Empty pieces from the wrapping semicolons are dropped.
            If isCCExist OrElse Not _tusers.Equals("") Then
                Dim userList = _tusers.Split(";"c).Where(Function(u) Not IsNumeric(u) AndAlso Not u.Equals("") AndAlso Not ccLabels.Contains(u) AndAlso Not readccLabels.Contains(u))
                userList.ToList().ForEach(Sub(user)
                                              ccLabels.Add(user)
                                          End Sub)
            End If
            ' Non-numeric names in TogUsers that the loop gave no direct label become unread direct
            ' labels. Numeric ids and empty pieces from the wrapping semicolons are skipped.
            If isToExist OrElse Not TogUsers.Equals("") Then
                ' TogUsers was wrapped in semicolons above, so it is never empty here and this
                ' step runs on every call that reaches it.
                Dim lUser = TogUsers.Split(";"c).Where(Function(u) Not IsNumeric(u) AndAlso Not u.Equals("") AndAlso Not toLabels.Contains(u) AndAlso (Not dataLabel.Contains(u) AndAlso Not dataLabel.Contains(u + ";")))
                lUser.ToList().ForEach(Sub(user)
                                           toLabels.Add(user)
                                       End Sub)
            End If
            ' Layout is suspended on both panels while the ranges are added. Unread labels are
            ' added before read ones, so the gray labels follow the template-colored ones in each
            ' panel.
            FLPanelUsers.SuspendLayout()
            FLPanelCCUsers.SuspendLayout()
            If toLabels.Count > 0 Then
                FLPanelUsers.Controls.AddRange(toLabels.Select(Function(user) GetUserLabel(user, Template.FORE_COLOR)).ToArray)
            End If
            If dataLabel.Count > 0 Then
                FLPanelUsers.Controls.AddRange(dataLabel.Select(Function(user) GetUserLabel(user, Color.DarkGray)).ToArray)
            End If

            If ccLabels.Count > 0 Then
                FLPanelCCUsers.Controls.AddRange(ccLabels.Select(Function(user) GetUserLabel(user, Template.FORE_COLOR)).ToArray)
            End If

            If readccLabels.Count > 0 Then
                FLPanelCCUsers.Controls.AddRange(readccLabels.Select(Function(user) GetUserLabel(user, Color.DarkGray)).ToArray)
            End If
            FLPanelUsers.ResumeLayout()
            FLPanelCCUsers.ResumeLayout()

        Catch ex As Exception
            ' Exceptions are logged rather than raised to the caller.
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the semicolon separator (';') from the last users(both to users and cc users) label's text 
    ''' </summary>
    Private Sub RemoveSeparatorInLastControl()
        Try
            ' Every ';' in the last label's text is removed, not only a trailing one. The
            ' DirectCast throws if the last control is not a Label, and the catch logs that.
            If FLPanelUsers.Controls.Count > 0 Then
                Dim lastUserLable = DirectCast(FLPanelUsers.Controls(FLPanelUsers.Controls.Count - 1), Label)
                lastUserLable.Text = Replace(lastUserLable.Text, ";", "")
            End If

            If FLPanelCCUsers.Controls.Count > 0 Then
                Dim lastUserLable = DirectCast(FLPanelCCUsers.Controls(FLPanelCCUsers.Controls.Count - 1), Label)
                lastUserLable.Text = Replace(lastUserLable.Text, ";", "")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Add User Sent Mail 
    ''' </summary>
    Private Sub AddMailSentNameToListView(ByVal st As String)
        Try
            ' Handles one entry in the same "id|R" format as AddMailSentUsersToFlowLayoutPanel,
            ' but skips the _tusers and TogUsers membership checks, so every non-blank entry gets
            ' a label.
            If st.Trim <> "" Then
                Dim usersnames As String() = _tusers.Split(";"c)
                Dim userData As String() = st.Split("|"c)
                Dim userName As String

                If IsNumeric(userData(0)) Then
                    Dim iUser = UserServices.GetUser(userData(0))
                    If iUser IsNot Nothing Then
                        userName = iUser.Name
                    End If
                Else
                    userName = userData(0)
                End If
                Dim foreColor As Color = Template.FORE_COLOR
                ' Gray is chosen when "|R" appears anywhere in the entry, a looser test than the
                ' exact "R" part used in AddMailSentUsersToFlowLayoutPanel.
                If (st.Contains("|") AndAlso st.Contains("|R")) Then
                    foreColor = Color.DarkGray
                End If

                ' Uses the same panel test as AddMailSentUsersToFlowLayoutPanel: the copied panel
                ' unless ToUsers covers all users, contains "(", or lists the name.
                If Not IsContiainAllUsers(ToUsers) AndAlso Not ToUsers.Contains("(") AndAlso Not ("" & Chr(59) & ToUsers).Contains("" & Chr(59) & "" & userName & "" & Chr(59)) Then
                    FLPanelCCUsers.Controls.Add(GetUserLabel(userName, foreColor))
                Else
                    FLPanelUsers.Controls.Add(GetUserLabel(userName, foreColor))
                End If
                ' Each placed name is appended with a trailing comma, so usersname grows into a
                ' comma-separated list across calls.
                usersname = usersname + userName + ","

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region
End Class
