' Fills the two recipient flow panels of a mail view with name labels. The labels are built from
' entries that are either numeric user ids or names, optionally followed by "|" and a flag such as
' "C" or "R". Inbox entries are resolved to user or group names and drawn in black. Sent entries
' are sorted into the panels by comparing the resolved name with the ;-separated ToUsers, _tusers
' and TogUsers strings, and reply-to entries are drawn in DarkGray. Sent-side names that get no
' label are handed on to AddUserNameToRtoUserName or AddUserNameToCCUserName. Every method catches
' its exceptions and logs them through Func.LogData instead of rethrowing.
Imports System.Runtime.CompilerServices
Imports NHunspell
Imports NAudio.Wave
Imports OM.DAL
Imports OM.Properties
Imports BELREDOR.User
Imports BELREDOR.Common

Partial Public Class frmMailDisplay
    Inherits BELREDOR.Plugin.Details

#Region "Declaration"

#End Region


#Region "Methods"

    ''' <summary>
    ''' Only entries ending in "|C" match: a user with Id 7 is picked by "7|C" and a group with
    ''' GroupId 3 by "3|C". Entries with other flags or no flag are ignored.
    ''' </summary>
    Private Sub AddMailInboxNameToCCFloatLayoutPanel(ByVal usersList As List(Of String))
        Try
            'To Users & CC User
            Dim AllUser As New List(Of String)
            Dim AllGroup As New List(Of String)
            Dim users As List(Of User.UserInfo) = GetUserList()
            Dim groups As List(Of User.GroupInfo) = GetGroupList()

            AllUser = (From u In users Where usersList.Contains(u.Id & "|C") Select u.Name).ToList()
            AllGroup = (From u In groups Where usersList.Contains(u.GroupId & "|C") Select u.Groupname).ToList()

            ' Group labels are added before user labels, so groups come first in the panel's flow
            ' order.
            Me.FLPanelCCUsers.Controls.AddRange((From name As String In AllGroup Select GetUserLabel(name, Color.Black)).ToArray)
            Me.FLPanelCCUsers.Controls.AddRange((From name As String In AllUser Select GetUserLabel(name, Color.Black)).ToArray)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub AddMailInboxNameToListView(ByVal st As String)
        Try
            ' The trimmed text decides the path. Digits are treated as an id and looked up with
            ' GetUser; anything else is treated as a name and looked up with GetUserByName.
            st = st.Trim()
            If String.IsNullOrEmpty(st) Then
                Return
            End If
            If IsNumeric(st) Then
                Dim _User As User.UserInfo = Nothing
                _User = GetUser(CInt(st))

                If Not _User Is Nothing Then
                    Me.FLPanelUsers.Controls.Add(GetUserLabel(_User.Name, Color.Black))
                End If
            Else
                Dim _User As User.UserInfo = GetUserByName(st)
                ' A local copy of _tusers gets a leading ";" so that ids in it can be matched as
                ' ";id;". A name whose user id is already listed there, or a name with no known
                ' user, gets no label.
                Dim users = _tusers
                If Not users.StartsWith(";") Then
                    users = ";" & users
                End If
                If Not (_User Is Nothing) AndAlso Not users.Contains(";" & _User.UserId & ";") Then
                    Me.FLPanelUsers.Controls.Add(GetUserLabel(st, Color.Black))
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub AddMailInboxNameCCListView(ByVal st As String)
        Try
            If String.IsNullOrEmpty(st.Trim()) Then
                Return
            End If
            ' A non-numeric st makes CInt throw; the exception is logged and no label is added.
            Dim _User As User.UserInfo = GetUser(CInt(st))
            If Not _User Is Nothing Then
                Me.FLPanelCCUsers.Controls.Add(GetUserLabel(_User.Name, Color.Black))
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub AddMailSentUsersToFlowLayoutPanel(ByVal usersList As List(Of String))
        Try
            Dim CCOneUsers As New List(Of String)
            Dim ToGroupUsers As New List(Of String)
            Dim ToOneUsers As New List(Of String)
            'Reply To Users
            Dim RToUsers As New List(Of String)

            Dim flgTo As Boolean = False
            Dim flgCC As Boolean = False
            ' TogUsers is wrapped in ";" at both ends, so ";name;" matches its first and last
            ' entries too; for example, "Ann;Bob" becomes ";Ann;Bob;". This happens before the
            ' empty-list check, so the change persists even when nothing else is done.
            If Not Strings.Right(Me.TogUsers, 1).Equals(";") Then
                Me.TogUsers = Me.TogUsers & ";"
            End If

            If Not Strings.Left(Me.TogUsers, 1).Equals(";") Then
                Me.TogUsers = ";" & Me.TogUsers
            End If

            If usersList.Count = 0 Then
                Return
            End If
            For Each st As String In usersList
                If String.IsNullOrEmpty(st.Trim()) Then
                    Continue For
                End If

                ' An entry such as "12|R" splits into {"12","R"}. The 12 resolves through GetUser
                ' to a name, which stays empty if the user is unknown, and the "R" marks the entry
                ' as reply-to.
                Dim tstr As String() = st.Split(New Char() {"|"c})
                Dim userName As String = String.Empty
                If IsNumeric(tstr(0)) Then
                    Dim _User As User.UserInfo = GetUser(CLng(tstr(0)))
                    If Not _User Is Nothing Then
                        userName = _User.Name
                    End If
                Else
                    userName = tstr(0)
                End If
                Dim isReplyTo As Boolean = False
                If tstr.Length > 1 AndAlso tstr(1) = "R" Then
                    'ReplyTo User
                    isReplyTo = True
                End If
                'To User
                If Not IsContiainAllUsers(ToUsers) AndAlso Not ToUsers.Contains("(") AndAlso Not (";" & ToUsers).Contains(";" & userName & ";") Then
                    ' This branch runs when IsContiainAllUsers(ToUsers) is false, ToUsers has no
                    ' "(" and ToUsers does not list the name as a ;-terminated entry. The raw id
                    ' or name must then be a token of _tusers; for example, _tusers "5;Ann" with
                    ' entry "5" gives ";5;Ann;", which contains ";5;". Unmatched or unnamed
                    ' entries only set flgTo.
                    If isReplyTo Then
                        If (";" & _tusers & ";").Contains(";" & tstr(0) & ";") AndAlso Not userName.Equals("") Then
                            RToUsers.Add(userName)
                        Else
                            flgTo = True
                        End If
                    Else
                        If (";" & _tusers & ";").Contains(";" & tstr(0) & ";") AndAlso Not userName.Equals("") Then
                            ToOneUsers.Add(userName)
                        Else
                            flgTo = True
                        End If
                    End If
                Else
                    ' This branch is reached, for example, when ToUsers "Ann;" makes ";Ann;"
                    ' match. The name must then be an entry of the wrapped TogUsers; otherwise
                    ' only flgCC is set.
                    If isReplyTo Then
                        If Me.TogUsers.Contains(";" & userName & ";") AndAlso Not userName.Equals("") Then
                            ToGroupUsers.Add(userName)
                        Else
                            flgCC = True
                        End If
                    Else
                        If Me.TogUsers.Contains(";" & userName & ";") AndAlso Not userName.Equals("") Then
                            CCOneUsers.Add(userName)
                        Else
                            flgCC = True
                        End If
                    End If

                End If
            Next

            ' flgTo is not the only trigger: any non-empty _tusers also runs this block.
            If flgTo = True OrElse Not _tusers.Equals("") Then
                Dim toTokens As String() = _tusers.Split(New [Char]() {";"c})
                ' Only name tokens without a label from the loop are kept. Numeric ids and empty
                ' pieces are dropped, e.g. ";5;Ann;" gives "", "5", "Ann", "" and leaves just "Ann".
                Dim letToList As List(Of String) = (From str As String In toTokens Where Not IsNumeric(str) AndAlso Not str.Equals("") AndAlso Not ToOneUsers.Contains(str) AndAlso Not RToUsers.Contains(str)).ToList()
                ' Each leftover name from _tusers is passed on one at a time, in its original
                ' order.
                letToList.ForEach(AddressOf AddUserNameToRtoUserName)
            End If

            ' TogUsers was wrapped with ";" above, so it is never empty here, and this block runs
            ' whenever the list had entries.
            If flgCC = True OrElse Not Me.TogUsers.Equals("") Then
                Dim ccTokens As String() = Me.TogUsers.Split(New [Char]() {";"c})
                ' Only tokens without "|" and without a label from the loop are passed on. Empty
                ' tokens from the wrapping ";" are not filtered here, unlike the To list.
                Dim letCC As List(Of String) = (From str As String In ccTokens Where Not str.Contains("|") AndAlso Not CCOneUsers.Contains(str) AndAlso Not ToGroupUsers.Contains(str)).ToList()
                letCC.ForEach(AddressOf AddUserNameToCCUserName)
            End If

            ' Layout is suspended on both panels so that the batch of AddRange calls is laid out
            ' once, on resume.
            Me.FLPanelUsers.SuspendLayout()
            Me.FLPanelCCUsers.SuspendLayout()

            ' Names from the ToUsers-matched branch (CCOneUsers, ToGroupUsers) go to FLPanelUsers.
            ' Names from the other branch (ToOneUsers, RToUsers) go to FLPanelCCUsers. Reply-to
            ' names are drawn in DarkGray and the rest in Template.FORE_COLOR.
            If CCOneUsers.Count > 0 Then Me.FLPanelUsers.Controls.AddRange((From user As String In CCOneUsers Select GetUserLabel(user, Template.FORE_COLOR)).ToArray)
            If ToGroupUsers.Count > 0 Then Me.FLPanelUsers.Controls.AddRange((From user As String In ToGroupUsers Select GetUserLabel(user, Color.DarkGray)).ToArray)
            If ToOneUsers.Count > 0 Then Me.FLPanelCCUsers.Controls.AddRange((From user As String In ToOneUsers Select GetUserLabel(user, Template.FORE_COLOR)).ToArray)
            'Reply To Users
            If RToUsers.Count > 0 Then Me.FLPanelCCUsers.Controls.AddRange((From user As String In RToUsers Select GetUserLabel(user, Color.DarkGray)).ToArray)

            Me.FLPanelUsers.ResumeLayout()
            Me.FLPanelCCUsers.ResumeLayout()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every ";" is removed from the text of the last control in each panel. The cast expects a
    ''' Label; if it fails for the first panel, the exception is logged and the second panel is
    ''' skipped.
    ''' </summary>
    Private Sub RemoveSeparatorInLastControl()
        Try
            If Me.FLPanelUsers.Controls.Count > 0 Then
                Dim lbl As Label = CType(Me.FLPanelUsers.Controls(Me.FLPanelUsers.Controls.Count - 1), Label)
                lbl.Text = Replace(lbl.Text, ";", "")
            End If
            If Me.FLPanelCCUsers.Controls.Count > 0 Then
                Dim lbl As Label = CType(Me.FLPanelCCUsers.Controls(Me.FLPanelCCUsers.Controls.Count - 1), Label)
                lbl.Text = Replace(lbl.Text, ";", "")
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub AddMailSentNameToListView(ByVal st As String)
        Try
            If st.Trim() = "" Then
                Return
            End If

            Dim userName As String
            Dim str() As String = _tusers.Split(New [Char]() {";"c})
            Dim tstr() As String = st.Split(New Char() {"|"c})
            ' An unknown numeric id returns at once, adding no label and leaving usersname
            ' unchanged.
            If IsNumeric(tstr(0)) Then
                Dim _User As User.UserInfo = GetUser(CLng(tstr(0)))
                If _User Is Nothing Then Return
                userName = _User.Name
            Else
                userName = tstr(0)
            End If
            Dim frcolor As Color = Template.FORE_COLOR
            ' Any "|R" in the entry gives DarkGray; any other flag keeps Template.FORE_COLOR.
            If st.Contains("|") Then
                If st.Contains("|R") Then
                    frcolor = Color.DarkGray
                End If
            End If
            ' The panel is chosen by the same test as the loop in
            ' AddMailSentUsersToFlowLayoutPanel. A name not matched in ToUsers goes to
            ' FLPanelCCUsers, and a matched name goes to FLPanelUsers.
            If Not IsContiainAllUsers(ToUsers) AndAlso Not ToUsers.Contains("(") AndAlso Not (";" & ToUsers).Contains(";" & userName & ";") Then
                Me.FLPanelCCUsers.Controls.Add(GetUserLabel(userName, frcolor))
            Else
                Me.FLPanelUsers.Controls.Add(GetUserLabel(userName, frcolor))
            End If
            ' usersname collects every labelled name, each followed by a comma; for example, two
            ' calls with Ann and Bob leave "Ann,Bob,".
            usersname += userName & ","
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

End Class
