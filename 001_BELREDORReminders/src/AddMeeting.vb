' Backs a meeting detail window derived from Details, whose content lives in the HTML page of
' webMeeting. The constructor only stores defaults and builds Key. Initiate registers the form
' under that Key, and FormClosed removes it again. Load runs in a fixed order: it writes the
' browser document, opens the OM database and loads the meeting, then runs page scripts and starts
' a background user load. It then reads the saved window geometry into _width, _height, _top,
' _left and _windowState, which SetWindowSizeLocation consumes afterwards. LoadSettings depends on
' OMDB, so SetDbConnection must run before it.
Imports System.Threading
Imports BELREDOR.Common
Imports BELREDOR.Plugin
Imports BELREDOR.Plugin.TaskActions
Imports BELREDOR.Plugin.TaskEventHandlers
Partial Public Class AddMeeting
    Inherits Details
    Private _isClosingByEsc As Boolean
    Public IsFormClose As Boolean = False
    Private _serverMeetingID As Long
    Private _reminderType As Short
    Private _source As String
    Private _remoteServerID As Long
    Private _defaultDate As String
    Private _defaultAssignee As Long
    Private _defaultFollower As Long
    Private _defaultTaskName As String
    Private _defaultDescription As String
    Private _defaultPTaskArg As OTProjectTaskArgs
    Private _defaultDuration As Long
    Private _previewKeyDownTime As DateTime
    Private _parentKey As String
    Private _openParentKey As String
    Private _isChatRoom As Boolean
    Private _projectUsers As List(Of ProjectUserArg)
    Private _meetingScript As MeetingScriptHelper = New MeetingScriptHelper(Me)
    Private _htmlDocument As mshtml.IHTMLDocument2
    Private _activeElement As HtmlElement
    Private _eventArg As OTProjectTaskArgs
    Public IsNewTab As Boolean
    Public IsSavePressed As Boolean
    Public ProjectID As Long
    Public ProjectName As String
    Public MessageID As String = String.Empty
    Public GroupChatKey As String
    Public IsEditEvent As Boolean = False
    Public IsLoaded As Boolean
    Public FileWorker As EventFileWorker
    Public ULeaveSettings As UserLeaveSettings
    Public OMDB As BELREDOR.OMDB.OMRepository
    Private _top As Short
    Private _left As Short
    Private _width As Short
    Private _height As Short
    Private _windowState As String = String.Empty
    Private _isEditEvent As Boolean
    Private _isDirectEdit As Boolean
    Private _isFromMonthView As Boolean
    Public IsFromOtherPlugin As Boolean
    Private _isOriginatedLeave As Boolean
    ''' <summary>
    ''' Height floor passed to MinimumSize in SetWindowSizeLocation, paired with a fixed width of
    ''' 550.
    ''' </summary>
    Private Const MIN_FORM_HEIGHT As Integer = 250

#Region "Properties"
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
            ' Replaces Nothing with an empty string on first read, so callers never receive
            ' Nothing even when the constructor was given Nothing.
            If _source Is Nothing Then
                _source = String.Empty
            End If
            Return _source
        End Get
        Set(value As String)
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
            ' True only for an event on a remote server (ID above zero) that has no project name;
            ' a local event or any named project gives False.
            Return _remoteServerID > 0 AndAlso String.IsNullOrEmpty(ProjectName)
        End Get
    End Property

    Public ReadOnly Property OpenParentKey As String
        Get
            ' Same lazy Nothing-to-empty normalisation as Source.
            If _openParentKey Is Nothing Then
                _openParentKey = String.Empty
            End If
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
#End Region

