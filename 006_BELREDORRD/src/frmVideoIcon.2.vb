' A small always-on-top toolbar form with call controls (mute, end call, end remote desktop, share
' cursor, voice chat), placed at the right edge of the primary screen's working area without
' taking focus. The constructor picks the window width and which picture boxes show from the video
' chat, voice chat and remote desktop flags, then places the window with SetWindowPos and
' ShowWindow. Click handlers swap icons, keep mute state in a picture box Tag ("S" for muted,
' empty for unmuted), copy it to ModRD.MUTE_MIC, and raise events for the owner to act on.
' ChangeRDIcon narrows the toolbar to one group of buttons once the call or the remote desktop
' session ends.
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Public Class frmVideoIcon

    Dim _chkey As String
    ''' <summary>
    ''' Working area of the primary screen, captured in the constructor and reused by
    ''' ChangeWindowTop.
    ''' </summary>
    Dim rScreen As Rectangle
    ''' <summary>
    ''' Passed as the insert-after handle so the window stays above all non-topmost windows.
    ''' </summary>
    Protected Const HWND_TOPMOST As Integer = -1
    ''' <summary>
    ''' Keeps SetWindowPos from activating the window, so focus stays with whatever the user was
    ''' working in.
    ''' </summary>
    Protected Const SWP_NOACTIVATE As Integer = &H10
    Protected Const SW_SHOWNOACTIVATE As Integer = 4
    ''' <summary>
    ''' Mode flags copied from the constructor; they choose which mute button MuteMicvideo drives
    ''' and which end event the close button raises.
    ''' </summary>
    Private voicechat As Boolean = False
    Private remotedesktop As Boolean = False
    Private videochat As Boolean = False
    ''' <summary>
    ''' Seeded from ModRD.ALLOW_CONTROL and flipped locally by the share-cursor button.
    ''' </summary>
    Dim allowcontrol As Boolean
    ''' <summary>
    ''' Sent with HT_CAPTION so a press on the title label acts like a press on a real caption bar.
    ''' </summary>
    Public Const WM_NCLBUTTONDOWN As Integer = 161
    Public Const HT_CAPTION As Integer = 2

    <DllImport("user32.dll", EntryPoint:="ShowWindow")>
    Protected Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal flags As Integer) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="SetWindowPos")>
    Protected Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As UInteger) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="ReleaseCapture")>
    Public Shared Function ReleaseCapture() As Boolean
    End Function

    ''' <summary>
    ''' hide=True drops the share-cursor and end-RD buttons (remote desktop over, call continues);
    ''' hide=False drops the close-video and mute buttons (call over, remote desktop continues).
    ''' </summary>
    Sub ChangeRDIcon(ByVal hide As Boolean, ByVal xpos As Integer, ByVal ypos As Integer)
        Try
            Dim wwr As Integer = WM_NCLBUTTONDOWN
            ' Width of the reduced toolbar, replacing the initial value.
            wwr = 92
            If hide Then
                picsharecursor.Visible = False
                picEndRD.Visible = False
            Else
                picclosevideo.Visible = False
                picMute.Visible = False
            End If
            ' Me.Handle on a disposed form raises ObjectDisposedException, so the move is skipped
            ' after Close.
            If Me.IsDisposed = False Then
                ' Moving right by 69 keeps the right edge nearly fixed: a 160-wide window at x
                ' ends at x+160, and the 92-wide one spans x+69 to x+161.
                SetWindowPos(Me.Handle, HWND_TOPMOST, xpos + 69, ypos, wwr, Me.Height, SWP_NOACTIVATE)
                ShowWindow(Me.Handle, SW_SHOWNOACTIVATE)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Sub New(ByVal chkey As String, ByVal mute As Boolean, Optional ByVal xpos As Integer = 0, Optional ByVal ypos As Integer = 0, Optional ByVal isvideochat As Boolean = False, Optional ByVal isvoicechat As Boolean = False, Optional ByVal isremotedesktop As Boolean = False, Optional ByVal voicechattag As String = "")
        Try
            InitializeComponent()
            ' Width by mode: 120 by default, 90 for video or voice chat alone, 136 for remote
            ' desktop alone, and 160 for remote desktop with video or voice chat.
            Dim wwr As Integer = 120
            If isvideochat = True Or isvoicechat = True Then
                wwr = 90
            End If

            allowcontrol = ModRD.ALLOW_CONTROL
            If allowcontrol = True Then
                picsharecursor.Image = My.Resources.cursor_blue
            End If

            ' With remote desktop, video chat uses picMute and picclosevideo, while voice chat
            ' uses picRDVoiceMute and picvoicechat instead.
            If isremotedesktop = True Then
                wwr = 136
                If isvideochat = True Then
                    wwr = 160
                    picRDVoiceMute.Visible = False
                    picvoicechat.Visible = False
                    picMute.Visible = True
                    picclosevideo.Visible = True
                ElseIf isvoicechat = True Then
                    wwr = 160
                    picRDVoiceMute.Visible = True
                    picvoicechat.Visible = True
                    picMute.Visible = False
                    picclosevideo.Visible = False
                Else
                    picRDVoiceMute.Visible = False
                    picMute.Visible = False
                    picclosevideo.Visible = False
                End If

            Else
                picRDVoiceMute.Visible = False
                picvoicechat.Visible = False
            End If
            voicechat = isvoicechat
            remotedesktop = isremotedesktop
            videochat = isvideochat


            ' GetWorkingArea leaves out the taskbar, so the toolbar docks beside it rather than
            ' under it.
            rScreen = Screen.GetWorkingArea(Screen.PrimaryScreen.Bounds)

            ' Sets the RD mute icon and the voice chat icon, and writes ModRD.MUTE_MIC, before the
            ' video mute button is updated.
            ChangeVoicechatImage(If(mute, "S", ""), voicechattag)
            If mute = True Then
                picMute.Image = My.Resources.micoff
                picMute.Tag = "S"
                ModRD.MUTE_MIC = "S"
            End If

            ' Both zero means no position was given: dock at the bottom-right corner, 54 pixels
            ' higher when ModRD.STATUS_POPUP leaves room for a status popup.
            If xpos = 0 AndAlso ypos = 0 Then
                Dim ht As Integer
                If ModRD.STATUS_POPUP Then
                    ht = rScreen.Height - Me.Height - 54
                Else
                    ht = rScreen.Height - Me.Height
                End If
                SetWindowPos(Me.Handle, HWND_TOPMOST, rScreen.Width - wwr, ht, wwr, Me.Height, SWP_NOACTIVATE)
                ShowWindow(Me.Handle, SW_SHOWNOACTIVATE)
            Else
                ' Only ypos is used; the window is still right-aligned whatever xpos holds.
                SetWindowPos(Me.Handle, HWND_TOPMOST, rScreen.Width - wwr, ypos, wwr, Me.Height, SWP_NOACTIVATE)
                ShowWindow(Me.Handle, SW_SHOWNOACTIVATE)
            End If

            _chkey = chkey
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Re-asserts topmost order at the bottom-right of the working area using Right and Bottom,
    ''' with no status popup offset and the current size.
    ''' </summary>
    Sub ChangeWindowTop()
        Try
            SetWindowPos(Me.Handle, HWND_TOPMOST, rScreen.Right - Me.Width, rScreen.Bottom - Me.Height, Me.Width, Me.Height, SWP_NOACTIVATE)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Private Sub frmVideoIcon_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
    End Sub
    ''' <summary>
    ''' Draws img onto a new bitmap with Matrix33 scaling alpha, so 0.7 turns a fully opaque pixel
    ''' (255) into about 178. The caller owns the returned bitmap; on failure Nothing is returned
    ''' and ends up as the picture box image.
    ''' </summary>
    Function ChangeOpacity(img As Image, opacityvalue As Single) As Bitmap

        Try
            Dim bmp As New Bitmap(img.Width, img.Height)
            Using graphic As Graphics = Graphics.FromImage(bmp)
                Dim colormatrix As New ColorMatrix()
                colormatrix.Matrix33 = opacityvalue
                Using imgAttribute As New ImageAttributes()
                    imgAttribute.SetColorMatrix(colormatrix, ColorMatrixFlag.[Default], ColorAdjustType.Bitmap)
                    graphic.DrawImage(img, New Rectangle(0, 0, bmp.Width, bmp.Height), 0, 0, img.Width, img.Height,
                     GraphicsUnit.Pixel, imgAttribute)
                End Using
            End Using
            Return bmp
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' st "S" shows the muted icon; any other value shows the unmuted one. ModRD.MUTE_MIC follows
    ''' either way.
    ''' </summary>
    Sub ChangeVoicechatImage(ByVal st As String, ByVal voicechattag As String)

        Try

            If picRDVoiceMute.Tag Is Nothing Then
                picRDVoiceMute.Tag = String.Empty
            End If
            If st = "S" Then
                picRDVoiceMute.Image = My.Resources.micoffc_blue
                picRDVoiceMute.Tag = ("S")
                ModRD.MUTE_MIC = "S"
            Else
                picRDVoiceMute.Image = My.Resources.miconc_blue
                picRDVoiceMute.Tag = String.Empty
                ModRD.MUTE_MIC = ""
            End If

            ' Each voice chat tag picks an icon, drawn at 70% opacity; "R" and "V" share one, and
            ' any other tag, empty included, gets the default.
            Select Case voicechattag
                Case "G"
                    picvoicechat.Image = ChangeOpacity(My.Resources.voice_chat_stop, 0.7F)
                Case "RE"
                    picvoicechat.Image = ChangeOpacity(My.Resources.voicechat_play, 0.7F)
                Case "R"
                    picvoicechat.Image = ChangeOpacity(My.Resources.voice_chat_o, 0.7F)
                Case "V"
                    picvoicechat.Image = ChangeOpacity(My.Resources.voice_chat_o, 0.7F)
                Case Else
                    picvoicechat.Image = ChangeOpacity(My.Resources.voice_chat1_blue, 0.7F)
            End Select

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sets the mute state from outside without raising MuteMicIcon, so a state change pushed in by
    ''' the owner is not echoed back.
    ''' </summary>
    Sub ChangeMuteMicvideo(ByVal st As Boolean)
        Try
            ' The RD voice mute button is live only when remote desktop and voice chat are both
            ' on; otherwise picMute holds the state.
            If remotedesktop = True AndAlso voicechat = True Then
                If picRDVoiceMute.Tag Is Nothing Then
                    picRDVoiceMute.Tag = String.Empty
                End If
                If st = True Then
                    picRDVoiceMute.Image = My.Resources.micoffc_blue
                    picRDVoiceMute.Tag = ("S")
                    ModRD.MUTE_MIC = "S"
                Else
                    picRDVoiceMute.Image = My.Resources.miconc_blue
                    picRDVoiceMute.Tag = String.Empty
                    ModRD.MUTE_MIC = ""
                End If
            Else
                If picMute.Tag Is Nothing Then
                    picMute.Tag = String.Empty
                End If
                If st = True Then
                    picMute.Image = My.Resources.micoffc_blue
                    picMute.Tag = "S"
                    ModRD.MUTE_MIC = "S"
                Else
                    picMute.Image = My.Resources.miconc_blue
                    picMute.Tag = String.Empty
                    ModRD.MUTE_MIC = ""
                End If
            End If
        Catch ex As Exception
            DebugLog.Write(ex)

        End Try
    End Sub
    ''' <summary>
    ''' Toggles mute by the current Tag: empty means unmuted, so the click mutes and raises
    ''' MuteMicIcon(True); "S" unmutes and raises MuteMicIcon(False).
    ''' </summary>
    Private Sub MuteMicvideo()
        Try
            If remotedesktop = True AndAlso voicechat = True Then
                If picRDVoiceMute.Tag Is Nothing Then
                    picRDVoiceMute.Tag = String.Empty
                End If
                ' A null Tag was set to String.Empty just above, so this comparison never runs on
                ' Nothing.
                If picRDVoiceMute.Tag.Equals("") Then
                    RaiseEvent MuteMicIcon(True)
                    picRDVoiceMute.Image = My.Resources.micoffc_blue
                    picRDVoiceMute.Tag = ("S")
                    ModRD.MUTE_MIC = "S"
                Else
                    picRDVoiceMute.Image = My.Resources.miconc_blue
                    RaiseEvent MuteMicIcon(False)
                    picRDVoiceMute.Tag = String.Empty
                    ModRD.MUTE_MIC = ""
                End If
            Else
                If picMute.Tag Is Nothing Then
                    picMute.Tag = String.Empty
                End If
                If picMute.Tag.Equals("") Then
                    RaiseEvent MuteMicIcon(True)
                    picMute.Image = My.Resources.micoffc_blue
                    picMute.Tag = "S"
                    ModRD.MUTE_MIC = "S"
                Else
                    picMute.Image = My.Resources.miconc_blue
                    RaiseEvent MuteMicIcon(False)
                    picMute.Tag = String.Empty
                    ModRD.MUTE_MIC = ""
                End If
            End If
        Catch ex As Exception
            DebugLog.Write(ex)

        End Try
    End Sub

    Private Sub picMute_Click(sender As Object, e As EventArgs) Handles picMute.Click
        Try
            MuteMicvideo()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When both flags are set, voice chat wins and only EndVoiceCall is raised.
    ''' </summary>
    Private Sub picclosevideo_Click(sender As Object, e As EventArgs) Handles picclosevideo.Click
        Try
            If voicechat = True Then
                RaiseEvent EndVoiceCall()
            ElseIf videochat = True Then
                RaiseEvent EndVideoCall()
            End If
            ' If the end-RD button is still showing, remote desktop continues, so the toolbar
            ' shrinks to its RD buttons instead of closing.
            If picEndRD.Visible = True Then
                ChangeRDIcon(False, Me.Left, Me.Top)
            Else
                Me.Close()
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    ''' <summary>
    ''' ReleaseCapture followed by a caption-hit WM_NCLBUTTONDOWN hands the drag to Windows' own
    ''' window move.
    ''' </summary>
    Private Sub lblTitleleft_MouseDown(sender As Object, e As MouseEventArgs) Handles lblTitleleft.MouseDown
        Try
            If e.Button = MouseButtons.Left Then
                ReleaseCapture()
                SendMessage(Me.Handle, WM_NCLBUTTONDOWN, HT_CAPTION, 0)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Raises EndRDCall first; the toolbar shrinks to its call buttons only while those are
    ''' visible, and is otherwise left as it is.
    ''' </summary>
    Private Sub picEndRD_Click(sender As Object, e As EventArgs) Handles picEndRD.Click
        Try
            RaiseEvent EndRDCall()
            If picEndRD.Visible AndAlso picclosevideo.Visible Then
                ChangeRDIcon(True, Me.Left, Me.Top)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Public Event EndRDCall()
    ''' <summary>
    ''' Flips the local flag and icon, then reports the new value through Sharecursor;
    ''' ModRD.ALLOW_CONTROL is not written here.
    ''' </summary>
    Private Sub picsharecursor_Click(sender As Object, e As EventArgs) Handles picsharecursor.Click
        Try
            If allowcontrol = True Then
                allowcontrol = False
                picsharecursor.Image = My.Resources.cursoroff_blue
            Else
                allowcontrol = True
                picsharecursor.Image = My.Resources.cursor_blue
            End If
            RaiseEvent Sharecursor(allowcontrol)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Public Event Sharecursor(allow As Boolean)
    Public Event EndVideoCall()
    Public Event EndVoiceCall()
    Public Event VoiceChatCall()
    Public Event ShowVideoCall()
    ''' <summary>
    ''' Only raises VoiceChatCall; the icon changes when the owner calls ChangeVoicechatImage.
    ''' </summary>
    Private Sub picvoicechat_Click(sender As Object, e As EventArgs) Handles picvoicechat.Click
        Try
            RaiseEvent VoiceChatCall()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Public Event MuteMicIcon(str As Boolean)
    ''' <summary>
    ''' Uses the same toggle as picMute; MuteMicvideo chooses which button's Tag and image change
    ''' from the mode flags.
    ''' </summary>
    Private Sub picRDVoiceMute_Click(sender As Object, e As EventArgs) Handles picRDVoiceMute.Click
        Try
            MuteMicvideo()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
End Class
