' Draws the reminder grid as a day view and keeps its rows up to date. Columns 0 and 1 form a time
' gutter, and column 2 is a lane where each event is drawn as a rounded chip with its icon and
' text. Each row's minute of day is stored in its column-0 Tag, and a non-null column-1 Tag marks
' an hour-caption row. The past, current-hour and caption checks all read these tags and compare
' them with the shown date _dcDate. Colours and fonts are built from Template on the first paint,
' and a one-minute timer repaints as time passes and reloads events at midnight.
Imports BELREDOR.Common
Imports BELREDOR.OMDB
Imports BELREDOR.User
Imports BELREDOR.Leave
Imports BELREDOR.Plugin

Partial Public Class frmReminder
    Inherits BELREDOR.Plugin.List
    'Day View design tokens (derived from Common.Template at runtime).

    ' Custom Day View painting: gutter column shows the time caption and each minute;
    ' the lane column paints the event as a floating rounded pill.
    Private Sub dgvReminder_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgvReminder.CellPainting
        Try
            ' Header cells (index -1) are left to the grid's default painting.
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
            ' A missing caption font means the palette was never built, or an earlier build failed
            ' before creating the fonts, so the build is retried on each paint until it succeeds.
            If _dvCaptionFont Is Nothing Then BuildDayViewPalette()
            If e.ColumnIndex = 2 Then
                PaintDayViewLane(e)
            Else
                PaintDayViewGutter(e)
            End If
            ' Set only after custom painting finishes, so if painting throws, the grid falls back
            ' to its default drawing for that cell.
            e.Handled = True
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Linear blend per channel, with the weight clamped to 0..1 and alpha dropped. DvMix(White,
    ''' Black, 0.8) gives 255*0.8 = 204 in each channel.
    ''' </summary>
    Private Shared Function DvMix(c1 As Color, c2 As Color, weight1 As Double) As Color
        Dim w As Double = Math.Max(0, Math.Min(1, weight1))
        Return Color.FromArgb(CInt(c1.R * w + c2.R * (1 - w)), _
                              CInt(c1.G * w + c2.G * (1 - w)), _
                              CInt(c1.B * w + c2.B * (1 - w)))
    End Function

    Private Shared Function DvIsDark(c As Color) As Boolean
        ' Integer luma with 299/587/114 weights. RGB(100,100,100) gives 100, which is below 128
        ' and so counts as dark; RGB(200,200,200) gives 200 and counts as light.
        Return ((CInt(c.R) * 299 + CInt(c.G) * 587 + CInt(c.B) * 114) \ 1000) < 128
    End Function

    ''' <summary>
    ''' Falls back to a plain rectangle when the diameter is zero or larger than the width or
    ''' height. With height 20 and radius 10 the diameter equals the height, so a full pill is
    ''' returned.
    ''' </summary>
    Private Shared Function DvRoundRect(r As Rectangle, radius As Integer) As System.Drawing.Drawing2D.GraphicsPath
        Dim p As New System.Drawing.Drawing2D.GraphicsPath()
        Dim d As Integer = radius * 2
        If d <= 0 OrElse r.Width < d OrElse r.Height < d Then
            p.AddRectangle(r)
            Return p
        End If
        ' The four corner arcs go clockwise from top-left (180°), to top-right (270°),
        ' bottom-right (0°) and bottom-left (90°), so CloseFigure joins them with straight edges.
        p.AddArc(r.X, r.Y, d, d, 180, 90)
        p.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        p.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        p.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        p.CloseFigure()
        Return p
    End Function

    Private Sub BuildDayViewPalette()
        Try
            Dim laneBg As Color = Template.BACKGROUND_COLOR
            Dim docFore As Color = Template.PLUGIN_FORE_COLOR
            ' Every palette entry is derived from the current Template colours, so calling this
            ' again after a theme change recolours the view.
            _dvLaneBg = laneBg
            _dvGutterBg = Template.ROW_DISABLED_BG_COLOR
            ' Rows ahead of now get their own shade of the main background.
            If DvIsDark(laneBg) Then
                ' Dark backgrounds are darkened by 18% black. A lane colour of RGB(40,40,40) gives
                ' 40*0.82 = 32.8, which rounds to 33.
                _dvAheadBg = DvMix(Color.Black, laneBg, 0.18)
            Else
                ' Light theme: blend with the gutter tone.
                _dvAheadBg = DvMix(Template.ROW_DISABLED_BG_COLOR, laneBg, 0.8)
            End If
            _dvNowFore = Color.FromArgb(224, 86, 86)
            _dvDivider = DvMix(Template.PLUGIN_SEP_COLOR, _dvGutterBg, 0.5)
            _dvCaptionLine = DvMix(Template.PLUGIN_SEP_COLOR, laneBg, 0.32)
            _dvCaptionFore = DvMix(docFore, laneBg, 0.72)
            _dvCaptionPastFore = DvMix(docFore, laneBg, 0.45)   ' caption style for hours already past
            _dvMinuteFore = DvMix(docFore, laneBg, 0.55)
            _dvMinutePastFore = DvMix(docFore, laneBg, 0.35)    ' softer numerals for minutes already past
            _dvExactFore = DvMix(Template.HEADER_COLOR, docFore, 0.55)
            _dvSelRing = Template.HEADER_COLOR
            ' Old fonts are disposed before new ones are made, so repeated rebuilds do not pile up
            ' GDI handles.
            If _dvCaptionFont IsNot Nothing Then _dvCaptionFont.Dispose()
            If _dvMinuteFont IsNot Nothing Then _dvMinuteFont.Dispose()
            _dvCaptionFont = New Font("Tahoma", 8.0!, FontStyle.Bold)
            _dvMinuteFont = New Font("Tahoma", 8.0!, FontStyle.Regular)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ' Minutes-of-day for a given row index (ordinal stored in column-0 Tag).
    Private Function DvRowMinutes(rowIndex As Integer) As Integer
        ' The tag is parsed through ToString, so both numeric and string tags work. A missing tag,
        ' non-numeric text or a bad row index all give -1, and every caller treats a negative
        ' value as "no time".
        Try
            Dim t As Object = dgvReminder(0, rowIndex).Tag
            If t Is Nothing Then Return -1
            Dim m As Integer
            If Integer.TryParse(t.ToString(), m) Then Return m
        Catch
        End Try
        Return -1
    End Function

    ' True when the row is an hour-caption row (has a date tag), false for minute ticks.
    Private Function DvIsCaptionRow(rowIndex As Integer) As Boolean
        Try
            ' An index outside the grid throws, and the Catch turns that into False rather than an
            ' error.
            Return dgvReminder(1, rowIndex).Tag IsNot Nothing
        Catch
            Return False
        End Try
    End Function

    ' True when the row's slot (caption: whole hour; minute: minute) is already past.
    Private Function DvIsPastRow(rowIndex As Integer) As Boolean
        Try
            ' When the shown day is not today, every row is past for an earlier day and none is
            ' for a later day, with no per-minute check.
            If _dcDate.Date <> Now.Date Then Return _dcDate.Date < Now.Date
            Dim m As Integer = DvRowMinutes(rowIndex)
            If m < 0 Then Return False
            ' Strictly earlier than the current minute. At 14:05 (845), row 840 is past but row
            ' 845 is not. The 14:00 caption row therefore counts as past, although DvIsNowRow
            ' still matches it.
            Return m < (Hour(Now) * 60 + Minute(Now))
        Catch
            Return False
        End Try
    End Function

    ' True when the row represents the hour containing the current time.
    Private Function DvIsNowRow(rowIndex As Integer) As Boolean
        Try
            If _dcDate.Date <> Now.Date Then Return False
            Dim m As Integer = DvRowMinutes(rowIndex)
            If m < 0 Then Return False
            ' Compares whole hours only. At 14:05, every row from 840 to 899 is a "now" row, but
            ' the gutter uses this only for caption rows.
            Return (m \ 60) = Hour(Now)
        Catch
            Return False
        End Try
    End Function

    ' Display text for an hour-caption gutter cell, honouring the system 12/24 setting.
    Private Function DvCaptionText(rowIndex As Integer) As String
        Try
            Dim m As Integer = DvRowMinutes(rowIndex)
            If m < 0 Then Return String.Empty
            Dim h As Integer = m \ 60
            Dim pattern As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern
            ' Only these two exact patterns give 24-hour captions; any other short-time pattern
            ' falls through to the 12-hour form.
            If pattern.Equals("HH:mm") OrElse pattern.Equals("H:mm") Then
                Return Format(h, "00") & ":00"
            End If
            Dim h12 As Integer = h Mod 12
            ' Hour 0 and hour 12 both give h12 = 0, which becomes 12. So minute 0 is shown as "12
            ' AM", 720 as "12 PM" and 780 as "1 PM".
            If h12 = 0 Then h12 = 12
            If h < 12 Then
                Return h12.ToString() & " AM"
            End If
            Return h12.ToString() & " PM"
        Catch
            Return String.Empty
        End Try
    End Function

    ' Event-type accent colour used for the chip fill.
    Private Function DvAccent(rowIndex As Integer) As Color
        ' Stays -1 when the cell is not a ReminderTextAndImageCell. Cleared rows also hold -1,
        ' because ClearReminderByIndex resets ReminderType to it.
        Dim evType As Short = -1
        Try
            Dim rc = TryCast(dgvReminder(2, rowIndex), ReminderTextAndImageCell)
            If rc IsNot Nothing Then evType = rc.ReminderType
        Catch
        End Try
        Select Case evType
            Case ReminderType.Meeting
                Return Template.HEADER_COLOR
            Case ReminderType.Leave
                Return Color.FromArgb(155, 111, 208)
            Case ReminderType.Task, ReminderType.OwnTask
                Return Color.FromArgb(217, 155, 48)
            Case ReminderType.Reminder, ReminderType.Meeting
                Return Color.FromArgb(58, 169, 129)
            Case ReminderType.OtherCalendar
                Return Color.FromArgb(138, 166, 196)
            ' Unknown or cleared types get a neutral tone: 55% of the foreground blended into the
            ' background.
            Case Else
                Return DvMix(Template.PLUGIN_FORE_COLOR, Template.BACKGROUND_COLOR, 0.55)
        End Select
    End Function

    Private Sub StartDayViewClock()
        Try
            ' Calling this again while the timer exists does nothing, so only one timer and one
            ' handler are ever attached.
            If _dvClockTimer IsNot Nothing Then Exit Sub
            _dvLastTick = Now
            _dvClockTimer = New System.Windows.Forms.Timer()
            _dvClockTimer.Interval = 60000
            AddHandler _dvClockTimer.Tick, AddressOf DayViewClockTick
            _dvClockTimer.Enabled = True
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub DayViewClockTick(sender As Object, e As EventArgs)
        Try
            Dim nowDt As Date = Now
            ' The timer is not aligned to minute boundaries, so ticks are compared with the last
            ' handled minute, and a tick that falls in the same minute is skipped.
            If nowDt.Date = _dvLastTick.Date AndAlso nowDt.Hour = _dvLastTick.Hour AndAlso nowDt.Minute = _dvLastTick.Minute Then Exit Sub

            Dim prevDt As Date = _dvLastTick
            ' The last tick is updated before the grid check, so a disposed grid does not cause
            ' the same rollover to be handled on every later tick.
            _dvLastTick = nowDt

            If dgvReminder Is Nothing OrElse dgvReminder.IsDisposed Then Exit Sub

            If nowDt.Date <> prevDt.Date Then
                ' A view showing yesterday follows the clock to today; a view pinned to some other
                ' date is left alone.
                If _dcDate.Date = prevDt.Date Then _dcDate = nowDt.Date
                ' The week range is shifted only when the old day was inside it and the new day
                ' falls outside it.
                If prevDt.Date >= _wcStartDate.Date AndAlso prevDt.Date <= _wcEndDate.Date Then
                    If nowDt.Date < _wcStartDate.Date OrElse nowDt.Date > _wcEndDate.Date Then
                        SetWeeklyStartEndDate(nowDt.Date)
                    End If
                End If
                ' A full reload replaces the repaint, and it runs even when the grid is hidden.
                ReloadEvents()
                Exit Sub
            End If

            If Not dgvReminder.Visible Then Exit Sub
            ' Repainting updates the past, ahead and current-hour shading.
            dgvReminder.Invalidate()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub EndDayViewClock()
        Try
            If _dvClockTimer Is Nothing Then Exit Sub
            _dvClockTimer.Enabled = False
            RemoveHandler _dvClockTimer.Tick, AddressOf DayViewClockTick
            _dvClockTimer.Dispose()
            _dvClockTimer = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub PaintDayViewGutter(e As DataGridViewCellPaintingEventArgs)
        Dim r As Rectangle = e.CellBounds
        Using b As New SolidBrush(_dvGutterBg)
            e.Graphics.FillRectangle(b, r)
        End Using
        ' Column 0 gets only the gutter background. Column 1 gets the divider on its right edge
        ' and the time text.
        If e.ColumnIndex = 1 Then
            Using p As New Pen(_dvDivider)
                e.Graphics.DrawLine(p, r.Right - 1, r.Top, r.Right - 1, r.Bottom)
            End Using
            Dim isPast As Boolean = DvIsPastRow(e.RowIndex)
            Dim isNow As Boolean = DvIsNowRow(e.RowIndex)
            Dim txt As String
            Dim f As Font
            Dim fc As Color
            If DvIsCaptionRow(e.RowIndex) Then
                txt = DvCaptionText(e.RowIndex)
                f = _dvCaptionFont
                ' The current hour's colour takes precedence over the past colour.
                If isNow Then fc = _dvNowFore Else fc = If(isPast, _dvCaptionPastFore, _dvCaptionFore)
            Else
                Dim mm As Integer = DvRowMinutes(e.RowIndex)
                ' A minute row without a parsable time is left as plain background.
                If mm < 0 Then Return
                txt = Format(mm Mod 60, "00")
                f = _dvMinuteFont
                ' Minutes on :00 and :30 use the normal or past numeral colour; every other minute
                ' uses _dvExactFore. So 630 shows "30" in the normal colour, while 615 shows "15"
                ' in the exact colour.
                If mm Mod 30 <> 0 Then fc = _dvExactFore Else fc = If(isPast, _dvMinutePastFore, _dvMinuteFore)
            End If
            If Not String.IsNullOrEmpty(txt) Then
                ' The text is right-aligned with a 5-pixel inset, which clears the divider drawn
                ' at Right - 1.
                Dim tr As New Rectangle(r.X, r.Y, r.Width - 4 - 1, r.Height)
                TextRenderer.DrawText(e.Graphics, txt, f, tr, fc, TextFormatFlags.NoClipping Or TextFormatFlags.Right Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
            End If
        End If
    End Sub

    Private Sub PaintDayViewLane(e As DataGridViewCellPaintingEventArgs)
        Dim r As Rectangle = e.CellBounds
        Dim isPast As Boolean = DvIsPastRow(e.RowIndex)
        ' Rows still to come get _dvAheadBg, and past rows keep the plain lane colour.
        Dim laneBg As Color = If(isPast, _dvLaneBg, _dvAheadBg)
        Dim selected As Boolean = (e.State And DataGridViewElementStates.Selected) = DataGridViewElementStates.Selected
        Using b As New SolidBrush(laneBg)
            e.Graphics.FillRectangle(b, r)
        End Using

        Dim txt As String = String.Empty
        If e.FormattedValue IsNot Nothing Then txt = e.FormattedValue.ToString()
        ' A cell holding only whitespace counts as empty, so no chip is drawn for it.
        Dim hasEvent As Boolean = txt.Trim().Length > 0

        Dim chip As Rectangle = Rectangle.Empty
        Dim lf As Font = e.CellStyle.Font
        Dim iconExtra As Integer = DV_ICON + 12
        If hasEvent Then
            ' The chip height is capped at DV_CHIP_MAX_H and always leaves at least a 1-pixel
            ' margin above and below; the chip is then centred vertically.
            Dim ch As Integer = Math.Min(DV_CHIP_MAX_H, r.Height - 2)
            Dim cy As Integer = r.Y + (r.Height - ch) \ 2
            ' The text width is capped so the chip, including its 12-pixel icon padding and
            ' 10-pixel end padding, fits the cell. It is never smaller than DV_CHIP_MAX_H, even in
            ' very narrow cells.
            Dim maxW As Integer = r.Width - 12 - iconExtra - 10
            If maxW < DV_CHIP_MAX_H Then maxW = DV_CHIP_MAX_H
            Dim textW As Integer = TextRenderer.MeasureText(e.Graphics, txt, lf, New Size(maxW, ch), TextFormatFlags.NoPadding).Width
            If textW > maxW Then textW = maxW
            ' The chip hugs its text: icon area plus measured text plus 10 pixels, and never wider
            ' than the cell minus 12. In a 200-pixel cell, no chip exceeds 188 pixels.
            Dim cw As Integer = iconExtra + textW + 10
            Dim maxCw As Integer = r.Width - 12
            If cw > maxCw Then cw = maxCw
            chip = New Rectangle(r.X + 4, cy, cw, ch)
        End If

        If DvIsCaptionRow(e.RowIndex) Then
            ' Caption rows get a horizontal rule across the middle. It starts 8 pixels past the
            ' chip when there is an event, and is skipped when less than 12 pixels remain.
            Dim lineY As Integer = r.Y + r.Height \ 2
            Dim lineX As Integer = r.X + 6
            If hasEvent Then lineX = chip.Right + 8
            If lineX < r.Right - 12 Then
                Using p As New Pen(_dvCaptionLine)
                    e.Graphics.DrawLine(p, lineX, lineY, r.Right - 10, lineY)
                End Using
            End If
        End If

        If Not hasEvent Then
            If selected Then
                ' An empty selected slot gets a 40% selection tint instead of a chip.
                Using b As New SolidBrush(DvMix(Template.ROW_SEL_BG_COLOR, laneBg, 0.4))
                    e.Graphics.FillRectangle(b, New Rectangle(r.X + 4, r.Y + 2, r.Width - DV_ICON, r.Height - 4))
                End Using
            End If
            Return
        End If

        Dim accent As Color = DvAccent(e.RowIndex)
        ' Selected chips get a stronger tint of the accent colour: 30% instead of 18%.
        Dim fillW As Double = If(selected, 0.3, 0.18)
        ' The grid's smoothing mode is saved and restored after the chip is drawn, so
        ' anti-aliasing does not carry over to other cells.
        Dim smAa As System.Drawing.Drawing2D.SmoothingMode = e.Graphics.SmoothingMode
        e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
        ' With radius equal to half the chip height, DvRoundRect gives a full pill shape.
        Using path As System.Drawing.Drawing2D.GraphicsPath = DvRoundRect(chip, chip.Height \ 2)
            Using fb As New SolidBrush(DvMix(accent, laneBg, fillW))
                e.Graphics.FillPath(fb, path)
            End Using
            If selected Then
                Using ringPen As New Pen(DvMix(_dvSelRing, laneBg, 0.85))
                    e.Graphics.DrawPath(ringPen, path)
                End Using
            End If
        End Using
        e.Graphics.SmoothingMode = smAa

        Try
            ' Errors while drawing the icon are ignored, so a bad image never stops the text from
            ' being drawn.
            Dim rc = TryCast(dgvReminder(2, e.RowIndex), ReminderTextAndImageCell)
            If rc IsNot Nothing AndAlso rc.Image IsNot Nothing Then
                e.Graphics.DrawImage(rc.Image, chip.X + 6, chip.Y + (chip.Height - DV_ICON) \ 2, DV_ICON, DV_ICON)
            End If
        Catch ex As Exception
        End Try

        Dim flags As TextFormatFlags = TextFormatFlags.VerticalCenter Or TextFormatFlags.WordEllipsis Or TextFormatFlags.NoPadding
        ' Text detected as right-to-left is laid out and aligned from the right.
        If Func.IsRTL(txt) Then flags = flags Or TextFormatFlags.RightToLeft Or TextFormatFlags.Right
        ' The text area starts after the icon area and leaves 8 pixels at the end. WordEllipsis
        ' truncates text that does not fit.
        Dim textRect As New Rectangle(chip.X + iconExtra, chip.Y, chip.Width - iconExtra - 8, chip.Height)
        TextRenderer.DrawText(e.Graphics, txt, lf, textRect, e.CellStyle.ForeColor, flags)
    End Sub

    Private Sub dgvReminder_Scroll(sender As Object, e As ScrollEventArgs) Handles dgvReminder.Scroll
        Try
            ' Me.Tag holds the index of the row that was first on screen at the previous scroll.
            ' The handler exits when that row's cell has IsMeeting equal to 7 or priority equal to
            ' "00".
            If DirectCast(dgvReminder(2, CInt(Me.Tag)), ReminderTextAndImageCell).IsMeeting = 7 Then Exit Sub
            If DirectCast(dgvReminder(2, CInt(Me.Tag)), ReminderTextAndImageCell).priority = "00" Then Exit Sub
            ' When the new top row has no column-0 value, its column-1 value is kept in
            ' pnlTopReminder.Tag.
            If dgvReminder(0, dgvReminder.FirstDisplayedScrollingRowIndex).Value = Nothing Then
                Me.pnlTopReminder.Tag = dgvReminder(1, dgvReminder.FirstDisplayedScrollingRowIndex).Value
            End If
            ' Row tags are minutes of day, and 720 is 12*60. A top row tagged 780 gives "1" and
            ' shows "PM", while one tagged 600 gives an empty string, which equals Nothing in VB,
            ' and shows "AM".
            Dim tmp As String = IIf(dgvReminder(0, dgvReminder.FirstDisplayedScrollingRowIndex).Tag >= 720, "1", "")
            ' The top row's column-1 text is copied to the cell's dvalue before being replaced by
            ' AM/PM.
            DirectCast(dgvReminder(2, dgvReminder.FirstDisplayedScrollingRowIndex), ReminderTextAndImageCell).dvalue = dgvReminder(1, dgvReminder.FirstDisplayedScrollingRowIndex).Value
            dgvReminder(1, dgvReminder.FirstDisplayedScrollingRowIndex).Value = IIf(tmp = Nothing, "AM", "PM")
            ' When the top row has changed, the previous top row's column-1 text is reset: to the
            ' cell's priority when its column-0 value is empty, otherwise to "00".
            If CInt(Me.Tag) <> dgvReminder.FirstDisplayedScrollingRowIndex Then
                If dgvReminder(0, CInt(Me.Tag)).Value = Nothing Then
                    dgvReminder(1, CInt(Me.Tag)).Value = DirectCast(dgvReminder(2, CInt(Me.Tag)), ReminderTextAndImageCell).priority
                Else
                    dgvReminder(1, CInt(Me.Tag)).Value = "00"
                End If
            End If
            ' Records the new top row for the next scroll.
            Me.Tag = dgvReminder.FirstDisplayedScrollingRowIndex
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Sub ClearReminder(ByVal lRowData As Int32)
        Try
            Dim slRow = GetRowByTag(lRowData)
            ' Date 1900-01-01 is the same value as ClearReminderByIndex's optional default.
            ClearReminderByIndex(slRow, New Date(1900, 1, 1))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Sub ClearReminderByIndex(ByVal indx As Short, Optional ByVal reminderDate As Date = #1/1/1900#, Optional ByVal edit As Boolean = False)
        Try
            ' An index of -1, or an empty grid, clears nothing.
            If Not indx = -1 AndAlso dgvReminder.RowCount > 0 Then
                dgvReminder.Rows(indx).Cells(2).Value = String.Empty
                CurrentRowIndex = indx
                ' A 1x1 bitmap is assigned as the image rather than Nothing, so the lane painter's
                ' Image check still passes.
                Dim clrx As New Bitmap(1, 1)
                DirectCast(dgvReminder(2, indx), ReminderTextAndImageCell).Image = clrx
                DirectCast(dgvReminder(2, indx), ReminderTextAndImageCell).ReminderID = 0
                ' A type of -1 makes DvAccent fall back to the neutral colour.
                DirectCast(dgvReminder(2, indx), ReminderTextAndImageCell).ReminderType = -1
                DirectCast(dgvReminder(2, indx), ReminderTextAndImageCell).ModuleType = String.Empty
                DirectCast(dgvReminder(2, indx), ReminderTextAndImageCell).HavePermission = False
                DirectCast(dgvReminder(2, indx), ReminderTextAndImageCell).IsSelfApproval = False
                DirectCast(dgvReminder(2, indx), ReminderTextAndImageCell).RemoteServerID = 0
                ' A cleared row is removed only when not editing, when its column-0 minute tag is
                ' 0 and when the cell is flagged IsMeeting; otherwise the time slot stays as an
                ' empty row.
                If Not edit AndAlso dgvReminder(0, indx).Tag = 0 AndAlso DirectCast(dgvReminder(2, indx), ReminderTextAndImageCell).IsMeeting Then
                    dgvReminder.Rows.RemoveAt(indx)
                End If
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Sub ClearReminderByReminderID(ByVal reminderID As Long, Optional ByVal reminderDate As Date = #1/1/1900#, Optional ByVal eventType As Short = 0, Optional ByVal edit As Boolean = False, Optional ByVal remoteServerID As Long = 0)
        Try
            ' The row lookup uses the reminder id, event type and remote server id together, and
            ' the clear keeps the caller's edit flag.
            Dim slRow = GetRowByReminderID(reminderID, eventType, remoteServerID)
            ClearReminderByIndex(slRow, reminderDate, edit)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub CheckLeaveFinishedEventInDayView(pItmx As BELREDOR.OMDB.DTO.Reminder, rowindex As Integer)
        Try
            ' Leave events that IsFinishedEvent reports as finished at the current time are
            ' flagged IsLeaveApproved on their lane cell. Any exception is logged and the flag is
            ' left unchanged.
            If IsFinishedEvent(pItmx.ReminderID, CType(pItmx.Type, Short), Now, pItmx.StartTime, pItmx.EndTime, CType(pItmx.Repeat, Boolean), pItmx.Duration, pItmx.ModuleID.Value) Then
                DirectCast(dgvReminder(2, rowindex), ReminderTextAndImageCell).IsLeaveApproved = True
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub DisplayIconAndText(ByVal pRow As Integer, ByVal pType As Integer, ByVal pText As String, ByVal pDate As Date, Optional ByVal pbolClr As Boolean = False, Optional ByVal pItmx As BELREDOR.OMDB.DTO.Reminder = Nothing, Optional ByVal repeat As Boolean = False, Optional ByVal reminderID As Long = 0, Optional ByVal reminderUsers As String = "", Optional ByVal havePermissionToEdit As Boolean = False, Optional moduleID As Long = 0, Optional remoteServerID As Long = 0)
        Dim ns As String
        Try
            Dim rmType As Short
            With dgvReminder
                CurrentRowIndex = pRow
                ' TextRenderer treats a single & as a mnemonic prefix when NoPrefix is not set, so
                ' doubling it makes the lane draw a literal &.
                pText = pText.Replace("&", "&&")
                .Item(2, pRow).Value = pText
                ' The cell Tag holds the event date in the form ConvertFullDate produces; the lane
                ' painter uses FormattedValue, not this tag.
                .Item(2, pRow).Tag = ConvertFullDate(pDate)
                .Item(2, pRow).Selected = True
                DirectCast(.Item(2, pRow), ReminderTextAndImageCell).ReminderType = pType
                DirectCast(.Item(2, pRow), ReminderTextAndImageCell).ReminderID = reminderID
                DirectCast(.Item(2, pRow), ReminderTextAndImageCell).RemoteServerID = remoteServerID
                If Not pItmx Is Nothing Then
                    If pItmx.Type = ReminderType.Leave Then
                        CheckLeaveFinishedEventInDayView(pItmx, pRow)
                    End If
                    If String.IsNullOrEmpty(pItmx.Repeat) Then
                        pItmx.Repeat = False
                    End If
                    DirectCast(.Item(2, pRow), ReminderTextAndImageCell).notification = pItmx.Repeat
                    DirectCast(.Item(2, pRow), ReminderTextAndImageCell).ModuleType = pItmx.ModuleType
                    ' Marked as self-approval when the creator and the organiser are the same.
                    DirectCast(.Item(2, pRow), ReminderTextAndImageCell).IsSelfApproval = pItmx.CreatedBy = pItmx.Organizer
                    ' When a DTO is supplied, the edit permission is recomputed from it and
                    ' overrides the havePermissionToEdit argument.
                    havePermissionToEdit = ReminderActions.HavePermissionToEdit(pItmx.Organizer, pItmx.CreatedBy, ConvertTypeToSource(pType), pItmx.ModuleID, pItmx.UserRole, pItmx.OriginatedBy, "", 0, 0, False)
                ElseIf repeat Then
                    DirectCast(.Item(2, pRow), ReminderTextAndImageCell).notification = repeat
                End If
                DirectCast(.Item(2, pRow), ReminderTextAndImageCell).HavePermission = havePermissionToEdit
                If pbolClr Then
                    If dgvReminder(2, pRow).Style.BackColor <> _disabledColor Then
                        ' With pbolClr set, the cell is given the disabled colour once its row
                        ' minute is at or before the current minute, for example row 600 at 10:00
                        ' or later. A cell already in that colour is not changed again.
                        If dgvReminder(0, pRow).Tag <= Hour(Now) * 60 + Minute(Now) Then
                            CurrentRowIndex = pRow
                            dgvReminder(2, pRow).Style.BackColor = _disabledColor
                        End If
                        CurrentRowIndex = pRow
                    End If
                End If
                ns = String.Empty
                If Not pItmx Is Nothing Then
                    ns = pItmx.ModuleType
                    moduleID = pItmx.ModuleID
                End If
                rmType = pType
                If Not pItmx Is Nothing AndAlso Not String.IsNullOrEmpty(pItmx.Users) Then reminderUsers = pItmx.Users
                ' A meeting whose users list contains only the current user is shown with the
                ' plain reminder icon. Its stored ReminderType is still Meeting.
                If pType = ReminderType.Meeting AndAlso Not String.IsNullOrEmpty(reminderUsers) AndAlso ContainsCurrentUserOnly(reminderUsers) Then
                    rmType = ReminderType.Reminder
                End If
                DirectCast(.Item(2, pRow), ReminderTextAndImageCell).Image = GetEventImage(rmType, ns, moduleID)
                ' An immediate Refresh, rather than Invalidate, so the new text and icon appear at
                ' once.
                .Refresh()
            End With
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

End Class