#Region "Form events"
    Public Sub New(meetingID As Long, reminderType As Short, Optional ByVal assignee As Long = 0, Optional ByVal pName As String = "", Optional ByVal pSource As String = "", Optional ByVal taskName As String = "", Optional ByVal description As String = "", Optional ByVal follower As Long = 0, Optional ByVal parentKey As String = "", Optional ByVal isChatRoom As Boolean = False, Optional ByVal openParentKey As String = "", Optional ByVal defaultDate As String = "", Optional ByVal tabKey As String = "", Optional isDirectEdit As Boolean = False, Optional isFromMonthView As Boolean = False, Optional remoteServerID As Long = 0, Optional ByVal originatedLeave As Boolean = False, Optional ByVal isFromOtherPlugin As Boolean = False, Optional ByVal pTaskArg As OTProjectTaskArgs = Nothing, Optional ByVal duration As Long = 0)
        Try
            ' This call is required by the designer.
            InitializeComponent()
            ' Add any initialization after the InitializeComponent() call.
            Me.DoubleBuffered = True
            DoubleBufferedToAllControls(Me)
            _isFromMonthView = isFromMonthView
            SetBGColor()

            ' Key combines the source derived from the reminder type, the meeting ID, the type and
            ' the remote server ID. For a new meeting (ID 0), a non-empty tabKey replaces it. For
            ' OtherCalendar, tabKey is always used, even when it is empty.
            Key = MakeTaskKey(ConvertTypeToSource(reminderType), meetingID, reminderType, remoteServerID)
            If meetingID = 0 Then
                If Not String.IsNullOrEmpty(tabKey) Then Key = tabKey
            End If
            Select Case reminderType
                Case ModRemind.ReminderType.OtherCalendar
                    Key = tabKey
            End Select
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
            'default value to assigned
            ProjectName = pName
            'set the tabicon image according to tasktype
            SetTabImage()
            SetName()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Sub SetWindowSizeLocation()
        Try
            ' When _defaultView is set, the method returns before touching size, state or
            ' position.
            If _defaultView Then Return
            MaximumSize = SystemScreenWorkingAreaSize(Me)
            ' "M" is the stored marker for maximized. The form then fills the working area from
            ' the origin and lblMax is tagged "Max", while any other value restores Normal state.
            If _windowState.Equals("M") Then
                Location = New Point(0, 0) ' sets the window position for maximized mode.
                Size = MaximumSize 'sets the window size for maximized mode.
                WindowState = FormWindowState.Maximized 'maximizse the window
                lblMax.Tag = "Max"
            Else
                If WindowState = FormWindowState.Maximized Then
                    WindowState = FormWindowState.Normal
                End If
                lblMax.Tag = ""
            End If

            ' Saved size is applied only when both dimensions are positive. Otherwise the form is
            ' centred on the virtual screen at its current size; for example, a 1920 wide screen
            ' and a 600 wide form give a left of 660. The Double results of "/" are converted into
            ' the Short fields.
            If _width > 0 AndAlso _height > 0 Then
                Width = _width
                Height = _height
            Else

                _left = (SystemVirtualScreenWidth() / 2) - (Width / 2)
                _top = (SystemVirtualScreenHeight() / 2) - (Height / 2)
            End If
            ' A stored position of exactly (0,0) counts as unset and is recentred the same way.
            If _left = 0 AndAlso _top = 0 Then
                _left = (SystemVirtualScreenWidth() / 2) - (Width / 2)
                _top = (SystemVirtualScreenHeight() / 2) - (Height / 2)
            End If
            Location = New Point(_left, _top)
            MinimumSize = New System.Drawing.Size(550, MIN_FORM_HEIGHT)
            ' Runs last so that the final size and location are adjusted to the working area after
            ' all the settings above.
            FitToWorkingArea(0)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub TaskDetail_Initiate() Handles Me.Initiate
        Try
            ' Registers the form only once per Key, so repeated Initiate events do not add
            ' duplicate entries.
            If CheckMeetingExists(Key) = False Then
                CollectionHelper.AddMeeting(Key, Me)

            End If
            BrowserControlDocumentWrite()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub TaskDetail_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            'KeyPreview and Create document which is mandatory for MSHTML doc, so no need to wait for its completion.
            KeyPreview = True
            ' Writes the document before anything reads webMeeting.Document, because the later
            ' InvokeScript calls and the stylesheet insertion need the MSHTML document to exist.
            BrowserControlDocumentWrite()
            AssignStyleSheet(webMeeting)
            AddHandlers()
            SetDbConnection()
            LoadMeeting()
            ' Called after LoadMeeting so that the page script runs with the meeting data already
            ' in place.
            webMeeting.Document.InvokeScript("ondocumentready")
            ' SetProjectUsers runs on a thread-pool thread, and the load continues without waiting
            ' for it.
            ThreadPool.QueueUserWorkItem(Sub() SetProjectUsers())
            webTask_SizeChanged(Nothing, Nothing)
            webMeeting.Document.InvokeScript("timeoutcalltasknametexarearow")
            ChangeLanguage()
            IsLoaded = True
            ' LoadSettings fills the geometry fields read just below and in SetWindowSizeLocation,
            ' so it must precede both.
            LoadSettings()
            StartPosition = FormStartPosition.CenterScreen
            ' A zero in either coordinate centres the form on the primary screen's working area.
            ' SetWindowSizeLocation then repositions it again with its own rules.
            If _top = 0 OrElse _left = 0 Then
                Location = New Point((Screen.PrimaryScreen.WorkingArea.Width - Me.Width) / 2, (Screen.PrimaryScreen.WorkingArea.Height - Me.Height) / 2)
            Else
                Location = New Point(_left, _top)
            End If

            SetWindowSizeLocation()
            ChangeColorNonWorkingDays()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub ChangeColorNonWorkingDays()
        Try
            Dim nDays As String = ""
            ' The setting is per remote server; when it is missing or empty, no non-working days
            ' are coloured.
            Dim settingValue As String = New OTSettings().GetSettingValue(OTDB, GetCalendarUserSettingsKey(_remoteServerID))
            If String.IsNullOrEmpty(settingValue) Then Exit Sub
            Dim uSettings = ToClassObject(Of UserLeaveSettings)(settingValue)
            ' Day names map to codes in reverse weekday order, Sunday 1 through Monday 7. Names
            ' outside the list are ignored. For example, ["Saturday","Sunday"] builds "2,1,".
            For Each day In uSettings.Calendar.NonWorkingDays

                Select Case day
                    Case "Sunday"
                        nDays += "1,"
                    Case "Saturday"
                        nDays += "2,"
                    Case "Friday"
                        nDays += "3,"
                    Case "Thursday"
                        nDays += "4,"
                    Case "Wednesday"
                        nDays += "5,"
                    Case "Tuesday"
                        nDays += "6,"
                    Case "Monday"
                        nDays += "7,"
                End Select
            Next
            ' Drops the trailing comma, turning "2,1," into "2,1" before it is passed to
            ' GetNonWorkingDaysCss.
            nDays = Strings.Left(nDays, nDays.Length - 1)

            Dim document As mshtml.IHTMLDocument2 = webMeeting.Document.DomDocument
            ' Define New style sheet
            Dim ss As Object = CType(document.createStyleSheet("", document.styleSheets.length), mshtml.IHTMLStyleSheet2)

            ss.cssText = GetNonWorkingDaysCss(nDays)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetDbConnection()
        Try
            If Not String.IsNullOrEmpty(OM_DB_PATH) Then
                OMDB = New BELREDOR.OMDB.OMRepository(OM_DB_PATH)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub LoadSettings()
        Try
            ' Reads five stored window values. Each numeric one goes through Short.TryParse, which
            ' leaves 0 when parsing fails, and SetWindowSizeLocation treats 0 as not set.
            Dim result = OMDB.GetSettingsValue({"ReminderWidth", "ReminderHeight", "ReminderTop", "ReminderLeft", "ReminderWindowState"}, False)
            If result IsNot Nothing AndAlso result.Count > 0 Then
                For Each itm In result
                    Select Case itm.Type
                        Case "ReminderWidth"
                            Short.TryParse(itm.Value, _width)
                        Case "ReminderHeight"
                            Short.TryParse(itm.Value, _height)
                        Case "ReminderTop"
                            Short.TryParse(itm.Value, _top)
                        Case "ReminderLeft"
                            Short.TryParse(itm.Value, _left)
                        Case "ReminderWindowState"
                            _windowState = itm.Value
                    End Select
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub SetDateControlLocation(dtp As DateTimePicker, dateLocation As String)
        Try
            ' dateLocation is expected as "x,y". A y that does not parse becomes 0, while the x
            ' part is converted with CInt.
            Dim parts = dateLocation.Split(CChar(","))
            Dim y As Short
            Short.TryParse(parts(1), y)
            If pnlTitlebar.Visible Then
                ' When the title bar is shown, y is pushed down by its height plus its top and
                ' bottom margins. For example, "120,40" with a height of 30 and margins of 3 and 3
                ' gives y 76, and the picker lands at (120, 80) after the extra 4.
                y = CShort(y + (pnlTitlebar.Height + pnlTitlebar.Margin.Top) + pnlTitlebar.Margin.Bottom)

            End If
            dtp.Location = New Point(CInt(parts(0)), y + 4)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub TaskDetail_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Escape
                    ' Escape closes the form only when CanCloseMe(True) permits it; otherwise the
                    ' key is ignored.
                    If CanCloseMe(True) = False Then
                        Exit Sub
                    Else
                        CloseForm(False)
                        e.Handled = False
                    End If
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub TaskDetail_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' Removes the Key registration made in Initiate, then notifies listeners with the
            ' meeting ID, remote server and reminder type as a string so the matching tab can be
            ' unselected.
            DeleteMeeting(Key)
            RaiseUnselectTab(ServerMeetingID, _remoteServerID, CStr(Me.ReminderType))
            RemoveHandlers()
            FileWorker = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
