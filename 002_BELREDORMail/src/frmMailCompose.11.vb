' Partial form class for composing mail. It handles the To and CC recipient boxes: Tab navigation,
' a right-click paste menu, and drag and drop of MailUsers chips between the two lists. It also
' switches the body's text direction, checks whether the form may close, copies files into
' MAIL_SENT_PATH under a free name, wires and unwires event handlers, and applies theme colours
' and slim scroll bars. The field txtname is shared between the right-click handlers, which record
' which box was clicked, and mnuPasteUsers_Click, which uses it to pick the target list. Each
' recipient list is kept twice: as chips in FLPanelTo or FLPanelCC, and as a semicolon string in
' txtMailUsers or txtCCusers.
Imports System.Linq
Imports System.Linq.Enumerable
Imports GS.Parsing.RTF2HTML
Imports System.IO
Imports BELREDOR.Common.Translation
Imports BELREDOR.Common
Imports System.Text.RegularExpressions

Partial Public Class frmMailCompose
    Inherits BELREDOR.Plugin.Details
    Implements Plugin.IMailForm, Plugin.IDetailCommon


#Region "Control Event"
    ''' <summary>
    ''' Attached to the inner TBox in AddHandlers rather than through Handles. Tab is passed to
    ''' tKeyDown with the To control, and every other key is ignored.
    ''' </summary>
    Private Sub txtMailUser2_PreviewKeyDown(sender As Object, e As System.Windows.Forms.PreviewKeyDownEventArgs)
        Try

            Select Case e.KeyCode
                Case Keys.Tab
                    ' allow users to move between controls
                    tKeyDown(txtMailUser2)
                Case Else
            End Select

        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same Tab handling as the To box, except that tKeyDown receives the CC control.
    ''' </summary>
    Private Sub txtMailUserCC2_PreviewKeyDown(sender As Object, e As System.Windows.Forms.PreviewKeyDownEventArgs)
        Try

            Select Case e.KeyCode
                Case Keys.Tab
                    ' allow users to move between controls
                    tKeyDown(txtMailUserCC2)
                Case Else
            End Select

        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A keyboard layout switch moves the spell-check language with it and re-checks the body's
    ''' direction in full-RTL mode.
    ''' </summary>
    Private Sub frmMailCompose_InputLanguageChanged(sender As Object, e As System.Windows.Forms.InputLanguageChangedEventArgs) Handles Me.InputLanguageChanged
        ChangeSpellCheckLanguage()
        CheckSendBoxRTL(True)
    End Sub

    ''' <summary>
    ''' The comparison means RightToLeft is written only when the computed direction differs from
    ''' the current one. Any failure is logged and leaves the direction as it was.
    ''' </summary>
    Private Sub CheckSendBoxRTL(Optional ByVal isFullRTL As Boolean = False)
        Try
            Dim rtlStyle = CheckRTL(txtMail.Text, isFullRTL)
            If txtMail.RightToLeft <> rtlStyle Then
                txtMail.RightToLeft = rtlStyle
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Empty or Nothing content falls back to the parameterless IsRTL, so isFullRTL only matters
    ''' for non-empty text. For example, ("", True) still calls IsRTL() with no argument. If a check
    ''' throws, the result keeps its initial value of No.
    ''' </summary>
    Private Function CheckRTL(ByVal content As String, Optional ByVal isFullRTL As Boolean = False) As RightToLeft
        Dim result As RightToLeft = RightToLeft.No
        Dim isRTL As Boolean
        Try
            If String.IsNullOrEmpty(content) Then
                isRTL = BELREDOR.Common.Func.IsRTL()
            Else
                If isFullRTL Then
                    isRTL = BELREDOR.Common.Func.IsFullRTL(content)
                Else
                    isRTL = BELREDOR.Common.Func.IsRTL(content)
                End If
            End If

            If isRTL Then
                result = RightToLeft.Yes
            Else
                result = RightToLeft.No
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Once _isFormClose is set, closing is never blocked. Because AndAlso short-circuits,
    ''' CanCloseMe (and any alert it shows) runs only when the host is not in default view and the
    ''' close did not come from Esc.
    ''' </summary>
    Private Sub frmMailCompose_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            If _isFormClose Then Exit Sub

            If PLUGIN_HOST.GetDefaultView = False AndAlso _isClosingByEsc = False AndAlso
                CanCloseMe() = False Then
                ' Cancelling here keeps the form open when the validator rejects the close.
                e.Cancel = True
            End If

        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' txtname is recorded for any mouse button, before the right-button check. The paste-users
    ''' item is enabled only for clipboard text that is non-empty and contains ";". For example,
    ''' "a;b" enables it while a lone "a" leaves it disabled.
    ''' </summary>
    Private Sub txtMailUser2_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        Try
            txtname = "txtMailUser2"
            If (e.Button = System.Windows.Forms.MouseButtons.Right) Then
                Dim clipboardText As String
                clipboardText = Clipboard.GetText(System.Windows.Forms.TextDataFormat.UnicodeText)
                If Not (clipboardText.Equals("")) AndAlso clipboardText.Contains(";") Then
                    mnuPasteUsers.Enabled = True
                Else
                    mnuPasteUsers.Enabled = False
                End If
                mnuPasteMail.Show(DirectCast(sender, Control), New System.Drawing.Point(e.X, e.Y))
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' CC counterpart of the To box handler. It records "txtMailUserCC2", so a later paste goes to
    ''' the CC list.
    ''' </summary>
    Private Sub txtMailUserCC2_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        Try
            txtname = "txtMailUserCC2"
            If (e.Button = System.Windows.Forms.MouseButtons.Right) Then
                Dim clipboardText As String
                clipboardText = Clipboard.GetText(System.Windows.Forms.TextDataFormat.UnicodeText)
                If Not (clipboardText.Equals("")) AndAlso clipboardText.Contains(";") Then
                    mnuPasteUsers.Enabled = True
                Else
                    mnuPasteUsers.Enabled = False
                End If
                mnuPasteMail.Show(DirectCast(sender, Control), New System.Drawing.Point(e.X, e.Y))
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The panels store their own control name ("FLPanelTo" or "FLPanelCC"). mnuPasteUsers_Click
    ''' compares it in lower case, and any name other than the To ones is treated as CC.
    ''' </summary>
    Private Sub FLPanelCC_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles FLPanelTo.MouseDown, FLPanelCC.MouseDown
        Try
            txtname = CType(sender, Control).Name

            If (e.Button = System.Windows.Forms.MouseButtons.Right) Then
                Dim clipboardText As String
                clipboardText = Clipboard.GetText(System.Windows.Forms.TextDataFormat.UnicodeText)
                If Not (clipboardText.Equals("")) AndAlso clipboardText.Contains(";") Then
                    mnuPasteUsers.Enabled = True
                Else
                    mnuPasteUsers.Enabled = False
                End If
                mnuPasteMail.Show(DirectCast(sender, Control), New System.Drawing.Point(e.X, e.Y))
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    Private Sub mnuCopyUsers_Click(sender As System.Object, e As System.EventArgs) Handles mnuCopyUsers.Click
        Try
            Dim result As String

            ' The list of the box the menu belongs to, as the paste item takes it: "a;b;".
            result = If(ccusers, txtCCusers.Text, txtMailUsers.Text)
            ' An empty list leaves the clipboard untouched instead of clearing it.
            If Not String.IsNullOrEmpty(result) Then
                System.Windows.Forms.Clipboard.Clear()
                System.Windows.Forms.Clipboard.SetText(result, TextDataFormat.UnicodeText)
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Splits the clipboard text on ";" and adds each non-empty entry both as a chip and to the
    ''' matching semicolon string. For example, "a;;b;" splits into "a", "", "b", "" and adds only a
    ''' and b.
    ''' </summary>
    Private Sub mnuPasteUsers_Click(sender As System.Object, e As System.EventArgs) Handles mnuPasteUsers.Click
        Try
            Dim result As String
            Dim resultArr() As String

            Dim i As Integer

            result = Clipboard.GetText(TextDataFormat.UnicodeText)
            resultArr = result.Split(";"c)

            'empty entries, such as the one after a trailing ";", are skipped
            For i = 0 To UBound(resultArr, 1)
                If Not (resultArr(i).Equals("")) Then
                    ' Only "txtmailuser2" and "flpanelto" route to the To list. Every other
                    ' recorded name, including the CC box and panel, routes to CC.
                    If txtname.ToLower().Equals("txtmailuser2") OrElse txtname.ToLower.Equals("flpanelto") Then
                        Call AddMailUserBox(resultArr(i), False)
                        txtMailUsers.Text = txtMailUsers.Text + resultArr(i) + ";"
                    Else
                        txtCCusers.Text = txtCCusers.Text + resultArr(i) + ";"
                        Call AddMailUserBox(resultArr(i), True)
                    End If

                End If
            Next

        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies a file into MAIL_SENT_PATH and returns the destination path. On any failure it logs
    ''' and returns the original source path instead, so callers always receive a usable path.
    ''' </summary>
    Private Function CopyFileToSentBox(ByVal sourceFullPath As String) As String
        Dim fileName As String = Path.GetFileName(sourceFullPath)
        Dim result As String = Path.Combine(MAIL_SENT_PATH, fileName)
        Try
            Dim cnt As Int16 = 0
            Dim newFilename As String = Path.GetFileNameWithoutExtension(sourceFullPath)
            Dim ext As String = Path.GetExtension(sourceFullPath)
            ' Base names over 50 characters are cut to their first 46, keeping the extension. A
            ' 60-character name therefore becomes 46 characters plus its extension, while a
            ' 50-character name is kept whole.
            If newFilename.Length > 50 Then
                newFilename = Strings.Left(newFilename, 46)
                fileName = String.Format("{0}{1}", newFilename, ext)
            End If

            ' Renaming happens only on a collision. Otherwise the possibly shortened name is used
            ' as it is.
            If IO.File.Exists(Path.Combine(MAIL_SENT_PATH, fileName)) Then
                ' Strips a trailing "(n)" so repeated copies don't stack suffixes. For example, if
                ' "doc(2).txt" exists, the base becomes "doc" and "doc(1).txt", "doc(2).txt" and
                ' so on are tried in turn. "\d*" also lets an empty "()" match.
                Dim regEx As Match = System.Text.RegularExpressions.Regex.Match(newFilename, "^(?<Filename>.*)\((?<Number>\d*)\)$", RegexOptions.IgnoreCase)
                If regEx.Success Then
                    newFilename = regEx.Groups("Filename").Value
                End If

                Do
                    cnt += 1
                    ' After 50 numbered attempts the suffix becomes a timestamp with a 12-hour
                    ' hour field. The loop keeps retrying until the formatted time yields a free
                    ' name.
                    If cnt > 50 Then
                        Dim dateNow As String = Now.ToString("yyyyMMddhhmmss", System.Globalization.CultureInfo.InvariantCulture)
                        fileName = String.Format("{0}({1}){2}", newFilename, dateNow, ext)
                    Else
                        fileName = String.Format("{0}({1}){2}", newFilename, cnt, ext)
                    End If
                Loop While IO.File.Exists(Path.Combine(MAIL_SENT_PATH, fileName))
            End If
            result = Path.Combine(MAIL_SENT_PATH, fileName)

            ' File.Copy is called without overwrite, so a target that appears in the meantime
            ' throws. The catch then returns the source path.
            IO.File.Copy(sourceFullPath, result)
        Catch ex As Exception
            Call LogData(ex)
            result = sourceFullPath
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Only MailUsers chips are accepted, shown as a Move; anything else gets None, so no drop
    ''' follows for it.
    ''' </summary>
    Private Sub txtMailUserCC2_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles txtMailUserCC2.DragEnter
        Try
            If e.Data.GetDataPresent(GetType(MailUsers)) Then
                e.Effect = DragDropEffects.Move
            Else
                e.Effect = DragDropEffects.None
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same acceptance rule for the To box.
    ''' </summary>
    Private Sub txtMailUser2_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles txtMailUser2.DragEnter
        Try
            If e.Data.GetDataPresent(GetType(MailUsers)) Then
                e.Effect = DragDropEffects.Move
            Else
                e.Effect = DragDropEffects.None
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same acceptance rule for the CC chip panel.
    ''' </summary>
    Private Sub FLPanelCC_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles FLPanelCC.DragEnter
        Try
            If e.Data.GetDataPresent(GetType(MailUsers)) Then
                e.Effect = DragDropEffects.Move
            Else
                e.Effect = DragDropEffects.None
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same acceptance rule for the To chip panel, but this handler has no Try block around the
    ''' check.
    ''' </summary>
    Private Sub FLPanelTo_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles FLPanelTo.DragEnter
        If e.Data.GetDataPresent(GetType(MailUsers)) Then
            e.Effect = DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' The three calls run in this order: OnUserRemoved, then ChangeUsersInTextbox, then
    ''' AddMailUserBox. The CC drop handlers make the same calls with each Boolean flag inverted.
    ''' </summary>
    Private Sub txtMailUser2_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles txtMailUser2.DragDrop
        Try
            If e.Data.GetDataPresent(GetType(MailUsers)) Then
                Dim user As MailUsers = CType(e.Data.GetData(GetType(MailUsers)), MailUsers)
                OnUserRemoved(user.uname, True)

                ChangeUsersInTextbox(user.uname, False)

                AddMailUserBox(user.uname, False)
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' CC mirror of the To drop. Its flags are (False, True, True) where the To handlers pass
    ''' (True, False, False).
    ''' </summary>
    Private Sub txtMailUserCC2_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles txtMailUserCC2.DragDrop
        Try

            If e.Data.GetDataPresent(GetType(MailUsers)) Then
                Dim user As MailUsers = CType(e.Data.GetData(GetType(MailUsers)), MailUsers)
                OnUserRemoved(user.uname, False)


                ChangeUsersInTextbox(user.uname, True)

                AddMailUserBox(user.uname, True)
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Identical to the CC box drop, so dropping on the panel or on the text box has the same
    ''' effect.
    ''' </summary>
    Private Sub FLPanelCC_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles FLPanelCC.DragDrop
        Try

            If e.Data.GetDataPresent(GetType(MailUsers)) Then
                Dim user As MailUsers = CType(e.Data.GetData(GetType(MailUsers)), MailUsers)
                OnUserRemoved(user.uname, False)


                ChangeUsersInTextbox(user.uname, True)

                AddMailUserBox(user.uname, True)
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Identical to the To box drop.
    ''' </summary>
    Private Sub FLPanelTo_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles FLPanelTo.DragDrop
        Try

            If e.Data.GetDataPresent(GetType(MailUsers)) Then
                Dim user As MailUsers = CType(e.Data.GetData(GetType(MailUsers)), MailUsers)
                OnUserRemoved(user.uname, True)


                ChangeUsersInTextbox(user.uname, False)

                AddMailUserBox(user.uname, False)
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub
#End Region

