' Settings dialog for choosing between a built-in MySQL service (stored as "D") and a custom
' server (stored as "C"), entering that server's connection details, and picking a group
' restriction mode with a checked list of groups. LoadConfiguration fills the controls from
' ConfigOpt when the form loads and copies each loaded connection value into its text box's Tag.
' btnSave_Click later compares Text with Tag to detect edits, writes everything back and stores
' it. It then reinitialises a DownloadModule if the connection changed, and calls
' UpdatePluginToAll if the restriction changed. The radio handlers enable the connection panel and
' the test link only while the custom server option is selected.
Imports System.Text
Imports System.Data.SqlClient
Imports BELREDOR.Plugin

Public Class WallConfig

#Region "Nested Classes"
    ''' <summary>
    ''' Enum for Image List Index
    ''' </summary>
    Public Enum IMAGE
        GROUP
    End Enum
#End Region

#Region "Form Methods"
    Private Sub WallConfig_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadConfiguration()
    End Sub

    ''' <summary>
    ''' Escape closes the dialog without saving, the same as Cancel.
    ''' </summary>
    Private Sub WallConfig_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Reads each option with a default. Any exception is logged, and the controls not yet filled
    ''' keep their designer state.
    ''' </summary>
    Private Sub LoadConfiguration()
        Try
            Dim tempValue As String

            tempValue = ConfigOpt.GetOption("MySQLServiceType", "D")
            ' Any value other than "C" selects the built-in service, including a missing option
            ' (default "D"). Setting Checked raises the CheckedChanged handlers, which enable or
            ' disable pnlMySQLService.
            If tempValue = "C" Then
                Me.rdoBuiltInMySQLService.Checked = False
                Me.rdoMySQLServer.Checked = True
            Else
                Me.rdoBuiltInMySQLService.Checked = True
                Me.rdoMySQLServer.Checked = False
            End If

            txtMySQLServer.Text = ConfigOpt.GetOption("MySQLServer", "")
            ' Tag keeps the loaded value as the baseline that btnSave_Click compares against when
            ' deciding whether a restart is needed.
            txtMySQLServer.Tag = txtMySQLServer.Text
            txtMySQLServerPort.Text = ConfigOpt.GetOption("MySQLServerPort", "")
            txtMySQLServerPort.Tag = txtMySQLServerPort.Text
            txtMySQLDatabase.Text = ConfigOpt.GetOption("MySQLDatabase", "")
            txtMySQLDatabase.Tag = txtMySQLDatabase.Text
            txtMySQLUsername.Text = ConfigOpt.GetOption("MySQLUsername", "")
            txtMySQLUsername.Tag = txtMySQLUsername.Text
            ' The password is stored encrypted under MySQLPassw and decrypted here, so Text and
            ' Tag both hold plain text; btnSave_Click encrypts it again with the same key.
            txtMySQLPassword.Text = DecryptStr(ConfigOpt.GetOption("MySQLPassw", ""), "ENCRYPTION_KEY_PLACEHOLDER")
            txtMySQLPassword.Tag = txtMySQLPassword.Text

            tempValue = ConfigOpt.GetOption("RestrictionType", "")
            ' "GG" selects optGrandGroup and "DG" selects optDeniedGroup. Anything else, including
            ' an empty value, selects optNoneGroup, which disables lstUsers through
            ' ToggleRestriction.
            Select Case tempValue
                Case "GG"
                    Me.optGrandGroup.Checked = True
                Case "DG"
                    Me.optDeniedGroup.Checked = True
                Case Else
                    Me.optNoneGroup.Checked = True
            End Select

            ' The stored value is a comma-separated list of group IDs, in the format
            ' GetRestrictionGroups produces.
            LoadRestrictionGroups(ConfigOpt.GetOption("RestrictionGroups", ""))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the four required fields in order, ignoring surrounding spaces. At the first blank
    ''' one it shows a message, focuses that box and returns the default False. The password may be
    ''' left blank.
    ''' </summary>
    Private Function ValidateMySQLDBConfig() As Boolean
        Dim retVal As Boolean

        Dim wInfo As New WallInformation()
        Dim title = wInfo.Title

        If Trim$(Me.txtMySQLServer.Text).Length = 0 Then
            MsgBox("MySQL Server is required!", MsgBoxStyle.OkOnly, title)
            txtMySQLServer.Focus()
            Exit Function
        End If

        If Trim$(Me.txtMySQLServerPort.Text).Length = 0 Then
            MsgBox("MySQL Server Port is required!", MsgBoxStyle.OkOnly, title)
            txtMySQLServerPort.Focus()
            Exit Function
        End If

        If Trim$(Me.txtMySQLDatabase.Text).Length = 0 Then
            MsgBox("MySQL Database is required!", MsgBoxStyle.OkOnly, title)
            txtMySQLDatabase.Focus()
            Exit Function
        End If

        If Trim$(Me.txtMySQLUsername.Text).Length = 0 Then
            MsgBox("MySQL Username is required!", MsgBoxStyle.OkOnly, title)
            txtMySQLUsername.Focus()
            Exit Function
        End If

        retVal = True

        Return retVal
    End Function

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' Validation applies only to the custom server; the built-in service needs none of these
        ' fields.
        If Me.rdoMySQLServer.Checked = True AndAlso Not ValidateMySQLDBConfig() Then
            Exit Sub
        End If

        Me.Cursor = Cursors.WaitCursor
        btnSave.Enabled = False

        Dim requireRestart As Boolean

        Try
            ' Reloading first means the service-type comparison and the old restriction values
            ' reflect the currently stored options, not those read when the dialog opened.
            ConfigOpt.Reload()

            Dim tempValue As String = "D"

            If rdoMySQLServer.Checked = True Then
                tempValue = "C"
            End If

            ' A change of service type alone forces a restart. For example, a stored "D" with the
            ' custom server now selected gives "C" <> "D".
            If tempValue <> ConfigOpt.GetOption("MySQLServiceType", "") Then
                requireRestart = True
            End If

            Dim mySQLServer As String = String.Empty
            Dim mySqlServerPort As String = String.Empty
            Dim mySQLDatabase As String = String.Empty
            Dim mySQLUsername As String = String.Empty
            Dim mySQLPassword As String = String.Empty

            ConfigOpt.SetOption("MySQLServiceType", tempValue)
            If tempValue = "C" Then
                ' Each check compares current text with its Tag baseline and is skipped once one
                ' difference has been found. The Tags are reset below, so saving again without
                ' edits does not trigger another restart.
                If Not requireRestart AndAlso txtMySQLServer.Text <> txtMySQLServer.Tag Then requireRestart = True
                If Not requireRestart AndAlso txtMySQLServerPort.Text <> txtMySQLServerPort.Tag Then requireRestart = True
                If Not requireRestart AndAlso txtMySQLDatabase.Text <> txtMySQLDatabase.Tag Then requireRestart = True
                If Not requireRestart AndAlso txtMySQLUsername.Text <> txtMySQLUsername.Tag Then requireRestart = True
                If Not requireRestart AndAlso txtMySQLPassword.Text <> txtMySQLPassword.Tag Then requireRestart = True

                ConfigOpt.SetOption("MySQLServer", txtMySQLServer.Text)
                ConfigOpt.SetOption("MySQLServerPort", txtMySQLServerPort.Text)
                ConfigOpt.SetOption("MySQLDatabase", txtMySQLDatabase.Text)
                ConfigOpt.SetOption("MySQLUsername", txtMySQLUsername.Text)
                ConfigOpt.SetOption("MySQLPassw", EncryptStr(txtMySQLPassword.Text, "ENCRYPTION_KEY_PLACEHOLDER"))

                txtMySQLServer.Tag = txtMySQLServer.Text
                txtMySQLServerPort.Tag = txtMySQLServerPort.Text
                txtMySQLDatabase.Tag = txtMySQLDatabase.Text
                txtMySQLUsername.Tag = txtMySQLUsername.Text
                txtMySQLPassword.Tag = txtMySQLPassword.Text

                mySQLServer = txtMySQLServer.Text
                mySqlServerPort = txtMySQLServerPort.Text
                mySQLDatabase = txtMySQLDatabase.Text
                mySQLUsername = txtMySQLUsername.Text
                mySQLPassword = txtMySQLPassword.Text
            Else
                ' For the built-in service, the connection values come from GetMySQLSettings
                ' rather than the text boxes and are not written to the options. If it returns
                ' Nothing, empty strings are passed on to Init.
                Dim outputData As New OutputServices()
                Dim mySqlAttr As MySQLAttributes = outputData.GetMySQLSettings()
                If mySqlAttr IsNot Nothing Then
                    mySQLServer = mySqlAttr.Address
                    mySqlServerPort = mySqlAttr.SqlPort
                    mySQLDatabase = mySqlAttr.LocalDBName
                    mySQLUsername = mySqlAttr.LocalDBUsername
                    mySQLPassword = mySqlAttr.LocalDBPassword
                End If
            End If

            ' The old restriction values are read before SetOption overwrites them, so the
            ' comparison after Store can detect a change.
            Dim oldRestrictionType As String = ConfigOpt.GetOption("RestrictionType", String.Empty)
            Dim oldRestrictionGroups As String = ConfigOpt.GetOption("RestrictionGroups", String.Empty)

            Dim newRestrictionType As String = GetRestrictionType()
            Dim newRestrictionGroups As String = GetRestrictionGroups()

            ConfigOpt.SetOption("RestrictionType", newRestrictionType)
            ConfigOpt.SetOption("RestrictionGroups", newRestrictionGroups)

            ' Store persists all the options set above; an exception thrown before this point
            ' leaves them unstored.
            ConfigOpt.Store()

            If requireRestart Then
                Dim downloadModule As New DownloadModule()
                downloadModule.Init(mySQLServer, mySqlServerPort, mySQLDatabase, mySQLUsername, mySQLPassword, True)
            End If

            ' UpdatePluginToAll runs only when the restriction type string or the group list
            ' string differs from what was stored.
            If oldRestrictionType <> newRestrictionType OrElse oldRestrictionGroups <> newRestrictionGroups Then
                UpdatePluginToAll()
            End If
        Catch ex As Exception
            ' Errors are shown and logged; the cursor and button are restored, and the dialog
            ' still closes with OK.
            MsgBox(ex.Message)
            DebugLog.Write(ex)
        End Try

        Me.Cursor = Cursors.Default
        btnSave.Enabled = True

        Me.DialogResult = Windows.Forms.DialogResult.OK

        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Despite its name, this handles rdoMySQLServer; both radio handlers arrive at the same state,
    ''' with the panel enabled exactly when the custom server is chosen.
    ''' </summary>
    Private Sub rdoBuiltInMySQLService_CheckedChanged(sender As Object, e As EventArgs) Handles rdoMySQLServer.CheckedChanged
        pnlMySQLService.Enabled = rdoMySQLServer.Checked
        EnableMySqlTestConnection()
    End Sub

    Private Sub rdoOUMMySQLService_CheckedChanged(sender As Object, e As EventArgs) Handles rdoBuiltInMySQLService.CheckedChanged
        pnlMySQLService.Enabled = Not rdoBuiltInMySQLService.Checked
        EnableMySqlTestConnection()
    End Sub

    ''' <summary>
    ''' The test link follows the panel, so a connection can only be tested for the custom server.
    ''' </summary>
    Private Sub EnableMySqlTestConnection()
        lblMySQLTestConnection.Enabled = pnlMySQLService.Enabled
    End Sub

    Private Sub lblMySQLTestConnection_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblMySQLTestConnection.LinkClicked
        ' The link stays disabled during the synchronous test to block repeat clicks;
        ' CheckDBConnection catches its own exceptions, so the link and cursor are always
        ' restored.
        Me.Cursor = Cursors.WaitCursor
        Me.lblMySQLTestConnection.Enabled = False

        Me.CheckDBConnection()

        Me.lblMySQLTestConnection.Enabled = True
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Tests the values currently typed, joining server and port as "host:port", so "db1" and
    ''' "3306" give "db1:3306". It reports success or a mapped SqlException message. On any other
    ''' exception it shows a critical message and returns the default False.
    ''' </summary>
    Public Function CheckDBConnection() As Boolean
        Try
            Dim retVal As Boolean
            Dim msg As String = String.Empty

            Try
                Dim server As String = txtMySQLServer.Text
                Dim serverPort As String = txtMySQLServerPort.Text
                Dim dbName As String = txtMySQLDatabase.Text
                Dim username As String = txtMySQLUsername.Text
                Dim password As String = txtMySQLPassword.Text

                retVal = PLUGIN_HOST.CheckMySQLConnection($"{server}:{serverPort}", dbName, username, password)
            Catch sqlex As SqlException
                ' Error 4060 becomes "Invalid Database" and 18456 becomes "Login Failed"; any
                ' other number shows the exception's own message.
                Select Case sqlex.Number
                    Case 4060
                        msg = "Invalid Database"
                    Case 18456
                        msg = "Login Failed"
                    Case Else
                        msg = sqlex.Message
                End Select
            End Try

            If retVal Then
                MsgBox("Test Connection Succeeded.", MsgBoxStyle.Information, "Server Manager")
            ElseIf Not String.IsNullOrEmpty(msg) Then
                MsgBox(msg, MsgBoxStyle.Information, "Server Manager")
            End If

            Return retVal

        Catch ex As Exception
            Dim msg = ex.Message
            ' The inner exception's message is appended on a new line.
            If ex.InnerException IsNot Nothing Then
                msg &= vbCrLf & ex.InnerException.Message
            End If
            MsgBox(msg, MsgBoxStyle.Critical, "Server Manager")
        End Try
    End Function

    ''' <summary>
    ''' One handler serves all three options; it runs for both the button being unchecked and the
    ''' one being checked.
    ''' </summary>
    Private Sub optGrandGroup_CheckedChanged(sender As Object, e As EventArgs) Handles optGrandGroup.CheckedChanged, optDeniedGroup.CheckedChanged, optNoneGroup.CheckedChanged
        ToggleRestriction()
    End Sub

    Private Sub ToggleRestriction()
        ' Disabling the list keeps its checks, but GetRestrictionGroups ignores them while
        ' optNoneGroup is selected.
        If optNoneGroup.Checked Then
            Me.lstUsers.Enabled = False
        Else
            Me.lstUsers.Enabled = True
        End If
    End Sub

    Private Sub lstUsers_ItemChecked(sender As Object, e As ItemCheckedEventArgs) Handles lstUsers.ItemChecked
        Dim oldFont As Font = e.Item.Font
        ' Checked items are shown in bold, using a new Font on every change.
        e.Item.Font = New Font(lstUsers.Font, IIf(e.Item.Checked, FontStyle.Bold, FontStyle.Regular))
        ' The previous font is disposed unless it is the list's own font, which the list still
        ' needs.
        If oldFont IsNot Nothing AndAlso oldFont IsNot lstUsers.Font Then oldFont.Dispose()
    End Sub

    Private Sub LoadRestrictionGroups(restrictionGroups As String)
        Try
            ' Splitting an empty string gives one empty element, which matches no group ID, so
            ' nothing is checked.
            Dim restrictedGroups As String() = restrictionGroups.Split(","c)

            ' Groups are sorted by name, and Sorting is set to None below so that this order is
            ' kept.
            Dim groups = (From g In PLUGIN_HOST.GetGroups() Order By g.GroupName).ToList()

            Me.lstUsers.Columns.Clear()
            Me.lstUsers.Columns.Add("Group", Me.lstUsers.Width - 24, HorizontalAlignment.Left)
            Me.lstUsers.Sorting = Windows.Forms.SortOrder.None
            Me.lstUsers.Items.Clear()

            For Each grInfo In groups
                Dim item = Me.lstUsers.Items.Add(grInfo.GroupName, IMAGE.GROUP)
                ' Tag holds the GroupID that GetRestrictionGroups writes back out.
                item.Tag = grInfo.GroupID

                If restrictedGroups Is Nothing OrElse restrictedGroups.Count = 0 Then Continue For

                ' IDs must match exactly: with "12,5", groups 12 and 5 are checked, but groups 1
                ' and 125 are not.
                Dim temp = (From r In restrictedGroups
                            Where r = grInfo.GroupID.ToString())

                If temp.Count > 0 Then
                    item.Checked = True
                End If
            Next
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the Tags of the checked items in list order, joined by commas. For IDs 3 and 7 the
    ''' builder holds "3,7," and dropping the last character gives "3,7". The result is empty when
    ''' optNoneGroup is selected or nothing is checked.
    ''' </summary>
    Private Function GetRestrictionGroups() As String
        Try
            If optNoneGroup.Checked Then
                Return String.Empty
            End If

            Dim viewRestrictions As New StringBuilder()

            For Each item As ListViewItem In Me.lstUsers.CheckedItems
                viewRestrictions.AppendFormat("{0},", item.Tag)
            Next

            If viewRestrictions.Length > 0 Then
                viewRestrictions.Remove(viewRestrictions.Length - 1, 1)
            End If

            Return viewRestrictions.ToString()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns "GG", "DG" or an empty string, the same codes LoadConfiguration maps back to the
    ''' three options.
    ''' </summary>
    Public Function GetRestrictionType() As String
        Try
            Dim [Type] As String

            If optGrandGroup.Checked Then
                [Type] = "GG"
            ElseIf optDeniedGroup.Checked Then
                [Type] = "DG"
            Else
                [Type] = String.Empty
            End If

            Return [Type]
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

#End Region
End Class
