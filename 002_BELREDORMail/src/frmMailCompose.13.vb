' Handles the recipient, closing, theming and attachment-copy side of the mail compose form. The
' To and CC recipient boxes get Tab, right-click paste and drag-and-drop handling, and a dragged
' user chip can be moved from one list to the other. The message box switches text direction when
' the input language changes, and closing is guarded by a discard prompt. Theme colors are
' reapplied on demand, and an attachment can be copied into the sent folder under a unique name.
' State shared across handlers includes txtname, which a right-click sets and the paste item
' reads, and _isClosingByEsc, which CanCloseMe sets and FormClosing reads. AddHandlers and
' RemoveHandlers must run as a pair.
Imports System.IO
Imports BELREDOR.Common
Imports BELREDOR.Common.Imaging
Imports BELREDOR.Common.Packet
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports BELREDOR.Controls
Imports BELREDOR.Common.UI
Imports System.Drawing.Design
Imports BELREDOR.Mail.UI
Imports BELREDOR.Common.Threading
Imports Microsoft.Win32
Imports BELREDOR.Plugin

Partial Public Class frmMailCompose
    Inherits Details
    Implements IMailForm

#Region "Handles"
    ''' <summary>
    ''' Only Tab is acted on here, because PreviewKeyDown sees Tab before the box loses focus; the
    ''' To box is passed to tKeyDown.
    ''' </summary>
    Private Sub txtMailUser2_PreviewKeyDown(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs)
        Try
            Select Case e.KeyCode
                Case Keys.Tab
                    tKeyDown(txtMailUser2)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This mirrors the To handler but passes the CC box to tKeyDown.
    ''' </summary>
    Private Sub txtMailUserCC2_PreviewKeyDown(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs)
        Try
            Select Case e.KeyCode
                Case Keys.Tab
                    tKeyDown(txtMailUserCC2)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The spell-check language is switched first, and then the message direction is recomputed
    ''' with the full-text check, since the typed content may now call for a different direction.
    ''' </summary>
    Private Sub frmMailCompose_InputLanguageChanged(sender As Object, e As InputLanguageChangedEventArgs) Handles Me.InputLanguageChanged
        ChangeSpellCheckLanguage()
        CheckSendBoxRTL(True)
    End Sub
    ''' <summary>
    ''' RightToLeft is assigned only when the computed value differs, so an unchanged direction
    ''' leaves the control untouched; any error is logged and the current direction is kept.
    ''' </summary>
    Private Sub CheckSendBoxRTL(Optional isFullRTL As Boolean = False)
        Try
            Dim rtl As RightToLeft = CheckRTL(txtMail.Text, isFullRTL)
            If txtMail.RightToLeft <> rtl Then
                txtMail.RightToLeft = rtl
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' set right to left mode by selected language
    ''' </summary>
    Private Function CheckRTL(ByVal content As String, Optional checkFullRTL As Boolean = False) As RightToLeft
        ' No is the fallback: if any of the checks throws, the catch logs the error and this
        ' default is returned.
        Dim rtl As RightToLeft = System.Windows.Forms.RightToLeft.No
        Dim retRTL As Boolean
        Try
            ' Empty or null content has no text to inspect, so the parameterless IsRTL overload
            ' decides instead; checkFullRTL only matters when there is text.
            If String.IsNullOrEmpty(content) Then
                retRTL = IsRTL()
            ElseIf checkFullRTL Then
                retRTL = IsFullRTL(content)
            Else
                retRTL = IsRTL(content)
            End If
            If retRTL Then
                rtl = System.Windows.Forms.RightToLeft.Yes
            Else
                rtl = System.Windows.Forms.RightToLeft.No
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return rtl
    End Function

    ''' <summary>
    ''' Once _isFormClose is set, every later close passes straight through. Otherwise the close is
    ''' cancelled only when the plugin host is not in default view, the close did not come from Esc,
    ''' and CanCloseMe reports that the user kept the unsent message.
    ''' </summary>
    Private Sub frmMailCompose_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            If _isFormClose Then Exit Sub
            If Not PLUGIN_HOST.GetDefaultView AndAlso Not _isClosingByEsc AndAlso Not CanCloseMe(True) Then
                e.Cancel = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' txtname records which box was right-clicked, because mnuPasteUsers_Click reads it later to
    ''' choose To or CC. The menu also opens on left clicks only if some other code shows it.
    ''' </summary>
    Private Sub txtMailUser2_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        Try
            txtname = "txtMailUser2"
            If e.Button = Windows.Forms.MouseButtons.Right Then
                ' Clipboard.GetText returns an empty string when there is no text, so the Equals
                ' check covers that case. Paste is offered only when the text holds at least one
                ' ';', which matches the "a;b;" format the copy item writes.
                Dim validInput As String = Clipboard.GetText(TextDataFormat.UnicodeText)
                If Not validInput.Equals("") AndAlso validInput.Contains(";") Then
                    mnuPasteUsers.Enabled = True
                Else
                    mnuPasteUsers.Enabled = False
                End If
                mnuPasteMail.Show(CType(sender, Control), New Point(e.X, e.Y))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the To handler, but it records the CC box name so that a paste lands in CC.
    ''' </summary>
    Private Sub txtMailUserCC2_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        Try
            txtname = "txtMailUserCC2"
            If e.Button = Windows.Forms.MouseButtons.Right Then
                Dim validInput As String = Clipboard.GetText(TextDataFormat.UnicodeText)
                If Not validInput.Equals("") AndAlso validInput.Contains(";") Then
                    mnuPasteUsers.Enabled = True
                Else
                    mnuPasteUsers.Enabled = False
                End If
                mnuPasteMail.Show(CType(sender, Control), New Point(e.X, e.Y))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The panel's own control name is stored, so a right-click on FLPanelTo routes a paste to To
    ''' and one on FLPanelCC routes it to CC, through the name test in mnuPasteUsers_Click.
    ''' </summary>
    Private Sub FLPanelCC_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        Try
            txtname = CType(sender, Control).Name
            If e.Button = Windows.Forms.MouseButtons.Right Then
                Dim validInput As String = Clipboard.GetText(TextDataFormat.UnicodeText)
                If Not validInput.Equals("") AndAlso validInput.Contains(";") Then
                    mnuPasteUsers.Enabled = True
                Else
                    mnuPasteUsers.Enabled = False
                End If
                mnuPasteMail.Show(CType(sender, Control), New Point(e.X, e.Y))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copying leaves the clipboard untouched when the selected list is empty; Clear runs only
    ''' right before new text is set.
    ''' </summary>
    Private Sub mnuCopyUsers_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCopyUsers.Click
        Try
            Dim users As String = ""
            ' The list of the box the menu belongs to, as the paste item takes it: "a;b;".
            users = If(ccusers, txtCCusers.Text, txtMailUsers.Text)

            If Not String.IsNullOrEmpty(users) Then
                Clipboard.Clear()
                Clipboard.SetText(users, TextDataFormat.UnicodeText)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The clipboard text is split on ';' and only segments followed by a ';' are used. For "a;b;"
    ''' Split gives {"a","b",""}, UBound is 2, and the loop visits indexes 0 and 1, so both a and b
    ''' are added. For "a;b" only a is added, and empty segments from ";;" are skipped.
    ''' </summary>
    Private Sub mnuPasteUsers_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim strtempUsers As String = Clipboard.GetText(TextDataFormat.UnicodeText)
            Dim arrUnames As String() = strtempUsers.Split(";"c)
            For i As Integer = 0 To UBound(arrUnames) - 1
                If Not arrUnames(i).Equals("") Then
                    ' The box name is compared in lower case. txtMailUser2 and FLPanelTo route to
                    ' the To list, and any other name, including both CC controls, routes to CC.
                    ' Each name gets a chip through AddMailUserBox and is also appended with a
                    ' trailing ';' to the hidden list text.
                    If txtname.ToLower.Equals("txtmailuser2") OrElse txtname.ToLower.Equals("flpanelto") Then
                        AddMailUserBox(arrUnames(i), False)
                        txtMailUsers.Text = txtMailUsers.Text + arrUnames(i) + ";"
                    Else
                        txtCCusers.Text = txtCCusers.Text + arrUnames(i) + ";"
                        AddMailUserBox(arrUnames(i), True)
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The copy target is MAIL_SENT_PATH under the source file name. If the copy fails, the error
    ''' is logged and the original source path is returned instead, so callers always get a usable
    ''' path.
    ''' </summary>
    Private Function CopyFileToSentBox(sourceFullPath As String) As String
        Dim _filename As String = Path.GetFileName(sourceFullPath)
        Dim destPath As String = Path.Combine(MAIL_SENT_PATH, _filename)
        Try
            Dim index As Short = 0
            Dim _fname_noext As String = Path.GetFileNameWithoutExtension(sourceFullPath)
            Dim ext As String = Path.GetExtension(sourceFullPath)
            ' A base name over 50 characters is cut to 46 before any collision check, which leaves
            ' room for a counter suffix; the extension is kept.
            If _fname_noext.Length > 50 Then
                _fname_noext = Strings.Left(_fname_noext, 46)
                _filename = String.Format("{0}{1}", _fname_noext, ext)
                destPath = Path.Combine(MAIL_SENT_PATH, _filename)
            End If
            ' On a collision, a trailing "(digits)" is stripped first so that counters do not
            ' stack. For example, "M201503010500(3).txt" becomes base "M201503010500", and the
            ' loop then tries "(1)", "(2)" and so on until a free name turns up.
            If File.Exists(destPath) Then
                'M201503010500(4)
                'M201503010500(3)(1)
                Dim mtch As Match = Regex.Match(_fname_noext, "^(?<Filename>.*)\((?<Number>\d*)\)$", RegexOptions.IgnoreCase)
                If mtch.Success Then
                    _fname_noext = mtch.Groups("Filename").Value
                End If
                Do
                    index = index + 1S
                    ' After 50 numbered tries the suffix becomes a timestamp in the invariant
                    ' culture instead of a counter; the loop still re-checks that the resulting
                    ' name is free.
                    If index > 50S Then
                        _filename = String.Format("{0}({1}){2}", _fname_noext, Now.ToString("yyyyMMddhhmmss", CultureInfo.InvariantCulture), ext)
                    Else
                        _filename = String.Format("{0}({1}){2}", _fname_noext, index, ext)
                    End If
                Loop While File.Exists(Path.Combine(MAIL_SENT_PATH, _filename))
            End If
            ' destPath is rebuilt here because _filename may have changed in either branch above.
            ' File.Copy does not overwrite, so a name taken after the check makes the copy throw
            ' and fall back to the source path.
            destPath = Path.Combine(MAIL_SENT_PATH, _filename)
            File.Copy(sourceFullPath, destPath)
        Catch ex As Exception
            LogData(ex)
            destPath = sourceFullPath
        End Try
        Return destPath
    End Function
