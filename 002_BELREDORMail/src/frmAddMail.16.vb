' Code-behind for a mail compose and read form, covering recipient entry, clipboard and
' drag-and-drop handling of recipients, text direction, closing rules and copying attachments into
' the sent folder. The recipient inputs are composite controls whose inner TBox events are wired
' by AddHandlers and unwired by RemoveHandlers. Both boxes route Enter and Tab into tKeyDown. Each
' recipient lives in two places: a box added by AddMailUserBox and a ';'-separated entry in
' txtMailUsers or txtCCusers. The txtname field, set on mouse down, decides whether a paste goes
' to the To list or the CC list.
Imports System.IO
Imports System.Text.RegularExpressions
Imports BELREDOR.Plugin
Imports BELREDOR.Common
Imports BELREDOR
Imports NHunspellExtender
Imports System.Globalization
Imports System.Drawing
Partial Public Class frmAddMail
    Inherits Details
#Region "Variables"

#End Region

#Region "Controls"

#End Region

#Region "Event Handlers"

#Region "Form"

#Region "Keyboard"

    ' Handle keydown
    Private Sub txtMailUser2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtMailUser2.KeyDown
        ' The To box is handled here and the CC box in txtMailUserCC2_KeyDown. Alt+S saves only
        ' while the form is keyed as a new mail. The Return stops the Escape, Back, Enter and Down
        ' handling below from seeing the same keystroke.
        Try
            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.S
                        If Key = "NewMail" Then
                            SaveMail()
                            e.SuppressKeyPress = True
                            Return
                        End If
                End Select
            End If

            Select Case e.KeyCode
                Case Keys.Escape
                    ' Closing happens only when CanCloseMe(True) allows it. Otherwise the Escape
                    ' key passes through unsuppressed.
                    If CanCloseMe(True) Then
                        e.SuppressKeyPress = True
                        Close()
                    End If

                Case Keys.Back
                    ' Backspace in an already empty box removes a recipient rather than a
                    ' character. The False argument marks the To list, where the CC handler passes
                    ' True.
                    If txtMailUser2.TBox.Text.Equals("") Then
                        UserRemovedOnBackSpace(False)
                        e.SuppressKeyPress = True
                    End If

                Case Keys.Enter
                    ' Enter hands the typed text to tKeyDown. Suppressing the key keeps the text
                    ' box from handling it as well.
                    tKeyDown(txtMailUser2)
                    e.SuppressKeyPress = True
                Case Keys.Down
                    If dgvUsers.Visible Then
                        ' Needs at least two rows in the suggestion grid. Down then selects the
                        ' row after the current cell and moves focus into the grid, so the user
                        ' can keep choosing with the arrow keys.
                        If dgvUsers.Rows.Count >= 2 Then
                            CType(dgvUsers(0, dgvUsers.CurrentCell.RowIndex + 1), PlainTextAndImageCell).Selected = True
                            dgvUsers.Focus()
                            e.SuppressKeyPress = True
                        End If
                    End If

            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtMailUserCC2_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtMailUserCC2.TextChanged
        TtextChanged(txtMailUserCC2)
    End Sub

    Private Sub txtMailUser2_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtMailUser2.TextChanged
        TtextChanged(txtMailUser2)
    End Sub

    Private Sub txtMailUserCC2_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtMailUserCC2.GotFocus
        dgvUsers.Visible = False
    End Sub

    Private Sub txtMailUserCC2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtMailUserCC2.KeyDown
        Try
            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.S
                        If Key = "NewMail" Then
                            SaveMail()
                            e.SuppressKeyPress = True
                            Return
                        End If
                End Select
            End If
            ' Unlike the To handler, a refused close returns at once, so nothing below runs for
            ' that Escape.
            If e.KeyCode = Keys.Escape Then
                If CanCloseMe(True) Then
                    Close()
                    e.SuppressKeyPress = True
                Else
                    Return
                End If
            End If

            If e.KeyCode = Keys.Back Then
                If txtMailUserCC2.TBox.Text.Equals("") Then
                    UserRemovedOnBackSpace(True)
                    e.SuppressKeyPress = True
                End If
            End If

            If e.KeyCode = Keys.Enter Then
                tKeyDown(txtMailUserCC2)
                e.SuppressKeyPress = True
            End If

            ' Escape is marked handled for the CC box even when the close went ahead.
            If e.KeyCode = Keys.Escape Then e.Handled = True

            If e.KeyCode = Keys.Down Then
                If dgvUsers.Visible Then
                    If dgvUsers.Rows.Count >= 2 Then
                        CType(dgvUsers(0, dgvUsers.CurrentCell.RowIndex + 1), PlainTextAndImageCell).Selected = True
                        dgvUsers.Focus()
                        e.SuppressKeyPress = True
                    End If
                End If


            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub pnlto_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlto.Resize

    End Sub

    Private Sub frmAddMail_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver

    End Sub

    ''' <summary>
    ''' Attached only through AddHandlers, on the inner TBox. Tab runs the same tKeyDown path as
    ''' Enter, so tabbing out of the box still processes whatever was typed.
    ''' </summary>
    Private Sub txtMailUser2_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs)
        Try
            Select Case e.KeyCode
                Case Keys.Tab
                    tKeyDown(txtMailUser2)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtMailUserCC2_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs)
        Try
            Select Case e.KeyCode
                Case Keys.Tab
                    tKeyDown(txtMailUserCC2)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuReplyAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuReplyAll.Click
        ShowComposeMail(True, True)
    End Sub

