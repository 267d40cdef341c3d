' Plays an announcement's audio attachments one after another and sizes announcement forms to fit
' their HTML body. AutoPlayAudioAttachments builds a queue of local file paths from lsvFiles and
' requests downloads for files not found on disk. PlayAudioAtIndex then tries a COM DirectShow
' graph and falls back to NAudio. A 250 ms WinForms timer polls for the end of each track and
' advances the shared index, and a shared field makes starting playback on one form stop any other
' form that is playing. The announcement region defers height fits through BeginInvoke while the
' form is docked inside a parent and the host's group-announcement and default-view settings are
' on.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports NAudio.Wave
Imports BELREDOR.Common
Imports BELREDOR.File
Imports BELREDOR.Mail.MailModule
Imports BELREDOR.OMDB.DTO
Imports OM.Packet
Imports BELREDOR.Plugin
Imports BELREDOR.User
Imports System.Data.SqlClient
Imports BELREDOR.OMDB.Method
Imports System.Runtime.InteropServices.ComTypes
Imports System.Drawing.Drawing2D

Partial Public Class frmMailDisplay
    Inherits Details
    Implements IMailForm

#Region "Audio Announcement Playback"

    ''' <summary>
    ''' Holds the paths of the tracks to play, in lsvFiles order; the index into it is kept across
    ''' stop and replay.
    ''' </summary>
    Private _audioQueue As List(Of String)        ' File paths (local or downloaded)
    ''' <summary>
    ''' Created once, the first time playback starts, and reused for every later track.
    ''' </summary>
    Private _audioTimer As Timer

    ' Playback method tracking

    Private _downloadList As List(Of String)       ' Files already queued for download

    ''' <summary>
    ''' Auto-play audio attachments on announcement if setting is ON.
    ''' Checks local paths in lsvFiles, triggers download if file not local.
    ''' </summary>
    Private Sub AutoPlayAudioAttachments()
        Try
            ' Only for announcements
            If Not IsAnnouncement() Then Return
            ' Check the setting
            If Not PLUGIN_HOST.GetAutoPlayAnnouncement() Then Return
            ' Don't restart if already playing
            If _usingDirectShow OrElse _usingNAudio Then Return
            ' Returns early once a queue has been built, so showing the form again does not
            ' rebuild it; an empty queue lets a later call try again.
            If _audioQueue IsNot Nothing AndAlso _audioQueue.Count > 0 Then Return

            ' Compared against a lowercased extension, so ".MP3" also matches; several video
            ' containers are included and play for their audio.
            Dim audioExts() As String = {".mp3", ".wav", ".m4a", ".aac", ".wma", ".flac", ".mp4", ".mkv", ".mov"}
            _audioQueue = New List(Of String)

            For Each itm As ListViewItem In lsvFiles.Items
                ' Get both tag path and extension
                Dim tagPath As String = If(itm.Tag IsNot Nothing, itm.Tag.ToString(), String.Empty)
                Dim name As String = If(Not String.IsNullOrEmpty(itm.Name), itm.Name, String.Empty)
                ' The extension comes from the item's Tag path when it has one, otherwise from its
                ' Name; for example, a Tag of "C:\x\a.MP3" gives ".mp3".
                Dim ext As String = If(Not String.IsNullOrEmpty(tagPath), tagPath, name)
                If String.IsNullOrEmpty(ext) Then Continue For
                ext = Path.GetExtension(ext).ToLower()

                ' Check if audio format
                If Array.IndexOf(audioExts, ext) < 0 Then Continue For

                ' Check if file exists locally
                Dim localPath As String = tagPath
                ' When the stored path is gone, the same file name is tried inside the folder held
                ' in lsvFiles.Tag; for example, "D:\old\a.wav" with folder "C:\recv" becomes
                ' "C:\recv\a.wav".
                If Not String.IsNullOrEmpty(localPath) AndAlso Not System.IO.File.Exists(localPath) Then
                    Dim fileFolder As String = If(lsvFiles.Tag IsNot Nothing, lsvFiles.Tag.ToString(), "")
                    If Not String.IsNullOrEmpty(fileFolder) Then
                        Dim composedPath As String = Path.Combine(fileFolder, Path.GetFileName(localPath))
                        If System.IO.File.Exists(composedPath) Then localPath = composedPath
                    End If
                End If

                ' File already local? Add to queue
                If Not String.IsNullOrEmpty(localPath) AndAlso System.IO.File.Exists(localPath) Then
                    _audioQueue.Add(localPath)
                Else
                    ' Not local - request download (original filename)
                    If Not String.IsNullOrEmpty(name) Then
                        ' Duplicate requests are detected by the GetOrgFileName form of the name,
                        ' but the request itself sends the raw item name; a failure here skips
                        ' only this item.
                        Try
                            If _downloadList Is Nothing Then _downloadList = New List(Of String)
                            Dim orgName As String = GetOrgFileName(name)
                            If Not _downloadList.Contains(orgName) Then
                                _downloadList.Add(orgName)
                                SendDownloadFileRequest(name)
                            End If
                        Catch
                        End Try
                    End If
                End If
            Next

            ' Nothing playable on disk yet; the queue stays empty, so the early return above won't
            ' block a later attempt.
            If _audioQueue.Count = 0 Then Return

            ' Start playback
            _audioCurrentIndex = 0
            PlayAudioAtIndex(0)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by every instance, so at most one form's timer advances a queue at a time.
    ''' </summary>
    Private Shared _currentlyPlayingInstance As frmMailDisplay

    ''' <summary>
    ''' Play the audio file at the specified index in the queue.
    ''' Stops any currently playing audio first.
    ''' </summary>
    Private Sub PlayAudioAtIndex(ByVal index As Integer)
        Try
            ' Stop ALL other playing instances before starting this one
            If _currentlyPlayingInstance IsNot Nothing AndAlso _currentlyPlayingInstance IsNot Me Then
                _currentlyPlayingInstance.StopAudioPlayback()
            End If
            _currentlyPlayingInstance = Me

            ' Releases this form's previous backend too, so switching tracks never leaves the old
            ' track running.
            CleanupDirectShow()
            CleanupNAudio()

            ' An out-of-range index ends playback completely, including resetting the button row.
            If _audioQueue Is Nothing OrElse index < 0 OrElse index >= _audioQueue.Count Then
                StopAudioPlayback()
                Return
            End If

            Dim filePath As String = _audioQueue(index)
            If Not System.IO.File.Exists(filePath) Then
                Common.Func.LogData("Audio file not found on disk: " & filePath)
                StopAudioPlayback()
                Return
            End If

            Common.Func.LogData("PlayAudio[" & index & "]: " & filePath)

            ' Try DirectShow first, then fall back to NAudio if DirectShow fails
            If Not TryPlayWithDirectShow(filePath, index) Then
                If Not TryPlayWithNAudio(filePath, index) Then StopAudioPlayback()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stops the graph before dropping its interfaces, then FinalReleaseComObject releases the
    ''' graph object; every step is wrapped so cleanup itself never throws.
    ''' </summary>
    Private Sub CleanupDirectShow()
        If _dsGraph IsNot Nothing Then
            If _dsControl IsNot Nothing Then
                Try : _dsControl.Stop() : Catch : End Try
            End If
            _dsControl = Nothing
            _dsEvent = Nothing
            Try
                Marshal.FinalReleaseComObject(_dsGraph)
            Catch
            End Try
            _dsGraph = Nothing
        End If
        _usingDirectShow = False
    End Sub

    ''' <summary>
    ''' The output is stopped and disposed before the reader it pulls samples from is disposed.
    ''' </summary>
    Private Sub CleanupNAudio()
        If _nAudioOutput IsNot Nothing Then
            Try : _nAudioOutput.Stop() : Catch : End Try
            Try : _nAudioOutput.Dispose() : Catch : End Try
            _nAudioOutput = Nothing
        End If
        If _nAudioReader IsNot Nothing Then
            Try : _nAudioReader.Dispose() : Catch : End Try
            _nAudioReader = Nothing
        End If
        _usingNAudio = False
    End Sub


    Private Function TryPlayWithNAudio(ByVal filePath As String, ByVal index As Integer) As Boolean
        Try
            ' MediaFoundationReader decodes the file and WaveOutEvent plays it; Init must come
            ' before Play. Any failure disposes whatever was created and returns False so the
            ' caller can stop.
            _nAudioReader = New MediaFoundationReader(filePath)
            _nAudioOutput = New WaveOutEvent()
            _nAudioOutput.Init(_nAudioReader)
            _nAudioOutput.Play()
            _usingNAudio = True
            ShowPlayingStatus(index + 1, _audioQueue.Count)
            StartAudioTimer()
            Return True
        Catch ex As Exception
            Common.Func.LogData("NAudio failed: " & ex.Message)
            CleanupNAudio()
            Return False
        End Try
    End Function

    Private Function TryPlayWithDirectShow(ByVal filePath As String, ByVal index As Integer) As Boolean
        ' Records the last stage reached, so the log shows where the COM setup failed together
        ' with the HRESULT as eight hex digits.
        Dim step_ As String = "init"
        Try
            step_ = "GetTypeFromCLSID"
            ' With throwOnError set to False, this returns Nothing instead of throwing when the
            ' class is not registered.
            Dim t As Type = Type.GetTypeFromCLSID(New Guid("E436EBB3-524F-11CE-9F53-0020AF0BA770"), False)
            If t Is Nothing Then
                Common.Func.LogData("DS: quartz.dll FilterGraph not registered")
                Return False
            End If
            step_ = "CreateInstance"
            _dsGraph = Activator.CreateInstance(t)
            step_ = "CastToIMediaControl"
            ' A DirectCast on a COM object asks it for that interface; if it is refused, the cast
            ' throws and the catch below cleans up.
            _dsControl = DirectCast(_dsGraph, IDirectShowMediaControl)
            step_ = "RenderFile"
            _dsControl.RenderFile(filePath)
            ' Ensure no video window appears with auto play
            Try
                ' Hiding the video window is best effort; if the graph refuses this interface or
                ' the setting fails, the error is ignored and audio still plays.
                Dim vw As IDirectShowVideoWindow = DirectCast(_dsGraph, IDirectShowVideoWindow)
                vw.AutoShow = 0
                vw.Visible = 0
            Catch : End Try
            step_ = "CastToIMediaEvent"
            _dsEvent = DirectCast(_dsGraph, IDirectShowMediaEvent)
            step_ = "Run"
            ' Run returns at once; the timer started below detects when playback ends.
            _dsControl.Run()

            _usingDirectShow = True
            ShowPlayingStatus(index + 1, _audioQueue.Count)
            StartAudioTimer()
            Return True
        Catch ex As Exception
            Common.Func.LogData("DS failed at [" & step_ & "]: " & ex.Message & " (0x" & Marshal.GetHRForException(ex).ToString("X8") & ")")
            CleanupDirectShow()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Setting _audioStopping first makes any pending Tick stop the timer; the queue and index are
    ''' kept so Play can restart the same track.
    ''' </summary>
    Private Sub StopAudioPlayback()
        Try
            _audioStopping = True
            If _audioTimer IsNot Nothing Then _audioTimer.Stop()
            CleanupDirectShow()
            CleanupNAudio()
            HidePlayingStatus()
            ' Ownership is cleared only if this form still holds it, so stopping a form that has
            ' already been replaced does not affect the new one.
            If _currentlyPlayingInstance Is Me Then _currentlyPlayingInstance = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub StartAudioTimer()
        If _audioTimer Is Nothing Then
            _audioTimer = New Timer()
            _audioTimer.Interval = 250
            ' The Tick handler is attached only when the timer is created, so repeated starts
            ' never add duplicate handlers.
            AddHandler _audioTimer.Tick, AddressOf AudioTimer_Tick
        End If
        _audioStopping = False
        _audioTimer.Start()
    End Sub

    Private Sub AudioTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Playback was stopped or never set up; the timer stops itself.
            If _audioStopping OrElse _audioQueue Is Nothing Then
                _audioTimer.Stop()
                Return
            End If
            Dim completed As Boolean = False
            If _usingDirectShow Then
                ' Check DirectShow event code (non-blocking with 0 timeout)
                If _dsGraph IsNot Nothing AndAlso _dsEvent IsNot Nothing Then
                    Try
                        Dim evCode As Integer = 0
                        ' A zero timeout makes this a non-blocking check; a normal return counts
                        ' as the track being finished, and an exception means it is still running.
                        _dsEvent.WaitForCompletion(0, evCode)
                        completed = True
                    Catch ex As COMException
                        ' Timeout or other error = not complete yet
                    Catch
                    End Try
                End If
            ElseIf _usingNAudio AndAlso _nAudioOutput IsNot Nothing Then
                ' NAudio reports Stopped when the reader runs out, which counts as the track being
                ' finished.
                If _nAudioOutput.PlaybackState = PlaybackState.Stopped Then completed = True
            End If
            If completed Then
                ' The timer stops before the next track starts; PlayAudioAtIndex restarts it. For
                ' example, with three tracks, finishing index 2 makes the index 3, which is not
                ' below 3, so playback stops.
                _audioTimer.Stop()
                _audioCurrentIndex += 1
                If _audioCurrentIndex < _audioQueue.Count Then
                    PlayAudioAtIndex(_audioCurrentIndex)
                Else
                    StopAudioPlayback()
                End If
            End If
        Catch ex As Exception
            ' After an unexpected error the timer stays stopped, so the queue no longer advances
            ' on its own.
            If _audioTimer IsNot Nothing Then _audioTimer.Stop()
            LogData(ex)
        End Try
    End Sub


    Private Sub ShowPlayingStatus(ByVal current As Integer, ByVal total As Integer)
        Try
            If pnlPlayingRow Is Nothing Then Return
            ' current is 1-based; for example, the second of three tracks shows "  Playing 2 of
            ' 3", and a single track shows "  Playing...".
            lblPlayingStatus.Text = If(total > 1,
                String.Format("  Playing {0} of {1}", current, total),
                "  Playing...")
            btnPlayAudio.Visible = False
            btnStopAudio.Visible = True
            btnPrevAudio.Visible = total > 1
            btnNextAudio.Visible = total > 1
            ApplyThemeToPlayingRow()
            ' The row's first appearance changes the layout, so the file panel and the top panel
            ' height are recalculated only then.
            If Not pnlPlayingRow.Visible Then
                pnlPlayingRow.Visible = True
                ResizeFileReceivedPanel()
                pnlTop.Height = GetPanelTopHeight(True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub HidePlayingStatus()
        Try
            If pnlPlayingRow Is Nothing Then Return
            ' Prev and Next stay visible after a stop when there are several tracks, so the user
            ' can still move through them; the row itself stays shown.
            Dim has As Boolean = _audioQueue IsNot Nothing AndAlso _audioQueue.Count > 1
            lblPlayingStatus.Text = ""
            btnPrevAudio.Visible = has
            btnStopAudio.Visible = False
            btnNextAudio.Visible = has
            btnPlayAudio.Visible = True
            ApplyThemeToPlayingRow()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Apply theme colors to the playing status label and the audio control buttons.
    ''' </summary>
    Private Sub ApplyThemeToPlayingRow()
        Try
            If pnlPlayingRow Is Nothing Then Return
            ' A background brightness of 0.5 or more counts as a light theme, which uses fixed
            ' grays; dark themes take the template's colors.
            Dim isLight As Boolean = Template.BACKGROUND_COLOR.GetBrightness() >= 0.5

            ' Use fore_color for label so it's visible in both light and dark themes
            If Not isLight Then
                lblPlayingStatus.ForeColor = Template.FORE_COLOR
            Else
                lblPlayingStatus.ForeColor = Color.FromArgb(60, 60, 60)
            End If

            ' Apply individual button color - in light themes use subtle light-gray for contrast
            Dim btnBg As Color
            Dim btnFg As Color
            Dim btnBorder As Color
            If Not isLight Then
                btnBg = Template.EDIT_BG_COLOR
                btnFg = Template.FORE_COLOR
                btnBorder = Template.EDIT_BORDER_COLOR
            Else
                btnBg = Color.FromArgb(230, 230, 230)  ' subtle light-gray
                btnFg = Color.FromArgb(60, 60, 60)
                btnBorder = Color.FromArgb(180, 180, 180)
            End If

            For Each btn As Button In {btnPrevAudio, btnStopAudio, btnNextAudio, btnPlayAudio}
                btn.BackColor = btnBg
                btn.ForeColor = btnFg
                btn.FlatAppearance.BorderColor = btnBorder
                btn.FlatAppearance.BorderSize = 1
                ' Invalidate is needed because the glyphs are drawn in the Paint handlers using
                ' ForeColor.
                btn.Invalidate()
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub btnStopAudio_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStopAudio.Click
        StopAudioPlayback()
    End Sub

    Private Sub btnPlayAudio_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPlayAudio.Click
        Try
            If _audioQueue Is Nothing OrElse _audioQueue.Count = 0 Then Return
            ' Resumes at the current index when it is valid, otherwise at the first track; the
            ' track always starts from its beginning.
            PlayAudioAtIndex(If(_audioCurrentIndex >= 0 AndAlso _audioCurrentIndex < _audioQueue.Count, _audioCurrentIndex, 0))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Draw the play icon as a filled triangle.
    ''' </summary>
    Private Sub btnPlayAudio_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles btnPlayAudio.Paint
        Dim btn As Button = CType(sender, Button)
        ' The triangle is 5 px wide and 7 px tall around the button centre; on a 20x20 button its
        ' corners are (7.5,6.5), (12.5,10) and (7.5,13.5).
        Dim cx As Single = btn.Width / 2.0F
        Dim cy As Single = btn.Height / 2.0F
        ' Play triangle
        Dim points As PointF() = {
            New PointF(cx - 2.5F, cy - 3.5F),
            New PointF(cx + 2.5F, cy),
            New PointF(cx - 2.5F, cy + 3.5F)
        }
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Using brush As New SolidBrush(btn.ForeColor)
            e.Graphics.FillPolygon(brush, points)
        End Using
    End Sub

    Private Sub btnPrevAudio_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPrevAudio.Click
        Try
            If _audioQueue Is Nothing OrElse _audioQueue.Count = 0 Then Return
            ' Clamped at 0, so pressing Prev on the first track restarts it.
            _audioCurrentIndex = Math.Max(0, _audioCurrentIndex - 1)
            PlayAudioAtIndex(_audioCurrentIndex)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub btnNextAudio_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnNextAudio.Click
        Try
            If _audioQueue Is Nothing OrElse _audioQueue.Count = 0 Then Return
            ' Next on the last track stops playback instead of wrapping to the start.
            Dim nextIdx As Integer = _audioCurrentIndex + 1
            If nextIdx < _audioQueue.Count Then
                _audioCurrentIndex = nextIdx
                PlayAudioAtIndex(_audioCurrentIndex)
            Else
                StopAudioPlayback()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Draw the previous audio track icon as a left-pointing chevron.
    ''' </summary>
    Private Sub btnPrevAudio_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles btnPrevAudio.Paint
        DrawNavChevron(e.Graphics, CType(sender, Button), False)
    End Sub

    ''' <summary>
    ''' Draw the next audio track icon as a right-pointing chevron.
    ''' </summary>
    Private Sub btnNextAudio_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles btnNextAudio.Paint
        DrawNavChevron(e.Graphics, CType(sender, Button), True)
    End Sub

    Private Sub btnStopAudio_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles btnStopAudio.Paint
        Dim btn As Button = CType(sender, Button)
        Dim cx As Single = btn.Width / 2.0F
        Dim cy As Single = btn.Height / 2.0F
        Using brush As New SolidBrush(btn.ForeColor)
            ' A filled 4x4 square centred on the button.
            e.Graphics.FillRectangle(brush, cx - 2.0F, cy - 2.0F, 4.0F, 4.0F)
        End Using
    End Sub

    ''' <summary>
    ''' Uses the same 5x7 geometry as the play triangle, drawn as an open two-segment line with a
    ''' 1.5 px pen; pointRight selects which side the tip is on.
    ''' </summary>
    Private Sub DrawNavChevron(ByVal g As Graphics, ByVal btn As Button, ByVal pointRight As Boolean)
        g.SmoothingMode = SmoothingMode.AntiAlias
        Dim cx As Single = btn.Width / 2.0F
        Dim cy As Single = btn.Height / 2.0F
        Dim w As Single = 2.5F
        Dim h As Single = 3.5F
        Dim points As PointF()
        If pointRight Then
            points = {
                New PointF(cx - w, cy - h),
                New PointF(cx + w, cy),
                New PointF(cx - w, cy + h)
            }
        Else
            points = {
                New PointF(cx + w, cy - h),
                New PointF(cx - w, cy),
                New PointF(cx + w, cy + h)
            }
        End If
        Using pen As New Pen(btn.ForeColor, 1.5F)
            g.DrawLines(pen, points)
        End Using
    End Sub

#End Region

#Region " New Announcement "
    Private Function IsNewAnnouncement() As Boolean
        ' A new announcement is recognised only by the form caption being exactly "New
        ' Announcement".
        Return Text.Equals("New Announcement")
    End Function
    Private Function IsAnnouncement() As Boolean
        ' Calls Equals on Tag itself, so Tag must be set before this runs; IsStackedAnnouncement
        ' compares the other way round and returns False when the Tag is missing.
        Return Me.Tag.Equals("A")
    End Function
    Private Sub SetBodyHeight()
        Try
            If webrMail.Document Is Nothing Then Return
            Dim valx As Integer
            ' Asks the page's getcontentheight script for its height; a missing or non-numeric
            ' result parses as 0, and the return below leaves BodyHeight unchanged.
            Integer.TryParse(Convert.ToString(webrMail.Document.InvokeScript("getcontentheight")), valx)
            If valx <= 0 Then Return
            ' Form height minus browser height gives the space taken by everything around the
            ' browser, and the content height is added to it; for example, 400 - 300 + 520 = 620,
            ' never less than MinimumSize.Height.
            BodyHeight = Math.Max(MinimumSize.Height, Me.Height - webrMail.Height + valx)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Flag value passed with SetWindowPos below; the position arguments there are all zero.
    ''' </summary>
    Private Const SWP_RESIZE_ONLY As UInt32 = &H16
    <DllImport("user32.dll")>
    Private Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal x As Int32, ByVal y As Int32, ByVal cx As Int32, ByVal cy As Int32, ByVal uFlags As UInt32) As Boolean
    End Function
    Protected Overrides Sub SetBoundsCore(x As Integer, y As Integer, width As Integer, height As Integer, specified As BoundsSpecified)
        MyBase.SetBoundsCore(x, y, width, height, specified)
        Try
            ' Me.Height is read after the base call, so when the requested height ends up larger
            ' than what the base call applied to a stacked child announcement, the size is pushed
            ' to the window directly.
            If height > Me.Height AndAlso Not TopLevel AndAlso IsHandleCreated AndAlso IsStackedAnnouncement() Then SetWindowPos(Me.Handle, IntPtr.Zero, 0, 0, Me.Width, height, SWP_RESIZE_ONLY)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub webrMail_SizeChanged(sender As Object, e As EventArgs) Handles webrMail.SizeChanged
        ' Browser resizes can change the content height, so a new fit is queued.
        QueueMergedAnnouncementFit()
    End Sub
    Private Sub frmMailDisplay_StackStateChanged(sender As Object, e As EventArgs) Handles Me.HandleCreated, Me.VisibleChanged, Me.ParentChanged
        ' Creating the handle, changing visibility or moving to another parent can make the form
        ' stacked or not, so a fit is queued.
        QueueMergedAnnouncementFit()
    End Sub
    Private Function IsStackedAnnouncement() As Boolean
        If Not "A".Equals(Tag) Then Return False
        ' Stacked means an announcement that is a child control docked to the top and meets the
        ' merge conditions.
        Return (Not TopLevel) AndAlso Dock = DockStyle.Top AndAlso IsValidMergeAnnouncement()
    End Function
    ''' <summary>
    ''' Merges repeated requests into a single deferred fit until that fit runs.
    ''' </summary>
    Private _mergeFitQueued As Boolean
    Private Sub QueueMergedAnnouncementFit()

        Try
            ' BeginInvoke needs a window handle, so requests made before the handle exists are
            ' dropped.
            If _mergeFitQueued OrElse IsDisposed OrElse Not IsHandleCreated Then Return
            If Not Visible OrElse Not IsStackedAnnouncement() Then Return
            _mergeFitQueued = True
            BeginInvoke(New MethodInvoker(AddressOf FitMergedAnnouncementHeight))

        Catch ex As Exception
            ' Cleared if BeginInvoke fails, so later requests are not blocked forever.
            _mergeFitQueued = False
            LogData(ex)
        End Try
    End Sub


    Private Sub FitMergedAnnouncementHeight()
        Try
            ' Cleared first so resizes caused by this fit can queue another; the conditions are
            ' checked again because they may have changed while the call was waiting.
            _mergeFitQueued = False
            If IsDisposed OrElse Not Visible OrElse Not IsStackedAnnouncement() Then Return
            If webrMail.Document Is Nothing OrElse webrMail.Width <= 0 Then Return
            SetBodyHeight()
            ' Assigning only when the heights differ lets the SizeChanged, queue and fit cycle
            ' settle once they match.
            If BodyHeight > 0 AndAlso Height <> BodyHeight Then Height = BodyHeight
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function IsValidMergeAnnouncement() As Boolean
        ' Requires an existing announcement (not a new one) and the host's group-announcement and
        ' default-view settings both on.
        If IsAnnouncement() AndAlso Not IsNewAnnouncement() AndAlso _host.GetGroupAnnouncement() AndAlso _host.GetDefaultView() Then Return True
        Return False
    End Function
    Private Sub frmMailDisplay_AfterShown() Handles Me.AfterShown
        Try
            ToggleHeaderControls()

            ' Resize file received panel after form is fully shown
            If lsvFiles IsNot Nothing AndAlso lsvFiles.Items.Count > 0 Then
                Try
                    ' Deferred so the layout is complete before the panels are measured; autoplay
                    ' is therefore only reached when the file list has items, and errors here are
                    ' swallowed.
                    BeginInvoke(New MethodInvoker(Sub()
                        Try
                            If IsDisposed Then Return
                            ResizeFileReceivedPanel()
                            pnlTop.Height = GetPanelTopHeight(True)

                            ' Auto-play audio announcements if setting is ON
                            AutoPlayAudioAttachments()
                        Catch
                        End Try
                    End Sub))
                Catch
                End Try
            End If

            ' Stacked forms are fitted exactly and can shrink as well as grow; other
            ' merge-eligible forms only grow to BodyHeight.
            If IsValidMergeAnnouncement() Then
                If IsStackedAnnouncement() Then
                    FitMergedAnnouncementHeight()
                Else
                    SetBodyHeight()
                    If Height < BodyHeight Then Height = BodyHeight
                End If
            End If
            If FLPanelUsers IsNot Nothing AndAlso FLPanelUsers.Controls.Count > 0 Then
                ' Defer AdjustMailSpace until the form has finished showing
                Try
                    ' Deferred for the same reason, so AdjustMailSpace runs after the form has
                    ' finished showing.
                    BeginInvoke(New MethodInvoker(Sub()
                        Try
                            If IsDisposed Then Return
                            AdjustMailSpace()
                        Catch
                        End Try
                    End Sub))
                Catch
                End Try
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Simple data holder; the constructor gives the string properties non-null defaults, and Rank
    ''' starts at 0.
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
    ''' Menu item whose Tag holds the value and whose Click runs the handler passed in; its colours
    ''' are fixed white and black regardless of the theme.
    ''' </summary>
    Public Class DynamicToolStripMenuItem
        Inherits ToolStripMenuItem

        Public instantsend As String

        Public Sub New(ByVal value As String, ByVal text As String, ByVal instant As String, ByVal handler As EventHandler)
            ' text must not be Nothing, since Equals is called on it; the localized Settings entry
            ' shows its text alone, and others show the value in brackets, for example "Reply
            ' (5)".
            If text.Equals(ModCommon.ChangeLanguageForText("Settings")) Then
                Me.Text = text
            Else
                Me.Text = text & " (" & value & ")"
            End If
            Me.Visible = True
            Me.Tag = value
            Me.BackColor = Color.White
            Me.ForeColor = Color.Black
            ' Stored as is for callers to read back; this class does not use it.
            instantsend = instant
            AddHandler Me.Click, handler
        End Sub
    End Class
End Class
