' Persists the window geometry, decides whether the meeting form may close, picks the tab icon and
' styles the embedded meeting page. On close, TaskDetail_FormClosing calls CanCloseMe, which runs
' the CloseTabValidator handler directly with fresh arguments; that handler asks the page through
' ContainsContent whether unsaved text exists. Geometry is then saved, and only fields that differ
' from the cached _windowState, _top, _left, _width and _height go to OMDB. CloseForm wraps Close,
' disposing the form and closing its tab only if the close actually happened.
Imports System.Globalization
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Common
Imports BELREDOR.Plugin
Imports mshtml
Imports BELREDOR.Packet
Imports BELREDOR.Common.Packet.User
Imports BELREDOR.User.UserDTO
Imports System.Collections.Generic
Imports System.Object
Imports DDay.iCal.Serialization
Imports DDay.iCal
Imports DDay.iCal.Serialization.iCalendar
Imports BELREDOR.OMDB.Model
Imports BELREDOR.Common.Packet.Sync
Imports BELREDOR.OMDB.Model.Model
Imports Newtonsoft.Json
Imports System.Linq
Partial Public Class AddMeeting
    Inherits BELREDOR.Plugin.Details

#Region "Declare"

#End Region

    'Save setting file
    Private Sub SaveSizeLocation()
        Try
            ' Minimized bounds are never saved, so a later restore does not reuse off-screen
            ' coordinates.
            If Me.WindowState = System.Windows.Forms.FormWindowState.Minimized Then Return

            Dim lst As New List(Of Settings)()
            Dim stt As String

            If Me.WindowState = System.Windows.Forms.FormWindowState.Maximized Then
                stt = "M"
            Else
                stt = "N"
            End If

            ' Each cached field is updated as it is queued, so the next call only sends values
            ' that changed since the last save.
            If Not _windowState.Equals(stt) Then
                _windowState = stt
                lst.Add(New Settings() With {
                   .Type = "ReminderWindowState",
                    .Value = stt}
                 )
            End If

            ' Position and size are recorded only in the normal state. A maximized window queues
            ' at most the "M" state and keeps the earlier normal bounds.
            If _top <> Me.Top AndAlso stt = "N" Then
                _top = Me.Top
                lst.Add(New Settings() With {
                   .Type = "ReminderTop",
                   .Value = Me.Top
                 })
            End If

            If _left <> Me.Left AndAlso stt = "N" Then
                _left = Me.Left
                lst.Add(New Settings() With {
           .Type = "ReminderLeft",
           .Value = Me.Left}
         )
            End If

            If _width <> Me.Width AndAlso stt = "N" Then
                _width = Me.Width
                lst.Add(New Settings() With {
            .Type = "ReminderWidth",
            .Value = Me.Width}
          )
            End If

            If _height <> Me.Height AndAlso stt = "N" Then
                _height = Me.Height
                lst.Add(New Settings() With {
.Type = "ReminderHeight",
.Value = Me.Height}
)
            End If
            ' OMDB is only called when at least one setting changed.
            If lst.Count > 0 Then
                OMDB.SaveSettings(lst)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "CloseTab"

    Public Function ContainsContent() As Boolean
        Try
            ' The page script returns "c" when the editor holds content. This counts as unsaved
            ' only for a meeting not yet on the server (_serverMeetingID = 0).
            Dim content As String = webMeeting.Document.InvokeScript("containscontent")
            If _serverMeetingID = 0 AndAlso (content IsNot Nothing AndAlso content.Equals("c")) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            ' After a logged exception the function reaches its end without a Return, so it yields
            ' False and does not block closing.
            Func.LogData(ex)
        End Try
    End Function

    Private Sub AddMeeting_CloseTabValidator(ByVal args As BELREDOR.Plugin.ValidateEventArgs) Handles Me.CloseTabValidator
        Try
            If ContainsContent() Then
                ' With ShowAlert set the user chooses. Without it, unsaved content refuses the
                ' close with no prompt.
                If args.ShowAlert Then
                    Dim r As Windows.Forms.DialogResult = MessageBox.Show(ChangeLanguageForText("There is an unsaved message. Discard it?"), Modcommon.PRODUCT_NAME, MessageBoxButtons.YesNo)

                    If r = System.Windows.Forms.DialogResult.No Then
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
    ''' On an exception this returns True, so a failing check never keeps the form open.
    ''' _isClosingByEsc is set only when closing is allowed.
    ''' </summary>
    Private Function CanCloseMe(Optional ByVal isClosingByEsc As Boolean = True) As Boolean
        Try
            Dim args As New BELREDOR.Plugin.ValidateEventArgs()
            AddMeeting_CloseTabValidator(args)
            If args.IsValid Then
                _isClosingByEsc = isClosingByEsc
            End If
            Return args.IsValid
        Catch ex As Exception
            LogData(ex)
        End Try
        Return True
    End Function

#End Region


    Private Sub TaskDetail_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        'check isFormClose variable to avoid loop with ApplicationExit
        Try
            If IsFormClose Then Return

            ' The prompt is skipped in the default view and when an Esc close already passed
            ' validation, so the user is not asked twice.
            If Not _defaultView AndAlso Not _isClosingByEsc AndAlso Not CanCloseMe(True) Then
                e.Cancel = True
                Return
            End If

            ' Geometry is saved only for a floating window or outside the default view.
            If Me.TopLevel OrElse Not PHost.GetDefaultView Then
                'Save setting file
                SaveSizeLocation()
            End If
            ' Page selection is cleared and temporary files are deleted on every close that gets
            ' past the validation above.
            webMeeting.Document.InvokeScript("clearselection", New String() {"txttaskname"})
            If FileWorker IsNot Nothing Then
                FileWorker.DeleteAllFiles()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetTabImage()
        Try
            Me.TabImage = My.Resources.tab_meeting
            If Not PHost.GetDefaultView Then
                lblOMicon.Image = My.Resources.meeting_n_unsel_18
                Me.Icon = My.Resources.calendar
            End If

            If IsFromOtherPlugin Then
                ' Task reminders opened from another plugin replace the calendar images with task
                ' images.
                Select Case _reminderType
                    Case ModRemind.ReminderType.Task, ModRemind.ReminderType.OwnTask
                        Me.TabImage = My.Resources.tab_n_task
                        If Not PHost.GetDefaultView Then
                            lblOMicon.Image = My.Resources.task_20
                            Me.Icon = My.Resources.task
                        End If
                End Select

            End If

            Me.TabImageName = GetCalendarFileName()
            Me.PluginName = "Meeting"
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the branch in SetTabImage: the name is "Calendar.png", or "Task.png" for task
    ''' reminders from another plugin. It returns Nothing after an exception.
    ''' </summary>
    Private Function GetCalendarFileName() As String
        Try
            Dim fileName As String = String.Format("{0}.png", "Calendar")

            If IsFromOtherPlugin Then
                Select Case _reminderType
                    Case ModRemind.ReminderType.Task, ModRemind.ReminderType.OwnTask
                        fileName = String.Format("{0}.png", "Task")

                End Select

            End If
            Return fileName
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Sub CloseForm(Optional ByVal isDirectCloseTab As Boolean = False)

        Try
            Dim closed As Boolean = False
            ' FormClosed sets the flag only if no FormClosing handler cancelled the close. The
            ' handler is removed right after, so it never fires on a later close.
            Dim onClosed As FormClosedEventHandler = Sub(s, ev) closed = True
            AddHandler Me.FormClosed, onClosed
            Me.Close()
            RemoveHandler Me.FormClosed, onClosed
            ' When the close was cancelled and the form is still alive, the method stops and the
            ' form stays open.
            If Not closed AndAlso Not Me.IsDisposed Then Return
            Me.Dispose(True)
            ' Only tab-hosted forms remove a tab. The direct path passes this form's Key to the
            ' host.
            If _defaultView OrElse Not Me.TopLevel Then
                If isDirectCloseTab Then
                    PHost.DirectCloseTab(Me.Key)
                Else
                    Me.CloseTab()
                End If
            End If
        Catch ex As Exception
            LogData("closeNotes", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Add StyleSheet, javascript to control
    ''' </summary>
    ''' <param name="wBrowser"></param>
    Private Sub AppendStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            If wBrowser.Document Is Nothing Then
                Exit Sub
            End If
            ' For a dark theme in single-window view opened outside the month view, the body class
            ' becomes "events dark-theme single-view".
            Dim cls = "events"
            If IS_DARK_THEME Then cls &= " dark-theme"
            If Not _isFromMonthView AndAlso PHost.GetSingleWindowView() Then
                cls &= " single-view"
            End If
            wBrowser.Document.InvokeScript("setbodyclassname", New String() {cls})

            Dim doc As IHTMLDocument = wBrowser.Document.DomDocument
            ' The sheet is inserted at index styleSheets.length, after all existing sheets, so its
            ' rules win over earlier ones of equal specificity.
            Dim ss As IHTMLStyleSheet = doc.createStyleSheet("", doc.styleSheets.length)

            Dim stLinkCSS As String = String.Empty
            If IS_DARK_THEME Then
                stLinkCSS &= HtmlHelper.GetDetailThemeCss()
            End If
            ' The scrollbar CSS is always applied. The theme CSS is added before it only in dark
            ' mode.
            stLinkCSS &= vbCrLf & HtmlHelper.GetDetailSlimScrollBarCSS()

            ss.cssText = stLinkCSS

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


End Class
