' Shows a borderless dialog that displays an improved version of the user's reply, fills it in
' chunk by chunk, and lets the user send either version or cancel. The constructor builds the
' controls, themes them and localizes their text. The caller then feeds text through
' AppendImprovedReply until a chunk marked done arrives, or calls ShowErrorStatus instead. Three
' shared flags drive the flow: once _done is set, later chunks are ignored and closing no longer
' raises StopRequested, and only completion enables sending the improved text. The button handlers
' record the choice in ChosenAction, set DialogResult and close the form.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports BELREDOR.Common

Partial Public Class ImproveReplyForm
    Inherits Form

#Region "Designer"

    ''' <summary>
    ''' Creates every control in code. It reads _originalReply, so the constructor must assign that
    ''' field before calling this.
    ''' </summary>
    Private Sub BuildUi()
        Me.Text = "Improve Reply"
        Me.FormBorderStyle = FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(520, 440)
        ' The form has no border, so this 1-pixel padding lets the form's BackColor show around
        ' the docked panels as a thin frame line.
        Me.Padding = New Padding(1)
        Me.Font = New Font("Segoe UI", 9.0!, FontStyle.Regular, GraphicsUnit.Point)

        ' This panel stands in for the title bar. Dragging it or its title label moves the form,
        ' because FormBorderStyle.None removes the system caption.
        pnlTop = New Panel With {
            .Dock = DockStyle.Top,
            .Height = 34
        }
        lblTitle = New Label() With {
                .Dock = DockStyle.Fill,
                .Font = New Font("Segoe UI", 9.75!, FontStyle.Bold, GraphicsUnit.Point),
                .Padding = New Padding(12, 0, 0, 0),
                .TextAlign = ContentAlignment.MiddleLeft,
                .Text = "Improve Reply"
            }

        lblClose = New Label With {
                .Dock = DockStyle.Right,
                .Width = 34,
                .Cursor = Cursors.Hand,
                .ImageAlign = ContentAlignment.MiddleCenter,
                .Padding = New Padding(0, 0, 4, 0)
            }

        pnlTop.Controls.Add(lblTitle)
        pnlTop.Controls.Add(lblClose)

        AddHandler lblClose.Click, AddressOf OnCancel
        ' While hovering, the close label shows an alternate image. MouseLeave puts back the
        ' theme-dependent image through SetCloseImage.
        AddHandler lblClose.MouseHover, Sub()
                                            lblClose.Image = My.Resources.closegc1
                                        End Sub
        AddHandler lblClose.MouseLeave, Sub()
                                            SetCloseImage()
                                        End Sub
        AddHandler pnlTop.MouseDown, AddressOf Header_MouseDown
        AddHandler pnlTop.MouseMove, AddressOf Header_MouseMove
        AddHandler pnlTop.MouseUp, AddressOf Header_MouseUp
        AddHandler lblTitle.MouseDown, AddressOf Header_MouseDown
        AddHandler lblTitle.MouseMove, AddressOf Header_MouseMove
        AddHandler lblTitle.MouseUp, AddressOf Header_MouseUp

        pnlStatus = New Panel With {.Dock = DockStyle.Top, .Height = 30}
        lblStatus = New Label() With {
                .Dock = DockStyle.Fill,
                .TextAlign = ContentAlignment.MiddleLeft,
                .Padding = New Padding(10, 15, 10, 0),
                .Text = ""
            }
        lblStop = New Label() With {
                .Dock = DockStyle.Right,
                .Width = 30,
                .Cursor = Cursors.Hand,
                .TextAlign = ContentAlignment.MiddleCenter,
                .Visible = True
            }
        ' The stop button has no text or image; its square glyph is drawn in PaintStopGlyph on
        ' every repaint.
        AddHandler lblStop.Paint, AddressOf PaintStopGlyph
        AddHandler lblStop.Click, AddressOf OnStopClick
        pnlStatus.Controls.Add(lblStatus)
        pnlStatus.Controls.Add(lblStop)
        _tip = New ToolTip()
        _tip.SetToolTip(lblStop, "Stop")

        pnlButtons = New Panel With {
            .Dock = DockStyle.Bottom,
            .Height = 50,
            .Padding = New Padding(10, 8, 10, 8)
        }
        btnCancel = New Button() With {
                .Text = "Cancel",
                .Width = 90,
                .Height = 30,
                .Dock = DockStyle.Right
            }
        Dim spacer As New Panel() With {
                .Width = 8,
                .Dock = DockStyle.Right
            }
        btnSendMine = New Button() With {
                .Text = "Send my reply",
                .Width = 120,
                .Height = 30,
                .Dock = DockStyle.Right
            }
        Dim spacer2 As New Panel() With {
                .Width = 8,
                .Dock = DockStyle.Right
            }
        btnSendImproved = New Button() With {
                .Text = "Send improved reply",
                .Width = 150,
                .Height = 30,
                .Dock = DockStyle.Right
            }
        ' The buttons are flat so that StyleButtons can set their colours, including hover and
        ' pressed colours, through FlatAppearance.
        For Each b In {btnSendImproved, btnSendMine, btnCancel}
            b.FlatStyle = FlatStyle.Flat
            b.UseVisualStyleBackColor = False
            b.Cursor = Cursors.Hand
            b.FlatAppearance.BorderSize = 1
        Next
        ' Right-docked controls are laid out from the last one added to the first. Send improved
        ' therefore sits at the far right, then Send mine, then Cancel, with 8-pixel spacers
        ' between them.
        pnlButtons.Controls.Add(btnCancel)
        pnlButtons.Controls.Add(spacer)
        pnlButtons.Controls.Add(btnSendMine)
        pnlButtons.Controls.Add(spacer2)
        pnlButtons.Controls.Add(btnSendImproved)

        pnlOriginal = New Panel With {
            .Dock = DockStyle.Bottom,
            .Height = 120,
            .Padding = New Padding(10, 4, 10, 6)
        }
        lblOriginal = New Label() With {
                .Dock = DockStyle.Top,
                .Height = 20,
                .Text = "Your reply"
            }
        txtOriginal = New TextBox() With {
                .Dock = DockStyle.Fill,
                .Multiline = True,
                .ReadOnly = True,
                .ScrollBars = ScrollBars.Vertical,
                .BorderStyle = BorderStyle.FixedSingle,
                .Text = _originalReply
            }
        pnlOriginal.Controls.Add(txtOriginal)
        pnlOriginal.Controls.Add(lblOriginal)

        pnlImproved = New Panel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(10, 6, 10, 4)
        }
        lblImproved = New Label() With {
                .Dock = DockStyle.Top,
                .Height = 20,
                .Text = "Improved reply"
            }
        txtImproved = New TextBox() With {
                .Dock = DockStyle.Fill,
                .Multiline = True,
                .ScrollBars = ScrollBars.Vertical,
                .BorderStyle = BorderStyle.FixedSingle
            }
        pnlImproved.Controls.Add(txtImproved)
        pnlImproved.Controls.Add(lblImproved)

        ' The Fill panel is added first so it is docked last and takes only the space the top and
        ' bottom panels leave. pnlTop is added last, so it is docked above pnlStatus.
        Me.Controls.Add(pnlImproved)
        Me.Controls.Add(pnlOriginal)
        Me.Controls.Add(pnlButtons)
        Me.Controls.Add(pnlStatus)
        Me.Controls.Add(pnlTop)

        AddHandler btnSendImproved.Click, AddressOf OnSendImproved
        AddHandler btnSendMine.Click, AddressOf OnSendMine
        AddHandler btnCancel.Click, AddressOf OnCancel

        ' Enter goes to OnSendImproved, which ignores it until the reply is complete. Escape goes
        ' to OnCancel.
        Me.AcceptButton = btnSendImproved
        Me.CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' Sets every colour from Template's theme flag. Any exception is logged and swallowed, so a
    ''' theming failure leaves default colours instead of stopping construction.
    ''' </summary>
    Private Sub ApplyTheme()
        Try
            Dim isDark As Boolean = Template.IS_DARK_THEME
            Me.BackColor = If(isDark, Template.PANEL_SPLIT_COLOR, ToColor("#CBD5E1"))

            For Each l In {lblStatus, lblImproved, lblOriginal}
                l.ForeColor = Template.FORE_COLOR
                l.BackColor = Template.BACKGROUND_COLOR
            Next

            pnlButtons.BackColor = Template.BACKGROUND_COLOR
            pnlImproved.BackColor = Template.BACKGROUND_COLOR
            pnlOriginal.BackColor = Template.BACKGROUND_COLOR
            pnlStatus.BackColor = Template.BACKGROUND_COLOR
            lblStop.BackColor = Template.BACKGROUND_COLOR
            ' The glyph colour is read inside PaintStopGlyph, so the label must repaint to pick up
            ' the new theme.
            lblStop.Invalidate()

            pnlTop.BackColor = If(isDark, Template.CONTROL_BG_COLOR, ToColor("#F8FAFC"))
            lblTitle.BackColor = pnlTop.BackColor
            lblTitle.ForeColor = Template.FORE_COLOR
            lblClose.BackColor = pnlTop.BackColor
            SetCloseImage()

            For Each t In {txtImproved, txtOriginal}
                t.BackColor = If(isDark, Template.CONTROL_BG_COLOR, Color.White)
                t.ForeColor = Template.FORE_COLOR
            Next

            StyleButtons(isDark)
            ' The status line always uses the error tint, including the initial progress text.
            lblStatus.ForeColor = ErrorTint(isDark)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by the status text and the stop glyph so both use the same red for the current theme.
    ''' </summary>
    Private Shared Function ErrorTint(isDark As Boolean) As Color
        If isDark Then Return ToColor("#FF6B6B")
        Return ToColor("#D32F2F")
    End Function

    Private Sub SetCloseImage()
        lblClose.Image = Func.GetResourceImage(My.Resources.closegc, My.Resources.close_dark)
    End Sub

    ''' <summary>
    ''' Styles only the two secondary buttons here. The primary button's look depends on
    ''' _canSendImproved, so that part goes through RefreshSendImprovedColor.
    ''' </summary>
    Private Sub StyleButtons(isDark As Boolean)
        Dim accent As Color = Template.SELECT_BLUE_COLOR
        Dim btnBg As Color = If(isDark, Template.CONTROL_BG_COLOR, Color.White)
        Dim btnBorder As Color = If(isDark, Template.PANEL_SPLIT_COLOR, ToColor("#CBD5E1"))
        Dim hoverBg As Color = If(isDark, ToColor("#404040"), ToColor("#F1F5F9"))
        Dim downBg As Color = If(isDark, ToColor("#2A2A2A"), ToColor("#E2E8F0"))

        For Each b In {btnSendMine, btnCancel}
            b.BackColor = btnBg
            b.ForeColor = Template.FORE_COLOR
            b.FlatAppearance.BorderColor = btnBorder
            b.FlatAppearance.MouseOverBackColor = hoverBg
            b.FlatAppearance.MouseDownBackColor = downBg
        Next

        RefreshSendImprovedColor(accent, isDark)
    End Sub

    ''' <summary>
    ''' The button is never actually disabled. In the blocked state it only looks disabled: hover
    ''' and pressed colours equal the fill so it shows no feedback, and the cursor becomes
    ''' Cursors.No. Clicks are still rejected by the guard in OnSendImproved.
    ''' </summary>
    Private Sub RefreshSendImprovedColor(accent As Color, isDark As Boolean)
        If _canSendImproved Then
            btnSendImproved.BackColor = accent
            btnSendImproved.FlatAppearance.BorderColor = accent
            btnSendImproved.FlatAppearance.MouseOverBackColor = ToColor("#1675B3")
            btnSendImproved.FlatAppearance.MouseDownBackColor = ToColor("#135F91")
            btnSendImproved.ForeColor = Color.White
            btnSendImproved.Cursor = Cursors.Hand
        Else
            Dim discFill As Color = If(isDark, ToColor("#3A3A3A"), ToColor("#E2E8F0"))
            btnSendImproved.BackColor = discFill
            btnSendImproved.FlatAppearance.BorderColor = discFill
            btnSendImproved.FlatAppearance.MouseOverBackColor = discFill
            btnSendImproved.FlatAppearance.MouseDownBackColor = discFill
            btnSendImproved.ForeColor = If(isDark, ToColor("#BDBDBD"), ToColor("#94A3B8"))
            btnSendImproved.Cursor = Cursors.No
        End If
    End Sub

    ''' <summary>
    ''' Keeps the flag and the button's appearance in step; it rereads the theme each time, so it
    ''' needs no caller-supplied colours.
    ''' </summary>
    Private Sub SetSendImprovedEnabled(value As Boolean)
        _canSendImproved = value
        RefreshSendImprovedColor(Template.SELECT_BLUE_COLOR, Template.IS_DARK_THEME)
    End Sub

    ''' <summary>
    ''' Drag state shared by the three header handlers; _dragOffset is the cursor's screen position
    ''' relative to the form's top-left corner.
    ''' </summary>
    Private _dragging As Boolean = False
    Private _dragOffset As Point
    Private Sub Header_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            _dragging = True
            ' Example: form at (100,100) and cursor at (130,110) give an offset of (30,10). When
            ' the cursor reaches (200,150), MouseMove places the form at (170,140).
            _dragOffset = New Point(MousePosition.X - Me.Left, MousePosition.Y - Me.Top)
        End If
    End Sub
    Private Sub Header_MouseMove(sender As Object, e As MouseEventArgs)
        If _dragging Then
            Me.Location = New Point(MousePosition.X - _dragOffset.X, MousePosition.Y - _dragOffset.Y)
        End If
    End Sub
    Private Sub Header_MouseUp(sender As Object, e As MouseEventArgs)
        _dragging = False
    End Sub

