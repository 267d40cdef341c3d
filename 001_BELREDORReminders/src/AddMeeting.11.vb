' A borderless meeting editor window that shows its content in an embedded web browser. The
' constructor stores the caller's arguments in fields and builds `Key`. The `Initiate` handler
' uses `Key` to register the form in `CollectionHelper`, and `FormClosed` removes that entry.
' `Load` runs in a fixed order: it writes and styles the page, opens the database, loads the
' meeting, runs page scripts, then reads the saved window settings that `SetWindowSizeLocation`
' needs. At the end it adds CSS that marks the user's non-working days.
Imports BELREDOR.Common
Imports BELREDOR.Common.Func
Imports BELREDOR.OMDB
Imports BELREDOR.Plugin
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports BELREDOR.Common.SyntaxHiliter.LanguageDefinition
Imports System.Threading
Imports System.ComponentModel
Imports mshtml

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class AddMeeting
    Inherits Details

#Region "Properties"

    ''' <summary>
    ''' Field initializers run before the constructor body, so this helper is created with the form
    ''' before `InitializeComponent` runs.
    ''' </summary>
    Private _meetingScript As New MeetingScriptHelper(Me)
#End Region

#Region "Public"

#End Region

#Region "Private"

#End Region

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The `Finally` makes sure the base `Dispose` still runs if disposing the components
        ' throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AddMeeting))
        Me.mnuAttachment = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuAttachmentOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAttachmentOpenFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAttachmentDownload = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserType = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuManagerUser = New System.Windows.Forms.ToolStripMenuItem()
        Me.webMeeting = New BELREDOR.Common.WebBrowserEx()
        Me.pnlTitlebar.SuspendLayout()
        Me.mnuAttachment.SuspendLayout()
        Me.mnuUserType.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Size = New System.Drawing.Size(656, 25)
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(696, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(721, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.meeting_n_unsel_18
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(746, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Size = New System.Drawing.Size(796, 25)
        '
        'mnuAttachment
        '
        Me.mnuAttachment.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuAttachment.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAttachmentOpen, Me.mnuAttachmentOpenFolder, Me.mnuAttachmentDownload})
        Me.mnuAttachment.Name = "mnuInboxMail"
        Me.mnuAttachment.ShowImageMargin = False
        Me.mnuAttachment.Size = New System.Drawing.Size(115, 70)
        '
        'mnuAttachmentOpen
        '
        Me.mnuAttachmentOpen.Name = "mnuAttachmentOpen"
        Me.mnuAttachmentOpen.Size = New System.Drawing.Size(114, 22)
        Me.mnuAttachmentOpen.Text = "Open"
        '
        'mnuAttachmentOpenFolder
        '
        Me.mnuAttachmentOpenFolder.Name = "mnuAttachmentOpenFolder"
        Me.mnuAttachmentOpenFolder.Size = New System.Drawing.Size(114, 22)
        Me.mnuAttachmentOpenFolder.Text = "Open Folder"
        '
        'mnuAttachmentDownload
        '
        Me.mnuAttachmentDownload.Name = "mnuAttachmentDownload"
        Me.mnuAttachmentDownload.Size = New System.Drawing.Size(114, 22)
        Me.mnuAttachmentDownload.Text = "Download"
        '
        'mnuUserType
        '
        Me.mnuUserType.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuUserType.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuManagerUser})
        Me.mnuUserType.Name = "mnuInboxMail"
        Me.mnuUserType.ShowCheckMargin = True
        Me.mnuUserType.ShowImageMargin = False
        Me.mnuUserType.Size = New System.Drawing.Size(154, 26)
        '
        'mnuManagerUser
        '
        Me.mnuManagerUser.Name = "mnuManagerUser"
        Me.mnuManagerUser.Size = New System.Drawing.Size(153, 22)
        Me.mnuManagerUser.Text = "Event Manager"
        '
        'webMeeting
        '
        Me.webMeeting.AllowWebBrowserDrop = False
        Me.webMeeting.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webMeeting.IsWebBrowserContextMenuEnabled = False
        Me.webMeeting.Location = New System.Drawing.Point(0, 25)
        Me.webMeeting.MinimumSize = New System.Drawing.Size(20, 20)
        Me.webMeeting.Name = "webMeeting"
        Me.webMeeting.ScriptErrorsSuppressed = True
        Me.webMeeting.Size = New System.Drawing.Size(796, 678)
        Me.webMeeting.TabIndex = 2
        '
        'AddMeeting
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(796, 703)
        Me.Controls.Add(Me.webMeeting)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.Name = "AddMeeting"
        Me.Text = "TaskDetail"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.webMeeting, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.mnuAttachment.ResumeLayout(False)
        Me.mnuUserType.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Public ReadOnly Property ServerMeetingID As Long
        Get
            Return _serverMeetingID
        End Get
    End Property

    Public ReadOnly Property TaskEventArg As OTProjectTaskArgs
        Get
            Return _eventArg
        End Get
    End Property

    Public ReadOnly Property ReminderType As Short
        Get
            Return _reminderType
        End Get
    End Property

    Public Property Source As String
        Get
            ' Replaces Nothing with an empty string and stores it back, so callers never get
            ' Nothing from this getter.
            If _source Is Nothing Then _source = String.Empty
            Return _source
        End Get
        Set(ByVal value As String)
            _source = value
        End Set
    End Property

    Public ReadOnly Property RemoteServerID As Long
        Get
            Return _remoteServerID
        End Get
    End Property

    Public ReadOnly Property IsRemoteServerSingleUserEvent As Boolean
        Get
            ' True only for a remote event with no project. For example, `_remoteServerID` = 5
            ' with an empty `ProjectName` gives True, while `_remoteServerID` = 0 gives False
            ' whatever the project name is.
            Return _remoteServerID > 0 AndAlso String.IsNullOrEmpty(ProjectName)
        End Get
    End Property


    Public ReadOnly Property OpenParentKey As String
        Get
            ' Like `Source`, Nothing is stored back as an empty string on first read.
            If _openParentKey Is Nothing Then _openParentKey = String.Empty
            Return _openParentKey
        End Get
    End Property

    Public ReadOnly Property DefaultDate As String
        Get
            Return _defaultDate
        End Get
    End Property

    Public ReadOnly Property ProjectUsers As List(Of ProjectUserArg)
        Get
            Return _projectUsers
        End Get
    End Property

    Public ReadOnly Property IsOriginatedLeave As Boolean
        Get
            Return _isOriginatedLeave
        End Get
    End Property
    Public Sub New(ByVal meetingID As Long, ByVal reminderType As Short, _
                   Optional ByVal assignee As Long = 0, _
                   Optional ByVal pName As String = "", _
                   Optional ByVal pSource As String = "", _
                   Optional ByVal taskName As String = "", _
                   Optional ByVal description As String = "", _
                   Optional ByVal follower As Long = 0, _
                   Optional ByVal parentKey As String = "", _
                   Optional ByVal isChatRoom As Boolean = False, _
                   Optional ByVal openParentKey As String = "", _
                   Optional ByVal defaultDate As String = "", _
                   Optional ByVal tabKey As String = "", _
                   Optional ByVal isDirectEdit As Boolean = False, _
                   Optional ByVal isFromMonthView As Boolean = False, _
                   Optional ByVal remoteServerID As Long = 0, _
                   Optional ByVal originatedLeave As Boolean = False, _
                   Optional ByVal isFromOtherPlugin As Boolean = False, _
                   Optional ByVal pTaskArg As OTProjectTaskArgs = Nothing, _
                   Optional ByVal duration As Long = 0)

        ' Any exception in the constructor is only logged, so the form can come back with `Key` or
        ' later fields not set.
        Try
            InitializeComponent()
            Me.DoubleBuffered = True
            Moddoublebuffer.DoubleBufferedToAllControls(Me)

            _isFromMonthView = isFromMonthView
            SetBGColor()
            ' The default key combines the source derived from the reminder type, the meeting ID,
            ' the reminder type and the remote server ID.
            Key = TaskActions.MakeTaskKey(ModRemind.ConvertTypeToSource(reminderType), CStr(meetingID), CStr(reminderType), remoteServerID)
            ' A new meeting (ID 0) opened from a tab uses that tab's key instead.
            If meetingID = 0 AndAlso Not String.IsNullOrEmpty(tabKey) Then
                Key = tabKey
            End If

            ' Reminder type 11 always takes `tabKey`, even when it is empty, which overrides both
            ' keys above.
            Select Case reminderType
                Case 11
                    Key = tabKey
            End Select

            ' `SetTabImage` and `SetName` run only after all these fields and `ProjectName` have
            ' been set.
            _serverMeetingID = meetingID
            _reminderType = reminderType
            _defaultDate = defaultDate
            _defaultAssignee = assignee
            _defaultFollower = follower
            _source = pSource
            _remoteServerID = remoteServerID
            _defaultTaskName = taskName
            _defaultDescription = description
            _defaultPTaskArg = pTaskArg
            _defaultDuration = duration
            _parentKey = parentKey
            _openParentKey = openParentKey
            _isChatRoom = isChatRoom
            _isDirectEdit = isDirectEdit
            _isOriginatedLeave = originatedLeave
            Me.IsFromOtherPlugin = isFromOtherPlugin

            Me.ProjectName = pName
            SetTabImage()
            SetName()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SetWindowSizeLocation()
        Try
            ' When `_defaultView` is set, the window keeps its current size and position.
            If _defaultView Then Exit Sub
            Me.MaximumSize = Modcommon.SystemScreenWorkingAreaSize(Me)
            ' "M" is the saved maximized state; the `lblMax` tag records it. Any other value
            ' restores a maximized window to normal.
            If _windowState.Equals("M") Then
                Me.Location = New Point(0, 0)
                Me.Size = Me.MaximumSize
                Me.WindowState = FormWindowState.Maximized
                lblMax.Tag = "Max"
            Else
                If Me.WindowState = FormWindowState.Maximized Then
                    Me.WindowState = FormWindowState.Normal
                End If
                lblMax.Tag = ""
            End If
            ' Saved dimensions are used only when both are positive. Otherwise the window is
            ' centred on the virtual screen: a 1920-pixel width and a 796-pixel form give a left
            ' of 960 - 398 = 562.
            If _width > 0 AndAlso _height > 0 Then
                Me.Width = _width
                Me.Height = _height
            Else
                _left = CShort(Modcommon.SystemVirtualScreenWidth() / 2 - Me.Width / 2)
                _top = CShort(Modcommon.SystemVirtualScreenHeight() / 2 - Me.Height / 2)
            End If
            ' A saved position of exactly (0,0) is treated as unset and is replaced by the centred
            ' position. `CShort` throws on values outside the Short range, and the `Catch` logs
            ' that.
            If _left = 0 AndAlso _top = 0 Then
                _left = CShort(Modcommon.SystemVirtualScreenWidth() / 2 - Me.Width / 2)
                _top = CShort(Modcommon.SystemVirtualScreenHeight() / 2 - Me.Height / 2)
            End If
            Me.Location = New Point(_left, _top)
            ' The minimum size is set last, after any restore from the saved state.
            Me.MinimumSize = New Size(550, 250)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub TaskDetail_Initiate() Handles MyBase.Initiate
        Try
            ' Adds the form only when the key is not registered yet, so a second `Initiate` does
            ' not add a duplicate entry.
            If Not CollectionHelper.CheckMeetingExists(Key) Then
                CollectionHelper.AddMeeting(Key, Me)
            End If
            BrowserControlDocumentWrite()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' `Load` writes the document a second time and styles it before adding handlers and loading
    ''' the meeting. `ondocumentready` is invoked only after `LoadMeeting`.
    ''' </summary>
    Private Sub TaskDetail_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Try
            Me.KeyPreview = True
            BrowserControlDocumentWrite()
            AssignStyleSheet(webMeeting)
            AddHandlers()
            SetDbConnection()
            LoadMeeting()
            webMeeting.Document.InvokeScript("ondocumentready")
            ' `SetProjectUsers` runs on a thread-pool thread, so `Load` goes on without waiting
            ' for it.
            ThreadPool.QueueUserWorkItem(Sub(state) SetProjectUsers())
            webTask_SizeChanged(Nothing, Nothing)
            webMeeting.Document.InvokeScript("timeoutcalltasknametexarearow")
            ChangeLanguage()
            IsLoaded = True
            ' `LoadSettings` must run before `SetWindowSizeLocation`, because it fills `_width`,
            ' `_height`, `_top`, `_left` and `_windowState`.
            LoadSettings()
            Me.StartPosition = FormStartPosition.CenterScreen
            ' If either coordinate is 0, the form is first centred on the primary screen's working
            ' area. `SetWindowSizeLocation` may then move it again.
            If _top = 0 OrElse _left = 0 Then
                Me.Location = New Point(CInt((Screen.PrimaryScreen.WorkingArea.Width - Me.Width) / 2), CInt((Screen.PrimaryScreen.WorkingArea.Height - Me.Height) / 2))
            Else
                Me.Location = New Point(_left, _top)
            End If
            SetWindowSizeLocation()
            ChangeColorNonWorkingDays()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ChangeColorNonWorkingDays()
        Try
            Dim nonWorkingDays As String = ""
            ' The settings key depends on the remote server, and the method exits when no setting
            ' is stored.
            Dim settingValue As String = New OTSettings().GetSettingValue(ModRemind.OTDB, TaskActions.GetCalendarUserSettingsKey(_remoteServerID))
            If String.IsNullOrEmpty(settingValue) Then Exit Sub
            Dim doc As IHTMLDocument2
            ' Day names map to numbers from Sunday=1 to Monday=7, each followed by a comma. For
            ' example, Saturday then Sunday gives "2,1,".
            For Each dayName As String In ModRemind.ToClassObject(Of UserLeaveSettings)(settingValue).Calendar.NonWorkingDays
                Select Case dayName
                    Case "Sunday"
                        nonWorkingDays &= "1,"
                    Case "Saturday"
                        nonWorkingDays &= "2,"
                    Case "Friday"
                        nonWorkingDays &= "3,"
                    Case "Thursday"
                        nonWorkingDays &= "4,"
                    Case "Wednesday"
                        nonWorkingDays &= "5,"
                    Case "Tuesday"
                        nonWorkingDays &= "6,"
                    Case "Monday"
                        nonWorkingDays &= "7,"
                End Select
            Next
            ' Drops the trailing comma, so "2,1," becomes "2,1". If no name matched, the length is
            ' -1, `Strings.Left` throws, and no stylesheet is added.
            nonWorkingDays = Strings.Left(nonWorkingDays, nonWorkingDays.Length - 1)
            doc = CType(webMeeting.Document.DomDocument, IHTMLDocument2)
            ' The new stylesheet is inserted at the end of the document's list, so its rules come
            ' after the earlier sheets.
            Dim styleSheet As Object = CType(doc.createStyleSheet("", doc.styleSheets.length), IHTMLStyleSheet2)
            styleSheet.cssText = HtmlHelper.GetNonWorkingDaysCss(nonWorkingDays)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetDbConnection()
        Try
            ' `OMDB` is replaced only when a path is set. If it is still Nothing, `LoadSettings`
            ' fails inside its `Catch`.
            If Not String.IsNullOrEmpty(ModRemind.OM_DB_PATH) Then
                Me.OMDB = New OMRepository(ModRemind.OM_DB_PATH)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub LoadSettings()
        Try
            Dim settings As List(Of BELREDOR.OMDB.DTO.Settings) = Me.OMDB.GetSettingsValue(New String() {"ReminderWidth", "ReminderHeight", "ReminderTop", "ReminderLeft", "ReminderWindowState"}, False)
            If settings IsNot Nothing AndAlso settings.Count > 0 Then
                For Each setting As BELREDOR.OMDB.DTO.Settings In settings
                    Select Case setting.Type
                        Case "ReminderWidth"
                            ' `Short.TryParse` sets the field to 0 when the value is not a valid
                            ' Short, which `SetWindowSizeLocation` then treats as unset.
                            Short.TryParse(setting.Value, _width)
                        Case "ReminderHeight"
                            Short.TryParse(setting.Value, _height)
                        Case "ReminderTop"
                            Short.TryParse(setting.Value, _top)
                        Case "ReminderLeft"
                            Short.TryParse(setting.Value, _left)
                        Case "ReminderWindowState"
                            _windowState = setting.Value
                    End Select
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' `dateLocation` is "x,y". Without a comma, or with a non-numeric x, an exception is thrown
    ''' and logged, and the control does not move.
    ''' </summary>
    Private Sub SetDateControlLocation(ByVal dtp As DateTimePicker, ByVal dateLocation As String)
        Try
            Dim locationParts() As String = dateLocation.Split(","c)
            Dim dtpTop As Short
            Short.TryParse(locationParts(1), dtpTop)
            If pnlTitlebar.Visible Then
                ' With the title bar visible, its height and margins are added to the y value. For
                ' example, "120,40" with a 25-pixel bar and no margins gives a top of 40 + 25 + 4
                ' = 69.
                dtpTop = CShort(dtpTop + (pnlTitlebar.Height + pnlTitlebar.Margin.Top + pnlTitlebar.Margin.Bottom))
            End If
            dtp.Location = New Point(CInt(locationParts(0)), dtpTop + 4)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub TaskDetail_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Escape
                    ' Escape closes the form only when `CanCloseMe(True)` allows it.
                    If Not CanCloseMe(True) Then Exit Sub
                    CloseForm(False)
                    e.Handled = False
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub TaskDetail_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' Removes the entry added by the `Initiate` handler, then raises the unselect event
            ' with the meeting ID, the remote server ID and the reminder type as a string.
            CollectionHelper.DeleteMeeting(Key)
            TaskEventHandlers.RaiseUnselectTab(ServerMeetingID, _remoteServerID, CStr(ReminderType))
            RemoveHandlers()
            FileWorker = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