#End Region

#Region "Menu"

    Private Sub mnuCopyReceive_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCopyReceive.Click
        CopyReceive()
        ' Focus returns to the browser document after copying, so keyboard use can continue in the
        ' message view.
        webrMail.Document.Focus()
    End Sub

    Private Sub mnuSelectAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSelectAll.Click
        ' The browser document's own SelectAll command selects the whole rendered message.
        webrMail.Document.ExecCommand("SelectAll", False, Nothing)
        webrMail.Document.Focus()
    End Sub

#End Region

    Private Sub frmAddMail_InputLanguageChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.InputLanguageChangedEventArgs) Handles Me.InputLanguageChanged
        ' The spell-check language is switched first. The edit box's direction is then rechecked
        ' in full mode, because a new keyboard language may change the direction wanted.
        ChangeSpellCheckLanguage()
        CheckSendBoxRTL(True)
    End Sub

    Private Sub CheckSendBoxRTL(Optional isFullRTL As Boolean = False)
        Try
            Dim rtl As System.Windows.Forms.RightToLeft
            rtl = CheckRTL(txtMail.Text, isFullRTL)
            ' RightToLeft is written only when the computed value differs from the current one.
            If txtMail.RightToLeft <> rtl Then
                txtMail.RightToLeft = rtl
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the direction for a piece of text. Empty or null text falls back to the
    ''' parameterless IsRTL(). Otherwise checkFullRTL picks IsFullRTL over the looser
    ''' Common.Func.IsRTL. Any exception is logged and RightToLeft.No, the initial value, is
    ''' returned.
    ''' </summary>
    Private Function CheckRTL(content As String, Optional checkFullRTL As Boolean = False) As System.Windows.Forms.RightToLeft
        Dim contentIsRTL As Boolean

        Dim rtl As System.Windows.Forms.RightToLeft = RightToLeft.No
        Try
            If String.IsNullOrEmpty(content) Then
                contentIsRTL = IsRTL()
            Else
                If checkFullRTL Then
                    contentIsRTL = IsFullRTL(content)
                Else
                    contentIsRTL = Common.Func.IsRTL(content)
                End If

            End If

            If contentIsRTL Then
                rtl = System.Windows.Forms.RightToLeft.Yes
            Else
                rtl = System.Windows.Forms.RightToLeft.No
            End If
        Catch ex As Exception
            Common.Func.LogData(ex.Message)
        End Try

        Return rtl
    End Function

    Private Sub frmAddMail_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            ' Once _isFormClose is set, the close goes ahead with no further checks.
            If _isFormClose Then Return
            ' The close is cancelled only when all three conditions hold. AndAlso short-circuits,
            ' so CanCloseMe, which may prompt the user, runs only when the host is not in its
            ' default view and the close did not come from Escape.
            If Not PLUGIN_HOST.GetDefaultView() AndAlso _
                Not _isClosingByEsc AndAlso _
                Not CanCloseMe(True) Then

                e.Cancel = True
            End If
        Catch ex As Exception
            Common.Func.LogData(ex.Message)
        End Try
    End Sub

