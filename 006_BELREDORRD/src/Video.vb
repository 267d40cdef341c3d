' Panel that shows one user's video, with that user's large photo as the backdrop. The constructor
' attaches to the client's OnUserVideoCapture event. Each event for the chosen user swaps in a
' newly acquired frame and bitmap, then invalidates picvideo, whose Paint handler stretches the
' bitmap over the control. CloseVideo detaches the frame handler. CloseVideoChatWindow sends an
' unsubscribe for whichever video subscription is active, and OnCmdProcessing watches for that
' command to complete.
Imports BearWare
Imports BELREDOR.User
Public Class Video : Inherits PanelEx

#Region "Global Variable"
    Dim nuser As UserInfo
    Dim ttclient As TeamTalkBase
    Dim userid As Integer
    Dim bmp As Bitmap
    Dim draw As Boolean = True
    Public Camera As Boolean = False

    Dim videowidth As Integer = 270
    Dim videoheight As Integer = 195
    Dim unsubscribe_cmdid As Integer = 0
    Dim local_bitmap As Bitmap = Nothing
    Dim stream_id As Integer = 0
#End Region

    Dim photo As Image
    ''' <summary>
    ''' Holds the frame currently acquired for each user so it can be released before the next one
    ''' is acquired.
    ''' </summary>
    Private videoframes As New Dictionary(Of Integer, VideoFrame)
    Public Sub New(tt As TeamTalkBase, userid As Integer, toname As String)
        Try
            Me.ttclient = tt : Me.userid = userid
            Dim user As BearWare.User = Nothing
            InitializeComponent()
            ttclient.GetUser(userid, user)
            Dim users As List(Of UserInfo) = UserServices.GetUserList.OrderBy(Function(u) u.Groupname).ThenBy(Function(u) u.Name).ToList
            lblName.Text = user.szNickname
            ' Looks up the local user record by nickname, falling back to toname when that finds
            ' nothing; the record supplies the photo.
            nuser = UserServices.GetUserByName(user.szNickname)
            AddHandler ttclient.OnUserVideoCapture, AddressOf ttclient_OnUserVideoFrame
            If nuser Is Nothing Then
                nuser = UserServices.GetUserByName(toname)
            End If
            photo = UserServices.GetUserBigPhoto(nuser.UserId, nuser.UserStatus, True, True)
            pnlVideo.BackgroundImage = photo
            picvideo.BackgroundImage = photo
            pnlVideo.Refresh()
            ' The stored size follows picvideo's actual layout rather than the initial 270 by 195.
            videowidth = picvideo.Width
            videoheight = picvideo.Height
            Me.Controls.Add(lblName)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub ttclient_OnUserVideoFrame(nUserID As Integer, nFrameQueueSize As Integer)
        Try
            If userid <> nUserID Then Exit Sub ' Draw only selected user frame

            ' The previous bitmap is disposed and the previous frame released before a new one is
            ' acquired, so at most one frame per user is held.
            If local_bitmap IsNot Nothing Then

                local_bitmap.Dispose()
                local_bitmap = Nothing
            End If
            Dim exist As BearWare.VideoFrame = Nothing
            If videoframes.TryGetValue(nUserID, exist) Then
                ttclient.ReleaseUserVideoCaptureFrame(exist)
                videoframes.Remove(nUserID)
            End If
            Camera = True
            Dim vid_bmp As Bitmap = Nothing
            exist = ttclient.AcquireUserVideoCaptureFrame(nUserID, vid_bmp)
            ' Only frames with data are kept; otherwise local_bitmap stays Nothing and the paint
            ' handler draws nothing over the photo.
            If exist.nFrameBufferSize > 0 Then
                local_bitmap = vid_bmp

                picvideo.Invalidate()
                videoframes.Add(nUserID, exist)
            End If

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub ttclient_OnCmdProcessing(nCmdID As Integer, bComplete As Boolean)
        ' Reacts only to the command recorded by CloseVideoChatWindow and detaches itself once
        ' that command completes.
        If nCmdID = unsubscribe_cmdid Then
            If bComplete Then
                RemoveHandler ttclient.OnCmdProcessing, AddressOf ttclient_OnCmdProcessing
                Videochataccess = False
            End If
        End If
    End Sub
    Public Sub CloseVideo()
        Try
            draw = False
            RemoveHandler ttclient.OnUserVideoCapture, AddressOf ttclient_OnUserVideoFrame
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Public Sub CloseVideoChatWindow(closedbysender As Boolean)
        Try
            ' Removing the handler before adding it keeps a single attachment when this method is
            ' called more than once.
            RemoveHandler ttclient.OnCmdProcessing, AddressOf ttclient_OnCmdProcessing
            AddHandler ttclient.OnCmdProcessing, AddressOf ttclient_OnCmdProcessing
            Videochataccess = False
            Dim user As BearWare.User = Nothing
            Dim eSubs As BearWare.Subscription = BearWare.Subscription.SUBSCRIBE_NONE
            If ttclient.GetUser(Me.userid, user) Then
                ' The flags are tested in order, so plain video capture wins when both are set;
                ' with neither set, SUBSCRIBE_NONE is passed.
                If (user.uLocalSubscriptions And BearWare.Subscription.SUBSCRIBE_VIDEOCAPTURE) = BearWare.Subscription.SUBSCRIBE_VIDEOCAPTURE Then
                    eSubs = BearWare.Subscription.SUBSCRIBE_VIDEOCAPTURE
                ElseIf (user.uLocalSubscriptions And BearWare.Subscription.SUBSCRIBE_INTERCEPT_VIDEOCAPTURE) = BearWare.Subscription.SUBSCRIBE_INTERCEPT_VIDEOCAPTURE Then
                    eSubs = BearWare.Subscription.SUBSCRIBE_INTERCEPT_VIDEOCAPTURE
                End If

            End If
            unsubscribe_cmdid = ttclient.DoUnsubscribe(userid, eSubs)
            If closedbysender Then
                ' When the sender closed the chat, the completion handler waits for command ID 1
                ' instead of the unsubscribe's ID.
                unsubscribe_cmdid = 1
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub picvideo_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles picvideo.Paint
        Try
            If local_bitmap IsNot Nothing Then
                ' Stretches the frame to the control's current size without keeping the aspect
                ' ratio.
                e.Graphics.DrawImage(local_bitmap, 0, 0, picvideo.Width, picvideo.Height)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
End Class