#End Region

#Region "Drag-Drop"
    ''' <summary>
    ''' Each drop target accepts only a dragged MailUsers chip and reports it as a Move. Anything
    ''' else, such as files or text, gets None, so DragDrop is never raised for it.
    ''' </summary>
    Private Sub txtMailUserCC2_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs)
        Try
            If e.Data.GetDataPresent(GetType(MailUsers)) Then
                e.Effect = DragDropEffects.Move
            Else
                e.Effect = DragDropEffects.None
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub txtMailUser2_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs)
        Try
            If e.Data.GetDataPresent(GetType(MailUsers)) Then
                e.Effect = DragDropEffects.Move
            Else
                e.Effect = DragDropEffects.None
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub FLPanelCC_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs)
        Try
            If e.Data.GetDataPresent(GetType(MailUsers)) Then
                e.Effect = DragDropEffects.Move
            Else
                e.Effect = DragDropEffects.None
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub FLPanelTo_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs)
        If e.Data.GetDataPresent(GetType(MailUsers)) Then
            e.Effect = DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Dropping a chip on To first removes the user from the other list, then moves the name in the
    ''' hidden text lists, then adds a To chip. OnUserRemoved receives True here while the other two
    ''' calls receive False, which mirrors the CC handlers.
    ''' </summary>
    Private Sub txtMailUser2_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs)
        Try
            If e.Data.GetDataPresent(GetType(MailUsers)) Then
                Dim mail As MailUsers = CType(e.Data.GetData(GetType(MailUsers)), MailUsers)
                OnUserRemoved(mail.uname, True)
                ChangeUsersInTextbox(mail.uname, False)
                AddMailUserBox(mail.uname, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This is the CC mirror of the To drop: OnUserRemoved gets False, and both
    ''' ChangeUsersInTextbox and AddMailUserBox get True.
    ''' </summary>
    Private Sub txtMailUserCC2_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs)
        Try
            If e.Data.GetDataPresent(GetType(MailUsers)) Then
                Dim mail As MailUsers = CType(e.Data.GetData(GetType(MailUsers)), MailUsers)
                OnUserRemoved(mail.uname, False)
                ChangeUsersInTextbox(mail.uname, True)
                AddMailUserBox(mail.uname, True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A drop on the CC panel behaves exactly like a drop on the CC text box.
    ''' </summary>
    Private Sub FLPanelCC_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs)
        Try
            If e.Data.GetDataPresent(GetType(MailUsers)) Then
                Dim mail As MailUsers = CType(e.Data.GetData(GetType(MailUsers)), MailUsers)
                OnUserRemoved(mail.uname, False)
                ChangeUsersInTextbox(mail.uname, True)
                AddMailUserBox(mail.uname, True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A drop on the To panel behaves exactly like a drop on the To text box.
    ''' </summary>
    Private Sub FLPanelTo_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs)
        Try
            If e.Data.GetDataPresent(GetType(MailUsers)) Then
                Dim mail As MailUsers = CType(e.Data.GetData(GetType(MailUsers)), MailUsers)
                OnUserRemoved(mail.uname, True)
                ChangeUsersInTextbox(mail.uname, False)
                AddMailUserBox(mail.uname, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Events Methods"
    ''' <summary>
    ''' Header controls are toggled on every activation. Only a mail form raises the select-tab
    ''' event with its key, and the CC height and mail spacing are recomputed only when _msgid is
    ''' set.
    ''' </summary>
    Private Sub frmMailCompose_ActivePluginForm(ByVal pluginKey As String) Handles Me.ActivePluginForm
        Try
            ToggleHeaderControls()
            If IsMail() Then
                EventHandlers.RaiseSelectTab(MyBase.Key)
                If Not String.IsNullOrEmpty(_msgid) Then
                    ResetToCCHeight()
                    AdjustMailSpace()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only a mail form raises the matching unselect-tab event on deactivation, which pairs with
    ''' the select raised on activation.
    ''' </summary>
    Private Sub frmMailCompose_DeactivePluginForm(ByVal pluginKey As String) Handles Me.DeactivePluginForm
        Try
            If IsMail() Then
                EventHandlers.RaiseUnselectTab(MyBase.Key)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Helper Methods"
    ''' <summary>
    ''' Check that users contains all_users or not.
    ''' </summary>
    Private Function IsContiainAllUsers(users As String) As Boolean
        ' This is a substring test against the first two entries of _allUsers, so the marker can
        ' appear anywhere inside a ';'-joined list. If an exception is thrown, the catch falls
        ' through and the function returns the Boolean default, False.
        Try
            If users.Contains(_allUsers(0)) Then
                Return True
            ElseIf users.Contains(_allUsers(1)) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Unlike IsContiainAllUsers, this needs the whole string to equal an entry of _allUsers. A
    ''' failure also yields False.
    ''' </summary>
    Private Function IsEqualToAllUsers(user As String) As Boolean
        Try
            Return _allUsers.Contains(user)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
#End Region

#Region "Handles"
    ''' <summary>
    ''' Handlers go on the inner TBox of each composite recipient box, so keys, focus and mouse
    ''' events come from the actual text box. Calling this twice without RemoveHandlers registers
    ''' each handler twice, and every event then runs it twice.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            AddHandler txtMailUser2.TBox.TextChanged, AddressOf txtMailUser2_TextChanged
            AddHandler txtMailUser2.TBox.GotFocus, AddressOf txtMailUser2_GotFocus
            AddHandler txtMailUser2.TBox.KeyDown, AddressOf txtMailUser2_KeyDown
            AddHandler txtMailUser2.TBox.PreviewKeyDown, AddressOf txtMailUser2_PreviewKeyDown
            AddHandler txtMailUser2.TBox.MouseDown, AddressOf txtMailUser2_MouseDown

            AddHandler txtMailUserCC2.TBox.GotFocus, AddressOf txtMailUserCC2_GotFocus
            AddHandler txtMailUserCC2.TBox.KeyDown, AddressOf txtMailUserCC2_KeyDown
            AddHandler txtMailUserCC2.TBox.TextChanged, AddressOf txtMailUserCC2_TextChanged
            AddHandler txtMailUserCC2.TBox.PreviewKeyDown, AddressOf txtMailUserCC2_PreviewKeyDown
            AddHandler txtMailUserCC2.TBox.MouseDown, AddressOf txtMailUserCC2_MouseDown

            AddHandler Template.OnThemeChange, AddressOf OnThemeChange
            AddHandler EventHandlers.SentMail, AddressOf OnAfterMailSent
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This must name exactly the delegates that AddHandlers attached, or the theme-change and
    ''' sent-mail subscriptions stay attached after the form is done.
    ''' </summary>
    Private Sub RemoveHandlers()
        Try
            RemoveHandler txtMailUser2.TBox.TextChanged, AddressOf txtMailUser2_TextChanged
            RemoveHandler txtMailUser2.TBox.GotFocus, AddressOf txtMailUser2_GotFocus
            RemoveHandler txtMailUser2.TBox.KeyDown, AddressOf txtMailUser2_KeyDown
            RemoveHandler txtMailUser2.TBox.PreviewKeyDown, AddressOf txtMailUser2_PreviewKeyDown
            RemoveHandler txtMailUser2.TBox.MouseDown, AddressOf txtMailUser2_MouseDown

            RemoveHandler txtMailUserCC2.TBox.TextChanged, AddressOf txtMailUserCC2_TextChanged
            RemoveHandler txtMailUserCC2.TBox.GotFocus, AddressOf txtMailUserCC2_GotFocus
            RemoveHandler txtMailUserCC2.TBox.KeyDown, AddressOf txtMailUserCC2_KeyDown
            RemoveHandler txtMailUserCC2.TBox.PreviewKeyDown, AddressOf txtMailUserCC2_PreviewKeyDown
            RemoveHandler txtMailUserCC2.TBox.MouseDown, AddressOf txtMailUserCC2_MouseDown

            RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
            RemoveHandler EventHandlers.SentMail, AddressOf OnAfterMailSent
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The base form colors are applied first, then the control-level template colors, and then the
    ''' header controls are toggled.
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            SetBGColor()
            SetTemplateColor()
            ToggleHeaderControls()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetTemplateColor()
        ' SuspendLayout sits outside the Try and ResumeLayout after it, so layout always resumes
        ' even when a color assignment throws and is logged.
        Me.SuspendLayout()
        Try
            pnlAttach.BackColor = Template.CHAT_BG_COLOR
            pnlAutoClose.BackColor = Template.CHAT_BG_COLOR
            pnlBottom.BackColor = Template.CHAT_BG_COLOR
            pnlbt.BackColor = Template.CHAT_BG_COLOR
            pnlCC.BackColor = Template.CHAT_BG_COLOR
            pnlccenter.BackColor = Template.CHAT_BG_COLOR
            pnlcenter.BackColor = Template.CHAT_BG_COLOR
            pnlCompose.BackColor = Template.CHAT_BG_COLOR
            pnlhtml.BackColor = Template.CHAT_BG_COLOR
            PnlhtmMail.BackColor = Template.CHAT_BG_COLOR
            pnlLsvAttach.BackColor = Template.CHAT_BG_COLOR
            ' The header panel uses the tab separator color instead of the background color.
            pnlHeader.BackColor = Template.CHAT_TAB_SEP
            pnlto.BackColor = Template.CHAT_BG_COLOR
            pnlToolBar.BackColor = Template.CHAT_BG_COLOR
            pnlTop.BackColor = Template.CHAT_BG_COLOR
            pnlTopAttach.BackColor = Template.CHAT_BG_COLOR
            pnltxtAutoclose.BackColor = Template.CHAT_BG_COLOR
            pnltxtcc.BackColor = Template.CHAT_BG_COLOR
            pnltxtto.BackColor = Template.CHAT_BG_COLOR
            tsMailCompose.BackColor = Template.CHAT_BG_COLOR
            lsvAttach.BackColor = Template.CHAT_BG_COLOR
            lsvAttach.ForeColor = Template.HEADER_FORE_COLOR2

            FLPanelTo.BackColor = Template.CHAT_BG_COLOR
            FLPanelCC.BackColor = Template.CHAT_BG_COLOR

            txtMail.BackColor = Template.CHAT_BG_COLOR
            txtCCusers.BackColor = Template.CHAT_BG_COLOR
            txtClose.BackColor = Template.CHAT_BG_COLOR
            txtMail.BackColor = Template.CHAT_BG_COLOR
            txtMailUser2.BackColor = Template.CHAT_BG_COLOR
            txtMailUserCC2.BackColor = Template.CHAT_BG_COLOR
            txtMailUsers.BackColor = Template.CHAT_BG_COLOR
            txtSubject.BackColor = Template.CHAT_BG_COLOR

            txtMail.ForeColor = Template.FORE_COLOR
            txtCCusers.ForeColor = Template.HEADER_FORE_COLOR2
            txtClose.ForeColor = Template.HEADER_FORE_COLOR2
            txtMailUser2.ForeColor = Template.HEADER_FORE_COLOR2
            txtMailUserCC2.ForeColor = Template.HEADER_FORE_COLOR2
            txtMailUsers.ForeColor = Template.HEADER_FORE_COLOR2
            txtSubject.ForeColor = Template.HEADER_FORE_COLOR2

            ' The inner panel and text box of each composite recipient box are colored explicitly,
            ' in addition to the outer control.
            txtMailUser2.TPanel.BackColor = Template.CHAT_BG_COLOR
            txtMailUser2.TBox.BackColor = Template.CHAT_BG_COLOR
            txtMailUser2.TBox.ForeColor = Template.HEADER_FORE_COLOR2

            txtMailUserCC2.TPanel.BackColor = Template.CHAT_BG_COLOR
            txtMailUserCC2.TBox.BackColor = Template.CHAT_BG_COLOR
            txtMailUserCC2.TBox.ForeColor = Template.HEADER_FORE_COLOR2

            lblSend.BackColor = Template.CHAT_BG_COLOR
            lblTo.ForeColor = Template.CONTROL_CAPTION_COLOR
            lblCc.ForeColor = Template.CONTROL_CAPTION_COLOR
            lblSubject.ForeColor = Template.CONTROL_CAPTION_COLOR
            lblsec.ForeColor = Template.CONTROL_CAPTION_COLOR
            chkAutoClose.ForeColor = Template.CONTROL_CAPTION_COLOR
            lblHeaderTitle.ForeColor = Template.CHAT_NAME_HEADER

            ' The recipient chips already in both panels are recolored so they match the new
            ' theme.
            SetBgToFlowLayout(FLPanelTo)
            SetBgToFlowLayout(FLPanelCC)

            ToggleHeaderControls()
        Catch ex As Exception
            LogData(ex)
        End Try
        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Only MailUsers children are recolored; any other control in the panel keeps its colors.
    ''' </summary>
    Private Sub SetBgToFlowLayout(fPnl As FlowLayoutPanel)
        Try
            For index As Int16 = fPnl.Controls.Count - 1S To 0S Step -1S
                If TypeOf fPnl.Controls(index) Is MailUsers Then
                    CType(fPnl.Controls(index), MailUsers).SetBackColor()
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This delegates to the base overload, using the current template's dark-theme flag and its
    ''' active and inactive background colors.
    ''' </summary>
    Public Overloads Sub SetBGColor() Implements IMailForm.SetBGColor
        MyBase.SetBGColor(Template.IS_DARK_THEME, Template.ACTIVE_BG_COLOR2, Template.POPUP_INACTIVE_BG_COLOR, "")
    End Sub

    ''' <summary>
    ''' While the pointer is over a submenu item, both that item's parent drop-down and mnuMail stay
    ''' open. The sender must be a ToolStripMenuItem whose OwnerItem is also a ToolStripMenuItem,
    ''' otherwise the casts throw.
    ''' </summary>
    Private Sub ContextMenu_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        CType(CType(sender, ToolStripMenuItem).OwnerItem, ToolStripMenuItem).DropDown.AutoClose = False
        mnuMail.AutoClose = False
    End Sub

    ''' <summary>
    ''' AutoClose is restored on both menus when the pointer leaves, so they close normally again.
    ''' </summary>
    Private Sub ContextMenu_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        CType(CType(sender, ToolStripMenuItem).OwnerItem, ToolStripMenuItem).DropDown.AutoClose = True
        mnuMail.AutoClose = True
    End Sub

    ''' <summary>
    ''' The two parent group items keep the root menu open while hovered, so their submenus can be
    ''' reached.
    ''' </summary>
    Private Sub ParentContextMenu_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles mnuToGroup.MouseEnter, mnuChatGroups.MouseEnter
        mnuMail.AutoClose = False
    End Sub

    Private Sub ParentContextMenu_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles mnuToGroup.MouseLeave, mnuChatGroups.MouseLeave
        mnuMail.AutoClose = True
    End Sub

    ''' <summary>
    ''' The close validator runs only while the send label is enabled. When the result is valid, the
    ''' caller's flag is stored in _isClosingByEsc, which FormClosing then reads to skip its own
    ''' check. If validation throws, closing is allowed.
    ''' </summary>
    Private Function CanCloseMe(Optional isClosingByEsc As Boolean = True) As Boolean Implements IMailForm.CanCloseMe
        Try
            Dim vArgs As New ValidateEventArgs()
            vArgs.ShowAlert = True
            If Me.lblSend.Enabled Then
                frmMailCompose_CloseTabValidator(vArgs)
            End If
            If vArgs.IsValid Then
                _isClosingByEsc = isClosingByEsc
            End If
            Return vArgs.IsValid
        Catch ex As Exception
            LogData(ex)
        End Try
        Return True
    End Function

    Private Sub frmMailCompose_CloseTabValidator(ByVal args As ValidateEventArgs) Handles Me.CloseTabValidator
        Try
            ' A prompt is needed only when this form is the sender and the body has non-blank
            ' text. When ShowAlert is set, answering No blocks the close; when it is not set, the
            ' close is always blocked.
            If _isSender AndAlso Not String.IsNullOrEmpty(txtMail.Text.Trim()) Then
                If args.ShowAlert Then
                    If MessageBox.Show(ChangeLanguageForText("There is an unsent message. Discard it?"), PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then
                        args.IsValid = False
                    End If
                Else
                    args.IsValid = False
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function IsNewAnnouncement() As Boolean
        ' The window title is compared exactly and case-sensitively.
        Return Me.Text.Equals("New Announcement")
    End Function

    Private Function IsAnnouncement() As Boolean
        ' Tag must be set before this is called, because Tag.Equals on Nothing throws.
        Return Me.Tag.Equals("A")
    End Function

    Private Sub SetBodyHeight()
        Try
            Dim tmplen As Integer
            Dim headerLen As Integer
            ' The header height counts only while pnlHeader is a child of pnlccenter.
            If pnlccenter.Controls.Contains(pnlHeader) Then
                headerLen = pnlHeader.Height
            End If

            ' For example, a top panel of 80 plus a 30-pixel header gives 80 + 60 + 30 = 170, and
            ' 140 without the header.
            MyBase.BodyHeight = tmplen + pnlTop.Height + 60 + headerLen
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function IsValidMergeAnnouncement() As Boolean
        ' All four conditions must hold: the form is an announcement, it is not a new one, the
        ' host reports group announcements, and the host is in default view.
        If IsAnnouncement() AndAlso Not IsNewAnnouncement() AndAlso _host.GetGroupAnnouncement AndAlso _host.GetDefaultView() Then
            Return True
        End If
        Return False
    End Function

#End Region

End Class