#End Region


    Private Sub txtMailUser2_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            ' txtname records which box was clicked, so the paste menu later sends pasted users to
            ' the To list.
            txtname = "txtMailUser2"
            If e.Button = Windows.Forms.MouseButtons.Right Then
                Dim tmp As String = Clipboard.GetText(TextDataFormat.UnicodeText)

                ' Pasting users is offered only when the clipboard holds non-empty Unicode text
                ' containing a ';'. This matches the format that mnuCopyUsers writes.
                If (Not tmp.Equals("") AndAlso tmp.Contains(";")) Then
                    mnuPasteUsers.Enabled = True
                Else
                    mnuPasteUsers.Enabled = False
                End If

                ' The menu opens at the click point, relative to the control that was clicked.
                mnuPasteMail.Show(CType(sender, Control), New Point(e.X, e.Y))
            End If

        Catch ex As Exception
            Common.Func.LogData(ex.Message)
        End Try
    End Sub

    Private Sub txtMailUserCC2_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            txtname = "txtMailUserCC2"
            If e.Button = Windows.Forms.MouseButtons.Right Then
                Dim tmp As String = Clipboard.GetText(TextDataFormat.UnicodeText)

                If (Not tmp.Equals("") AndAlso tmp.Contains(";")) Then
                    mnuPasteUsers.Enabled = True
                Else
                    mnuPasteUsers.Enabled = False
                End If

                mnuPasteMail.Show(CType(sender, Control), New Point(e.X, e.Y))
            End If
        Catch ex As Exception
            Common.Func.LogData(ex.Message)
        End Try
    End Sub

    Private Sub FLPanelCC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles FLPanelCC.MouseDown, FLPanelTo.MouseDown
        Try
            ' This one handler serves both panels. The panel's control name, either FLPanelCC or
            ' FLPanelTo, becomes txtname for paste routing.
            txtname = CType(sender, Control).Name
            If e.Button = Windows.Forms.MouseButtons.Right Then
                Dim tmp As String = Clipboard.GetText(TextDataFormat.UnicodeText)

                If (Not tmp.Equals("") AndAlso tmp.Contains(";")) Then
                    mnuPasteUsers.Enabled = True
                Else
                    mnuPasteUsers.Enabled = False
                End If

                mnuPasteMail.Show(CType(sender, Control), New Point(e.X, e.Y))
            End If
        Catch ex As Exception
            Common.Func.LogData(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The ccusers flag chooses which panel is copied. Each child control is cast to Label, and its
    ''' text is followed by ';'. For example, labels "a" and "b" produce "a;b;".
    ''' </summary>
    Private Sub mnuCopyUsers_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCopyUsers.Click
        Dim str As String
        Try
            str = ""

            If ccusers Then
                For Each L As Label In FLPanelCCUsers.Controls()
                    str &= L.Text & ";"
                Next
            Else
                For Each L As Label In FLPanelUsers.Controls()
                    str &= L.Text & ";"
                Next
            End If

            ' The clipboard is cleared before the new text is set, so only the Unicode user list
            ' remains on it.
            Clipboard.Clear()
            Clipboard.SetText(str, TextDataFormat.UnicodeText)
        Catch ex As Exception
            Common.Func.LogData(ex.Message)
        End Try
    End Sub

    Private Sub mnuPasteUsers_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPasteUsers.Click
        Try
            ' Splitting "a;b;" on ';' gives "a", "b" and "". The empty entries, including the
            ' trailing one, are skipped.
            Dim tmp As String() = Clipboard.GetText(TextDataFormat.UnicodeText).Split(";"c)

            For i As Integer = 0 To UBound(tmp)
                If Not tmp(i).Equals("") Then
                    ' A lower-cased txtname of "txtmailuser2" or "flpanelto" sends users to the To
                    ' list. Every other value, including both CC sources, goes to CC. Each user is
                    ' added both as a box and as an entry in the matching ';'-joined text field.
                    If txtname.ToLower.Equals("txtmailuser2") OrElse txtname.ToLower.Equals("flpanelto") Then
                        AddMailUserBox(tmp(i), False)
                        txtMailUsers.Text = txtMailUsers.Text & tmp(i) & ";"
                    Else
                        txtCCusers.Text = txtCCusers.Text & tmp(i) & ";"

                        AddMailUserBox(tmp(i), True)
                    End If
                End If
            Next
        Catch ex As Exception
            Common.Func.LogData(ex.Message)
        End Try
    End Sub

#End Region
#Region "Function"


    ''' <summary>
    ''' Copies a file into MAIL_SENT_PATH under a name that does not collide and returns the new
    ''' path. If anything fails, the error is logged and the source path is returned instead.
    ''' </summary>
    Private Function CopyFileToSentBox(ByVal sourceFullPath As String) As String
        Dim filename As String = Path.GetFileName(sourceFullPath)
        Dim NewFullPath As String = Path.Combine(MAIL_SENT_PATH, filename)
        Try

            Dim count As Int16 = 0
            Dim filenameNoExt As String = Path.GetFileNameWithoutExtension(sourceFullPath)
            Dim ext As String = Path.GetExtension(sourceFullPath)

            ' Base names longer than 50 characters are cut to their first 46. For example, a
            ' 60-character base name keeps 46 characters plus its original extension.
            If filenameNoExt.Length > 50 Then
                filenameNoExt = Strings.Left(filenameNoExt, 46)
                filename = String.Format("{0}{1}", filenameNoExt, ext)
            End If

            If IO.File.Exists(NewFullPath) Then


                ' When the target already exists, an ending like "(3)" is stripped first. For
                ' example, "report(3)" becomes "report", so numbering restarts instead of growing
                ' into "report(3)(1)".
                Dim nMatch As Match = Regex.Match(filenameNoExt, "^(?<Filename>.*)\((?<Number>\d*)\)$", RegexOptions.IgnoreCase)
                If nMatch.Success Then
                    filenameNoExt = nMatch.Groups("Filename").Value
                End If
                ' Tries "name(1).ext", "name(2).ext" and so on. After 50 attempts the number is
                ' replaced by a timestamp in "yyyyMMddhhmmss" format, and the loop keeps going
                ' until the name is free.
                Do
                    count = count + 1S

                    If count > 50 Then
                        filename = String.Format("{0}({1}){2}", filenameNoExt, Now.ToString("yyyyMMddhhmmss", CultureInfo.InvariantCulture), ext)
                    Else
                        filename = String.Format("{0}({1}){2}", filenameNoExt, count, ext)
                    End If


                Loop While (IO.File.Exists(Path.Combine(MAIL_SENT_PATH, filename)))
            End If

            NewFullPath = Path.Combine(MAIL_SENT_PATH, filename)
            ' File.Copy does not overwrite, so a file created under the chosen name between the
            ' check and the copy raises an error. The Catch then returns the source path.
            IO.File.Copy(sourceFullPath, NewFullPath)
        Catch ex As Exception
            LogData(ex)
            NewFullPath = sourceFullPath
        End Try
        Return NewFullPath

    End Function


#End Region
#Region "Drag Drop"


    Private Sub txtMailUserCC2_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtMailUserCC2.DragEnter
        Try
            ' A move is allowed only when the dragged data carries a MailUsers object. Any other
            ' payload shows the no-drop cursor.
            If e.Data.GetDataPresent(GetType(MailUsers)) Then
                e.Effect = DragDropEffects.Move
            Else
                e.Effect = DragDropEffects.None
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtMailUser2_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtMailUser2.DragEnter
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

    Private Sub FLPanelCC_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles FLPanelCC.DragEnter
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

    Private Sub FLPanelTo_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles FLPanelTo.DragEnter
        If e.Data.GetDataPresent(GetType(MailUsers)) Then
            e.Effect = DragDropEffects.Move

        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Moving a dragged user into To runs three steps in order: OnUserRemoved, then the textbox
    ''' update, then the new box. The removal gets True here, while the add and textbox calls get
    ''' False.
    ''' </summary>
    Private Sub txtMailUser2_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtMailUser2.DragDrop
        Try
            If e.Data.GetDataPresent(GetType(MailUsers)) Then
                Dim mu As MailUsers
                mu = CType(e.Data.GetData(GetType(MailUsers)), MailUsers)
                OnUserRemoved(mu.uname, True)
                ChangeUsersInTextbox(mu.uname, False)
                AddMailUserBox(mu.uname, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The mirror of the To drop. The removal gets False, while ChangeUsersInTextbox and
    ''' AddMailUserBox get True for the CC list.
    ''' </summary>
    Private Sub txtMailUserCC2_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtMailUserCC2.DragDrop
        Try
            If e.Data.GetDataPresent(GetType(MailUsers)) Then
                Dim mu As MailUsers
                mu = CType(e.Data.GetData(GetType(MailUsers)), MailUsers)
                OnUserRemoved(mu.uname, False)
                ChangeUsersInTextbox(mu.uname, True)
                AddMailUserBox(mu.uname, True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Dropping on the CC panel does the same as dropping on the CC text box.
    ''' </summary>
    Private Sub FLPanelCC_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles FLPanelCC.DragDrop
        Try
            If e.Data.GetDataPresent(GetType(MailUsers)) Then
                Dim mu As MailUsers
                mu = CType(e.Data.GetData(GetType(MailUsers)), MailUsers)
                OnUserRemoved(mu.uname, False)
                ChangeUsersInTextbox(mu.uname, True)
                AddMailUserBox(mu.uname, True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Dropping on the To panel does the same as dropping on the To text box.
    ''' </summary>
    Private Sub FLPanelTo_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles FLPanelTo.DragDrop
        Try
            If e.Data.GetDataPresent(GetType(MailUsers)) Then
                Dim mu As MailUsers
                mu = CType(e.Data.GetData(GetType(MailUsers)), MailUsers)
                OnUserRemoved(mu.uname, True)
                ChangeUsersInTextbox(mu.uname, False)
                AddMailUserBox(mu.uname, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    Private Sub lblReply_Click(sender As System.Object, e As System.EventArgs) Handles lblReply.Click
        ' The label reuses the Reply menu item's click handler, so both always behave the same.
        mnuReply.PerformClick()
    End Sub

    Private Sub frmAddMail_ActivePluginForm(ByVal formKey As String) Handles Me.ActivePluginForm
        Try
            ' Only for mail forms: the host tab keyed by Me.Key is marked selected. When a message
            ' id is set, the CC area height and mail spacing are recomputed.
            If IsMail() Then
                EventHandlers.RaiseSelectTab(Me.Key)
                If ((Not String.IsNullOrEmpty(_msgid))) Then
                    ResetToCCHeight()
                    AdjustMailSpace()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub frmAddMail_DeactivePluginForm(ByVal formKey As String) Handles Me.DeactivePluginForm
        Try
            If IsMail() Then
                ' The counterpart of activation, which unselects the tab keyed by Me.Key.
                EventHandlers.RaiseUnselectTab(Me.Key)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Reports whether the string contains, as a substring, either of the first two entries of
    ''' _allUsers. On an exception the Boolean function returns Nothing, which Visual Basic converts
    ''' to False.
    ''' </summary>
    Private Function IsContiainAllUsers(ByVal users As String) As Boolean
        Try
            If users.Contains(_allUsers(0)) Then
                Return True
            End If

            If users.Contains(_allUsers(1)) Then
                Return True
            End If

            Return False
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' An exact match against any _allUsers entry, not a substring test. As above, an exception
    ''' yields False.
    ''' </summary>
    Private Function IsEqualToAllUsers(ByVal user As String) As Boolean
        Try
            Return _allUsers.Contains(user)

        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

#Region "Action"

    ''' <summary>
    ''' The inner TBox events are wired here by hand, and RemoveHandlers must remove exactly the
    ''' same list. Template and EventHandlers hold delegates to this form until those subscriptions
    ''' are removed.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            AddHandler txtMailUser2.TBox.TextChanged, AddressOf txtMailUser2_TextChanged
            AddHandler txtMailUser2.TBox.GotFocus, AddressOf txtMailUser2_GotFocus
            AddHandler txtMailUser2.TBox.KeyDown, AddressOf txtMailUser2_KeyDown
            AddHandler txtMailUser2.TBox.PreviewKeyDown, AddressOf txtMailUser2_PreviewKeyDown
            AddHandler txtMailUser2.TBox.MouseDown, AddressOf txtMailUser2_MouseDown

            ' Add handlers for textbox's events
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
    ''' Must mirror AddHandlers entry for entry. A handler left attached keeps firing against this
    ''' form.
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

#Region "Design"

    Private Sub OnThemeChange()
        Try
            ' The colors are reset first. The style sheet is then re-appended to both browsers,
            ' the mail view and the print view, so the rendered HTML follows the new theme.
            SetBGColor()
            SetTemplateColor()
            AppendStyleSheet(webrMail)
            AppendStyleSheet(WebPrint)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#End Region

End Class
