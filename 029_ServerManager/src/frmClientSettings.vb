' Shows one company's client settings in a dialog and saves them back. LoadData fills the two
' minute lists first, then reads the stored settings through gLS. It fills in defaults for unset
' values and copies them into the check boxes and lists. OK copies every control into a new
' ClientSettings object and saves it. If personal messages have just been disabled, it also clears
' every user's personal message. The original DisablePersonalMessage value is kept in the check
' box's Tag between loading and saving.
Imports BELREDOR.CALTANIA.DTO

Public Class frmClientSettings

    Private _HideOfflineUsers As List(Of HideOfflineUsers)

    ''' <summary>
    ''' Fills both lists before reading the settings, because SelectedValue can only pick an entry
    ''' once the DataSource is set. A failure here is logged, shown to the user, and disables OK.
    ''' </summary>
    Public Sub LoadData()
        ' Both lists must be bound here, before any SelectedValue is assigned from the stored
        ' settings.
        Try
            Call LoadIdle()
            Call LoadEditDeleteMinutes()
            Dim mClientSettings As BELREDOR.CALTANIA.DTO.ClientSettings = gLS.GetClientSettings(COMPANY_ID)
            chkIdle.Checked = mClientSettings.Idle
            ' The list's values are text (untyped DataTable columns), so the stored number is given as text.
            cboIdle.SelectedValue = CStr(mClientSettings.IdleMinutes)
            ' A stored IdleMinutes that matches no list entry leaves no selection, so the list's
            ' first entry, 5, is set as the fallback (as text, like the list's values).
            If cboIdle.SelectedValue Is Nothing Then
                cboIdle.SelectedValue = "5"
            End If
            chkChangePassword.Checked = mClientSettings.ChangePassword
            chkChangePhone.Checked = mClientSettings.ChangePhone
            ' Each unset value gets a default for display only. The record changes only when OK
            ' saves a new object built from the check boxes.
            If (mClientSettings.RemoteDesktop Is Nothing) Then mClientSettings.RemoteDesktop = True
            If (mClientSettings.VoiceChat Is Nothing) Then mClientSettings.VoiceChat = True
            If (mClientSettings.VideoChat Is Nothing) Then mClientSettings.VideoChat = True
            If (mClientSettings.ConfidenticalMessage Is Nothing) Then mClientSettings.ConfidenticalMessage = True
            If (mClientSettings.DisplayMobileStatusOnline Is Nothing) Then mClientSettings.DisplayMobileStatusOnline = False
            If (mClientSettings.ChangeProfilePicture Is Nothing) Then mClientSettings.ChangeProfilePicture = True
            If (mClientSettings.DisableSignout Is Nothing) Then mClientSettings.DisableSignout = False
            If (mClientSettings.DisableExit Is Nothing) Then mClientSettings.DisableExit = False
            If (mClientSettings.BuzzMessage Is Nothing) Then mClientSettings.BuzzMessage = True
            If (mClientSettings.PreviousGroupChatMessage Is Nothing) Then mClientSettings.PreviousGroupChatMessage = False
            If (mClientSettings.ServerLessCommunication Is Nothing) Then mClientSettings.ServerLessCommunication = False
            If (mClientSettings.AcknowledgementMessage Is Nothing) Then mClientSettings.AcknowledgementMessage = True
            If (mClientSettings.DisallowPaste Is Nothing) Then mClientSettings.DisallowPaste = False
            If (mClientSettings.CreateChatRoom Is Nothing) Then mClientSettings.CreateChatRoom = True
            If (mClientSettings.CreateGroupchat Is Nothing) Then mClientSettings.CreateGroupchat = True
            If (mClientSettings.EditDeleteMessage Is Nothing) Then mClientSettings.EditDeleteMessage = True
            If (mClientSettings.HideUserProfile Is Nothing) Then mClientSettings.HideUserProfile = False
            If (mClientSettings.DisplayAllUsersTab Is Nothing) Then mClientSettings.DisplayAllUsersTab = True
            If (mClientSettings.ChatWindowBackground Is Nothing) Then mClientSettings.ChatWindowBackground = True
            If (mClientSettings.RecordVoice Is Nothing) Then mClientSettings.RecordVoice = True
            If (mClientSettings.LogAndFileStorageInLocal Is Nothing) Then mClientSettings.LogAndFileStorageInLocal = True
            If (mClientSettings.DonotFileAutoDownload Is Nothing) Then mClientSettings.DonotFileAutoDownload = False
            ' A missing EditDeleteMinutes becomes 0, so the check below skips it and keeps the "3"
            ' preselected by LoadEditDeleteMinutes.
            If (mClientSettings.EditDeleteMinutes Is Nothing) Then mClientSettings.EditDeleteMinutes = 0
            If (mClientSettings.DisablePersonalMessage Is Nothing) Then mClientSettings.DisablePersonalMessage = False
            chkRemoteDesktop.Checked = mClientSettings.RemoteDesktop
            chkVoiceChat.Checked = mClientSettings.VoiceChat
            chkVideoChat.Checked = mClientSettings.VideoChat
            chkConfidentialMessage.Checked = mClientSettings.ConfidenticalMessage
            chkDisplayMobileStatusOnline.Checked = mClientSettings.DisplayMobileStatusOnline
            chkChangeProfilePicture.Checked = mClientSettings.ChangeProfilePicture
            chkDisableSignout.Checked = mClientSettings.DisableSignout
            chkDisableExit.Checked = mClientSettings.DisableExit
            chkBuzz.Checked = mClientSettings.BuzzMessage
            chkPrevGroupChatMessage.Checked = mClientSettings.PreviousGroupChatMessage
            chkServerLessCommunication.Checked = mClientSettings.ServerLessCommunication
            chkAcknowledgementMessage.Checked = mClientSettings.AcknowledgementMessage
            chkDisallowPaste.Checked = mClientSettings.DisallowPaste
            chkCreateChatRoom.Checked = mClientSettings.CreateChatRoom
            chkCreateGroupchat.Checked = mClientSettings.CreateGroupchat
            chkEditDeleteMessage.Checked = mClientSettings.EditDeleteMessage
            chkHideUserProfile.Checked = mClientSettings.HideUserProfile
            chkDisplayAllUsersTab.Checked = mClientSettings.DisplayAllUsersTab
            chkChatWindowBackground.Checked = mClientSettings.ChatWindowBackground
            chkRecordVoice.Checked = mClientSettings.RecordVoice
            chkLogStorageInLocal.Checked = mClientSettings.LogAndFileStorageInLocal
            chkFileAutoDownload.Checked = mClientSettings.DonotFileAutoDownload
            chkDisablePersonalMessage.Checked = mClientSettings.DisablePersonalMessage
            ' Tag keeps the value as loaded, so OK can tell whether the user has just switched
            ' personal messages off.
            chkDisablePersonalMessage.Tag = mClientSettings.DisablePersonalMessage
            ' Only a positive value is looked up, passed as text to match the list's untyped
            ' values. For example, 10 selects the "10" entry.
            If (mClientSettings.EditDeleteMinutes > 0) Then
                cboEditDelete.SelectedValue = CStr(mClientSettings.EditDeleteMinutes)
            End If
            ' This is reached when a positive stored value matches none of 3, 5, 10, 15 or 30.
            If cboEditDelete.SelectedValue Is Nothing Then
                cboEditDelete.SelectedValue = 0
            End If
        Catch ex As Exception
            ' After a load failure OK stays disabled, so the partly filled form cannot overwrite
            ' the stored settings.
            Func.AppendFile(ex)
            btnOK.Enabled = False
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the idle list 5, 10, 15 and 20 from a two-column table, with the same number as value
    ''' and display text.
    ''' </summary>
    Private Sub LoadIdle()
        Try
            Dim mDT As New DataTable
            ' The columns have no type, so the integers are stored as text. That is why every
            ' SelectedValue on this list is given as a string.
            mDT.Columns.Add("V")
            mDT.Columns.Add("T")
            Dim I As Integer
            Dim mDR As DataRow
            For I = 5 To 20 Step 5
                mDR = mDT.NewRow()
                mDR("V") = I
                mDR("T") = I
                mDT.Rows.Add(mDR)
            Next
            cboIdle.DisplayMember = "T"
            cboIdle.ValueMember = "V"
            cboIdle.DataSource = mDT

            ' Preselects the first entry, so the list shows a value even before the stored
            ' settings are applied.
            cboIdle.SelectedValue = "5"
        Catch ex As Exception
            ' A failure is only logged, so LoadData still goes on to read the settings.
            Func.AppendFile(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the edit/delete list from the fixed minutes 3, 5, 10, 15 and 30, in the same
    ''' value/text layout as the idle list.
    ''' </summary>
    Private Sub LoadEditDeleteMinutes()
        Try
            Dim mDT As New DataTable
            Dim MinuteArray() As Int16 = New Int16() {3, 5, 10, 15, 30}
            mDT.Columns.Add("V")
            mDT.Columns.Add("T")
            Dim mDR As DataRow
            For Each item As Int16 In MinuteArray
                mDR = mDT.NewRow()
                mDR("V") = item
                mDR("T") = item
                mDT.Rows.Add(mDR)
            Next
            cboEditDelete.DisplayMember = "T"
            cboEditDelete.ValueMember = "V"
            cboEditDelete.DataSource = mDT

            ' Preselects 3. This stays in place when no positive minutes are stored.
            cboEditDelete.SelectedValue = "3"
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Assigning chkIdle.Checked in LoadData also raises this handler when the value changes, so
    ''' the list's enabled state follows the loaded setting.
    ''' </summary>
    Private Sub chkIdle_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkIdle.CheckedChanged
        cboIdle.Enabled = chkIdle.Checked
    End Sub

    ''' <summary>
    ''' Saves a new settings object built only from the controls. No loaded values are reused.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try
            Cursor = Cursors.WaitCursor
            Dim mClientSettings As New BELREDOR.CALTANIA.DTO.ClientSettings
            mClientSettings.CompanyID = COMPANY_ID
            mClientSettings.Idle = chkIdle.Checked
            ' SelectedValue is the list's text value, such as "15", and the assignment converts it
            ' implicitly.
            mClientSettings.IdleMinutes = cboIdle.SelectedValue
            mClientSettings.ChangePassword = chkChangePassword.Checked
            mClientSettings.ChangePhone = chkChangePhone.Checked
            mClientSettings.RemoteDesktop = chkRemoteDesktop.Checked
            mClientSettings.VoiceChat = chkVoiceChat.Checked
            mClientSettings.VideoChat = chkVideoChat.Checked
            mClientSettings.ConfidenticalMessage = chkConfidentialMessage.Checked
            mClientSettings.DisplayMobileStatusOnline = chkDisplayMobileStatusOnline.Checked
            mClientSettings.ChangeProfilePicture = chkChangeProfilePicture.Checked
            mClientSettings.DisableSignout = chkDisableSignout.Checked
            mClientSettings.DisableExit = chkDisableExit.Checked
            mClientSettings.BuzzMessage = chkBuzz.Checked
            mClientSettings.PreviousGroupChatMessage = chkPrevGroupChatMessage.Checked
            mClientSettings.ServerLessCommunication = chkServerLessCommunication.Checked
            mClientSettings.AcknowledgementMessage = chkAcknowledgementMessage.Checked
            mClientSettings.DisallowPaste = chkDisallowPaste.Checked
            mClientSettings.CreateChatRoom = chkCreateChatRoom.Checked
            mClientSettings.CreateGroupchat = chkCreateGroupchat.Checked
            mClientSettings.EditDeleteMessage = chkEditDeleteMessage.Checked
            mClientSettings.HideUserProfile = chkHideUserProfile.Checked
            mClientSettings.DisplayAllUsersTab = chkDisplayAllUsersTab.Checked
            mClientSettings.ChatWindowBackground = chkChatWindowBackground.Checked
            mClientSettings.RecordVoice = chkRecordVoice.Checked
            mClientSettings.LogAndFileStorageInLocal = chkLogStorageInLocal.Checked
            mClientSettings.DonotFileAutoDownload = chkFileAutoDownload.Checked
            ' Val turns the selected text into a number. For example, "30" gives 30.
            mClientSettings.EditDeleteMinutes = Val(cboEditDelete.SelectedValue)
            mClientSettings.DisablePersonalMessage = chkDisablePersonalMessage.Checked

            ' The save runs before the personal-message clear and the Web API call. If it throws,
            ' neither of those runs and the dialog stays open.
            gLS.SaveClientSettings(mClientSettings)

            ' The clear runs only on a change from unchecked to checked. For example, with Tag
            ' False and Checked True it runs. With Tag True and Checked True it does not, so
            ' messages are cleared once per switch.
            If (chkDisablePersonalMessage.Checked AndAlso chkDisablePersonalMessage.Checked <> chkDisablePersonalMessage.Tag) Then
                'Clear All Users Personal Message
                gLS.ClearAllUsersPersonalMessage()
            End If

            ' This call is reached only after the save and any clear have both finished without an
            ' exception.
            WebAPIClient.DeleteClientSettings()

            Cursor = Cursors.Default
            ' Setting OK here, after every step has succeeded, lets the caller tell a saved close
            ' from a cancelled or failed one.
            DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            Func.AppendFile(ex)
            Cursor = Cursors.Default
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Opens the sound settings dialog modally, owned by this form and titled for voice chat.
    ''' </summary>
    Private Sub lnkAdvancedSettings_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkAdvancedSettings.LinkClicked
        Dim mfrmSoundSettings As frmSoundSettings = New frmSoundSettings
        Try
            Cursor = Cursors.WaitCursor
            mfrmSoundSettings.Text = "Voice Chat Advanced Settings"
            mfrmSoundSettings.ShowDialog(Me)
        Catch ex As Exception
            ' Unlike the other handlers, this one shows the error without logging it.
            MsgBox(ex.Message)
        End Try
        ' These steps sit outside the Try, so the cursor is restored and the dialog disposed
        ' whether or not ShowDialog throws.
        Cursor = Cursors.Default
        mfrmSoundSettings.Dispose()
        mfrmSoundSettings = Nothing
    End Sub

    ''' <summary>
    ''' The minutes list can be changed only while editing and deleting messages is allowed. This
    ''' also follows the value set by LoadData.
    ''' </summary>
    Private Sub chkEditDeleteMessage_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkEditDeleteMessage.CheckedChanged
        cboEditDelete.Enabled = chkEditDeleteMessage.Checked
    End Sub

End Class
