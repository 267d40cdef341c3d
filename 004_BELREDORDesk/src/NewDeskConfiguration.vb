' A dialog that lists the host's users as a checklist and edits desk options stored in the SQLite
' settings table and in ConfigOpt. On load, users already saved in the SQLite user table appear
' checked. The cloud/self-hosted choice and the app token are also read from ConfigOpt. Saving
' rewrites the user table from the checked items and writes both flags. It then derives the Server
' and WebServerURL options from the hosting choice, stores the configuration and calls
' UpdatePluginToAll. Escape or Cancel close without saving.
Imports BELREDOR.Plugin


Public Class NewDeskConfiguration

	''' <summary>
	''' Holds the UserID of every host user; it is filled in LoadGrid.
	''' </summary>
	Private _omUsers As Long()

	Private Sub DeskConfiguration_Load(sender As Object, e As EventArgs) Handles Me.Load
		LoadGrid()
		LoadSettings()
	End Sub

	Private Sub DeskConfiguration_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
		If e.KeyCode = Keys.Escape Then
			Me.Close()
		End If
	End Sub
	Private Sub LoadSettings()
		Try
			Dim settings As New BELREDOR.Desk.DB.SQLite.DeskSettings
			chkAppearOffline.Checked = CBool(settings.GetSettingValue("appear_offline", False))
			chkInternalTicketingSystem.Checked = CBool(settings.GetSettingValue("internal_ticket", False))
			Dim server = ConfigOpt.GetOption("Server", "od.example:8088")

			Dim isSelfHosted As Boolean = ConfigOpt.GetOption("IsSelfHosted", False)
			' In cloud mode the box shows the saved SelfHostedServer value; in self-hosted mode it
			' shows the current Server option, which a self-hosted save sets to the box text.
			If isSelfHosted = False Then
				rdoCloud.Checked = True
				txtSelfHostUrl.Text = ConfigOpt.GetOption("SelfHostedServer", String.Empty)
			Else
				rdoSelfHosted.Checked = True
				txtSelfHostUrl.Text = server
			End If

			txtAppToken.Text = ConfigOpt.GetOption("AppToken", String.Empty)
		Catch ex As Exception
			DebugLog.Write(ex)
		End Try
	End Sub

	Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
		Me.Cursor = Cursors.WaitCursor

		'Buttons Enable=False
		btnSave.Enabled = False

		Dim cancel As Boolean

		Try

			ConfigOpt.Reload()

			Dim users As ListView.CheckedListViewItemCollection = lstUsers.CheckedItems

			Dim cfg As New BELREDOR.Desk.DB.SQLite.DeskUser
			' Clearing first and then adding each checked item's Tag (its UserID) leaves the table
			' holding exactly the checked users; with none checked it ends empty.
			cfg.DeleteUsser()

			For Each itm In users
				cfg.AddUser(itm.Tag, "", "", "")
			Next

			Dim setting As New BELREDOR.Desk.DB.SQLite.DeskSettings
			setting.AddSetting("appear_offline", chkAppearOffline.Checked)
			setting.AddSetting("internal_ticket", chkInternalTicketingSystem.Checked)



			Dim newServer = "od.example:8088"
			Dim newWebServerURL = "https://od.example"

			If rdoSelfHosted.Checked Then
				newServer = txtSelfHostUrl.Text

				Dim protocol As String = String.Empty
				Dim port As String = WebServerPort(ConfigOpt.GetOption("WebServerURL", ""), protocol)
				If String.IsNullOrEmpty(protocol) Then
					protocol = "https"
				End If
				If String.IsNullOrEmpty(port) Then
					port = CStr(443)
				End If
				newWebServerURL = String.Format("{0}://{1}:{2}", protocol, ServerIP(newServer), port)
			End If


			ConfigOpt.SetOption("IsSelfHosted", rdoSelfHosted.Checked)
			ConfigOpt.SetOption("Server", newServer)
			ConfigOpt.SetOption("SelfHostedServer", txtSelfHostUrl.Text)
			ConfigOpt.SetOption("WebServerURL", newWebServerURL)

			ConfigOpt.SetOption("AppToken", txtAppToken.Text)
			ConfigOpt.Store() 'Save Configuration!
			UpdatePluginToAll()

		Catch ex As Exception
			DebugLog.Write(ex)
			cancel = True
		Finally
			Me.Cursor = Cursors.Default

			'Buttons Enable=True
			btnSave.Enabled = True

			' The dialog returns OK and closes only when every step succeeded; after an exception
			' it stays open with Save re-enabled.
			If cancel = False Then
				Me.DialogResult = Windows.Forms.DialogResult.OK
				Close()
			End If
		End Try


	End Sub

	Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
		Me.Close()
	End Sub

	Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click
		pnlAdvance.Visible = Not pnlAdvance.Visible
	End Sub

	Private Sub rdoSelfHosted_CheckedChanged(sender As Object, e As EventArgs) Handles rdoCloud.CheckedChanged, rdoSelfHosted.CheckedChanged
		txtSelfHostUrl.Enabled = rdoSelfHosted.Checked
	End Sub

	Private Sub lstUsers_ItemChecked(sender As Object, e As ItemCheckedEventArgs) Handles lstUsers.ItemChecked
		Dim oldFont As Font = e.Item.Font
		' Each toggle builds a new font, bold when checked, and the replaced one is disposed
		' unless it is the list's own font.
		e.Item.Font = New Font(lstUsers.Font, IIf(e.Item.Checked, FontStyle.Bold, FontStyle.Regular))
		If oldFont IsNot Nothing AndAlso oldFont IsNot lstUsers.Font Then oldFont.Dispose()
	End Sub

	Private Sub LoadGrid()
		Try
			Dim allUsers As List(Of UserInfo)
			lstUsers.Columns.Clear()
			lstUsers.Items.Clear()

			lstUsers.Columns.Add("User", 200, HorizontalAlignment.Left)


			lstUsers.Sorting = SortOrder.None

			Dim dmodule As New BELREDOR.Desk.DB.SQLite.DeskUser

			' Users are sorted by DisplayName here; Sorting None keeps that order in the list.
			allUsers = PLUGIN_HOST.GetUsers.OrderBy(Function(u) u.DisplayName).ToList
			If allUsers IsNot Nothing Then
				_omUsers = allUsers.Select(Function(u) u.UserID).ToArray
				' All current host user IDs are passed in before the saved list is read back.
				dmodule.DeleteUsserByOMUserID(_omUsers)
			End If


			' The saved om_user_id values decide which items start checked; checking them also
			' fires ItemChecked, so they are shown bold.
			Dim goodUsers = dmodule.GetUserList().AsEnumerable().Select(Function(r) CLng(r("om_user_id"))).ToArray()
			For Each user In allUsers
				Dim li = lstUsers.Items.Add(user.DisplayName, GetRoleImage(user.Role))
				li.Tag = user.UserID
				If goodUsers.Contains(user.UserID) Then
					li.Checked = True
				End If
			Next

		Catch ex As Exception
			DebugLog.Write(ex)
		End Try
	End Sub

	Enum IMAGE
		USER
		MANAGER
		ADMIN
	End Enum

	''' <summary>
	''' "M" gives MANAGER and "A" gives ADMIN; any other role, Nothing included, gives USER. The
	''' enum value is used as the item's image index.
	''' </summary>
	Private Function GetRoleImage(ByVal role As String) As IMAGE
		Select Case role
			Case "M"
				Return IMAGE.MANAGER
			Case "A"
				Return IMAGE.ADMIN
			Case Else
				Return IMAGE.USER
		End Select
	End Function

	Private Sub lnkToken_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkToken.LinkClicked
		Process.Start("https://od.example:444/login?from=Output%20Messenger")
	End Sub

	Private Sub chkSelectAll_CheckedChanged(sender As Object, e As EventArgs) Handles chkSelectAll.CheckedChanged
		SelectAllUsers(chkSelectAll.Checked)
	End Sub

	''' <summary>
	''' Setting Checked on each item fires ItemChecked once per item, so fonts are updated too.
	''' </summary>
	Private Sub SelectAllUsers(isSelectAll As Boolean)
		Try
			For Each lstItem As ListViewItem In lstUsers.Items
				lstItem.Checked = isSelectAll
			Next
		Catch ex As Exception
			DebugLog.Write(ex)
		End Try
	End Sub
End Class