#End Region

#Region "Fields"

    ''' <summary>
    ''' Never Nothing: the constructor turns a Nothing argument into an empty string.
    ''' </summary>
    Private ReadOnly _originalReply As String
    ''' <summary>
    ''' True until the first chunk arrives; that first chunk always replaces the text, whatever
    ''' isStream says.
    ''' </summary>
    Private _firstChunk As Boolean = True
    ''' <summary>
    ''' Set once by completion, an error, Stop or closing. After that, new chunks are dropped, Stop
    ''' does nothing and closing raises no event.
    ''' </summary>
    Private _done As Boolean = False
    ''' <summary>
    ''' Becomes True only when a chunk arrives with isDone; an error or Stop sets it back to False.
    ''' </summary>
    Private _canSendImproved As Boolean = False

#End Region

#Region "Constructor"

    ''' <summary>
    ''' The order matters: the field first (BuildUi reads it), then the controls, then colours and
    ''' localized text, which both need the controls to exist.
    ''' </summary>
    Public Sub New(originalReply As String)
        _originalReply = If(originalReply, String.Empty)
        BuildUi()
        ApplyTheme()
        ApplyLanguage()
    End Sub

#End Region

#Region "Public API"

    ''' <summary>
    ''' Sets the improved-reply text from <paramref name="text"/>; after the
    ''' first chunk the text is appended when <paramref name="isStream"/> is True
    ''' and replaced otherwise.
    ''' </summary>
    Public Sub AppendImprovedReply(text As String, isStream As Boolean, isDone As Boolean)
        ' This method writes to controls directly, so callers must invoke it on the form's UI
        ' thread.
        Try
            If _done Then Return

            ' Turns the literal text "VbCrLf" into a real line break and then makes every line end
            ' CRLF, which a multiline TextBox needs. Mixed input "a" LF "b" CRLF "c" becomes "a"
            ' CRLF "b" CRLF "c" with no doubled breaks.
            Dim q As String = If(text, String.Empty).Replace("VbCrLf", vbCrLf).Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)

            If _firstChunk Then
                ' Only the first chunk loses its leading spaces; later chunks keep them so that
                ' joined words stay separated.
                q = LTrim(q)
                txtImproved.Text = q
                _firstChunk = False
            Else
                If isStream Then
                    txtImproved.Text += q
                Else
                    txtImproved.Text = q
                End If
            End If
            ' Moves the caret to the end so the newest text stays where the user is reading.
            txtImproved.SelectionStart = txtImproved.Text.Length

            ' Completion hides the stop button and progress text, enables the improved send and
            ' focuses the result. Because _done is now set, closing afterwards raises no
            ' StopRequested.
            If isDone Then
                _done = True
                lblStop.Visible = False
                lblStatus.Visible = False
                SetSendImprovedEnabled(True)
                txtImproved.Focus()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Setting _done here means late chunks from the producer are ignored and closing the form does
    ''' not raise StopRequested. The message passes through ChangeLanguageForText before it is
    ''' shown.
    ''' </summary>
    Public Sub ShowErrorStatus(msg As String)
        Try
            _done = True
            lblStop.Visible = False
            lblStatus.Visible = True
            lblStatus.ForeColor = ErrorTint(Template.IS_DARK_THEME)
            lblStatus.Text = ChangeLanguageForText(msg)
            SetSendImprovedEnabled(False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Enum ResultAction
        None = 0
        SendImproved = 1
        SendMine = 2
        Cancel = 3
    End Enum

    ''' <summary>
    ''' Stays None if the form closes without any of the three buttons or the close label being
    ''' used.
    ''' </summary>
    Public Property ChosenAction As ResultAction = ResultAction.None

    Public Event StopRequested As EventHandler

    ''' <summary>
    ''' Reads the live TextBox, so it includes any edits the user made, since txtImproved is not
    ''' read-only.
    ''' </summary>
    Public ReadOnly Property ImprovedText As String
        Get
            Return txtImproved.Text
        End Get
    End Property

    Public ReadOnly Property OriginalText As String
        Get
            Return _originalReply
        End Get
    End Property

#End Region

#Region "Language"

    ''' <summary>
    ''' Replaces the literal texts set in BuildUi and sets the initial progress message shown until
    ''' completion or an error.
    ''' </summary>
    Private Sub ApplyLanguage()
        Try
            Me.Text = ChangeLanguageForText("Improve Reply")
            lblTitle.Text = Me.Text
            lblImproved.Text = ChangeLanguageForText("Improved reply")
            lblOriginal.Text = ChangeLanguageForText("Your reply")
            btnSendImproved.Text = ChangeLanguageForText("Send improved reply")
            btnSendMine.Text = ChangeLanguageForText("Send my reply")
            btnCancel.Text = ChangeLanguageForText("Cancel")
            lblStatus.Text = ChangeLanguageForText("Getting improved reply...")
            _tip.SetToolTip(lblStop, ChangeLanguageForText("Stop"))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Buttons"

    ''' <summary>
    ''' Both checks are needed: the flag blocks a send before completion or after an error or Stop,
    ''' and the text check blocks a blank or whitespace-only reply even after completion.
    ''' </summary>
    Private Sub OnSendImproved(sender As Object, e As EventArgs)
        If _canSendImproved AndAlso Not String.IsNullOrWhiteSpace(txtImproved.Text) Then
            ChosenAction = ResultAction.SendImproved
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Always allowed, even while the improved reply is still arriving. The resulting close raises
    ''' StopRequested through OnFormClosing if it is not done.
    ''' </summary>
    Private Sub OnSendMine(sender As Object, e As EventArgs)
        ChosenAction = ResultAction.SendMine
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub OnCancel(sender As Object, e As EventArgs)
        ChosenAction = ResultAction.Cancel
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

#End Region

#Region "Stop Glyph"

    ''' <summary>
    ''' Draws a 13-pixel rounded square centred in the label, filled with the theme's error colour.
    ''' </summary>
    Private Sub PaintStopGlyph(sender As Object, e As PaintEventArgs)
        Try
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            Dim boxSize As Integer = 13
            ' With the 30-pixel-wide label, filling the 30-pixel status bar height, the box starts
            ' at (30-13)\2 = 8 on both axes.
            Dim boxX As Integer = (lblStop.Width - boxSize) \ 2
            Dim boxY As Integer = (lblStop.Height - boxSize) \ 2
            Dim boxRect As New Rectangle(boxX, boxY, boxSize, boxSize)
            Dim boxRadius As Integer = 3
            Using path As New GraphicsPath()
                ' Four 6-by-6 quarter arcs, one per corner, trace a rounded rectangle with radius
                ' 3; CloseFigure joins the last arc back to the first.
                path.AddArc(boxRect.X, boxRect.Y, boxRadius * 2, boxRadius * 2, 180, 90)
                path.AddArc(boxRect.Right - boxRadius * 2, boxRect.Y, boxRadius * 2, boxRadius * 2, 270, 90)
                path.AddArc(boxRect.Right - boxRadius * 2, boxRect.Bottom - boxRadius * 2, boxRadius * 2, boxRadius * 2, 0, 90)
                path.AddArc(boxRect.X, boxRect.Bottom - boxRadius * 2, boxRadius * 2, boxRadius * 2, 90, 90)
                path.CloseFigure()
                Using bg As New SolidBrush(ErrorTint(Template.IS_DARK_THEME))
                    e.Graphics.FillPath(bg, path)
                End Using
            End Using
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Lifecycle"

    ''' <summary>
    ''' Raises StopRequested when the form is closed before the improved
    ''' reply is done; once it is done (or an error is showing), closing
    ''' raises nothing.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Closing by any route while text is still arriving tells the listener to stop. _done is
        ' set first so a second close does not raise the event again.
        Try
            If Not _done Then
                _done = True
                RaiseEvent StopRequested(Me, EventArgs.Empty)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        ' Called outside the Try so the base closing logic runs even when a handler throws.
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' Raises StopRequested and then switches the form to the stopped state: the improved send is
    ''' blocked, but Send mine and Cancel still work.
    ''' </summary>
    Private Sub OnStopClick(sender As Object, e As EventArgs)
        Try
            If _done Then Return
            RaiseEvent StopRequested(Me, EventArgs.Empty)
            _done = True
            lblStop.Visible = False
            lblStatus.Visible = True
            lblStatus.ForeColor = ErrorTint(Template.IS_DARK_THEME)
            lblStatus.Text = ChangeLanguageForText("Stopped.")
            SetSendImprovedEnabled(False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

End Class
