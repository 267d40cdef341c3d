<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmClientSettings
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.chkChangePassword = New System.Windows.Forms.CheckBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cboIdle = New System.Windows.Forms.ComboBox()
        Me.chkIdle = New System.Windows.Forms.CheckBox()
        Me.chkVideoChat = New System.Windows.Forms.CheckBox()
        Me.chkVoiceChat = New System.Windows.Forms.CheckBox()
        Me.chkRemoteDesktop = New System.Windows.Forms.CheckBox()
        Me.chkChangePhone = New System.Windows.Forms.CheckBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.chkConfidentialMessage = New System.Windows.Forms.CheckBox()
        Me.chkDisplayMobileStatusOnline = New System.Windows.Forms.CheckBox()
        Me.chkChangeProfilePicture = New System.Windows.Forms.CheckBox()
        Me.chkDisableSignout = New System.Windows.Forms.CheckBox()
        Me.chkBuzz = New System.Windows.Forms.CheckBox()
        Me.chkPrevGroupChatMessage = New System.Windows.Forms.CheckBox()
        Me.chkServerLessCommunication = New System.Windows.Forms.CheckBox()
        Me.chkAcknowledgementMessage = New System.Windows.Forms.CheckBox()
        Me.chkDisallowPaste = New System.Windows.Forms.CheckBox()
        Me.chkCreateChatRoom = New System.Windows.Forms.CheckBox()
        Me.chkCreateGroupchat = New System.Windows.Forms.CheckBox()
        Me.chkEditDeleteMessage = New System.Windows.Forms.CheckBox()
        Me.chkHideUserProfile = New System.Windows.Forms.CheckBox()
        Me.chkDisplayAllUsersTab = New System.Windows.Forms.CheckBox()
        Me.chkChatWindowBackground = New System.Windows.Forms.CheckBox()
        Me.chkRecordVoice = New System.Windows.Forms.CheckBox()
        Me.chkLogStorageInLocal = New System.Windows.Forms.CheckBox()
        Me.chkDisableExit = New System.Windows.Forms.CheckBox()
        Me.lnkAdvancedSettings = New System.Windows.Forms.LinkLabel()
        Me.chkFileAutoDownload = New System.Windows.Forms.CheckBox()
        Me.cboEditDelete = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chkDisablePersonalMessage = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'chkChangePassword
        '
        Me.chkChangePassword.AutoSize = True
        Me.chkChangePassword.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkChangePassword.Location = New System.Drawing.Point(15, 79)
        Me.chkChangePassword.Name = "chkChangePassword"
        Me.chkChangePassword.Size = New System.Drawing.Size(300, 29)
        Me.chkChangePassword.TabIndex = 36
        Me.chkChangePassword.Text = "Allow clients to change Password"
        Me.chkChangePassword.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(326, 51)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(75, 25)
        Me.Label6.TabIndex = 35
        Me.Label6.Text = "minutes"
        '
        'cboIdle
        '
        Me.cboIdle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboIdle.Enabled = False
        Me.cboIdle.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboIdle.FormattingEnabled = True
        Me.cboIdle.Location = New System.Drawing.Point(255, 47)
        Me.cboIdle.Name = "cboIdle"
        Me.cboIdle.Size = New System.Drawing.Size(67, 33)
        Me.cboIdle.TabIndex = 34
        '
        'chkIdle
        '
        Me.chkIdle.AutoSize = True
        Me.chkIdle.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkIdle.Location = New System.Drawing.Point(15, 50)
        Me.chkIdle.Name = "chkIdle"
        Me.chkIdle.Size = New System.Drawing.Size(356, 29)
        Me.chkIdle.TabIndex = 33
        Me.chkIdle.Text = "Show User Status as  'Idle' if inactive for "
        Me.chkIdle.UseVisualStyleBackColor = True
        '
        'chkVideoChat
        '
        Me.chkVideoChat.AutoSize = True
        Me.chkVideoChat.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkVideoChat.Location = New System.Drawing.Point(15, 280)
        Me.chkVideoChat.Name = "chkVideoChat"
        Me.chkVideoChat.Size = New System.Drawing.Size(182, 29)
        Me.chkVideoChat.TabIndex = 55
        Me.chkVideoChat.Text = "Enable Video Chat"
        Me.chkVideoChat.UseVisualStyleBackColor = True
        '
        'chkVoiceChat
        '
        Me.chkVoiceChat.AutoSize = True
        Me.chkVoiceChat.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkVoiceChat.Location = New System.Drawing.Point(15, 252)
        Me.chkVoiceChat.Name = "chkVoiceChat"
        Me.chkVoiceChat.Size = New System.Drawing.Size(178, 29)
        Me.chkVoiceChat.TabIndex = 54
        Me.chkVoiceChat.Text = "Enable Voice Chat"
        Me.chkVoiceChat.UseVisualStyleBackColor = True
        '
        'chkRemoteDesktop
        '
        Me.chkRemoteDesktop.AutoSize = True
        Me.chkRemoteDesktop.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkRemoteDesktop.Location = New System.Drawing.Point(15, 224)
        Me.chkRemoteDesktop.Name = "chkRemoteDesktop"
        Me.chkRemoteDesktop.Size = New System.Drawing.Size(227, 29)
        Me.chkRemoteDesktop.TabIndex = 53
        Me.chkRemoteDesktop.Text = "Enable Desktop Sharing"
        Me.chkRemoteDesktop.UseVisualStyleBackColor = True
        '
        'chkChangePhone
        '
        Me.chkChangePhone.AutoSize = True
        Me.chkChangePhone.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkChangePhone.Location = New System.Drawing.Point(15, 108)
        Me.chkChangePhone.Name = "chkChangePhone"
        Me.chkChangePhone.Size = New System.Drawing.Size(452, 29)
        Me.chkChangePhone.TabIndex = 52
        Me.chkChangePhone.Text = "Allow clients to change Title, Email && Phone Number"
        Me.chkChangePhone.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(10, 8)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(200, 40)
        Me.Label10.TabIndex = 51
        Me.Label10.Text = "Client Settings"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(402, 426)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 26)
        Me.btnCancel.TabIndex = 78
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(321, 426)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 26)
        Me.btnOK.TabIndex = 77
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'chkConfidentialMessage
        '
        Me.chkConfidentialMessage.AutoSize = True
        Me.chkConfidentialMessage.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkConfidentialMessage.Location = New System.Drawing.Point(15, 309)
        Me.chkConfidentialMessage.Name = "chkConfidentialMessage"
        Me.chkConfidentialMessage.Size = New System.Drawing.Size(306, 29)
        Me.chkConfidentialMessage.TabIndex = 79
        Me.chkConfidentialMessage.Text = "Enable Off-the-Record Messaging"
        Me.chkConfidentialMessage.UseVisualStyleBackColor = True
        '
        'chkDisplayMobileStatusOnline
        '
        Me.chkDisplayMobileStatusOnline.AutoSize = True
        Me.chkDisplayMobileStatusOnline.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDisplayMobileStatusOnline.Location = New System.Drawing.Point(402, 108)
        Me.chkDisplayMobileStatusOnline.Name = "chkDisplayMobileStatusOnline"
        Me.chkDisplayMobileStatusOnline.Size = New System.Drawing.Size(286, 29)
        Me.chkDisplayMobileStatusOnline.TabIndex = 80
        Me.chkDisplayMobileStatusOnline.Text = "Display mobile status as Online"
        Me.chkDisplayMobileStatusOnline.UseVisualStyleBackColor = True
        '
        'chkChangeProfilePicture
        '
        Me.chkChangeProfilePicture.AutoSize = True
        Me.chkChangeProfilePicture.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkChangeProfilePicture.Location = New System.Drawing.Point(15, 137)
        Me.chkChangeProfilePicture.Name = "chkChangeProfilePicture"
        Me.chkChangeProfilePicture.Size = New System.Drawing.Size(333, 29)
        Me.chkChangeProfilePicture.TabIndex = 81
        Me.chkChangeProfilePicture.Text = "Allow clients to change Profile Picture"
        Me.chkChangeProfilePicture.UseVisualStyleBackColor = True
        '
        'chkDisableSignout
        '
        Me.chkDisableSignout.AutoSize = True
        Me.chkDisableSignout.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDisableSignout.Location = New System.Drawing.Point(15, 166)
        Me.chkDisableSignout.Name = "chkDisableSignout"
        Me.chkDisableSignout.Size = New System.Drawing.Size(224, 29)
        Me.chkDisableSignout.TabIndex = 82
        Me.chkDisableSignout.Text = "Disable Signout Option"
        Me.chkDisableSignout.UseVisualStyleBackColor = True
        '
        'chkBuzz
        '
        Me.chkBuzz.AutoSize = True
        Me.chkBuzz.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkBuzz.Location = New System.Drawing.Point(402, 79)
        Me.chkBuzz.Name = "chkBuzz"
        Me.chkBuzz.Size = New System.Drawing.Size(183, 29)
        Me.chkBuzz.TabIndex = 83
        Me.chkBuzz.Text = "Allow Buzz in Chat"
        Me.chkBuzz.UseVisualStyleBackColor = True
        '
        'chkPrevGroupChatMessage
        '
        Me.chkPrevGroupChatMessage.AutoSize = True
        Me.chkPrevGroupChatMessage.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkPrevGroupChatMessage.Location = New System.Drawing.Point(402, 137)
        Me.chkPrevGroupChatMessage.Name = "chkPrevGroupChatMessage"
        Me.chkPrevGroupChatMessage.Size = New System.Drawing.Size(707, 29)
        Me.chkPrevGroupChatMessage.TabIndex = 84
        Me.chkPrevGroupChatMessage.Text = "Allow the newly added participant in Group chat,  to read the previous conversati" &
    "ons"
        Me.chkPrevGroupChatMessage.UseVisualStyleBackColor = True
        '
        'chkServerLessCommunication
        '
        Me.chkServerLessCommunication.AutoSize = True
        Me.chkServerLessCommunication.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkServerLessCommunication.Location = New System.Drawing.Point(402, 166)
        Me.chkServerLessCommunication.Name = "chkServerLessCommunication"
        Me.chkServerLessCommunication.Size = New System.Drawing.Size(486, 29)
        Me.chkServerLessCommunication.TabIndex = 85
        Me.chkServerLessCommunication.Text = "Enable Server-less communication, while Server is Offline"
        Me.chkServerLessCommunication.UseVisualStyleBackColor = True
        '
        'chkAcknowledgementMessage
        '
        Me.chkAcknowledgementMessage.AutoSize = True
        Me.chkAcknowledgementMessage.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkAcknowledgementMessage.Location = New System.Drawing.Point(15, 338)
        Me.chkAcknowledgementMessage.Name = "chkAcknowledgementMessage"
        Me.chkAcknowledgementMessage.Size = New System.Drawing.Size(334, 29)
        Me.chkAcknowledgementMessage.TabIndex = 86
        Me.chkAcknowledgementMessage.Text = "Enable Acknowledgement Messaging"
        Me.chkAcknowledgementMessage.UseVisualStyleBackColor = True
        '
        'chkDisallowPaste
        '
        Me.chkDisallowPaste.AutoSize = True
        Me.chkDisallowPaste.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDisallowPaste.Location = New System.Drawing.Point(402, 195)
        Me.chkDisallowPaste.Name = "chkDisallowPaste"
        Me.chkDisallowPaste.Size = New System.Drawing.Size(220, 29)
        Me.chkDisallowPaste.TabIndex = 87
        Me.chkDisallowPaste.Text = "Disallow Paste function"
        Me.chkDisallowPaste.UseVisualStyleBackColor = True
        '
        'chkCreateChatRoom
        '
        Me.chkCreateChatRoom.AutoSize = True
        Me.chkCreateChatRoom.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkCreateChatRoom.Location = New System.Drawing.Point(402, 224)
        Me.chkCreateChatRoom.Name = "chkCreateChatRoom"
        Me.chkCreateChatRoom.Size = New System.Drawing.Size(296, 29)
        Me.chkCreateChatRoom.TabIndex = 88
        Me.chkCreateChatRoom.Text = "Allow users to create Chat Room"
        Me.chkCreateChatRoom.UseVisualStyleBackColor = True
        '
        'chkCreateGroupchat
        '
        Me.chkCreateGroupchat.AutoSize = True
        Me.chkCreateGroupchat.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkCreateGroupchat.Location = New System.Drawing.Point(402, 397)
        Me.chkCreateGroupchat.Name = "chkCreateGroupchat"
        Me.chkCreateGroupchat.Size = New System.Drawing.Size(298, 29)
        Me.chkCreateGroupchat.TabIndex = 89
        Me.chkCreateGroupchat.Text = "Allow users to create Group Chat"
        Me.chkCreateGroupchat.UseVisualStyleBackColor = True
        '
        'chkEditDeleteMessage
        '
        Me.chkEditDeleteMessage.AutoSize = True
        Me.chkEditDeleteMessage.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkEditDeleteMessage.Location = New System.Drawing.Point(402, 252)
        Me.chkEditDeleteMessage.Name = "chkEditDeleteMessage"
        Me.chkEditDeleteMessage.Size = New System.Drawing.Size(321, 29)
        Me.chkEditDeleteMessage.TabIndex = 89
        Me.chkEditDeleteMessage.Text = "Allow edit/delete sent messages for"
        Me.chkEditDeleteMessage.UseVisualStyleBackColor = True
        '
        'chkHideUserProfile
        '
        Me.chkHideUserProfile.AutoSize = True
        Me.chkHideUserProfile.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkHideUserProfile.Location = New System.Drawing.Point(402, 280)
        Me.chkHideUserProfile.Name = "chkHideUserProfile"
        Me.chkHideUserProfile.Size = New System.Drawing.Size(395, 29)
        Me.chkHideUserProfile.TabIndex = 90
        Me.chkHideUserProfile.Text = "Hide Status history && IP details in user profile"
        Me.chkHideUserProfile.UseVisualStyleBackColor = True
        '
        'chkDisplayAllUsersTab
        '
        Me.chkDisplayAllUsersTab.AutoSize = True
        Me.chkDisplayAllUsersTab.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDisplayAllUsersTab.Location = New System.Drawing.Point(402, 309)
        Me.chkDisplayAllUsersTab.Name = "chkDisplayAllUsersTab"
        Me.chkDisplayAllUsersTab.Size = New System.Drawing.Size(231, 29)
        Me.chkDisplayAllUsersTab.TabIndex = 91
        Me.chkDisplayAllUsersTab.Text = "Display All Users List tab"
        Me.chkDisplayAllUsersTab.UseVisualStyleBackColor = True
        '
        'chkChatWindowBackground
        '
        Me.chkChatWindowBackground.AutoSize = True
        Me.chkChatWindowBackground.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkChatWindowBackground.Location = New System.Drawing.Point(402, 338)
        Me.chkChatWindowBackground.Name = "chkChatWindowBackground"
        Me.chkChatWindowBackground.Size = New System.Drawing.Size(424, 29)
        Me.chkChatWindowBackground.TabIndex = 92
        Me.chkChatWindowBackground.Text = "Allow users to change Chat Window Background"
        Me.chkChatWindowBackground.UseVisualStyleBackColor = True
        '
        'chkRecordVoice
        '
        Me.chkRecordVoice.AutoSize = True
        Me.chkRecordVoice.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkRecordVoice.Location = New System.Drawing.Point(402, 50)
        Me.chkRecordVoice.Name = "chkRecordVoice"
        Me.chkRecordVoice.Size = New System.Drawing.Size(204, 29)
        Me.chkRecordVoice.TabIndex = 93
        Me.chkRecordVoice.Text = "Allow Voice Message"
        Me.chkRecordVoice.UseVisualStyleBackColor = True
        '
        'chkLogStorageInLocal
        '
        Me.chkLogStorageInLocal.AutoSize = True
        Me.chkLogStorageInLocal.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkLogStorageInLocal.Location = New System.Drawing.Point(15, 367)
        Me.chkLogStorageInLocal.Name = "chkLogStorageInLocal"
        Me.chkLogStorageInLocal.Size = New System.Drawing.Size(289, 29)
        Me.chkLogStorageInLocal.TabIndex = 94
        Me.chkLogStorageInLocal.Text = "Chat Log && File Storage in Local"
        Me.chkLogStorageInLocal.UseVisualStyleBackColor = True
        '
        'chkDisableExit
        '
        Me.chkDisableExit.AutoSize = True
        Me.chkDisableExit.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDisableExit.Location = New System.Drawing.Point(15, 195)
        Me.chkDisableExit.Name = "chkDisableExit"
        Me.chkDisableExit.Size = New System.Drawing.Size(189, 29)
        Me.chkDisableExit.TabIndex = 95
        Me.chkDisableExit.Text = "Disable Exit Option"
        Me.chkDisableExit.UseVisualStyleBackColor = True
        '
        'lnkAdvancedSettings
        '
        Me.lnkAdvancedSettings.AutoSize = True
        Me.lnkAdvancedSettings.Location = New System.Drawing.Point(141, 251)
        Me.lnkAdvancedSettings.Name = "lnkAdvancedSettings"
        Me.lnkAdvancedSettings.Size = New System.Drawing.Size(175, 28)
        Me.lnkAdvancedSettings.TabIndex = 96
        Me.lnkAdvancedSettings.TabStop = True
        Me.lnkAdvancedSettings.Text = "Advanced Settings"
        '
        'chkFileAutoDownload
        '
        Me.chkFileAutoDownload.AutoSize = True
        Me.chkFileAutoDownload.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkFileAutoDownload.Location = New System.Drawing.Point(402, 367)
        Me.chkFileAutoDownload.Name = "chkFileAutoDownload"
        Me.chkFileAutoDownload.Size = New System.Drawing.Size(250, 29)
        Me.chkFileAutoDownload.TabIndex = 97
        Me.chkFileAutoDownload.Text = "Do not file auto-download"
        Me.chkFileAutoDownload.UseVisualStyleBackColor = True
        '
        'cboEditDelete
        '
        Me.cboEditDelete.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboEditDelete.Enabled = False
        Me.cboEditDelete.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboEditDelete.FormattingEnabled = True
        Me.cboEditDelete.Location = New System.Drawing.Point(618, 248)
        Me.cboEditDelete.Name = "cboEditDelete"
        Me.cboEditDelete.Size = New System.Drawing.Size(67, 33)
        Me.cboEditDelete.TabIndex = 98
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(689, 253)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(75, 25)
        Me.Label1.TabIndex = 99
        Me.Label1.Text = "minutes"
        '
        'chkDisablePersonalMessage
        '
        Me.chkDisablePersonalMessage.AutoSize = True
        Me.chkDisablePersonalMessage.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDisablePersonalMessage.Location = New System.Drawing.Point(15, 397)
        Me.chkDisablePersonalMessage.Name = "chkDisablePersonalMessage"
        Me.chkDisablePersonalMessage.Size = New System.Drawing.Size(242, 29)
        Me.chkDisablePersonalMessage.TabIndex = 100
        Me.chkDisablePersonalMessage.Text = "Disable Personal Message"
        Me.chkDisablePersonalMessage.UseVisualStyleBackColor = True
        '
        'frmClientSettings
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(11.0!, 28.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(877, 469)
        Me.Controls.Add(Me.chkDisablePersonalMessage)
        Me.Controls.Add(Me.cboEditDelete)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.chkFileAutoDownload)
        Me.Controls.Add(Me.lnkAdvancedSettings)
        Me.Controls.Add(Me.chkDisableExit)
        Me.Controls.Add(Me.chkLogStorageInLocal)
        Me.Controls.Add(Me.chkRecordVoice)
        Me.Controls.Add(Me.chkChatWindowBackground)
        Me.Controls.Add(Me.chkDisplayAllUsersTab)
        Me.Controls.Add(Me.chkHideUserProfile)
        Me.Controls.Add(Me.chkEditDeleteMessage)
        Me.Controls.Add(Me.chkCreateChatRoom)
        Me.Controls.Add(Me.chkCreateGroupchat)
        Me.Controls.Add(Me.chkDisallowPaste)
        Me.Controls.Add(Me.chkAcknowledgementMessage)
        Me.Controls.Add(Me.chkServerLessCommunication)
        Me.Controls.Add(Me.chkPrevGroupChatMessage)
        Me.Controls.Add(Me.chkBuzz)
        Me.Controls.Add(Me.chkDisableSignout)
        Me.Controls.Add(Me.chkChangeProfilePicture)
        Me.Controls.Add(Me.chkDisplayMobileStatusOnline)
        Me.Controls.Add(Me.chkConfidentialMessage)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.chkVideoChat)
        Me.Controls.Add(Me.chkVoiceChat)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.chkRemoteDesktop)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.chkChangePhone)
        Me.Controls.Add(Me.chkIdle)
        Me.Controls.Add(Me.cboIdle)
        Me.Controls.Add(Me.chkChangePassword)
        Me.Controls.Add(Me.Label6)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmClientSettings"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Client Settings"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label6 As Label
    Friend WithEvents cboIdle As ComboBox
    Friend WithEvents chkIdle As CheckBox
    Friend WithEvents chkChangePassword As CheckBox
    Friend WithEvents Label10 As Label
    Friend WithEvents chkChangePhone As CheckBox
    Friend WithEvents chkVideoChat As CheckBox
    Friend WithEvents chkVoiceChat As CheckBox
    Friend WithEvents chkRemoteDesktop As CheckBox
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnOK As Button
    Friend WithEvents chkConfidentialMessage As CheckBox
    Friend WithEvents chkDisplayMobileStatusOnline As CheckBox
    Friend WithEvents chkChangeProfilePicture As CheckBox
    Friend WithEvents chkDisableSignout As CheckBox
    Friend WithEvents chkBuzz As CheckBox
    Friend WithEvents chkPrevGroupChatMessage As CheckBox
    Friend WithEvents chkServerLessCommunication As CheckBox
    Friend WithEvents chkAcknowledgementMessage As CheckBox
    Friend WithEvents chkDisallowPaste As CheckBox
    Friend WithEvents chkCreateChatRoom As CheckBox
    Friend WithEvents chkEditDeleteMessage As CheckBox
    Friend WithEvents chkHideUserProfile As CheckBox
    Friend WithEvents chkDisplayAllUsersTab As CheckBox
    Friend WithEvents chkChatWindowBackground As CheckBox
    Friend WithEvents chkRecordVoice As CheckBox
    Friend WithEvents chkLogStorageInLocal As CheckBox
    Friend WithEvents chkDisableExit As CheckBox
    Friend WithEvents lnkAdvancedSettings As LinkLabel
    Friend WithEvents chkFileAutoDownload As CheckBox
    Friend WithEvents cboEditDelete As ComboBox
    Friend WithEvents Label1 As Label
    Friend WithEvents chkDisablePersonalMessage As CheckBox
    Friend WithEvents chkCreateGroupchat As System.Windows.Forms.CheckBox
End Class
