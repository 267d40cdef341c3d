' Handles a meeting editor form that can run as its own window or as a tab in a host: it saves the
' window's size and position, guards against closing with unsaved content, picks tab icons and
' styles the embedded page. When the form closes, FormClosing asks CanCloseMe, which uses
' CloseTabValidator and ContainsContent, whether unsaved text exists. It then saves the window
' geometry, clears the editor and deletes the FileWorker files. CloseForm closes and disposes the
' form, then closes the host tab in tab mode. The fields _windowState, _top, _left, _width and
' _height hold the last saved values, so only changed settings are written.
Imports System.Windows.Forms
Imports mshtml
Imports BELREDOR.Common
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Plugin
Imports System.Linq
Imports BELREDOR.Common.HtmlWorker

Partial Public Class AddMeeting
    Inherits Details


    Private Sub SaveSizeLocation()
        Try
            ' Minimized windows report placeholder coordinates, so nothing is saved then;
            ' otherwise the restore bounds would be overwritten.
            If WindowState = FormWindowState.Minimized Then Exit Sub

            Dim settings As New List(Of Settings)()
            ' "N" marks the normal window state and "M" the maximized state.
            Dim sstate As String = "N"

            If WindowState = FormWindowState.Maximized Then
                sstate = "M"
            End If


            If Not _windowState.Equals(sstate) Then
                _windowState = sstate
                settings.Add(New Settings() With {.Type = "ReminderWindowState", .Value = sstate})
            End If

            ' Bounds are recorded only in normal state, so maximizing saves just
            ' ReminderWindowState "M" and keeps the last normal bounds. CShort throws on values
            ' outside the Short range; the Catch then skips the whole save.
            If _top <> Top AndAlso sstate = "N" Then
                _top = CShort(Top)
                settings.Add(New Settings() With {.Type = "ReminderTop", .Value = CStr(Top)})
            End If
            If _left <> Left AndAlso sstate = "N" Then
                _left = CShort(Left)
                settings.Add(New Settings() With {.Type = "ReminderLeft", .Value = CStr(Left)})
            End If
            If _width <> Width AndAlso sstate = "N" Then
                _width = CShort(Width)
                settings.Add(New Settings() With {.Type = "ReminderWidth", .Value = CStr(Width)})
            End If
            If _height <> Height AndAlso sstate = "N" Then
                _height = CShort(Height)
                settings.Add(New Settings() With {.Type = "ReminderHeight", .Value = CStr(Height)})
            End If

            ' When nothing changed, nothing is written.
            If settings.Count > 0 Then
                OMDB.SaveSettings(settings)
            End If

            If Visible Then

            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only for a meeting not yet on the server (_serverMeetingID = 0) whose page
    ''' script reports "c". If the script call throws, the function ends without a Return and yields
    ''' False.
    ''' </summary>
    Public Function ContainsContent() As Boolean

        Try
            Dim value As String
            value = CStr(webMeeting.Document.InvokeScript("containscontent"))

            If _serverMeetingID = 0 AndAlso (value IsNot Nothing AndAlso value.Equals("c")) Then
                Return True
            End If

            Return False
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Args stay valid unless content exists. With ShowAlert the user decides; without it the close
    ''' is refused silently.
    ''' </summary>
    Private Sub AddMeeting_CloseTabValidator(ByVal args As ValidateEventArgs) Handles Me.CloseTabValidator

        Try
            If ContainsContent() Then
                If args.ShowAlert Then
                    If MessageBox.Show(ChangeLanguageForText("There is an unsaved message. Discard it?"), Modcommon.PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then
                        args.IsValid = False
                    End If
                Else
                    args.IsValid = False
                End If
            End If

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the validator with fresh args. It records _isClosingByEsc only on approval, so the
    ''' following FormClosing skips a second prompt. An exception returns True, which lets the form
    ''' close.
    ''' </summary>
    Private Function CanCloseMe(Optional ByVal isClosingByEsc As Boolean = True) As Boolean

        Try
            Dim arg As New ValidateEventArgs

            AddMeeting_CloseTabValidator(arg)
            If arg.IsValid Then
                _isClosingByEsc = isClosingByEsc
            End If
            Return arg.IsValid
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try

        Return True
    End Function

    Private Sub TaskDetail_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing

        Try
            If IsFormClose Then Return

            ' Skipped in default view, or when CanCloseMe already approved this close through
            ' _isClosingByEsc.
            If Not _defaultView AndAlso Not _isClosingByEsc AndAlso Not CanCloseMe() Then
                e.Cancel = True
                Return
            End If

            ' Geometry is saved only when the form is its own window or the host is not in default
            ' view.
            If TopLevel OrElse Not PHost.GetDefaultView() Then
                SaveSizeLocation()
            End If

            ' clear text editor
            webMeeting.Document.InvokeScript("clearselection", New String() {"txttaskname"})

            If FileWorker IsNot Nothing Then
                FileWorker.DeleteAllFiles()
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub SetTabImage()
        Try
            TabImage = My.Resources.tab_meeting

            If Not PHost.GetDefaultView() Then
                lblOMicon.Image = My.Resources.meeting_n_unsel_18
                Icon = My.Resources.calendar
            End If

            ' Task reminders from another plugin get task icons instead of calendar ones.
            ' GetCalendarFileName makes the same choice for TabImageName, so both must change
            ' together.
            If Me.IsFromOtherPlugin Then
                Select Case _reminderType
                    Case ReminderType.Task, ReminderType.TaskPreview
                        TabImage = My.Resources.tab_n_task

                        If Not PHost.GetDefaultView() Then
                            lblOMicon.Image = My.Resources.task_20
                            Icon = My.Resources.task
                        End If

                    Case Else
                        ' do nothing
                End Select
            End If


            TabImageName = GetCalendarFileName()
            PluginName = "Meeting"
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns "Task.png" or "Calendar.png" under the same rule as SetTabImage. On an exception it
    ''' returns Nothing.
    ''' </summary>
    Private Function GetCalendarFileName() As String
        Try
            Dim filename As String = String.Format("{0}.png", "Calendar")

            If IsFromOtherPlugin Then
                Select Case _reminderType
                    Case ReminderType.Task, ReminderType.TaskPreview
                        filename = String.Format("{0}.png", "Task")
                    Case Else
                        ' do nothing
                End Select
            End If

            Return filename
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Public Sub CloseForm(Optional ByVal isDirectCloseTab As Boolean = False)

        Try
            Dim closed As Boolean = False
            ' FormClosing can cancel Close, and this handler's flag records whether the close
            ' happened. If it was cancelled and the form is not disposed, the method returns
            ' without closing the tab.
            Dim onClosed As FormClosedEventHandler = Sub(s, ev) closed = True
            AddHandler Me.FormClosed, onClosed
            Me.Close()
            RemoveHandler Me.FormClosed, onClosed
            If Not closed AndAlso Not Me.IsDisposed Then Return
            Me.Dispose(True)
            ' Only in tab mode is the host tab removed. isDirectCloseTab goes through
            ' PHost.DirectCloseTab with Key instead of CloseTab.
            If _defaultView OrElse Not TopLevel Then
                If isDirectCloseTab Then
                    PHost.DirectCloseTab(Key)
                Else
                    CloseTab()
                End If
            End If
        Catch ex As Exception
            Common.Func.LogData("closeNotes", ex)
        End Try

    End Sub



    Private Sub AppendStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            If wBrowser.Document Is Nothing Then Exit Sub

            ' For dark theme in single-window view outside the month view, the body class becomes
            ' "events dark-theme single-view".
            Dim className = "events"

            If Template.IS_DARK_THEME Then
                className = className & " dark-theme"

            End If


            If Not _isFromMonthView AndAlso PHost.GetSingleWindowView Then
                className = className & " single-view"
            End If


            wBrowser.Document.InvokeScript("setbodyclassname", New String() {className})

            Dim doc As IHTMLDocument = CType(wBrowser.Document.DomDocument, IHTMLDocument)
            ' The new sheet is inserted at index styleSheets.length, so it comes after the
            ' existing sheets and its rules follow theirs. It gets CSS only in dark theme.
            Dim style As IHTMLStyleSheet = CType(doc.createStyleSheet("", doc.styleSheets.length), IHTMLStyleSheet)

            If Template.IS_DARK_THEME Then
                style.cssText = HtmlHelper.GetDetailThemeCss
            End If

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub


End Class
