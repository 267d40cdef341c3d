' Partial form class for composing and viewing mail and announcements. It applies theme colours to
' panels, lists, text boxes and the recipient flow panels, and keeps context menus open while the
' pointer moves over submenu items. It opens or reveals attached files from the file list. The
' last right-clicked file item is kept in _lvw so the later menu handlers act on it. CanCloseMe
' runs the close validator only while lblSend is enabled, and after the form is shown a merged
' announcement grows to fit its rendered body.
Imports OMAutoCompleteLib
Imports BELREDOR.User
Imports OM.Packet
Imports BELREDOR.Plugin
Imports BELREDOR.Common
Imports BELREDOR.Common.Template
Imports BELREDOR.Common.Func
Imports BELREDOR.OMDB
Imports System.Text.RegularExpressions

Partial Public Class frmAddMail
    Inherits BELREDOR.Plugin.Details

#Region "Private Enumerations"

    Private Enum AllUsersType
        AllUsers
        AllDepartments
    End Enum

#End Region

#Region "Controls"

#End Region

#Region "Private Variables"

#End Region

#Region "Nested Classes"

    ''' <summary>
    ''' Holds one recipient entry. The constructor sets the text fields to empty strings rather than
    ''' Nothing, so name and userskey can be concatenated or compared without null checks; Rank
    ''' keeps its default of 0.
    ''' </summary>
    Public Class MailUser
        Public Sub New()
            name = ""
            userid = 0
            userskey = ""
            group = False
        End Sub

        Public Property name As String
        Public Property userid As Integer
        Public Property userskey As String
        Public Property group As Boolean
        Public Property Rank As Long
    End Class

    ''' <summary>
    ''' Menu item built at run time. Its Tag carries the value and instantsend carries the extra
    ''' string, so a shared click handler can read both back from sender.
    ''' </summary>
    Public Class DynamicToolStripMenuItem
        Inherits ToolStripMenuItem

        Public instantsend As String

        Public Sub New(value As String, caption As String, instant As String, handler As EventHandler)
            ' The localized Settings entry shows its caption alone; every other caption gets the
            ' value appended, e.g. caption "Sales" with value "12" shows "Sales (12)".
            If caption.Equals(ChangeLanguageForText("Settings")) Then
                Me.Text = caption
            Else
                Me.Text = caption & " (" & value & ")"
            End If
            Me.Visible = True
            Me.Tag = value
            Me.BackColor = Color.White
            Me.ForeColor = Color.Black
            instantsend = instant
            ' The handler is attached per item, so one EventHandler can serve many items and tell
            ' them apart by Tag.
            AddHandler Me.Click, handler
        End Sub
    End Class

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Reapplies the current theme colours across the form. Layout is suspended so the many
    ''' property changes lay out once at ResumeLayout.
    ''' </summary>
    Private Sub SetTemplateColor()
        SuspendLayout()
        Try
            pnlAttach.BackColor = CHAT_BG_COLOR
            pnlAutoClose.BackColor = CHAT_BG_COLOR
            pnlBottom.BackColor = CHAT_BG_COLOR
            pnlbt.BackColor = CHAT_BG_COLOR
            pnlCC.BackColor = CHAT_BG_COLOR
            pnlccenter.BackColor = CHAT_BG_COLOR
            PnlccToUsers.BackColor = CHAT_BG_COLOR
            pnlccUsers.BackColor = CHAT_BG_COLOR
            pnlcenter.BackColor = CHAT_BG_COLOR
            pnlCompose.BackColor = CHAT_BG_COLOR
            pnlDCenter.BackColor = CHAT_BG_COLOR
            pnldisl.BackColor = CHAT_BG_COLOR
            pnlDUsername.BackColor = CHAT_BG_COLOR
            pnlFileReceived.BackColor = CHAT_BG_COLOR
            pnlhtml.BackColor = CHAT_BG_COLOR
            PnlhtmMail.BackColor = CHAT_BG_COLOR
            pnlLsvAttach.BackColor = CHAT_BG_COLOR
            pnllsvccusers.BackColor = CHAT_BG_COLOR
            pnllsvrusers.BackColor = CHAT_BG_COLOR
            pnlphotocenter.BackColor = CHAT_BG_COLOR
            pnlrrUsers.BackColor = CHAT_BG_COLOR
            pnlSaveAttachment.BackColor = CHAT_BG_COLOR
            pnlSFiles.BackColor = CHAT_BG_COLOR
            ' pnlHeader alone takes the tab separator colour instead of the background colour.
            pnlHeader.BackColor = CHAT_TAB_SEP
            pnlHeaderTop.BackColor = CHAT_BG_COLOR
            pnlto.BackColor = CHAT_BG_COLOR
            pnlToolBar.BackColor = CHAT_BG_COLOR
            pnlTop.BackColor = CHAT_BG_COLOR
            PnlTopArrow.BackColor = CHAT_BG_COLOR
            pnlTopAttach.BackColor = CHAT_BG_COLOR
            PnlToUsers.BackColor = CHAT_BG_COLOR
            pnltxtAutoclose.BackColor = CHAT_BG_COLOR
            pnltxtcc.BackColor = CHAT_BG_COLOR
            pnltxtto.BackColor = CHAT_BG_COLOR
            tsMailCompose.BackColor = CHAT_BG_COLOR
            tsMailDisplay.BackColor = CHAT_BG_COLOR

            lsvFiles.BackColor = CHAT_BG_COLOR
            lsvAttach.BackColor = CHAT_BG_COLOR
            lsvAttach.ForeColor = HEADER_FORE_COLOR2
            lsvFiles.ForeColor = HEADER_FORE_COLOR2

            FLPanelUsers.BackColor = CHAT_BG_COLOR
            FLPanelTo.BackColor = CHAT_BG_COLOR
            FLPanelCCUsers.BackColor = CHAT_BG_COLOR
            FLPanelCC.BackColor = CHAT_BG_COLOR

            txtMail.BackColor = CHAT_BG_COLOR
            txtCCusers.BackColor = CHAT_BG_COLOR
            txtClose.BackColor = CHAT_BG_COLOR
            txtMail.BackColor = CHAT_BG_COLOR
            txtMailUser2.BackColor = CHAT_BG_COLOR
            txtMailUserCC2.BackColor = CHAT_BG_COLOR
            txtMailUsers.BackColor = CHAT_BG_COLOR
            txtSubject.BackColor = CHAT_BG_COLOR

            txtMail.ForeColor = FORE_COLOR
            txtCCusers.ForeColor = HEADER_FORE_COLOR2
            txtClose.ForeColor = HEADER_FORE_COLOR2
            txtMailUser2.ForeColor = HEADER_FORE_COLOR2
            txtMailUserCC2.ForeColor = HEADER_FORE_COLOR2
            txtMailUsers.ForeColor = HEADER_FORE_COLOR2
            tbrlbltmr.ForeColor = HEADER_FORE_COLOR2
            txtSubject.ForeColor = HEADER_FORE_COLOR2


            ' The recipient input controls expose inner TPanel and TBox parts, which are coloured
            ' here individually.
            txtMailUser2.TPanel.BackColor = CHAT_BG_COLOR
            txtMailUser2.TBox.BackColor = CHAT_BG_COLOR
            txtMailUser2.TBox.ForeColor = HEADER_FORE_COLOR2

            txtMailUserCC2.TPanel.BackColor = CHAT_BG_COLOR
            txtMailUserCC2.TBox.BackColor = CHAT_BG_COLOR
            txtMailUserCC2.TBox.ForeColor = HEADER_FORE_COLOR2

            lblSend.BackColor = CHAT_BG_COLOR
            lblSto.ForeColor = CONTROL_CAPTION_COLOR
            lblccSto.ForeColor = CONTROL_CAPTION_COLOR
            lblTo.ForeColor = CONTROL_CAPTION_COLOR
            lblCc.ForeColor = CONTROL_CAPTION_COLOR
            lblSubject.ForeColor = CONTROL_CAPTION_COLOR
            lblsec.ForeColor = CONTROL_CAPTION_COLOR
            chkAutoClose.ForeColor = CONTROL_CAPTION_COLOR
            lblSender.ForeColor = HEADER_FORE_COLOR2
            lblSenton1.ForeColor = LIGHT_COLOR
            lblSubjd.ForeColor = HEADER_FORE_COLOR2
            lblHeaderTitle.ForeColor = CHAT_NAME_HEADER

            ' Every child of FLPanelUsers is treated as a Label. If a cast fails, the Catch logs
            ' it and the remaining steps, including ToggleHeaderControls, are skipped.
            For Each lbl As Label In FLPanelUsers.Controls
                lbl.ForeColor = FORE_COLOR
            Next

            ' Recipient entries in the To and CC panels recolour themselves through
            ' MailUsers.SetBackColor.
            SetBgToFlowLayout(FLPanelTo)
            SetBgToFlowLayout(FLPanelCC)

            ToggleHeaderControls()

        Catch ex As Exception
            LogData(ex)
        End Try
        ' ResumeLayout sits after the Try block, so layout resumes even when a colour step throws.
        ResumeLayout()
    End Sub

    Private Sub SetBgToFlowLayout(fPnl As FlowLayoutPanel)
        Try
            ' Walks the children from last to first and recolours only MailUsers controls, leaving
            ' other children unchanged. An empty panel gives a start of -1, so the body does not
            ' run.
            For i As Int16 = CShort(fPnl.Controls.Count - 1) To 0 Step -1
                If TypeOf fPnl.Controls(i) Is MailUsers Then
                    DirectCast(fPnl.Controls(i), MailUsers).SetBackColor()
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Hides the base SetBGColor behind a parameterless version that passes the dark-theme flag,
    ''' the active and inactive popup colours, and an empty string.
    ''' </summary>
    Public Overloads Sub SetBGColor()
        MyBase.SetBGColor(IS_DARK_THEME, ACTIVE_BG_COLOR2, POPUP_INACTIVE_BG_COLOR, "")

    End Sub

    ''' <summary>
    ''' While the pointer is over a dynamic submenu item, its parent drop-down and mnuMail stop
    ''' auto-closing, so moving across items does not dismiss the menu; MouseLeave restores
    ''' auto-close. The sender must be a ToolStripMenuItem owned by a ToolStripMenuItem, or the
    ''' casts throw.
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
    ''' For the top-level group menus, only mnuMail needs to stay open.
    ''' </summary>
    Private Sub ParentContextMenu_MouseEnter(sender As Object, e As System.EventArgs) Handles mnuToGroup.MouseEnter, mnuChatGroups.MouseEnter
        mnuMail.AutoClose = False
    End Sub

    Private Sub ParentContextMenu_MouseLeave(sender As Object, e As System.EventArgs) Handles mnuToGroup.MouseLeave, mnuChatGroups.MouseLeave
        mnuMail.AutoClose = True
    End Sub


    ''' <summary>
    ''' Hover and leave swap between the highlighted and normal dot images.
    ''' </summary>
    Private Sub lblDArrow_MouseHover(sender As Object, e As System.EventArgs) Handles lblDArrow.MouseHover
        lblDArrow.Image = My.Resources.dot_v_b

    End Sub

    Private Sub lblDArrow_MouseLeave(sender As Object, e As System.EventArgs) Handles lblDArrow.MouseLeave

        lblDArrow.Image = My.Resources.dot_v
    End Sub

    ''' <summary>
    ''' Returns whether the form may close. The draft check runs only while lblSend is enabled;
    ''' otherwise the result is the IsValid value a new ValidateEventArgs starts with. An exception
    ''' is logged and closing is allowed.
    ''' </summary>
    Private Function CanCloseMe(Optional ByVal isClosingByEsc As Boolean = True) As Boolean
        Try
            Dim vea As New ValidateEventArgs()
            vea.ShowAlert = True
            If lblSend.Enabled Then
                Call frmAddMail_CloseTabValidator(vea)
            End If
            If vea.IsValid Then
                ' _isClosingByEsc is recorded only when closing is allowed.
                _isClosingByEsc = isClosingByEsc
            End If
            Return vea.IsValid
        Catch ex As Exception
            LogData(ex)
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Blocks closing when the trimmed body text is not empty. With ShowAlert, the user is asked
    ''' and answering No blocks; without it, closing is blocked silently. Empty or whitespace-only
    ''' text leaves IsValid unchanged.
    ''' </summary>
    Private Sub frmAddMail_CloseTabValidator(args As ValidateEventArgs) Handles Me.CloseTabValidator
        Try
            If Not String.IsNullOrEmpty(txtMail.Text.Trim()) Then
                If args.ShowAlert Then
                    If MessageBox.Show(ChangeLanguageForText("There is an unsent message. Discard it?"), BELREDOR.Common.Modcommon.PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then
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


    ''' <summary>
    ''' A right-click on an item stores it in _lvw for the menu handlers. The file menu is shown
    ''' only when the item's Tag path exists on disk, and Open Folder is hidden first when local
    ''' file storage is off.
    ''' </summary>
    Private Sub lsvFiles_MouseDown(ByVal sender As Object,
          ByVal e As System.Windows.Forms.MouseEventArgs) Handles lsvFiles.MouseDown
        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                Dim lvi As ListViewHitTestInfo = lsvFiles.HitTest(e.Location)
                If Not (lvi.Item Is Nothing) Then
                    Me._lvw = lvi.Item
                    If IO.File.Exists(CStr(_lvw.Tag)) Then
                        If ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL = False Then
                            mnuOpenFolder.Visible = False
                        End If
                        mnuOpenfile.Show(lsvFiles, e.Location)
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This acts on the item saved by the last right-click. With no saved item, the access throws
    ''' and the error is logged. A path missing on disk is downloaded by file name alone.
    ''' </summary>
    Private Sub mnuOpen_Click(ByVal sender As System.Object,
          ByVal e As System.EventArgs) Handles mnuOpen.Click
        Try
            Dim filePath As String = CStr(_lvw.Tag)
            Dim fileName As String = IO.Path.GetFileName(filePath)
            If IO.File.Exists(filePath) Then
                Process.Start(filePath)
            Else
                DownloadFile(fileName)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Selects the file in Explorer through the /select switch. When the path no longer exists
    ''' nothing happens, and unlike mnuOpen_Click no download is tried.
    ''' </summary>
    Private Sub mnuOpenFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOpenFolder.Click

        Try
            Dim filePath As String = CStr(_lvw.Tag)
            Dim fileName As String = IO.Path.GetFileName(filePath)
            If IO.File.Exists(filePath) Then
                System.Diagnostics.Process.Start("explorer.exe", "/select, " + filePath)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Toggles the check mark first, then passes the new state to the plugin host, so the host
    ''' receives the state the menu shows.
    ''' </summary>
    Private Sub mnuGroupAnnouncements_Click(sender As System.Object, e As System.EventArgs) Handles mnuGroupAnnouncements.Click
        Try
            mnuGroupAnnouncements.Checked = Not mnuGroupAnnouncements.Checked
            PLUGIN_HOST.GroupAnnouncement(mnuGroupAnnouncements.Checked)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Exact, case-sensitive comparison of the window caption.
    ''' </summary>
    Private Function IsNewAnnouncement() As Boolean
        Return Me.Text.Equals("New Announcement")

    End Function
    ''' <summary>
    ''' Me.Tag must be set; if it is Nothing, calling Equals on it throws, and callers such as
    ''' IsValidMergeAnnouncement have no Catch of their own.
    ''' </summary>
    Private Function IsAnnouncement() As Boolean
        Return Me.Tag.Equals("A")

    End Function

    ''' <summary>
    ''' BodyHeight is the page height reported by the getbodyheight script, plus pnlTop, a fixed 60,
    ''' and pnlHeader when it sits in pnlccenter. A result that does not parse leaves webHeight at
    ''' 0. Example: a body of 400, pnlTop of 80 and header of 50 give 590.
    ''' </summary>
    Private Sub SetBodyHeight()
        Dim webHeight, headerHeight As Integer

        Try
            If webrMail.Document Is Nothing Then Return
            Integer.TryParse(CStr(webrMail.Document.InvokeScript("getbodyheight")), webHeight)

            If pnlccenter.Controls.Contains(pnlHeader) Then
                headerHeight = pnlHeader.Height
            End If

            MyBase.BodyHeight = webHeight + pnlTop.Height + 60 + headerHeight
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' True only for an existing announcement, not a new one, while the host has both group
    ''' announcements and the default view turned on.
    ''' </summary>
    Private Function IsValidMergeAnnouncement() As Boolean
        If Me.IsAnnouncement AndAlso Not IsNewAnnouncement() AndAlso _host.GetGroupAnnouncement() AndAlso _host.GetDefaultView() Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The form only grows: it is enlarged when the computed body height exceeds its current height
    ''' and is never shrunk.
    ''' </summary>
    Private Sub frmAddMail_AfterShown() Handles Me.AfterShown
        Try
            If IsValidMergeAnnouncement() Then
                SetBodyHeight()
                If Me.Height < MyBase.BodyHeight Then
                    Me.Height = MyBase.BodyHeight
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region
End Class
