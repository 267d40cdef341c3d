' Shows a small borderless toolbar that stays above other windows near the bottom-right of the
' primary screen's working area, with picture buttons for an active video, voice or remote-desktop
' call. The constructor chooses which buttons are visible and the window width from the call
' flags, then places the window through the SetWindowPos and ShowWindow wrappers without
' activating it; later calls hide or show buttons and resize the window. Clicks become public
' events for the host form to act on. The mute buttons keep their state in the control's Tag ("S"
' muted, empty unmuted) and copy it into the shared ModRD.MUTE_MIC. In remote-desktop mode a
' one-second timer captures the primary screen and sends it through DesktopSession.
Imports BELREDOR.Framework
Imports BELREDOR.User.ModUser
Imports BELREDOR.RD.Modules
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging

Public Class frmVideoIcon

    <DllImport("user32.dll", EntryPoint:="ShowWindow")> _
    Private Shared Function ShowWindowNative(ByVal hWnd As IntPtr, ByVal flags As Integer) As Boolean
    End Function
    <DllImport("user32.dll", EntryPoint:="SetWindowPos")> _
    Private Shared Function SetWindowPosNative(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As Integer, _
                                           ByVal X As Integer, ByVal Y As Integer, _
                                           ByVal cx As Integer, ByVal cy As Integer, _
                                           ByVal uFlags As UInteger) As Boolean
    End Function

    ' Where user32 is missing (Mono), the form itself is shown, or placed topmost.
    Protected Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal flags As Integer) As Boolean
        ' DllNotFoundException and EntryPointNotFoundException both derive from TypeLoadException,
        ' so this one Catch covers a missing library and a missing entry point alike.
        Try
            Return ShowWindowNative(hWnd, flags)
        Catch ex As TypeLoadException
            ' The fallback ignores flags: every show request simply makes the managed form
            ' visible.
            Control.FromHandle(hWnd).Visible = True
            Return True
        End Try
    End Function
    Protected Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As Integer, ByVal X As Integer, ByVal Y As Integer, _
                                           ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As UInteger) As Boolean
        Try
            Return SetWindowPosNative(hWnd, hWndInsertAfter, X, Y, cx, cy, uFlags)
        Catch ex As TypeLoadException
            ' The fallback ignores hWndInsertAfter and uFlags, so the form is always made topmost
            ' and moved to the given bounds, whatever flags the caller passed.
            Dim frm = CType(Control.FromHandle(hWnd), Form)
            frm.TopMost = True
            frm.SetBounds(X, Y, cx, cy)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' These are the standard Win32 values that keep the toolbar above normal windows and show or
    ''' move it without taking keyboard focus from the window the user is working in.
    ''' </summary>
    Protected Const HWND_TOPMOST As Integer = (-1)
    Protected Const SWP_NOACTIVATE As Integer = &H10
    Protected Const SW_SHOWNOACTIVATE As Integer = 4

    ''' <summary>
    ''' Raised only by the click handlers below; the toolbar ends no call itself, so a host that
    ''' does not subscribe sees nothing happen.
    ''' </summary>
    Public Event VoiceChatCall()
    Public Event MuteMicIcon(ByVal muted As Boolean)
    Public Event EndRDCall()
    Public Event EndVoiceCall()
    Public Event EndVideoCall()
    Public Event ShowVideoCall()
    Public Event Sharecursor(ByVal allow As Boolean)
    ''' <summary>
    ''' Set once in the constructor; voicechat and remotedesktop together decide which of the two
    ''' mute icons MuteMicvideo and ChangeMuteMicvideo update, and remotedesktop also gates the
    ''' screen timer.
    ''' </summary>
    Private voicechat As Boolean = False
    Private remotedesktop As Boolean = False

    ''' <summary>The call session through which the toolbar in remote-desktop mode sends the screen, once a second, as
    ''' desktop frames; the shared window (frmRDReceive) of the user who views it shows the latest.</summary>
    Public DesktopSession As BearWare.TeamTalkBase
    ''' <summary>
    ''' Created already enabled, so it ticks on the UI thread from construction on; ticks cost
    ''' almost nothing until remote-desktop mode and a session are both present.
    ''' </summary>
    Private WithEvents tmrDesktop As New System.Windows.Forms.Timer With {.Interval = 1000, .Enabled = True}

    Private Sub tmrDesktop_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrDesktop.Tick
        If Not remotedesktop OrElse DesktopSession Is Nothing Then Exit Sub
        Try
            ' Only the primary screen is sent. For a 1920x1080 screen at 32 bits per pixel, Stride
            ' is 7680 bytes and the frame buffer is 7680 * 1080 = 8,294,400 bytes.
            Dim area As Rectangle = Screen.PrimaryScreen.Bounds
            Using bmp As New Bitmap(area.Width, area.Height, PixelFormat.Format32bppRgb), g As Graphics = Graphics.FromImage(bmp)
                g.CopyFromScreen(area.Location, Point.Empty, area.Size)
                ' Locking pins the pixel memory so Scan0 stays a valid pointer while the session
                ' reads the frame.
                Dim bits As BitmapData = bmp.LockBits(New Rectangle(Point.Empty, area.Size), ImageLockMode.ReadOnly, bmp.PixelFormat)
                DesktopSession.SendDesktopWindow(New BearWare.DesktopWindow With {.nWidth = area.Width, .nHeight = area.Height, .bmpFormat = BearWare.BitmapFormat.BMP_RGB32,
                    .nBytesPerLine = bits.Stride, .frameBuffer = bits.Scan0, .nFrameBufferSize = bits.Stride * area.Height}, BearWare.BitmapFormat.BMP_RGB32)
                ' Unlocking must follow the send, because the buffer pointer is only valid while
                ' the bits are locked; if the send throws, the Using block still disposes the
                ' bitmap.
                bmp.UnlockBits(bits)
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub frmVideoIcon_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        ' Disposing the timer stops further ticks, so no capture runs against a closed form.
        tmrDesktop.Dispose()
    End Sub

    Private _chkey As String
    Private rScreen As Rectangle

    ''' <summary>
    ''' With hide True the remote-desktop buttons (share cursor, end) are hidden and the call
    ''' buttons stay; with False the call buttons (close, mute) are hidden and the remote-desktop
    ''' buttons stay. Either way the window is narrowed to a fixed width and moved to the given
    ''' position.
    ''' </summary>
    Public Sub ChangeRDIcon(ByVal hide As Boolean, ByVal xpos As Integer, ByVal ypos As Integer)
        Try
            Dim frmwidth As Integer = &HA1
            ' The window ends up 0x5C = 92 pixels wide regardless of which half stays visible.
            frmwidth = &H5C

            If hide Then
                picsharecursor.Visible = False
                picEndRD.Visible = False
            Else
                picclosevideo.Visible = False
                picMute.Visible = False
            End If

            If Not Me.IsDisposed Then
                ' The window is placed 69 pixels to the right of xpos at row ypos; both callers
                ' pass the current Left and Top, so it shifts right as it narrows.
                SetWindowPos(Me.Handle, HWND_TOPMOST, xpos + 69, ypos, frmwidth, Me.Height, SWP_NOACTIVATE)
                ShowWindow(Me.Handle, SW_SHOWNOACTIVATE)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private videochat As Boolean = False
    Private allowcontrol As Boolean

    ''' <summary>
    ''' InitializeComponent has to run before anything else here, because every later step reads or
    ''' changes the designer's picture controls.
    ''' </summary>
    Public Sub New(ByVal chkey As String, ByVal mute As Boolean, Optional ByVal xpos As Integer = 0, _
                   Optional ByVal ypos As Integer = 0, Optional ByVal isvideochat As Boolean = False, Optional ByVal isvoicechat As Boolean = False, _
                   Optional ByVal isremotedesktop As Boolean = False, Optional ByVal voicechattag As String = "")

        Try
            InitializeComponent()
            ' Width traces: remote desktop with video or voice gives 160; remote desktop alone
            ' gives 136; video or voice alone gives 118 (the 90 below is later overwritten); no
            ' flag at all leaves 120.
            Dim IconWidth As Integer = 120

            If isvideochat = True OrElse isvoicechat = True Then
                IconWidth = 90
            End If

            ' The share-cursor button starts from the shared ModRD.ALLOW_CONTROL value; later
            ' clicks change only the local copy.
            allowcontrol = ModRD.ALLOW_CONTROL
            If allowcontrol Then
                picsharecursor.Image = My.Resources.cursor_blue
            End If

            If isremotedesktop Then
                IconWidth = 136
                If isvideochat Then
                    IconWidth = 136 + 24

                    picRDVoiceMute.Visible = False
                    picvoicechat.Visible = False
                    picMute.Visible = True
                    picclosevideo.Visible = True

                ElseIf isvoicechat Then
                    IconWidth = 136 + 24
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
                If isvideochat OrElse isvoicechat Then
                    picsharecursor.Visible = False
                    picEndRD.Visible = False
                    lblsep.Visible = False
                    picMute.Visible = True
                    picclosevideo.Visible = True
                    IconWidth = 118
                End If
            End If


            voicechat = isvoicechat
            remotedesktop = isremotedesktop
            videochat = isvideochat


            ' The working area is captured once and reused by ChangeWindowTop, so later changes to
            ' the taskbar or screen are not picked up.
            rScreen = System.Windows.Forms.Screen.GetWorkingArea(System.Windows.Forms.Screen.PrimaryScreen.Bounds)
            ' The mute flag is translated to the "S" convention ChangeVoicechatImage expects, so
            ' the remote-desktop mute icon starts in the same state as picMute.
            ChangeVoicechatImage(If(mute, "S", String.Empty), voicechattag)

            If mute Then
                picMute.Image = My.Resources.micoff
                picMute.Tag = "S"
                ModRD.MUTE_MIC = "S"
            End If

            Dim defaultYpos As Integer
            If ModRD.STATUS_POPUP Then
                ' With the status popup flag set, the toolbar sits 54 pixels higher than it would
                ' otherwise.
                defaultYpos = rScreen.Height - Me.Height - 54
            Else
                defaultYpos = rScreen.Height - Me.Height
            End If

            Dim targetYpos As Integer = defaultYpos
            ' A requested ypos is used only when it is positive and within one form height of the
            ' default. Example: working height 1040, form height 40, no popup gives a default of
            ' 1000; ypos 970 differs by 30 and is used, while ypos 500 is ignored.
            If ypos > 0 Then
                If Math.Abs(ypos - defaultYpos) <= Me.Height Then
                    targetYpos = ypos
                End If
            End If

            ' The x position right-aligns the window to the working area's width. Reading
            ' Me.Handle here creates the window handle before the form has been shown.
            SetWindowPos(Me.Handle, HWND_TOPMOST, rScreen.Width - IconWidth, targetYpos, IconWidth, Me.Height, SWP_NOACTIVATE)
            ShowWindow(Me.Handle, SW_SHOWNOACTIVATE)
            _chkey = chkey
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Reapplies topmost at the current bounds without activating, lifting the toolbar back above
    ''' windows that have since covered it.
    ''' </summary>
    Public Sub BringToFrontTopmost()
        Try
            If Not Me.IsDisposed Then
                SetWindowPos(Me.Handle, HWND_TOPMOST, Me.Left, Me.Top, Me.Width, Me.Height, SWP_NOACTIVATE)
                ShowWindow(Me.Handle, SW_SHOWNOACTIVATE)
            End If
        Catch ex As Exception
            DebugLog.Write("BringToFrontTopmost", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The tooltip is created on first use and reused afterwards. _badgedIcon remembers the
    ''' composite this form drew, so it can be disposed when replaced, while resource images are
    ''' never disposed.
    ''' </summary>
    Private _methodTip As ToolTip
    Private _badgedIcon As Bitmap

    Public Sub SetConnectionInfo(ByVal badge As String, ByVal tip As String)
        Try
            If _methodTip Is Nothing Then
                _methodTip = New ToolTip()
            End If

            _methodTip.SetToolTip(Me, tip)
            ' Only direct child controls receive the tip; controls nested inside containers do
            ' not.
            For Each ctrl As Control In Me.Controls
                _methodTip.SetToolTip(ctrl, tip)
            Next

            ' The old composite is disposed only after the label holds the new image, so the label
            ' never points at a disposed bitmap.
            Dim previousIcon As Bitmap = _badgedIcon

            If String.IsNullOrEmpty(badge) Then
                lblTitleleft.Image = My.Resources.OM_icon
                _badgedIcon = Nothing
                If previousIcon IsNot Nothing Then previousIcon.Dispose()
                Return
            End If

            ' The drawing surface is at least 24x36 even if the label is smaller or not yet laid
            ' out.
            Dim hostWidth As Integer = Math.Max(lblTitleleft.ClientSize.Width, 24)
            Dim hostHeight As Integer = Math.Max(lblTitleleft.ClientSize.Height, 36)
            Dim composite As New Bitmap(hostWidth, hostHeight)
            Using g As Graphics = Graphics.FromImage(composite)
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit

                ' A badge starting with "P2P" is drawn green; any other text is amber.
                Dim badgeColor As Color = If(badge.StartsWith("P2P"), Color.FromArgb(34, 139, 34), Color.FromArgb(198, 128, 0))
                ' Example with a 24x36 host: height max(10, 7.92) = 10, width min(20, max(21,
                ' 16.8)) = 20, top 36 - 10 - 1.5 = 24.5, left (24 - 20) / 2 = 2.
                Dim badgeHeight As Single = Math.Max(10.0F, hostHeight * 0.22F)
                Dim badgeWidth As Single = Math.Min(hostWidth - 4.0F, Math.Max(21.0F, hostWidth * 0.7F))
                Dim badgeTop As Single = hostHeight - badgeHeight - 1.5F
                Dim badgeRect As New RectangleF((hostWidth - badgeWidth) / 2.0F, badgeTop, badgeWidth, badgeHeight)

                Dim iconImage As Image = My.Resources.OM_icon
                Dim iconBottomLimit As Single = badgeTop - 2.0F
                Dim iconWidth As Single = iconImage.Width
                Dim iconHeight As Single = iconImage.Height

                ' The icon is scaled down only, keeping its aspect ratio, to fit above the badge
                ' with a 2-pixel gap (22.5 pixels in the example) and within the host width; it is
                ' never enlarged.
                If iconHeight > iconBottomLimit OrElse iconWidth > hostWidth Then
                    Dim scale As Single = Math.Min(iconBottomLimit / iconHeight, hostWidth / iconWidth)
                    iconWidth *= scale
                    iconHeight *= scale
                End If
                g.DrawImage(iconImage, (hostWidth - iconWidth) / 2.0F, Math.Max(0.0F, (iconBottomLimit - iconHeight) / 2.0F), iconWidth, iconHeight)

                Using path As New Drawing2D.GraphicsPath()
                    ' Two half-circle arcs with a diameter of the badge height form the rounded
                    ' ends, and CloseFigure joins them with straight edges into a pill shape.
                    path.AddArc(badgeRect.X, badgeRect.Y, badgeHeight, badgeHeight, 90.0F, 180.0F)
                    path.AddArc(badgeRect.Right - badgeHeight, badgeRect.Y, badgeHeight, badgeHeight, 270.0F, 180.0F)
                    path.CloseFigure()

                    Using badgeBrush As New SolidBrush(badgeColor)
                        g.FillPath(badgeBrush, path)
                    End Using
                    Using badgePen As New Pen(Color.White, 1.0F)
                        g.DrawPath(badgePen, path)
                    End Using
                End Using

                ' The font size is in pixels and tracks the badge height (7.2 px for a 10-pixel
                ' badge), with a 6-pixel floor.
                Using font As New Font("Segoe UI", Math.Max(6.0F, badgeHeight * 0.72F), FontStyle.Bold, GraphicsUnit.Pixel)
                    Using sf As New StringFormat() With {
                            .Alignment = StringAlignment.Center,
                            .LineAlignment = StringAlignment.Center
                        }
                        g.DrawString(badge, font, Brushes.White, New RectangleF(badgeRect.X, badgeRect.Y + 0.5F, badgeRect.Width, badgeRect.Height), sf)
                    End Using
                End Using
            End Using
            lblTitleleft.Image = composite
            _badgedIcon = composite
            If previousIcon IsNot Nothing Then previousIcon.Dispose()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub ChangeWindowTop()
        Try
            ' Snaps the window to the bottom-right corner of the working area saved in the
            ' constructor, keeping its current size.
            SetWindowPos(Me.Handle, HWND_TOPMOST, rScreen.Right - Me.Width, rScreen.Bottom - Me.Height, Me.Width, Me.Height, SWP_NOACTIVATE)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub frmVideoIcon_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

    End Sub

    ''' <summary>
    ''' Returns a new bitmap that the caller owns, or Nothing if drawing failed.
    ''' </summary>
    Function ChangeOpacity(ByVal img As Image, ByVal opacityvalue As Single) As Bitmap
        Try
            Dim bmp As New Bitmap(img.Width, img.Height)
            Try
                Using gfx As Graphics = Graphics.FromImage(bmp)
                    Dim colormatrix As New ColorMatrix()
                    ' The default ColorMatrix is the identity, so setting only Matrix33 scales
                    ' alpha alone. With 0.7, a fully opaque pixel of alpha 255 becomes about 178
                    ' and colors are unchanged.
                    colormatrix.Matrix33 = opacityvalue
                    Using imgAttribute As New ImageAttributes()
                        imgAttribute.SetColorMatrix(colormatrix, ColorMatrixFlag.[Default], ColorAdjustType.Bitmap)
                        gfx.DrawImage(img, New Rectangle(0, 0, bmp.Width, bmp.Height), 0, 0, img.Width, _
                        img.Height, GraphicsUnit.Pixel, imgAttribute)
                    End Using
                End Using
            Catch
                ' On failure the half-built bitmap is released before the exception reaches the
                ' outer handler, which logs it and returns Nothing.
                bmp.Dispose()
                Throw
            End Try
            Return bmp
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Sets the remote-desktop mute icon and the shared MUTE_MIC from st ("S" means muted, anything
    ''' else unmuted) without raising MuteMicIcon. It also picks the voice-chat button image from
    ''' the tag.
    ''' </summary>
    Public Sub ChangeVoicechatImage(ByVal st As String, ByVal voicechattag As String)
        Try
            If picRDVoiceMute.Tag Is Nothing Then
                picRDVoiceMute.Tag = String.Empty
            End If

            If (st = "S") Then
                picRDVoiceMute.Image = My.Resources.micoffc_blue
                picRDVoiceMute.Tag = "S"
                ModRD.MUTE_MIC = "S"
            Else
                picRDVoiceMute.Image = My.Resources.miconc_blue
                picRDVoiceMute.Tag = String.Empty
                ModRD.MUTE_MIC = ""
            End If

            ' "R" and "V" share one icon. Any unknown or empty tag falls back to the default blue
            ' icon, all drawn at 70% opacity.
            Select Case voicechattag
                Case "G"
                    picvoicechat.Image = ChangeOpacity(My.Resources.voice_chat_stop, 0.7)
                Case "RE"
                    picvoicechat.Image = ChangeOpacity(My.Resources.voicechat_play, 0.7)
                Case "R"
                    picvoicechat.Image = ChangeOpacity(My.Resources.voice_chat_o, 0.7)
                Case "V"
                    picvoicechat.Image = ChangeOpacity(My.Resources.voice_chat_o, 0.7)
                Case Else
                    picvoicechat.Image = ChangeOpacity(My.Resources.voice_chat1_blue, 0.7)
            End Select

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Applies a mute state pushed in from outside, so no MuteMicIcon event is raised. The
    ''' remote-desktop icon is used only when remote desktop and voice chat are both active;
    ''' otherwise picMute is used.
    ''' </summary>
    Public Sub ChangeMuteMicvideo(ByVal st As Boolean)
        Try
            If (remotedesktop AndAlso voicechat) Then
                If picRDVoiceMute.Tag Is Nothing Then
                    picRDVoiceMute.Tag = String.Empty
                End If

                If st Then
                    picRDVoiceMute.Image = My.Resources.micoffc_blue
                    picRDVoiceMute.Tag = "S"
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

                If st Then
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
    ''' Toggles mute from a click. An empty Tag means unmuted, so the click mutes and raises
    ''' MuteMicIcon(True); a Tag of "S" unmutes and raises False.
    ''' </summary>
    Private Sub MuteMicvideo()
        Try
            If (remotedesktop AndAlso voicechat) Then
                ' Tag is normalized to an empty string first because calling Equals on a Nothing
                ' Tag would throw.
                If picRDVoiceMute.Tag Is Nothing Then
                    picRDVoiceMute.Tag = String.Empty
                End If

                If picRDVoiceMute.Tag.Equals("") Then
                    RaiseEvent MuteMicIcon(True)
                    picRDVoiceMute.Image = My.Resources.micoffc_blue
                    picRDVoiceMute.Tag = "S"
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

    Private Sub picMute_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picMute.Click
        Try
            MuteMicvideo()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike ChangeMuteMicvideo, this always targets picMute, whatever the call mode.
    ''' </summary>
    Public Sub SetMuteState(ByVal muted As Boolean)
        Try
            If muted Then
                picMute.Image = My.Resources.micoffc_blue
                picMute.Tag = "S"
                ModRD.MUTE_MIC = "S"
            Else
                picMute.Image = My.Resources.miconc_blue
                picMute.Tag = String.Empty
                ModRD.MUTE_MIC = ""
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Voice chat takes precedence over video chat when both flags are set; with neither set, no
    ''' end event is raised but the window is still narrowed or closed.
    ''' </summary>
    Private Sub picclosevideo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picclosevideo.Click
        Try
            If voicechat Then
                RaiseEvent EndVoiceCall()
            ElseIf videochat Then
                RaiseEvent EndVideoCall()
            End If

            ' While remote desktop is still running, only the call buttons are removed and the
            ' toolbar stays open; otherwise the whole toolbar closes.
            If picEndRD.Visible Then
                ChangeRDIcon(False, Me.Left, Me.Top)
            Else
                Me.Close()
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    ' https://msdn.microsoft.com/en-us/library/windows/desktop/ms646360(v=vs.85).aspx
    Public Const WM_NCLBUTTONDOWN As Integer = &HA1
    Public Const HT_CAPTION As Integer = &H2

    Private Sub lblTitleleft_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblTitleleft.MouseDown
        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then
                ' Releasing the mouse capture and posting a non-client left-button-down on the
                ' caption lets Windows run its own window drag, so the borderless form can be
                ' dragged by its icon.
                ReleaseCapture()
                SendMessage(Handle, WM_NCLBUTTONDOWN, HT_CAPTION, 0)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Declare Function ReleaseCapture Lib "user32" Alias "ReleaseCapture" () As Boolean
    Public Declare Function SendMessage Lib "user32" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer


    Private Sub picEndRD_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picEndRD.Click
        Try
            RaiseEvent EndRDCall()
            ' Only when call buttons are also showing does the toolbar narrow to them; with remote
            ' desktop alone it stays as it is, and closing is left to the host.
            If picEndRD.Visible AndAlso picclosevideo.Visible Then
                ChangeRDIcon(True, Me.Left, Me.Top)
            End If

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub picsharecursor_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picsharecursor.Click
        Try
            ' Toggles the local flag and icon, then reports the new value through Sharecursor;
            ' ModRD.ALLOW_CONTROL is not changed here.
            If allowcontrol Then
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

    Public Sub SetVoiceChatButton(ByVal show As Boolean, ByVal voicechattag As String)
        Try
            ' The button image is refreshed only when showing. Unlike ChangeVoicechatImage, every
            ' tag other than "G" and "RE" gets the same icon here.
            If show Then
                Select Case voicechattag
                    Case "G"
                        picvoicechat.Image = ChangeOpacity(My.Resources.voice_chat_stop, 0.7)
                    Case "RE"
                        picvoicechat.Image = ChangeOpacity(My.Resources.voicechat_play, 0.7)
                    Case Else
                        picvoicechat.Image = ChangeOpacity(My.Resources.voice_chat_o, 0.7)
                End Select
            End If
            ' No resize happens if the visibility is already as requested, so repeated calls do
            ' not keep widening the window.
            If picvoicechat.Visible = show Then Return
            picvoicechat.Visible = show
            If Me.IsDisposed Then Return
            ' Left moves by the width change, so the right edge stays put. Example: width 136,
            ' left 1784, button 24; showing gives width 160 at left 1760, keeping the right edge
            ' at 1920.
            Dim newWidth As Integer = Me.Width + If(show, picvoicechat.Width, -picvoicechat.Width)
            SetWindowPos(Me.Handle, HWND_TOPMOST, Me.Left + (Me.Width - newWidth), Me.Top, newWidth, Me.Height, SWP_NOACTIVATE)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub SetCallDisconnectButton(ByVal show As Boolean)
        Try
            picclosevideo.Visible = show
            If Me.IsDisposed Then Return

            ' The width is rebuilt from scratch: the non-client border (Width minus
            ' ClientSize.Width) plus every visible control docked left or right. Controls docked
            ' otherwise are not counted.
            Dim newWidth As Integer = Me.Width - Me.ClientSize.Width
            For Each ctrl As Control In Me.Controls
                If ctrl.Visible Then
                    If ctrl.Dock = DockStyle.Left OrElse ctrl.Dock = DockStyle.Right Then
                        newWidth += ctrl.Width
                    End If
                End If
            Next

            ' Skips the move when nothing changed or the sum is not positive. Otherwise the window
            ' resizes with its right edge kept in place, as in SetVoiceChatButton.
            If newWidth <= 0 OrElse newWidth = Me.Width Then Return
            SetWindowPos(Me.Handle, HWND_TOPMOST, Me.Left + (Me.Width - newWidth), Me.Top, newWidth, Me.Height, SWP_NOACTIVATE)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Private Sub picvoicechat_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picvoicechat.Click
        Try
            ' Only raises the event; the button image is updated by the host through
            ' SetVoiceChatButton or ChangeVoicechatImage.
            RaiseEvent VoiceChatCall()

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub picRDVoiceMute_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picRDVoiceMute.Click
        Try
            ' Uses the same toggle as picMute; MuteMicvideo picks which icon to update from the
            ' call mode.
            MuteMicvideo()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
End Class