#Region "IMailForm Member"
    ''' <summary>
    ''' Refreshes the header on every activation. The tab-select event is raised only for mail
    ''' forms, and spacing is recomputed only when _msgid is non-empty.
    ''' </summary>
    Private Sub frmMailCompose_ActivePluginForm(ByVal pluginKey As String) Handles Me.ActivePluginForm
        Try
            ToggleHeaderControls()

            If IsMail() Then
                EventHandlers.RaiseSelectTab(Me.Key)
                If Not String.IsNullOrEmpty(_msgid) Then
                    ResetToCCHeight()
                    AdjustMailSpace()
                End If
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Raises tab-unselect with the same key, again only for mail forms.
    ''' </summary>
    Private Sub frmMailCompose_DeactivePluginForm(ByVal pluginKey As String) Handles Me.DeactivePluginForm
        Try
            If IsMail() Then EventHandlers.RaiseUnselectTab(Me.Key)
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A substring test against the first two entries of _allUsers. The names appear anywhere in
    ''' the text, so a match can come from inside a longer string. If a test throws, the exception
    ''' is logged and the function falls through, returning the Boolean default False.
    ''' </summary>
    Private Function IsContiainAllUsers(ByVal users As String) As Boolean
        Try
            If users.Contains(_allUsers(0)) Then
                Return True
            ElseIf users.Contains(_allUsers(1)) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Unlike IsContiainAllUsers, this needs an exact match with some entry of _allUsers. On an
    ''' exception it returns False.
    ''' </summary>
    Private Function IsEqualToAllUsers(ByVal user As String) As Boolean
        Try
            Return _allUsers.Contains(user)
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Function

