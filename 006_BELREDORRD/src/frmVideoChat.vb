' Shows a live video call in a borderless form: the remote user's camera frames fill the
' background, the local camera fills a movable inset, and a title bar carries mute and end-call
' buttons. The TeamTalk client's video capture event drives ttclient_OnUserVideoFrame, which swaps
' each user's current frame and bitmap and triggers a repaint; OnPaintBackground and picown_Paint
' then draw those bitmaps. Mute state lives in picMute.Tag ("S" means muted) and is mirrored into
' the shared MUTE_MIC. Closing takes two passes: the first close is cancelled while an unsubscribe
' command is sent, and the window really closes once that command completes. The form can sit
' embedded in another window or be detached as its own top-level window.
Imports BearWare
Imports System.Runtime.InteropServices

Public Class frmVideoChat
    Inherits ProportionateResize


    Private nuser As BELREDOR.User.UserInfo
    Private ttclient As TeamTalkBase
    Private userid As Integer
    ''' <summary>
    ''' Latest local camera frame, filled by the capture callback for user id 0 and drawn in the
    ''' inset or, when no remote frame exists, as the background.
    ''' </summary>
    Private ownbmp As Bitmap
    Private bmp As Bitmap
    Dim photo As Image
    Dim isownvideo As Boolean = False
    ''' <summary>
    ''' Zero means no unsubscribe has been sent yet; FormClosing cancels the close only while it is
    ''' zero.
    ''' </summary>
    Private unsubscribe_cmdid As Integer = 0
    Private mute As Boolean
    Public Event DetachVideo()
    Public Event OpenVideoPopup(ByVal mute As String)
    Public Event CloseVideoPopup(ByVal str As Boolean)
    Public Event ChangeMuteMicvideo(ByVal mute As String)
    Public Event MuteMic(ByVal muted As Boolean)
    Public Event MuteMicIcon(ByVal muted As Boolean, ByVal chat As Boolean)
    Public frm As frmVideoIcon
    Dim _close As Boolean = False
    Protected Const HWND_TOPMOST = -1
    Protected Const SW_SHOW = 5
    ''' <summary>
    ''' Together with SWP_NOMOVE, makes SetWindowPos change only the z-order and keep the current
    ''' position and size.
    ''' </summary>
    Protected Const SWP_NOSIZE As UInteger = &H1
    Protected Const SWP_NOMOVE As UInteger = &H2
    ''' <summary>
    ''' Position recorded on the first MouseEnter while embedded; the Move handler snaps back to it,
    ''' and 0 means not recorded yet.
    ''' </summary>
    Dim _left As Integer = 0
    Dim _top As Integer = 0

    Dim xpopup As Integer = 0
    Dim ypopup As Integer = 0
    Private startsize As Size
    Dim isMouseDown As Boolean = False
    Dim isDragging As Boolean = True
    ''' <summary>
    ''' Stays True until Load finishes, so the Resize handler does not move the inset during initial
    ''' layout.
    ''' </summary>
    Private isloading As Boolean = True
    Private WM_NCHITTEST As Integer = &H84
    Private HTCLIENT As Integer = 1
    Private HTCAPTION As Integer = 2
    Dim currentX As Integer = 0
    Dim currentY As Integer = 0
    ''' <summary>
    ''' Holds the one frame per user id that backs the current bitmap; each is released before the
    ''' next frame is acquired and all are released on close.
    ''' </summary>
    Dim videoframes As New Dictionary(Of Integer, BearWare.VideoFrame)
    Dim ownvideoframes As New Dictionary(Of Integer, BearWare.VideoFrame)

    <DllImport("user32.dll", EntryPoint:="ShowWindow")> _
    Protected Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal flags As Integer) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="SetWindowPos")> _
    Protected Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' Sets up the dimmed button images and the unmuted state, sets the title, uses the peer's
    ''' large photo as a placeholder background, and subscribes to video capture events; any failure
    ''' is logged and the form stays partly set up.
    ''' </summary>
    Public Sub New(ByVal tt As TeamTalkBase, ByVal userid As Integer, ByVal toname As String)
        Try
            Me.ttclient = tt

            Me.userid = userid
            Me.InitializeComponent()
            Me.CenterToScreen()
            Me.SetStyle(System.Windows.Forms.ControlStyles.OptimizedDoubleBuffer, True)
            picMute.Image = ChangeOpacity(My.Resources.mic_on_22, 0.5)
            picEndCall.Image = ChangeOpacity(My.Resources.end_video_call_22, 0.5)
            picMute.Tag = String.Empty
            MUTE_MIC = ""
            Dim stu As BearWare.User
            ' A user id of 0 or a user unknown to the client gives the "Local Video Call" title.
            If (userid > 0) AndAlso ttclient.GetUser(userid, stu) Then
                Me.Text = String.Format("{0} - " + ChangeLanguageForText("Video Call"), toname)
                lblTitle.Text = String.Format("{0} - " + ChangeLanguageForText("Video Call"), toname)
            Else
                Me.Text = "Local Video Call"
                lblTitle.Text = "Local Video Call"
            End If
            Dim tmpuser2 As BearWare.User
            ttclient.GetUser(userid, tmpuser2)

            ' The profile photo is found by the TeamTalk nickname, so it is only shown when the
            ' nickname matches a known user.
            nuser = BELREDOR.User.UserServices.GetUserByName(tmpuser2.szNickname)
            If nuser IsNot Nothing Then
                photo = BELREDOR.User.UserServices.GetUserBigPhoto(nuser.UserId, nuser.UserStatus, True, True)
                Me.BackgroundImage = photo
            End If
            mnuDetachWindow.Text = ChangeLanguageForText("Detach Window")
            Me.ControlBox = False
            pnlTitlebar.BackColor = Color.White
            lblTitle.ForeColor = Color.Black
            ' The window text is cleared because the form has no border; lblTitle keeps the
            ' visible title.
            Me.Text = ""
            Me.FormBorderStyle = FormBorderStyle.None
            ' Removed again in FormClosing, on both branches.
            AddHandler ttclient.OnUserVideoCapture, AddressOf Me.ttclient_OnUserVideoFrame
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Replaces normal background painting with the remote frame, or the own frame when no remote
    ''' frame exists, so the photo background only shows before any frame arrives. The image starts
    ''' 20 pixels down but keeps the full client size, so its bottom 20 pixels fall outside the
    ''' client area.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        Try
            If Me.bmp IsNot Nothing Then
                e.Graphics.DrawImage(bmp, 0, 20, Me.ClientRectangle.Width, Me.ClientRectangle.Height)
            ElseIf Me.ownbmp IsNot Nothing Then
                e.Graphics.DrawImage(ownbmp, 0, 20, Me.ClientRectangle.Width, Me.ClientRectangle.Height)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub frmVideoChat_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Try
            Dim isTopLevel As Boolean = Me.TopLevel
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Toggles mute like picMute_Click but raises MuteMicIcon with chat set to False instead of
    ''' MuteMic.
    ''' </summary>
    Public Sub OnMuteMic()
        Try
            ' Tag is an Object; the constructor sets it to an empty string, which means unmuted.
            If picMute.Tag.Equals("") Then
                RaiseEvent MuteMicIcon(True, False)
                picMute.Image = ChangeOpacity(My.Resources.mic_off_22, 0.5)
                picMute.Tag = "S"
                MUTE_MIC = "S"
            Else
                picMute.Image = ChangeOpacity(My.Resources.mic_on_22, 0.5)
                RaiseEvent MuteMicIcon(False, False)
                picMute.Tag = String.Empty
                MUTE_MIC = ""
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Private Sub OnShowVideoCall()
        Try
            If Me.WindowState = FormWindowState.Minimized Then
                Me.WindowState = FormWindowState.Normal
            End If
            ' HWND_TOPMOST keeps the window above non-topmost windows, and the flags leave its
            ' position and size unchanged.
            SetWindowPos(Me.Handle, HWND_TOPMOST, Me.Left, Me.Top, Me.Width, Me.Height, SWP_NOMOVE Or SWP_NOSIZE)
            ShowWindow(Me.Handle, SW_SHOW)
            Me.BringToFront()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Private Sub OnEndVideoCall()
        Try
            Me.Close()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub frmVideoChat_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        Try
            Dim isTopLevel As Boolean = Me.TopLevel
            If Not isTopLevel Then
                Exit Sub
            End If
            If picMute.Tag = "S" Then
                mute = True
            Else
                mute = False
            End If

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Sets the mute state from a flag instead of toggling it, and reports it through
    ''' ChangeMuteMicvideo whether or not it changed.
    ''' </summary>
    Public Sub ChangeMuteIcon(ByVal st As Boolean)
        Try
            If picMute.Tag Is Nothing Then
                picMute.Tag = String.Empty
            End If
            If st Then
                picMute.Image = ChangeOpacity(My.Resources.mic_off_22, 0.5)
                picMute.Tag = "S"
                MUTE_MIC = "S"
            Else
                picMute.Image = ChangeOpacity(My.Resources.mic_on_22, 0.5)
                picMute.Tag = String.Empty
                MUTE_MIC = ""
            End If
            ' The event takes a String, so the Boolean is passed as its text form.
            RaiseEvent ChangeMuteMicvideo(st)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Final cleanup after the close was allowed: disposes both bitmaps, returns every held frame
    ''' to the client and closes the companion icon form.
    ''' </summary>
    Private Sub frmVideoChat_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            ControlMoverOrResizer.isresized = False
            _close = True
            RemoveHandler ttclient.OnCmdProcessing, AddressOf Me.ttclient_OnCmdProcessing
            If Me.bmp IsNot Nothing Then
                Me.bmp.Dispose()
                Me.bmp = Nothing
            End If
            If Me.ownbmp IsNot Nothing Then
                Me.ownbmp.Dispose()
                Me.ownbmp = Nothing
            End If
            ' Frames come from AcquireUserVideoCaptureFrame and are handed back with
            ' ReleaseUserVideoCaptureFrame before the dictionaries are cleared.
            For Each vf As BearWare.VideoFrame In Me.videoframes.Values
                Me.ttclient.ReleaseUserVideoCaptureFrame(vf)
            Next
            Me.videoframes.Clear()
            For Each vf As BearWare.VideoFrame In Me.ownvideoframes.Values
                Me.ttclient.ReleaseUserVideoCaptureFrame(vf)
            Next
            Me.ownvideoframes.Clear()
            If frm IsNot Nothing Then
                frm.Close()
                frm = Nothing
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

    End Sub

    ''' <summary>
    ''' First close with a remote user: cancel it and start the unsubscribe, and
    ''' ttclient_OnCmdProcessing closes again once the server completes it. By then
    ''' unsubscribe_cmdid is non-zero, so the second close goes through. A local call (user id 0)
    ''' closes at once.
    ''' </summary>
    Private Sub frmVideoChat_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        Try
            If (userid > 0) AndAlso unsubscribe_cmdid = 0 Then
                RemoveHandler ttclient.OnUserVideoCapture, AddressOf Me.ttclient_OnUserVideoFrame
                CloseVideoChatWindow(False)
                e.Cancel = True
            Else
                RemoveHandler ttclient.OnUserVideoCapture, AddressOf Me.ttclient_OnUserVideoFrame
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Redraws the image through a color matrix that scales only the alpha channel, so 0.5 turns a
    ''' fully opaque pixel (alpha 255) into about 127. On an exception the error is logged and the
    ''' function returns Nothing.
    ''' </summary>
    Public Function ChangeOpacity(ByVal img As Image, ByVal opacityvalue As Single) As Bitmap
        Try
            Dim bmp As New Bitmap(img.Width, img.Height)
            Using graphics__1 As Graphics = Graphics.FromImage(bmp)
                Dim colormatrix As New Imaging.ColorMatrix()
                colormatrix.Matrix33 = opacityvalue
                Using imgAttribute As New Imaging.ImageAttributes()
                    imgAttribute.SetColorMatrix(colormatrix, Imaging.ColorMatrixFlag.[Default], Imaging.ColorAdjustType.Bitmap)
                    graphics__1.DrawImage(img, New Rectangle(0, 0, bmp.Width, bmp.Height), 0, 0, img.Width, img.Height, GraphicsUnit.Pixel, imgAttribute)
                End Using
            End Using
            Return bmp
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function
    ''' <summary>
    ''' Runs for every captured frame of any user: frames for id 0 update the own inset, frames for
    ''' the called user update the background, and frames for other users are ignored.
    ''' </summary>
    Private Sub ttclient_OnUserVideoFrame(ByVal nUserID As Integer, ByVal nFrameQueueSize As Integer)
        Try
            ' For an Integer, Nothing compares as 0, so this branch handles the user id 0 frames
            ' that the code treats as the own camera.
            If (nUserID = Nothing) Then
                If (Me.ownbmp IsNot Nothing) Then
                    Me.ownbmp.Dispose()
                    Me.ownbmp = Nothing
                End If
                Dim frame4 As BearWare.VideoFrame
                ' The previous frame for this id is released before a new one is acquired, so at
                ' most one frame per user is held.
                If Me.ownvideoframes.TryGetValue(nUserID, frame4) Then
                    Me.ttclient.ReleaseUserVideoCaptureFrame(frame4)
                    Me.ownvideoframes.Remove(nUserID)
                End If
                frame4 = Me.ttclient.AcquireUserVideoCaptureFrame(nUserID, Me.ownbmp)
                ' A positive buffer size means a frame was obtained; only then is it stored for
                ' later release and the inset repainted.
                If (frame4.nFrameBufferSize > 0) Then
                    isownvideo = True
                    Me.ownvideoframes.Add(nUserID, frame4)
                    picown.Invalidate()
                End If

            End If
            If Me.userid <> nUserID Then
                ' Until a remote frame exists, the inset is hidden and the whole form is
                ' repainted, so OnPaintBackground shows the own frame full size.
                If (bmp Is Nothing) AndAlso (nUserID = Nothing) Then
                    If picown.Visible Then
                        picown.Visible = False
                    End If
                    Invalidate()
                End If
                Return
            End If
            If (Me.bmp IsNot Nothing) Then
                Me.bmp.Dispose()
                Me.bmp = Nothing
            End If
            Dim frame2 As BearWare.VideoFrame
            If Me.videoframes.TryGetValue(nUserID, frame2) Then
                Me.ttclient.ReleaseUserVideoCaptureFrame(frame2)
                Me.videoframes.Remove(nUserID)
            End If
            ' The old bitmap is disposed first; the field is passed to the acquire call so it can
            ' receive the new frame's image.
            frame2 = Me.ttclient.AcquireUserVideoCaptureFrame(Me.userid, Me.bmp)
            If (frame2.nFrameBufferSize > 0) Then
                ' The inset only appears once remote video arrives and at least one own frame has
                ' been seen.
                If Not picown.Visible Then
                    If isownvideo Then
                        picown.Visible = True
                    End If
                End If
                Me.videoframes.Add(nUserID, frame2)
                Me.Invalidate()
            End If

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reacts only to the stored unsubscribe command; on completion it clears the shared video-chat
    ''' flag and closes the form for real.
    ''' </summary>
    Private Sub ttclient_OnCmdProcessing(ByVal nCmdID As Integer, ByVal bComplete As Boolean)
        If nCmdID = unsubscribe_cmdid Then
            If bComplete Then
                Videochataccess = False
                Me.Close()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Can be called from any thread: BeginInvoke queues the close on the form's UI thread and
    ''' returns at once.
    ''' </summary>
    Public Sub ThreadCloseVideoChatWindow(ByVal closedbysender As Boolean)
        Try
            Me.BeginInvoke(DirectCast(Sub()
                                          CloseVideoChatWindow(closedbysender)
                                      End Sub, MethodInvoker))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Sends the unsubscribe for the called user's video and records its command id so the
    ''' completion can be matched. With closedbysender the id is overwritten with 1 and the form
    ''' closes at once, without waiting for completion.
    ''' </summary>
    Public Sub CloseVideoChatWindow(ByVal closedbysender As Boolean)
        Try
            ' Removing first keeps the handler attached only once when this method runs more than
            ' once.
            RemoveHandler ttclient.OnCmdProcessing, AddressOf Me.ttclient_OnCmdProcessing
            AddHandler ttclient.OnCmdProcessing, AddressOf Me.ttclient_OnCmdProcessing
            Videochataccess = False
            ' Stays 0 when the user is unknown or has neither video capture subscription; the
            ' capture subscription is chosen over the intercept one when both are set.
            Dim sub_type As Subscription = 0
            Dim stu As BearWare.User
            If ttclient.GetUser(Me.userid, stu) Then
                If (stu.uLocalSubscriptions And Subscription.SUBSCRIBE_VIDEOCAPTURE) = Subscription.SUBSCRIBE_VIDEOCAPTURE Then
                    sub_type = Subscription.SUBSCRIBE_VIDEOCAPTURE
                ElseIf (stu.uLocalSubscriptions And Subscription.SUBSCRIBE_INTERCEPT_VIDEOCAPTURE) = Subscription.SUBSCRIBE_INTERCEPT_VIDEOCAPTURE Then
                    sub_type = Subscription.SUBSCRIBE_INTERCEPT_VIDEOCAPTURE
                End If
            End If

            Me.unsubscribe_cmdid = Me.ttclient.DoUnsubscribe(Me.userid, sub_type)
            If closedbysender Then
                unsubscribe_cmdid = 1
                Me.Close()
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

    End Sub
    ''' <summary>
    ''' The base procedure runs first so its hit-test result can be checked and replaced.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef message As Message)
        MyBase.WndProc(message)
        ' On the top-level form, a press anywhere in the client area is reported as a caption
        ' hit, so dragging the video moves the window.
        If message.Msg = Me.WM_NCHITTEST AndAlso Me.TopLevel AndAlso message.Result = CType(Me.HTCLIENT, IntPtr) Then
            message.Result = CType(Me.HTCAPTION, IntPtr)
        End If
    End Sub
    ''' <summary>
    ''' Only the embedded form opens the detach menu at the click point; the detached form returns
    ''' at once, since WndProc turns client clicks into window drags there.
    ''' </summary>
    Private Sub Me_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown

        Try
            Dim isTopLevel As Boolean = Me.TopLevel
            If isTopLevel Then
                Exit Sub
            End If
            mnuDetach.Show(sender, e.X, e.Y)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try


    End Sub

    Private Sub mnuDetachWindow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDetachWindow.Click
        RaiseEvent DetachVideo()
        detachwindow()
    End Sub
    ''' <summary>
    ''' Turns the embedded form into a resizable top-level tool window, at least 390 by 260, and
    ''' shows it centered.
    ''' </summary>
    Public Sub detachwindow()
        Try
            Me.FormBorderStyle = FormBorderStyle.SizableToolWindow
            Me.Parent = Nothing
            Me.Owner = Nothing

            Me.TopLevel = True
            Me.CenterToScreen()
            Me.Size = New Size(390, 260)
            Me.MinimumSize = New Size(390, 260)
            Panel1.Dock = DockStyle.None
            Me.Show()
            Me.BringToFront()

        Catch ex As Exception
            DebugLog.Write(ex)

        End Try

    End Sub
    ''' <summary>
    ''' Toggles the mute state kept in the tag, swaps the dimmed icon, mirrors it into MUTE_MIC and
    ''' raises MuteMic with the new state.
    ''' </summary>
    Private Sub picMute_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picMute.Click
        Try
            If picMute.Tag Is Nothing Then
                picMute.Tag = String.Empty
            End If
            If picMute.Tag.Equals("") Then
                RaiseEvent MuteMic(True)
                picMute.Image = ChangeOpacity(My.Resources.mic_off_22, 0.5)
                picMute.Tag = "S"
                MUTE_MIC = "S"
            Else
                picMute.Image = ChangeOpacity(My.Resources.mic_on_22, 0.5)
                RaiseEvent MuteMic(False)
                picMute.Tag = String.Empty
                MUTE_MIC = ""
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hovering shows the icon at full opacity, and leaving restores the half-transparent version.
    ''' </summary>
    Private Sub picEndCall_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picEndCall.MouseHover
        picEndCall.Image = My.Resources.end_video_call_22
    End Sub

    Private Sub picEndCall_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picEndCall.MouseLeave
        picEndCall.Image = ChangeOpacity(My.Resources.end_video_call_22, 0.5)
    End Sub

    ''' <summary>
    ''' Hover shows the full-opacity icon that matches the current mute state.
    ''' </summary>
    Private Sub picMute_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picMute.MouseHover
        If picMute.Tag IsNot Nothing AndAlso picMute.Tag.Equals("S") Then
            picMute.Image = My.Resources.mic_off_22
        Else
            picMute.Image = My.Resources.mic_on_22
        End If

    End Sub

    Private Sub picMute_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picMute.MouseLeave
        If picMute.Tag.Equals("S") Then
            picMute.Image = ChangeOpacity(My.Resources.mic_off_22, 0.5)
        Else
            picMute.Image = ChangeOpacity(My.Resources.mic_on_22, 0.5)
        End If
    End Sub

    Private Sub picEndCall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picEndCall.Click
        Me.Close()
    End Sub

    Private Sub frmVideoChat_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        e.Effect = DragDropEffects.None
    End Sub

    ''' <summary>
    ''' While embedded, any move away from the recorded left position is undone, pinning the form; a
    ''' recorded left of 0 counts as unrecorded, so a form at left 0 is never pinned.
    ''' </summary>
    Private Sub frmVideoChat_Move(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Move
        If Not Me.TopLevel Then
            If _left <> 0 AndAlso Me.Left <> _left Then
                Me.Left = _left
                Me.Top = _top
            End If
        End If
    End Sub

    ''' <summary>
    ''' Records the embedded position once, on the first MouseEnter, for the Move handler.
    ''' </summary>
    Private Sub frmVideoChat_MouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.MouseEnter
        Dim isTopLevel As Boolean = Me.TopLevel
        If Not isTopLevel Then
            If _left = 0 Then
                _left = Me.Left
                _top = Me.Top
            End If
        End If
    End Sub

    ''' <summary>
    ''' The inset stays hidden until ttclient_OnUserVideoFrame shows it. The popup event receives
    ''' the current tag, which is empty (unmuted) at this point.
    ''' </summary>
    Private Sub frmVideoChat_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            picown.Visible = False
            picown.BringToFront()
            ' Lets the user move the inset inside the form.
            ControlMoverOrResizer.Init(picown)
            RaiseEvent OpenVideoPopup(picMute.Tag)
            isloading = False
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the own frame scaled to the inset; with no frame it falls back to the base class
    ''' background painting, not this form's override, so the remote frame is not drawn into the
    ''' inset.
    ''' </summary>
    Private Sub picown_Paint(sender As Object, e As PaintEventArgs) Handles picown.Paint
        Try
            If Me.ownbmp IsNot Nothing Then
                e.Graphics.DrawImage(ownbmp, 0, 0, Me.picown.Width, Me.picown.Height)
                Return
            End If
            ' Calls the base class method directly with the inset's paint arguments.
            MyBase.OnPaintBackground(e)
        Catch ex As Exception
            DebugLog.Write(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Keeps the inset inside the form after a resize: an inset in the right half is kept 30 pixels
    ''' from the right edge, and one in the lower half 30 pixels from the bottom. Example: width
    ''' 400, inset 100 wide at left 250; 250 is past the middle (200), so it moves to 400 - 100 - 30
    ''' = 270.
    ''' </summary>
    Private Sub frmVideoChat_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Try
            If isloading Then
                Exit Sub
            End If

            If Me.Width > picown.Left + picown.Width - 30 Then
                If Not (picown.Left > Me.Width / 2) Then
                Else
                    picown.Left = Me.Width - picown.Width - 30
                End If
            End If

            ' An inset that started in the left half but now lies past the right edge is pulled
            ' back to the same 30-pixel margin.
            If picown.Left > Me.Width - 30 Then
                picown.Left = Me.Width - picown.Width - 30
            End If
            ' Example: height 260, inset 80 high at top 150; 260 > 150 + 80 - 30 and 150 > 130, so
            ' the top becomes 260 - 80 - 30 = 150.
            If Me.Height > (picown.Top + picown.Height - 30) Then
                If Not (picown.Top > Me.Height / 2) Then

                Else
                    picown.Top = Me.Height - picown.Height - 30
                End If
            End If
            ' A final guard uses a 50-pixel margin: a top past height - 50 moves to height - inset
            ' height - 50.
            If picown.Top > (Me.Height - 50) Then
                picown.Top = Me.Height - picown.Height - 50
            End If
            picown.BringToFront()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

End Class
