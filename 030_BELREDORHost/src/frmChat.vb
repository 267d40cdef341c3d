''' <summary>
''' A conversation with one user or one group chat: its messages in order, a text box and Send, and the commands that
''' hand on to the existing code: a file to the user through 018 (the button, or files dropped on the window), a voice
''' or video call through the host (006's call toolbar), a snip through 015's editor opened with this chat's key. The host opens
''' one window per key and shows in it what arrives.
''' </summary>
Public Class frmChat
    Inherits Form

    Private ReadOnly _host As PluginHost
    ''' <summary>The user's key, or the group chat's room key.</summary>
    Public ReadOnly Key As String
    ''' <summary>Where the chat's messages go: the user's or the room's address.</summary>
    Public ReadOnly [To] As Jid
    Public ReadOnly IsGroupChat As Boolean
    Private ReadOnly lstMessages As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False, .HorizontalScrollbar = True}
    Private ReadOnly pnlSend As New Panel With {.Dock = DockStyle.Bottom, .Height = 60}
    Private ReadOnly txtMessage As New Common.UndoTextBox With {.Dock = DockStyle.Fill, .Multiline = True}
    Private WithEvents btnSend As New Button With {.Text = "Send", .Dock = DockStyle.Right, .Width = 80}
    Private ReadOnly pnlCommands As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
    Private WithEvents btnFile As New Button With {.Text = "Send file", .AutoSize = True}
    Private WithEvents btnVoiceCall As New Button With {.Text = "Voice call", .AutoSize = True}
    Private WithEvents btnVideoCall As New Button With {.Text = "Video call", .AutoSize = True}
    Private WithEvents btnSnip As New Button With {.Text = "Snip", .AutoSize = True}

    Public Sub New(host As PluginHost, key As String, toJid As Jid, title As String, isGroupChat As Boolean)
        _host = host
        Me.Key = key
        [To] = toJid
        Me.IsGroupChat = isGroupChat
        Text = title
        Size = New Size(420, 480)
        AllowDrop = True
        pnlSend.Controls.Add(txtMessage)
        pnlSend.Controls.Add(btnSend)
        pnlCommands.Controls.Add(btnFile)
        ' A call is between two users.
        If Not isGroupChat Then pnlCommands.Controls.AddRange({btnVoiceCall, btnVideoCall})
        pnlCommands.Controls.Add(btnSnip)
        Controls.Add(lstMessages)
        Controls.Add(pnlSend)
        Controls.Add(pnlCommands)
        AcceptButton = btnSend
    End Sub

    ''' <summary>The lines shown, oldest first.</summary>
    Public ReadOnly Property Lines As String()
        Get
            Return lstMessages.Items.Cast(Of String)().ToArray()
        End Get
    End Property

    ''' <summary>Adds a line "sender: text" to the conversation and shows it.</summary>
    Public Sub AddLine(sender As String, text As String)
        lstMessages.Items.Add(String.Format("{0}: {1}", sender, text))
        lstMessages.TopIndex = lstMessages.Items.Count - 1
    End Sub

    ''' <summary>The plug-ins' tasks and reminders bring their chat forward with this.</summary>
    Public Sub SetMeActive()
        Show()
        Activate()
    End Sub

    ''' <summary>Puts a text in the box, or sends it at once.</summary>
    Public Sub SetMessage(msg As String, send As Boolean)
        txtMessage.Text = msg
        If send Then btnSend_Click(btnSend, EventArgs.Empty)
    End Sub

    ''' <summary>An empty message is not sent.</summary>
    Private Sub btnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click
        Dim msg = txtMessage.Text.Trim()
        If msg.Length = 0 Then Return
        _host.SendChat(Me, msg)
        AddLine(_host.CurrentUser.DisplayName, msg)
        txtMessage.Clear()
    End Sub

    ''' <summary>Offers a file to the chat's user through 018 and notes it in the conversation.</summary>
    Public Sub SendFile(path As String)
        Call New BELREDOR.File.FileTransfer().Init([To], path, "", False, isChatRoom:=IsGroupChat)
        AddLine(_host.CurrentUser.DisplayName, "file " & IO.Path.GetFileName(path))
    End Sub

    Private Sub btnFile_Click(sender As Object, e As EventArgs) Handles btnFile.Click
        Using dlg As New OpenFileDialog
            If dlg.ShowDialog(Me) = DialogResult.OK Then SendFile(dlg.FileName)
        End Using
    End Sub

    Private Sub frmChat_DragEnter(sender As Object, e As DragEventArgs) Handles Me.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then e.Effect = DragDropEffects.Copy
    End Sub

    Private Sub frmChat_DragDrop(sender As Object, e As DragEventArgs) Handles Me.DragDrop
        For Each path As String In CType(e.Data.GetData(DataFormats.FileDrop), String())
            SendFile(path)
        Next
    End Sub

    Private Sub btnVoiceCall_Click(sender As Object, e As EventArgs) Handles btnVoiceCall.Click
        _host.StartVoiceCall(Me)
    End Sub

    Private Sub btnVideoCall_Click(sender As Object, e As EventArgs) Handles btnVideoCall.Click
        _host.StartVideoCall(Me)
    End Sub

    ''' <summary>A region of the screen is captured and opened in 015's editor with this chat's key; its Send offers the
    ''' saved image to the chat's user, its New snip starts another capture.</summary>
    Private Sub btnSnip_Click(sender As Object, e As EventArgs) Handles btnSnip.Click
        frmMain.StartSnip(Me, _host, Key, AddressOf SendFile)
    End Sub
End Class