#End Region

#Region "Private Function"

    ''' <summary>
    ''' Handlers are attached to the inner TBox of each recipient control, and also to the theme and
    ''' sent-mail events. Each AddHandler call adds one more subscription, so calling this twice
    ''' without RemoveHandlers would fire each handler twice.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            AddHandler txtMailUser2.TBox.TextChanged, AddressOf Me.txtMailUser2_TextChanged
            AddHandler txtMailUser2.TBox.GotFocus, AddressOf Me.txtMailUser2_GotFocus
            AddHandler txtMailUser2.TBox.KeyDown, AddressOf Me.txtMailUser2_KeyDown
            AddHandler txtMailUser2.TBox.PreviewKeyDown, AddressOf Me.txtMailUser2_PreviewKeyDown
            AddHandler txtMailUser2.TBox.MouseDown, AddressOf Me.txtMailUser2_MouseDown

            AddHandler txtMailUserCC2.TBox.GotFocus, AddressOf Me.txtMailUserCC2_GotFocus
            AddHandler txtMailUserCC2.TBox.KeyDown, AddressOf Me.txtMailUserCC2_KeyDown
            AddHandler txtMailUserCC2.TBox.TextChanged, AddressOf Me.txtMailUserCC2_TextChanged
            AddHandler txtMailUserCC2.TBox.PreviewKeyDown, AddressOf Me.txtMailUserCC2_PreviewKeyDown
            AddHandler txtMailUserCC2.TBox.MouseDown, AddressOf Me.txtMailUserCC2_MouseDown
            ' These two subscriptions keep this form receiving theme and sent-mail notifications
            ' until RemoveHandlers detaches them.
            AddHandler Template.OnThemeChange, AddressOf Me.OnThemeChange

            AddHandler EventHandlers.SentMail, AddressOf Me.OnAfterMailSent
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Must list the same handler and event pairs as AddHandlers. Any pair left out stays attached
    ''' and keeps calling this form.
    ''' </summary>
    Private Sub RemoveHandlers()
        Try
            RemoveHandler txtMailUser2.TBox.TextChanged, AddressOf Me.txtMailUser2_TextChanged
            RemoveHandler txtMailUser2.TBox.GotFocus, AddressOf Me.txtMailUser2_GotFocus
            RemoveHandler txtMailUser2.TBox.KeyDown, AddressOf Me.txtMailUser2_KeyDown
            RemoveHandler txtMailUser2.TBox.PreviewKeyDown, AddressOf Me.txtMailUser2_PreviewKeyDown
            RemoveHandler txtMailUser2.TBox.MouseDown, AddressOf Me.txtMailUser2_MouseDown
            RemoveHandler txtMailUserCC2.TBox.TextChanged, AddressOf Me.txtMailUserCC2_TextChanged
            RemoveHandler txtMailUserCC2.TBox.GotFocus, AddressOf Me.txtMailUserCC2_GotFocus
            RemoveHandler txtMailUserCC2.TBox.KeyDown, AddressOf Me.txtMailUserCC2_KeyDown
            RemoveHandler txtMailUserCC2.TBox.PreviewKeyDown, AddressOf Me.txtMailUserCC2_PreviewKeyDown
            RemoveHandler txtMailUserCC2.TBox.MouseDown, AddressOf Me.txtMailUserCC2_MouseDown
            RemoveHandler Template.OnThemeChange, AddressOf Me.OnThemeChange
            RemoveHandler EventHandlers.SentMail, AddressOf Me.OnAfterMailSent
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    Private Sub InitSlimScrollBar()
        Try

            ' A non-Nothing body bar marks the whole set as built, so the To and CC bars are also
            ' created only once.
            If _slimScrollBody IsNot Nothing Then Exit Sub
            _slimScrollBody = New BELREDOR.Common.SlimGridScrollBar
            _slimScrollBody.UseTheme = True
            _slimScrollBody.AutoHide = True
            _slimScrollBody.ThumbWidth = 8
            _slimScrollBody.AttachTextBox(txtMail)

            _slimScrollTo = NewChipSlimBar(FLPanelTo)
            _slimScrollCC = NewChipSlimBar(FLPanelCC)
        Catch ex As Exception
            Call LogData("InitSlimScrollBar", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Chip panels get a 4-pixel thumb, compared with 8 for the body, and hide themselves
    ''' automatically like the body bar.
    ''' </summary>
    Private Function NewChipSlimBar(panel As Control) As BELREDOR.Common.SlimGridScrollBar
        Dim result As New BELREDOR.Common.SlimGridScrollBar()
        result.UseTheme = True
        result.AutoHide = True
        result.ThumbWidth = 4
        result.AttachPanel(panel)
        Return result
    End Function

    ''' <summary>
    ''' Each scroll bar is checked for Nothing because InitSlimScrollBar may not have run yet when a
    ''' theme change arrives.
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            SetBGColor()
            SetTemplateColor()
            If _slimScrollBody IsNot Nothing Then _slimScrollBody.ApplyTheme()
            If _slimScrollTo IsNot Nothing Then _slimScrollTo.ApplyTheme()
            If _slimScrollCC IsNot Nothing Then _slimScrollCC.ApplyTheme()
            ToggleHeaderControls()
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    Private Sub SetTemplateColor()
        ' Layout is suspended across all the colour assignments. ResumeLayout sits outside the Try
        ' so layout resumes even if an assignment throws.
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
            ' The header takes the tab separator colour while the other panels take the chat
            ' background.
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

            ' The composite recipient controls need their inner TPanel and TBox coloured
            ' separately from the outer control.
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
            SetBgToFlowLayout(Me.FLPanelTo)
            SetBgToFlowLayout(Me.FLPanelCC)
            ToggleHeaderControls()

        Catch ex As Exception
            Call LogData(ex)
        End Try
        Me.ResumeLayout()
    End Sub

    Private Sub SetBgToFlowLayout(fPnl As System.Windows.Forms.FlowLayoutPanel)
        Try
            ' Walks the panel backwards and recolours only MailUsers chips. Other children keep
            ' their colours.
            For i As Int16 = fPnl.Controls.Count - 1 To 0 Step -1
                If TypeOf fPnl.Controls(i) Is MailUsers Then
                    DirectCast(fPnl.Controls(i), MailUsers).SetBackColor()
                End If
            Next
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards the current dark-theme flag and the two theme background colours to the base
    ''' Details implementation.
    ''' </summary>
    Public Overloads Sub SetBGColor() Implements BELREDOR.Plugin.IDetailCommon.SetBGColor
        MyBase.SetBGColor(Template.IS_DARK_THEME, Template.ACTIVE_BG_COLOR2, Template.POPUP_INACTIVE_BG_COLOR, "")
    End Sub

    ''' <summary>
    ''' While the pointer is on a submenu item, both its parent's dropdown and mnuMail stay open;
    ''' MouseLeave restores auto-close. The casts require the sender's OwnerItem to be a
    ''' ToolStripMenuItem, otherwise an InvalidCastException is thrown.
    ''' </summary>
    Private Sub ContextMenu_MouseEnter(sender As Object, e As EventArgs)
        DirectCast(DirectCast(sender, ToolStripMenuItem).OwnerItem, ToolStripMenuItem).DropDown.AutoClose = False
        mnuMail.AutoClose = False
    End Sub

    Private Sub ContextMenu_MouseLeave(sender As Object, e As EventArgs)
        DirectCast(DirectCast(sender, ToolStripMenuItem).OwnerItem, ToolStripMenuItem).DropDown.AutoClose = True
        mnuMail.AutoClose = True
    End Sub

    ''' <summary>
    ''' Top-level group items only need to hold mnuMail open, since their own dropdown is what the
    ''' pointer enters next.
    ''' </summary>
    Private Sub ParentContextMenu_MouseEnter(sender As Object, e As EventArgs) Handles mnuToGroup.MouseEnter, mnuChatGroups.MouseEnter
        mnuMail.AutoClose = False
    End Sub

    Private Sub ParentContextMenu_MouseLeave(sender As Object, e As EventArgs) Handles mnuToGroup.MouseLeave, mnuChatGroups.MouseLeave
        mnuMail.AutoClose = True
    End Sub
    ''' <summary>
    ''' The close validator runs only while lblSend is enabled. Without it, IsValid keeps whatever
    ''' ValidateEventArgs starts with. A passing check stores isClosingByEsc, which defaults to
    ''' True, so after FormClosing's argument-free call succeeds, a later FormClosing skips
    ''' validation. If anything throws, it logs and allows the close.
    ''' </summary>
    Private Function CanCloseMe(Optional ByVal isClosingByEsc As Boolean = True) As Boolean
        Try
            Dim arg As New BELREDOR.Plugin.ValidateEventArgs
            arg.ShowAlert = True
            If lblSend.Enabled Then
                Call frmMailCompose_CloseTabValidator(arg)
            End If

            If arg.IsValid Then
                _isClosingByEsc = isClosingByEsc
            End If
            Return arg.IsValid
        Catch ex As Exception
            Call LogData(ex)
        End Try

        Return True
    End Function

#End Region


End Class
