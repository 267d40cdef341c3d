Imports System.Runtime.InteropServices
Imports BELREDOR.Common
Imports BELREDOR.Plugin

''' <summary>
''' The part of frmMailDisplay that stood only in the frmMailCompose pieces (.vb, .3, .4, .4.2, .5):
''' the constructors the list and the module call, the fields and helpers the display pieces use,
''' and the handlers of the form's own events.
''' </summary>
Partial Public Class frmMailDisplay

    Private components As System.ComponentModel.IContainer

    Private Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal Hwnd As Integer, ByVal nIndex As Integer) As Integer
    Private Const GWL_STYLE As Integer = (-16)
    Private Const WS_VSCROLL As Integer = &H200000
    Private Const WS_HSCROLL As Integer = &H100000

    Public fSelectUsers As SelectedUsersMaster
    Private _slimScrollTo As SlimGridScrollBar
    Private _slimScrollCC As SlimGridScrollBar
    Private _uid As Integer
    Private _stoptime As Date
    Private _minutes As Long
    Private _seconds As Long
    Private _hours As Long
    Private _lvw As ListViewItem
    Private _stringToPrint As String
    Public FileWorkers As Hashtable
    Public _newtab As Boolean
    Private _isClosingByEsc As Boolean

    ' A mail opened from the list (frmMail.ViewMail).
    Public Sub New(ByVal msgid As String, ByVal tablename As String, Optional ByVal mailsent As Boolean = False, Optional ByVal newtab As Boolean = False)
        MyBase.New()
        Me.InitializeComponent()
        SetBGColor()
        ControlsDoubleBuffered()
        _msgid = msgid
        _tablename = tablename
        _isSender = False
        _mailsent = mailsent
        _newtab = newtab
        MyBase.Key = String.Format("M_{0}", msgid)
        MyBase.ImageKey = "Mail"
        Me.Tag = "M"
        Me.Text = "Mail"
        Me.lblOMicon.Image = My.Resources.mail_unsel3
        Me.Icon = My.Resources.mail_32_new
        Me.SetHeaderTitle()
    End Sub

    ' A received announcement (MailModule.ProcessReceivedMail).
    Public Sub New(ByVal messageID As String, ByVal from As String, ByVal fromKey As BELREDOR.Packet.Jid, ByVal receivedDate As Date,
                   ByVal filesAttach As String, ByVal msg As String, ByVal close1 As String, ByVal isApiNotification As Boolean,
                   ByVal apiColor As String, ByVal txtformat As String, ByVal remoteServerID As Int64)
        MyBase.New()
        Me.InitializeComponent()
        SetBGColor()
        ControlsDoubleBuffered()
        Me.Tag = "A"
        MyBase.Key = "Announcement"
        MyBase.ImageKey = "Announcement"
        Me.Text = "Announcement"
        Me.lblOMicon.Image = My.Resources.sound1
        Me.lblOMicon.Width = 26
        Me.Icon = My.Resources.sound
        _isSender = False
        _messageId = messageID
        _from = from
        _receiveddate = receivedDate
        _fileattach = filesAttach
        _rmsg = msg
        _cclose = close1
        _fromJid = fromKey
        If fromKey IsNot Nothing Then
            _uid = CInt(UserID(fromKey.ToString()))
        End If
        _remoteServerID = remoteServerID
        If txtformat IsNot Nothing Then
            _txtformat = Me.ApplyTextStyle(txtformat)
        End If
        Me.SetHeaderTitle()
    End Sub

    Private Sub SetHeaderTitle()
        Try
            If Me.Text.Equals("Mail") Then
                lblHeaderTitle.Text = ChangeLanguageForText("Mail")
            Else
                lblHeaderTitle.Text = ChangeLanguageForText("Announcement")
            End If
            SetHeaderCloseImage()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetHeaderCloseImage()
        lblHeaderClose.Image = IIf(Template.IS_DARK_THEME, My.Resources.close_18_n2, My.Resources.close_18_n1)
    End Sub

    Private Sub lblHeaderClose_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblHeaderClose.MouseHover
        lblHeaderClose.Image = My.Resources.close_18_r
    End Sub

    Private Sub lblHeaderClose_MouseLeave(sender As Object, e As EventArgs) Handles lblHeaderClose.MouseLeave
        SetHeaderCloseImage()
    End Sub

    Private Sub lblHeaderClose_Click(sender As Object, e As EventArgs) Handles lblHeaderClose.Click
        Try
            If Not CanCloseMe(True) Then Return
            Me.Close()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' The label shows "Reminder ..." notices as a rounded pill (as frmAddNote's).
    Private Sub lblnotifyRemind_Paint(sender As Object, e As PaintEventArgs) Handles lblnotifyRemind.Paint
        Dim lbl As Label = CType(sender, Label)
        If lbl.Tag Is Nothing OrElse Not lbl.Tag.ToString.Contains("Reminder") Then Return
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.Clear(lbl.Parent.BackColor)
        Using b As New SolidBrush(Color.FromArgb(200, lbl.BackColor))
            GraphicsHelper.FillRoundedRectangle(e.Graphics, New Rectangle(0, 0, lbl.Width - 1, lbl.Height - 1), b, lbl.Height \ 2)
        End Using
        TextRenderer.DrawText(e.Graphics, lbl.Text, lbl.Font, lbl.ClientRectangle, lbl.ForeColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
    End Sub

    ''' <summary> The mail body is written into the page the browser already holds, so the page is made first. </summary>
    Private Sub LoadWebrMailforDisplayMail()
        Try
            If webrMail.Document Is Nothing Then
                webrMail.DocumentText = "<html><head><style>" & HtmlHelper.GetStyles() & "</style><script>" & HtmlHelper.GetJavascript() & "</script></head><body></body></html>"
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub CopyReceive()
        Try
            If webrMail.Document Is Nothing Then Return
            Dim doc As mshtml.IHTMLDocument2 = CType(webrMail.Document.DomDocument, mshtml.IHTMLDocument2)
            Dim tr As mshtml.IHTMLTxtRange = CType(doc.selection.createRange(), mshtml.IHTMLTxtRange)
            If tr.text Is Nothing Then Return
            Dim sHTML As String = tr.htmlText.Trim
            If Not String.IsNullOrEmpty(sHTML) Then
                Clipboard.Clear()
                Clipboard.SetText(RemoveHTMLTag(sHTML), TextDataFormat.UnicodeText)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary> "font|size|color|flags" to a CSS style, e.g. "Segoe UI|10|Red|BI". </summary>
    Function ApplyTextStyle(ByVal textformat As String) As String
        Dim formats() As String = textformat.Split("|")
        Dim style As String = ""
        If formats.Length > 2 Then
            formats(2) = Template.ConvertTemplateForeColor(formats(2))
            style += "COLOR: " & formats(2) & ";"
        End If
        style += " FONT-FAMILY: " & formats(0) & ";"
        If formats.Length > 1 Then style += " FONT-SIZE: " & formats(1) & "pt;"
        If formats.Length > 3 Then
            If formats(3).Contains("B") Then style += " FONT-WEIGHT: bold;"
            If formats(3).Contains("I") Then style += " FONT-STYLE: italic;"
            If formats(3).Contains("U") Then style += " TEXT-DECORATION: underline;"
            If formats(3).Contains("R") Then style += " TEXT-ALIGN: Right;"
        End If
        Return style
    End Function

    Function ReplaceEmojiSymbolToImage(ByVal htm As String) As String
        Return htm
    End Function

    Private Sub ToggleHeaderControls()
        Try
            Dim IsSingle = PLUGIN_HOST.GetSingleWindowView
            lblHeaderImage.Visible = IsSingle
            ctrlSvMoveTab.Visible = IsSingle
            lblHeaderClose.Visible = _defaultView
            lblHeaderImage.Image = IIf(IsMail(), My.Resources.c_mail_1, My.Resources.announcement_s)
            lblHeaderTitle.Padding = New Padding(IIf(IsSingle, 6, 7), 0, 0, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmMailDisplay_SetMoveTabNotification(className As String, newTabCount As Integer, containsMoreTab As Boolean, containsNewTab As Boolean) Handles Me.SetMoveTabNotification
        ctrlSvMoveTab.NewTabCount = newTabCount
        ctrlSvMoveTab.ContainsMoreTab = containsMoreTab
    End Sub

    Private Sub ctrlSvMoveTab_GoToNextTab() Handles ctrlSvMoveTab.GoToNextTab
        Try
            PLUGIN_HOST.MoveToNextTab()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ControlsDoubleBuffered()
        Me.DoubleBuffered = True
        Moddoublebuffer.DoubleBuffered(FLPanelUsers)
        Moddoublebuffer.DoubleBuffered(FLPanelCCUsers)
        Moddoublebuffer.DoubleBuffered(lsvFiles)
        Moddoublebuffer.DoubleBuffered(pnlBottom)
        Moddoublebuffer.DoubleBuffered(pnlToolBar)
    End Sub

    Private Sub ChangeLanguage()
        Try
            If PLUGIN_HOST.LanguageCount() = 0 Then Return
            mnuPrint.Text = ChangeLanguageForText("Print")
            mnuSave.Text = ChangeLanguageForText("Save")
            mnuReply.Text = ChangeLanguageForText("Reply")
            mnuReplyAll.Text = ChangeLanguageForText("Reply All")
            mnuForward.Text = ChangeLanguageForText("Forward")
            mnuDelete.Text = ChangeLanguageForText("Delete")
            mnuOpen.Text = ChangeLanguageForText("Open")
            mnuOpenFolder.Text = ChangeLanguageForText("Open Folder")
            mnuCopyReceive.Text = ChangeLanguageForText("Copy")
            mnuSelectAll.Text = ChangeLanguageForText("SelectAll")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub DisablePanelforDragDrop(ByVal st As Boolean)
        If st = True Then minwin = False
        If _defaultView = False Then pnlhtml.Enabled = st
    End Sub

    Private Sub frmMailDisplay_EnablePanelForDragDrop(ByVal state As Boolean) Handles Me.EnablePanelForDragDrop
        pnlhtml.Enabled = state
    End Sub

    Private Sub frmMailDisplay_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Activated
        If _defaultView = False AndAlso IsAnnouncement() Then _host.SetActiveWindowKey(Key)
        DisablePanelforDragDrop(True)
    End Sub

    ' pnlhtml is disabled while the form is inactive; Activated, Click, DragLeave and DragDrop enable it again.
    Private Sub frmMailDisplay_Deactivate(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Deactivate
        DisablePanelforDragDrop(False)
    End Sub

    Private Sub frmMailDisplay_Click(sender As Object, e As EventArgs) Handles Me.Click, Me.DragLeave, Me.DragDrop
        DisablePanelforDragDrop(True)
    End Sub

    ' A shown mail takes no drop: nothing is accepted.
    Private Sub frmMailDisplay_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles Me.DragEnter
        dragging = True
        e.Effect = DragDropEffects.None
    End Sub

    Private Sub frmMailDisplay_Initiate() Handles Me.Initiate
        Try
            _currentUser = BELREDOR.User.UserServices.GetCurrentUser()
            _mailSentPath = MAIL_SENT_PATH
            _mailInboxPath = MAIL_INBOX_PATH
            Dim forms = If(IsMail(), _host.MailCollection, _host.AnnouncementCollection)
            If Not forms.ContainsKey(Key) Then
                forms.Add(Key, Me)
            Else
                _host.SetDetailActiveWindow(Key)
            End If
            If _from <> "" Then _host.ChangeUnreadMailCount()
            ToggleHeaderControls()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmMailDisplay_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            RemoveHandlers()
            If IsMail() Then
                _host.MailCollection.Remove(Key)
            Else
                _host.AnnouncementCollection().Remove(_messageId)
                _host.AnnouncementCollection().Remove(Key)
            End If
            If _defaultView Then _host.CloseTab(Key, False)
            If IsMail() Then EventHandlers.RaiseClosedTab(Key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ChangeBackgroundforAnnouncement(ByVal clr As Color)
        Try
            pnlHeader.BackColor = Template.CHAT_TAB_SEP
            lblHeaderTitle.BackColor = clr
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ChangeDefaultview()
        lblHeaderClose.Visible = _defaultView
    End Sub

    Private Sub AdjustMailSpace()
        SuspendLayout()
        ResetToCCHeight()
        ResumeLayout()
    End Sub

    ' The To and CC chip panels take the height of their rows.
    Private Sub ResetToCCHeight()
        Try
            FLPanelUsers.Height = FLPanelUsers.GetPreferredSize(New Size(FLPanelUsers.Width, 0)).Height
            FLPanelCCUsers.Height = FLPanelCCUsers.GetPreferredSize(New Size(FLPanelCCUsers.Width, 0)).Height
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function GetComposeHeight(Optional isnew As Boolean = False) As Integer
        Return GetPanelTopHeight(isnew)
    End Function

    ''' <summary> The To names (readers of a received mail) as labels in the To panel. </summary>
    Private Sub AddMailInboxNameToFloatLayoutPanel(ByVal usersList As List(Of String))
        Try
            Me.FLPanelUsers.Controls.AddRange((From name As String In usersList Where name.Trim <> "" Select GetUserLabel(name, Template.FORE_COLOR)).ToArray)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' Names of a sent mail whose ids were not resolved: To names go to the panel of the To ids, CC names to the other.
    Private Sub AddUserNameToRtoUserName(ByVal name As String)
        Me.FLPanelCCUsers.Controls.Add(GetUserLabel(name, Template.FORE_COLOR))
    End Sub

    Private Sub AddUserNameToCCUserName(ByVal name As String)
        If name.Trim = "" Then Return
        Me.FLPanelUsers.Controls.Add(GetUserLabel(name, Template.FORE_COLOR))
    End Sub
    ''' <summary> "report (2).pdf" gives "report.pdf": the counter a saved copy got is dropped (as 018's FileTransfer). </summary>
    Private Function GetOrgFileName(ByVal name As String) As String
        Dim fn As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(name, "(?<filename>.*?)(?<cnt>\(\d*?\))\.\w*", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If fn.Success Then Return fn.Groups("filename").Value.Trim & IO.Path.GetExtension(name)
        Return name
    End Function
End Class
