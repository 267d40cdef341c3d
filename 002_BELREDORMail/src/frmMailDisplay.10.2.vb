' Plays a form's queue of audio attachment files one after another. It tries DirectShow through
' COM interop first and falls back to NAudio's MediaFoundationReader, while keeping a row of play,
' stop, previous and next buttons in step. PlayAudioAtIndex is the way into playback: it stops
' another form's playback, releases both backends and starts one of them. A 250 ms timer then
' polls whichever backend the _usingDirectShow or _usingNAudio flag marks, advancing
' _audioCurrentIndex until the queue ends, and _audioStopping makes pending ticks halt. After the
' form is shown, the file also resizes it for announcements, and it defines a mail user record and
' a history menu item.
Imports System.Text.RegularExpressions
Imports BELREDOR.Common
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports BELREDOR.File
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.User
Imports NAudio.Wave

Partial Public Class frmMailDisplay
    Inherits Plugin.Details
    Implements Plugin.IMailForm

#Region "Audio Playback — Queue navigation + DirectShow COM"
    ' ── Direct DirectShow COM ──
    ' ── NAudio fallback (if DirectShow fails) ──
    ' ── Single audio instance — only one mail display form plays at a time ──
    ''' <summary>
    ''' Any other form's playback is stopped first, so only one form plays at a time. Both
    ''' backends are then released before the index is checked, so even an invalid index leaves
    ''' nothing playing.
    ''' </summary>
    Private Sub PlayAudioAtIndex(index As Integer)
        Try
            ' Enforce single-instance: stop whatever other form is playing
            If _currentlyPlayingInstance IsNot Nothing AndAlso _currentlyPlayingInstance IsNot Me Then
                ' StopAudioPlayback on the other form clears that form's own hold on
                ' _currentlyPlayingInstance, so the next line takes ownership cleanly.
                _currentlyPlayingInstance.StopAudioPlayback()
            End If
            ' Ownership is taken before validation so that the StopAudioPlayback calls on the
            ' failure paths below find Me and clear the reference again.
            _currentlyPlayingInstance = Me

            ' Clean up previous playback
            CleanupDirectShow()
            ' Both backends are released regardless of which one was active, so at most one of
            ' them can be playing after this call.
            CleanupNAudio()

            ' An out-of-range index, such as one past the last file, ends playback and hides the
            ' status text instead of raising an error.
            If _audioQueue Is Nothing OrElse index < 0 OrElse index >= _audioQueue.Count Then
                StopAudioPlayback()
                Return
            End If

            Dim audioPath = _audioQueue(index)

            ' A missing file stops the whole queue; it is not skipped.
            If Not System.IO.File.Exists(audioPath) Then
                Func.LogData("Audio file not found on disk: " & audioPath)
                StopAudioPlayback()
                Return
            End If

            Func.LogData("PlayAudio[" & index & "]: " & audioPath)

            ' Try DirectShow via COM
            If TryPlayWithDirectShow(audioPath, index) Then
                ' DirectShow succeeded, so NAudio is never touched for this file.
                Return
            End If

            ' Fallback: NAudio with MediaFoundationReader (handles m4a/aac)
            If Not TryPlayWithNAudio(audioPath, index) Then
                ' If both backends fail, the status row returns to its idle state and the
                ' single-instance reference is dropped.
                StopAudioPlayback()
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Release DirectShow COM objects.
    ''' </summary>
    Private Sub CleanupDirectShow()
        ' Stop is called before the COM object is released because _dsControl and _dsEvent are
        ' casts of the same graph object; their fields are cleared before FinalReleaseComObject so
        ' no stale interface is polled afterwards.
        If _dsGraph IsNot Nothing Then
            If _dsControl IsNot Nothing Then
                Try
                    _dsControl.Stop()
                Catch
                End Try
            End If
            _dsControl = Nothing
            _dsEvent = Nothing
            Try
                ' Release the filter graph COM object directly.
                Runtime.InteropServices.Marshal.FinalReleaseComObject(_dsGraph)
            Catch
            End Try
            _dsGraph = Nothing
        End If
        ' Reset even when no graph existed, so the timer never polls DirectShow after cleanup.
        _usingDirectShow = False
    End Sub
    ''' <summary>
    ''' Release NAudio objects.
    ''' </summary>
    Private Sub CleanupNAudio()
        ' The output is stopped and disposed before the reader it pulls samples from; each step
        ' swallows its own exception so one failure doesn't skip the rest.
        If _nAudioOutput IsNot Nothing Then
            Try : _nAudioOutput.Stop() : Catch : End Try
            Try : _nAudioOutput.Dispose() : Catch : End Try
            _nAudioOutput = Nothing
        End If
        If _nAudioReader IsNot Nothing Then
            ' The reader field is disposed through its Stream base, which MediaFoundationReader
            ' derives from via WaveStream.
            Try : DirectCast(_nAudioReader, IO.Stream).Dispose() : Catch : End Try
            _nAudioReader = Nothing
        End If
        _usingNAudio = False
    End Sub

    ''' <summary>
    ''' Play audio using NAudio MediaFoundationReader (handles m4a/aac).
    ''' </summary>
    Private Function TryPlayWithNAudio(filePath As String, index As Integer) As Boolean
        Try
            ' If any step up to Play throws, the Catch below releases whatever was already
            ' created, so a half-built reader or output is not left behind.
            _nAudioReader = New MediaFoundationReader(filePath)
            _nAudioOutput = New WaveOutEvent()
            _nAudioOutput.Init(_nAudioReader)
            _nAudioOutput.Play()
            _usingNAudio = True

            ' The index is shown 1-based; for example, index 1 of a 3-file queue shows "Playing 2
            ' of 3".
            ShowPlayingStatus(index + 1, _audioQueue.Count)
            StartAudioTimer()
            Return True
        Catch ex As Exception
            Func.LogData("NAudio failed: " & ex.Message)
            CleanupNAudio()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Try playing audio via DirectShow COM.
    ''' </summary>
    Private Function TryPlayWithDirectShow(filePath As String, index As Integer) As Boolean
        ' step_ records the last stage reached, so the log line in the Catch names where the
        ' DirectShow setup broke.
        Dim step_ As String = "init"
        Try
            ' 1. Create the DirectShow filter graph
            step_ = "GetTypeFromCLSID"
            ' With throwOnError False, an unregistered CLSID returns Nothing instead of throwing,
            ' which this method turns into a False return so NAudio is tried.
            Dim tFG = Type.GetTypeFromCLSID(New Guid("E436EBB3-524F-11CE-9F53-0020AF0BA770"), False)
            If tFG Is Nothing Then
                Func.LogData("DS: quartz.dll FilterGraph not registered")
                Return False
            End If

            step_ = "CreateInstance"
            _dsGraph = Activator.CreateInstance(tFG)

            step_ = "CastToIMediaControl"

            ' 2. Cast to IMediaControl (RenderFile, Run, Stop).
            _dsControl = DirectCast(_dsGraph, IDirectShowMediaControl)

            step_ = "RenderFile"
            ' 3. Render — builds the filter chain for the audio file.
            _dsControl.RenderFile(filePath)

            ' 3.5. Hide any video window — our form has its own UI and we
            ' don't want DS popping a separate window on audio load.
            Try
                Dim vw As IDirectShowVideoWindow = DirectCast(_dsGraph, IDirectShowVideoWindow)
                vw.AutoShow = 0
                vw.Visible = 0
            Catch
                ' Audio-only files may not have a video renderer — harmless
            End Try

            ' The event interface is obtained after rendering; the timer uses it to poll for the
            ' end of the file.
            step_ = "CastToIMediaEvent"
            ' 4. Get IMediaEvent for completion detection (QueryInterface).
            _dsEvent = DirectCast(_dsGraph, IDirectShowMediaEvent)

            step_ = "Run"
            ' 5. Start playback via IMediaControl.Run
            _dsControl.Run()

            _usingDirectShow = True

            ' The status and timer are started only after Run succeeds, so a failure leaves the UI
            ' untouched for the NAudio attempt.
            ShowPlayingStatus(index + 1, _audioQueue.Count)
            StartAudioTimer()
            Return True
        Catch ex As Exception
            ' The HRESULT derived from the exception is logged as 8 hex digits next to the failing
            ' stage.
            Func.LogData("DS failed at [" & step_ & "]: " & ex.Message & " (0x" & Marshal.GetHRForException(ex).ToString("X8") & ")")
            ' The graph is released before returning so the NAudio fallback starts with no
            ' DirectShow objects alive.
            CleanupDirectShow()
            Return False
        End Try
    End Function

    Private Sub StopAudioPlayback()
        Try
            ' The flag is set first so that any timer tick arriving during cleanup exits at its
            ' first check.
            _audioStopping = True
            If _audioTimer IsNot Nothing Then _audioTimer.Stop()
            CleanupDirectShow()
            CleanupNAudio()
            HidePlayingStatus()

            ' Clear the single-instance reference
            If _currentlyPlayingInstance Is Me Then
                _currentlyPlayingInstance = Nothing
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub StartAudioTimer()
        If _audioTimer Is Nothing Then
            ' The timer is created once and its handler added once, so repeated calls restart the
            ' same timer without stacking Tick handlers.
            _audioTimer = New Timer()
            _audioTimer.Interval = 250
            AddHandler _audioTimer.Tick, AddressOf AudioTimer_Tick
        End If
        ' This clears the flag StopAudioPlayback set; without it, the first tick would stop the
        ' timer again.
        _audioStopping = False
        _audioTimer.Start()
    End Sub
    Private Sub AudioTimer_Tick(sender As Object, e As EventArgs)
        Try
            ' This guard ends polling once stop was requested or there is no queue.
            If _audioStopping OrElse _audioQueue Is Nothing Then
                _audioTimer.Stop()
                Return
            End If

            Dim shouldAdvance As Boolean = False

            If _usingDirectShow Then
                ' Poll DirectShow for playback completion via IMediaEvent.WaitForCompletion
                ' dwMsTimeout=0 returns immediately, E_ABORT if not done
                If _dsGraph IsNot Nothing AndAlso _dsEvent IsNot Nothing Then
                    ' WaitForCompletion is called with a zero timeout so the UI thread is never
                    ' blocked. Any return without an exception counts as finished, while an
                    ' exception leaves shouldAdvance False so the next tick polls again.
                    Try
                        Dim result As Integer = 0
                        _dsEvent.WaitForCompletion(0, result)
                        ' S_OK = 0 → playback complete
                        shouldAdvance = True
                    Catch comEx As COMException
                        ' E_ABORT (0x80004004) = still playing
                    Catch
                    End Try
                End If
            ElseIf _usingNAudio Then
                ' Poll NAudio output state — PlaybackState.Stopped means done
                If _nAudioOutput IsNot Nothing AndAlso _nAudioOutput.PlaybackState = PlaybackState.Stopped Then
                    ' A stopped output means the reader reached its end or playback ended, either
                    ' of which moves to the next file.
                    shouldAdvance = True
                End If
            End If

            If shouldAdvance Then
                ' The timer is stopped before advancing; PlayAudioAtIndex restarts it through
                ' StartAudioTimer when the next file plays.
                _audioTimer.Stop()
                ' PlayAudioAtIndex does not update the index itself, so callers such as this tick
                ' move _audioCurrentIndex before calling it.
                _audioCurrentIndex += 1
                If _audioCurrentIndex < _audioQueue.Count Then
                    PlayAudioAtIndex(_audioCurrentIndex)
                Else
                    StopAudioPlayback()
                End If
            End If
        Catch ex As Exception
            ' An unexpected error stops polling, so the same failure does not repeat every 250 ms.
            If _audioTimer IsNot Nothing Then _audioTimer.Stop()
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub ShowPlayingStatus(current As Integer, total As Integer)
        Try
            If pnlPlayingRow Is Nothing Then Return
            ' With one file the label reads just "Playing..."; with several, for example the
            ' second of three, it reads "Playing 2 of 3".
            lblPlayingStatus.Text = If(total > 1, String.Format("  Playing {0} of {1}", current, total), "  Playing...")
            btnPlayAudio.Visible = False
            btnStopAudio.Visible = True
            btnPrevAudio.Visible = total > 1
            btnNextAudio.Visible = total > 1
            ApplyThemeToPlayingRow()
            ' The row is shown and the top panel re-measured only on the first show, not on every
            ' file change in the queue.
            If Not pnlPlayingRow.Visible Then
                pnlPlayingRow.Visible = True
                ResizeFileReceivedPanel()
                pnlTop.Height = GetPanelTopHeight(True)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub HidePlayingStatus()
        Try
            If pnlPlayingRow Is Nothing Then Return
            ' Previous and next stay visible after a stop when there are several files, so the
            ' user can still move through the queue; the row itself stays shown.
            Dim multiFile As Boolean = _audioQueue IsNot Nothing AndAlso _audioQueue.Count > 1
            lblPlayingStatus.Text = ""
            btnPrevAudio.Visible = multiFile
            btnStopAudio.Visible = False
            btnNextAudio.Visible = multiFile
            btnPlayAudio.Visible = True
            ApplyThemeToPlayingRow()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub ApplyThemeToPlayingRow()
        Try
            If pnlPlayingRow Is Nothing Then Return
            Dim nbBg, nbFore, nbBorder As Color
            ' A dark template background (brightness under 0.5) takes the template's edit colours;
            ' a light one uses fixed greys for the label and buttons.
            If Template.BACKGROUND_COLOR.GetBrightness() < 0.5 Then
                lblPlayingStatus.ForeColor = Template.FORE_COLOR
                nbBg = Template.EDIT_BG_COLOR
                nbFore = Template.FORE_COLOR
                nbBorder = Template.EDIT_BORDER_COLOR
            Else
                lblPlayingStatus.ForeColor = Color.FromArgb(60, 60, 60)
                nbBg = Color.FromArgb(230, 230, 230)
                nbFore = Color.FromArgb(60, 60, 60)
                nbBorder = Color.FromArgb(180, 180, 180)
            End If
            For Each b As Button In New Button() {btnPrevAudio, btnStopAudio, btnNextAudio, btnPlayAudio}
                b.BackColor = nbBg
                b.ForeColor = nbFore
                b.FlatAppearance.BorderColor = nbBorder
                b.FlatAppearance.BorderSize = 1
                ' Invalidate forces the custom Paint handlers to redraw the glyphs in the new
                ' ForeColor.
                b.Invalidate()
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub btnStopAudio_Click(sender As Object, e As EventArgs) Handles btnStopAudio.Click
        StopAudioPlayback()
    End Sub
    Private Sub btnPlayAudio_Click(sender As Object, e As EventArgs) Handles btnPlayAudio.Click
        Try
            If _audioQueue Is Nothing OrElse _audioQueue.Count = 0 Then Return
            ' Play resumes at the remembered index when it is still in range, and otherwise starts
            ' from the first file.
            Dim startIdx As Integer = If(_audioCurrentIndex >= 0 AndAlso _audioCurrentIndex < _audioQueue.Count, _audioCurrentIndex, 0)
            PlayAudioAtIndex(startIdx)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub btnPlayAudio_Paint(sender As Object, e As PaintEventArgs) Handles btnPlayAudio.Paint
        Dim btn = DirectCast(sender, Button)
        ' The triangle is 5 wide and 7 tall around the centre; on a 24 by 24 button its points are
        ' (9.5, 8.5), (14.5, 12) and (9.5, 15.5).
        Dim cx As Single = btn.Width / 2.0F
        Dim cy As Single = btn.Height / 2.0F
        Dim triVerts() As PointF = { _
            New PointF(cx - 2.5F, cy - 3.5F), _
            New PointF(cx + 2.5F, cy), _
            New PointF(cx - 2.5F, cy + 3.5F) _
        }
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Using b As New SolidBrush(btn.ForeColor)
            e.Graphics.FillPolygon(b, triVerts)
        End Using
    End Sub
    Private Sub btnPrevAudio_Click(sender As Object, e As EventArgs) Handles btnPrevAudio.Click
        Try
            If _audioQueue Is Nothing OrElse _audioQueue.Count = 0 Then Return
            ' The index is clamped at 0, so pressing Previous on the first file replays it.
            _audioCurrentIndex = Math.Max(0, _audioCurrentIndex - 1)
            PlayAudioAtIndex(_audioCurrentIndex)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub btnNextAudio_Click(sender As Object, e As EventArgs) Handles btnNextAudio.Click
        Try
            If _audioQueue Is Nothing OrElse _audioQueue.Count = 0 Then Return
            Dim nextIdx As Integer = _audioCurrentIndex + 1
            ' Next past the last file stops playback; it does not wrap to the start.
            If nextIdx < _audioQueue.Count Then
                _audioCurrentIndex = nextIdx
                PlayAudioAtIndex(_audioCurrentIndex)
            Else
                StopAudioPlayback()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub btnPrevAudio_Paint(sender As Object, e As PaintEventArgs) Handles btnPrevAudio.Paint
        DrawNavChevron(e.Graphics, DirectCast(sender, Button), False)
    End Sub

    Private Sub btnNextAudio_Paint(sender As Object, e As PaintEventArgs) Handles btnNextAudio.Paint
        DrawNavChevron(e.Graphics, DirectCast(sender, Button), True)
    End Sub
    Private Sub btnStopAudio_Paint(sender As Object, e As PaintEventArgs) Handles btnStopAudio.Paint
        Dim btn = DirectCast(sender, Button)
        Dim cx As Single = btn.Width / 2.0F
        Dim cy As Single = btn.Height / 2.0F
        Using b As New SolidBrush(btn.ForeColor)
            ' The stop glyph is a 4 by 4 square centred on the button, so a 24 by 24 button fills
            ' from (10, 10) to (14, 14).
            e.Graphics.FillRectangle(b, cx - 2.0F, cy - 2.0F, 4.0F, 4.0F)
        End Using
    End Sub
    ''' <summary>
    ''' The chevron is an open two-segment line drawn with a 1.5 px pen rather than a filled shape;
    ''' pointRight mirrors the x offsets so both buttons share one geometry.
    ''' </summary>
    Private Sub DrawNavChevron(g As Graphics, btn As Button, pointRight As Boolean)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim cx As Single = btn.Width / 2.0F
        Dim cy As Single = btn.Height / 2.0F
        Dim hw As Single = 2.5F
        Dim hh As Single = 3.5F
        Dim verts() As PointF
        If pointRight Then
            verts = { _
                New PointF(cx - hw, cy - hh), _
                New PointF(cx + hw, cy), _
                New PointF(cx - hw, cy + hh) _
            }
        Else
            verts = { _
                New PointF(cx + hw, cy - hh), _
                New PointF(cx - hw, cy), _
                New PointF(cx + hw, cy + hh) _
            }
        End If
        Using pn As New Pen(btn.ForeColor, 1.5F)
            g.DrawLines(pn, verts)
        End Using
    End Sub
    ''' <summary>
    ''' Checks if the announcement is a new announcement.
    ''' </summary>
    ''' <returns>Returns true if announcement is new, else false. </returns>
    Private Function IsNewAnnouncement() As Boolean
        ' True only when the window caption exactly matches this literal text.
        Return Me.Text.Equals("New Announcement")
    End Function

    ''' <summary>
    ''' Checks if the loaded mail is an announcement.
    ''' </summary>
    ''' <returns>Returns true if the mail loaded is announcement, else returns false.</returns>
    Private Function IsAnnouncement() As Boolean
        Return Me.Tag.Equals("A")
    End Function

#End Region

#Region "Body height based on groups users panel height calculation"

    Private Sub SetBodyHeight()
        Try
            If webrMail.Document Is Nothing Then
                Exit Sub
            End If

            Dim docHeight As Integer
            ' If the script result does not parse, TryParse leaves docHeight at 0, so the total
            ' falls back to the fixed parts only.
            Integer.TryParse(CStr(webrMail.Document.InvokeScript("getbodyheight")), docHeight)

            Dim headerHeight As Integer
            ' The header height is added only while pnlHeader is actually placed in pnlccenter.
            If pnlccenter.Controls.Contains(pnlHeader) Then
                headerHeight = pnlHeader.Height
            End If

            ' For example, a 400 px document, a 120 px top panel and a 30 px header give 400 + 120
            ' + 60 + 30 = 610.
            BodyHeight = docHeight + pnlTop.Height + 60 + headerHeight
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Helper subs and functions"
    ''' <summary>
    ''' Performs a check as to if the Announcement being loaded is valid for auto height merge of group panel's user count.
    ''' </summary>
    ''' <returns></returns>
    Private Function IsValidMergeAnnouncement() As Boolean
        ' AndAlso short-circuits, so the host is queried only for announcements that are not new.
        If IsAnnouncement() AndAlso Not IsNewAnnouncement() AndAlso _host.GetGroupAnnouncement() AndAlso _host.GetDefaultView() Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

    Private Sub frmMailDisplay_AfterShown() Handles Me.AfterShown
        Try
            ' Update scrollbar for header
            ToggleHeaderControls()

            ' File received panel resize
            If lsvFiles IsNot Nothing AndAlso lsvFiles.Items.Count > 0 Then
                Try
                    ' BeginInvoke queues the work to run after this handler returns. The
                    ' IsDisposed check covers a form closed before the queued call runs.
                    Me.BeginInvoke(New MethodInvoker(Sub()
                                                         Try
                                                             If Me.IsDisposed Then Exit Sub
                                                             ' Resize the file received panel.
                                                             ResizeFileReceivedPanel()
                                                             ' invoke the panel's final height after updating file panel.
                                                             pnlTop.Height = GetPanelTopHeight(True)
                                                             ' Auto-play runs only after the file panel is sized,
                                                             ' and only when there are received files.
                                                             AutoPlayAudioAttachments()
                                                         Catch
                                                         End Try
                                                     End Sub))
                Catch
                End Try
            End If

            ' body height for valid announcements
            If IsValidMergeAnnouncement() Then
                SetBodyHeight()

                ' The form is only ever grown to the computed body height, never shrunk.
                If Me.Height < BodyHeight Then
                    Me.Height = BodyHeight
                End If
            End If

            ' adjust space.
            If FLPanelUsers IsNot Nothing AndAlso FLPanelUsers.Controls.Count > 0 Then
                Try
                    ' Space adjustment is likewise deferred and runs only when the users panel
                    ' holds controls.
                    Me.BeginInvoke(New MethodInvoker(Sub()
                                                         Try
                                                             If Me.IsDisposed Then Exit Sub
                                                             AdjustMailSpace()
                                                         Catch
                                                         End Try
                                                     End Sub))
                Catch
                End Try
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#Region "Mail User Class"
    ''' <summary>
    ''' This data holder defaults every field to empty, zero or False; Rank has no initializer and
    ''' starts at 0.
    ''' </summary>
    Public Class MailUser
        Public Property name As String = ""
        Public Property userid As Integer = 0
        Public Property userskey As String = ""
        Public Property group As Boolean = False
        Public Property Rank As Long
    End Class
#End Region

#Region "Instant Send Class for tsmiMailHistory Menu Item"
    ''' <summary>
    ''' A menu item for mail history that stores its value in Tag and the instant-send text in
    ''' instantsend, so one shared click handler can read both from the sender.
    ''' </summary>
    Public Class DynamicToolStripMenuItem
        Inherits ToolStripMenuItem

        Public instantsend As String

        Public Sub New(value As String, text As String, instant As String, handler As EventHandler)
            ' The localized Settings entry keeps its plain caption; any other item gets its value
            ' appended, so text "Sales" with value "12" shows "Sales (12)".
            If text.Equals(ModCommon.ChangeLanguageForText("Settings")) Then
                Me.Text = text
            Else
                Me.Text = text + " (" + value + ")"
            End If
            Me.Visible = True
            Me.Tag = value
            Me.BackColor = Color.White
            Me.ForeColor = Color.Black
            instantsend = instant
            ' The handler is attached once at construction, so each item raises it on every click.
            AddHandler Me.Click, handler

        End Sub

    End Class

#End Region

End Class
