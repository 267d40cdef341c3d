' Paints and maintains the day view of the reminder grid: a gutter column shows hour captions and
' minute marks, and a lane column draws each reminder as a rounded chip tinted by its type.
' BuildDayViewPalette derives the colours and fonts from the application theme, and the paint
' routines use them together with each row's minute offset, kept in the column-0 Tag, and the
' caption marker, kept in the column-1 Tag. A one-minute timer repaints the grid so the past and
' current-hour shading follows the clock, and it reloads events when the date rolls over. The
' remaining routines fill or reset the reminder data held in the custom column-2 cell, which the
' lane painter reads for the icon, the accent and the text.
Imports DDay.iCal
Imports BELREDOR.Common
Imports BELREDOR.Common.CalendarDay
Imports BELREDOR.Common.ReminderTextAndImageCell
Imports BELREDOR.Common.Template
Imports BELREDOR.OMDB.DTO
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Globalization
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.IO

Partial Public Class frmReminder
    Inherits BELREDOR.Plugin.List

#Region "Declaration"


#End Region


#Region "Day View Chip Background"

    ''' <summary>
    ''' Build a pill / stadium rounded-rectangle path.
    ''' </summary>
    Private Shared Function DvRoundRect( _
            ByVal r As Rectangle, _
            ByVal radius As Integer _
        ) As GraphicsPath

        ' The path is returned to the caller, who must dispose it; the lane painter does this with
        ' a Using block.
        Dim path As New GraphicsPath()
        ' d is the arc diameter. Callers pass half the chip height as the radius, so a 20-pixel
        ' chip gets d = 20 and each end becomes a full semicircle, which gives a pill shape.
        Dim d As Integer = radius * 2

        ' When the diameter is larger than either side, the arcs would overlap, so a plain
        ' rectangle is used instead.
        If d <= 0 OrElse r.Width < d OrElse r.Height < d Then
            path.AddRectangle(r)
            Return path
        End If

        ' The corners are added clockwise from top-left (start angles 180, 270, 0 and 90).
        ' GraphicsPath joins consecutive arcs with straight edges, and CloseFigure adds the last
        ' edge back to the start.
        path.AddArc(r.X, r.Y, d, d, 180, 90)
        path.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        path.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        path.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function

#End Region

#Region "Day View Theming"

    ''' <summary>
    ''' Day View palette, derived from the application theme so the calendar
    ''' follows the user's chosen theme (light / dark / custom).
    ''' </summary>
    Private Sub BuildDayViewPalette()
        Try
            ' Upcoming ("ahead") rows get a different shade than past rows. On dark lane colours
            ' black is mixed in; on light ones the disabled-row colour is mixed in.
            Dim laneBg As Color = BACKGROUND_COLOR
            Dim fore As Color = PLUGIN_FORE_COLOR
            _dvLaneBg = laneBg
            _dvGutterBg = ROW_DISABLED_BG_COLOR
            If DvIsDark(laneBg) Then
                _dvAheadBg = DvMix(Color.Black, laneBg, 0.18)
            Else : _dvAheadBg = DvMix(ROW_DISABLED_BG_COLOR, laneBg, 0.8)
            End If
            ' The current-hour caption colour is fixed and does not follow the theme.
            _dvNowFore = Color.FromArgb(224, 86, 86)
            _dvDivider = DvMix(PLUGIN_SEP_COLOR, _dvGutterBg, 0.5)
            _dvCaptionLine = DvMix(PLUGIN_SEP_COLOR, laneBg, 0.32)
            _dvCaptionFore = DvMix(fore, laneBg, 0.72)
            _dvCaptionPastFore = DvMix(fore, laneBg, 0.45)
            _dvMinuteFore = DvMix(fore, laneBg, 0.55)
            _dvMinutePastFore = DvMix(fore, laneBg, 0.35)
            _dvExactFore = DvMix(HEADER_COLOR, fore, 0.55)
            _dvSelRing = HEADER_COLOR
            ' The previous fonts are disposed before new ones are created, so rebuilding the
            ' palette on a theme change does not leave old font handles behind.
            If _dvCaptionFont IsNot Nothing Then _dvCaptionFont.Dispose()
            If _dvMinuteFont IsNot Nothing Then _dvMinuteFont.Dispose()
            _dvCaptionFont = New Font("Tahoma", 8, FontStyle.Bold)
            _dvMinuteFont = New Font("Tahoma", 8, FontStyle.Regular)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Minute offset of a row, derived from its Tag.
    ''' </summary>
    Private Function DvRowMinutes(ByVal rowIndex As Integer) As Integer
        ' Returns the row's minute of day, parsed from the column-0 Tag. It returns -1 when the
        ' tag is missing or not an integer, or when the cell access throws. Every caller treats a
        ' negative value as "no time".
        Try
            Dim tagVal = dgvReminder(0, rowIndex).Tag
            If tagVal Is Nothing Then Return -1
            Dim m As Integer
            If Integer.TryParse(tagVal.ToString(), m) Then Return m
        Catch
        End Try
        Return -1
    End Function

    Private Function DvIsCaptionRow(ByVal rowIndex As Integer) As Boolean
        ' Only hour caption rows carry a column-1 Tag; any failure counts as "not a caption".
        Try
            Return (dgvReminder(1, rowIndex).Tag IsNot Nothing)
        Catch
            Return False
        End Try
    End Function

    Private Function DvIsPastRow(ByVal rowIndex As Integer) As Boolean
        Try
            ' When the view shows another date, the whole day is past or future. Only today is
            ' compared minute by minute.
            If _dcDate.Date <> Now.Date Then Return _dcDate.Date < Now.Date
            Dim m As Integer = DvRowMinutes(rowIndex)
            If m < 0 Then Return False
            ' Example: at 14:05 the current minute is 845, so the 14:00 row (840) is past and the
            ' 14:30 row (870) is not.
            Return m < (Hour(Now) * 60 + Minute(Now))
        Catch
            Return False
        End Try
    End Function

    Private Function DvIsNowRow(ByVal rowIndex As Integer) As Boolean
        Try
            ' Every row in the current hour counts as "now". At 14:05, rows 840 through 899 all
            ' give 14 from m \ 60.
            If _dcDate.Date <> Date.Now.Date Then Return False
            Dim m As Integer = DvRowMinutes(rowIndex)
            If m < 0 Then Return False
            Return (m \ 60) = Hour(Date.Now)
        Catch
            Return False
        End Try
    End Function

    Private Function DvCaptionText(ByVal rowIndex As Integer) As String
        Try
            Dim m As Integer = DvRowMinutes(rowIndex)
            If m < 0 Then Return String.Empty
            Dim h As Integer = m \ 60
            Dim f As String = CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern
            ' Only these two exact patterns select 24-hour captions; any other short-time pattern
            ' gets 12-hour text. Example: m = 780 gives h = 13, shown as "13:00" or "1 PM".
            If f.Equals("HH:mm") OrElse f.Equals("H:mm") Then
                Return Format(h, "00") & ":00"
            Else
                Dim hh As Integer = h Mod 12
                ' Hour 0 and hour 12 both give 0 from Mod 12. They are shown as 12, so midnight
                ' reads "12 AM" and noon reads "12 PM".
                If hh = 0 Then hh = 12
                Return hh.ToString() & If(h < 12, " AM", " PM")
            End If
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Accent color for the chip icon / pill tint.
    ''' </summary>
    Private Function DvAccent(ByVal rowIndex As Integer) As Color
        Dim t As Short = -1
        Try
            ' If the cell is not a ReminderTextAndImageCell, or the lookup throws, t stays -1 and
            ' the neutral colour in Case Else is used.
            Dim rt = TryCast(dgvReminder(2, rowIndex), BELREDOR.Common.ReminderTextAndImageCell)
            If rt IsNot Nothing Then t = rt.ReminderType
        Catch
        End Try
        Select Case t
            Case 7 : Return HEADER_COLOR
            Case 10 : Return Color.FromArgb(155, 111, 208)
            Case 8, 9 : Return Color.FromArgb(217, 155, 48)
            Case 0, 1 : Return Color.FromArgb(58, 169, 129)
            Case 11 : Return Color.FromArgb(138, 166, 196)
            Case Else : Return DvMix(PLUGIN_FORE_COLOR, BACKGROUND_COLOR, 0.55)
        End Select
    End Function

    ''' <summary>
    ''' Refresh the day view once a minute (past/future + Now highlight).
    ''' </summary>
    Private Sub StartDayViewClock()
        Try
            ' A running timer is reused, so calling this more than once never stacks handlers.
            If _dvClockTimer IsNot Nothing Then Exit Sub
            ' Seeding the last tick lets the first Tick tell whether the minute or the date has
            ' changed since start.
            _dvLastTick = Date.Now
            _dvClockTimer = New Timer()
            _dvClockTimer.Interval = 60000
            AddHandler _dvClockTimer.Tick, AddressOf DayViewClockTick
            _dvClockTimer.Enabled = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub DayViewClockTick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim now As Date = Date.Now
            ' Ticks that land in the same minute as the last one do nothing, so the grid is
            ' repainted at most once per clock minute.
            If now.Date = _dvLastTick.Date AndAlso now.Hour = _dvLastTick.Hour AndAlso now.Minute = _dvLastTick.Minute Then
                Exit Sub
            End If
            Dim prevDate As Date = _dvLastTick.Date
            _dvLastTick = now
            If dgvReminder Is Nothing OrElse dgvReminder.IsDisposed Then Exit Sub

            ' Day rolled over: drag the view onto the new day.
            If now.Date <> prevDate Then
                ' The day view follows the clock only if it was showing the day that just ended; a
                ' date the user navigated to stays put.
                If _dcDate.Date = prevDate Then _dcDate = now.Date
                ' The weekly range is moved only if it held the old day and does not hold the new
                ' one.
                If prevDate >= _wcStartDate.Date AndAlso prevDate <= _wcEndDate.Date AndAlso
                   (now.Date < _wcStartDate.Date OrElse now.Date > _wcEndDate.Date) Then
                    SetWeeklyStartEndDate(now.Date)
                End If
                ' On rollover, events are reloaded for the new dates and the plain repaint below
                ' is skipped.
                ReloadEvents()
                Exit Sub
            End If

            ' A hidden grid is not invalidated; the next tick after it becomes visible repaints
            ' it.
            If Not dgvReminder.Visible Then Exit Sub
            dgvReminder.Invalidate()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stop the day view clock.
    ''' </summary>
    Private Sub EndDayViewClock()
        Try
            ' The handler is removed before disposal, and the field is cleared so
            ' StartDayViewClock can create a fresh timer later.
            If _dvClockTimer Is Nothing Then Exit Sub
            _dvClockTimer.Enabled = False
            RemoveHandler _dvClockTimer.Tick, AddressOf DayViewClockTick
            _dvClockTimer.Dispose()
            _dvClockTimer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub PaintDayViewGutter( _
            ByVal e As DataGridViewCellPaintingEventArgs _
        )

        Dim b As Rectangle = e.CellBounds
        Using g As New SolidBrush(_dvGutterBg)
            ' Every gutter cell gets the gutter background. Only column 1 continues on to get the
            ' divider and text.
            e.Graphics.FillRectangle(g, b)
        End Using

        If e.ColumnIndex <> 1 Then Exit Sub

        Using dp As New Pen(_dvDivider)
            e.Graphics.DrawLine(dp, b.Right - 1, b.Top, b.Right - 1, b.Bottom)
        End Using

        Dim pastRow As Boolean = DvIsPastRow(e.RowIndex)
        Dim nowRow As Boolean = DvIsNowRow(e.RowIndex)

        Dim txt As String
        Dim fnt As Font
        Dim fclr As Color
        ' Caption rows show the hour. The "now" colour takes precedence over the past and normal
        ' colours.
        If DvIsCaptionRow(e.RowIndex) Then
            txt = DvCaptionText(e.RowIndex)
            fnt = _dvCaptionFont
            If nowRow Then
                fclr = _dvNowFore
            Else : fclr = If(pastRow, _dvCaptionPastFore, _dvCaptionFore)
            End If
        Else
            Dim m As Integer = DvRowMinutes(e.RowIndex)
            ' A row without a minute offset keeps its background and divider but gets no text.
            If m < 0 Then Exit Sub
            txt = Format(m Mod 60, "00")
            fnt = _dvMinuteFont
            ' Rows off the half-hour use the "exact" colour whether past or not. For example,
            ' 14:15 shows "15" in that colour, while 14:30 shows "30" in the past or normal minute
            ' colour.
            If (m Mod 30) <> 0 Then
                fclr = _dvExactFore
            Else : fclr = If(pastRow, _dvMinutePastFore, _dvMinuteFore)
            End If
        End If

        If Not String.IsNullOrEmpty(txt) Then
            ' The text is right-aligned to a box ending 5 pixels short of the cell edge, which
            ' keeps it clear of the divider drawn at Right - 1.
            Dim tr As New Rectangle(b.X, b.Y, b.Width - 4 - 1, b.Height)
            TextRenderer.DrawText(e.Graphics, txt, fnt, tr, _
               fclr, _
               TextFormatFlags.NoClipping Or TextFormatFlags.Right Or _
               TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
        End If
    End Sub

    Private Sub PaintDayViewLane( _
            ByVal e As DataGridViewCellPaintingEventArgs _
        )

        Dim b As Rectangle = e.CellBounds
        Dim pastRow As Boolean = DvIsPastRow(e.RowIndex)
        Dim selected As Boolean = ((e.State And DataGridViewElementStates.Selected) = DataGridViewElementStates.Selected)

        ' Past rows keep the plain lane colour and upcoming rows use the "ahead" shade. The chip
        ' tint below is mixed with this same colour.
        Dim laneFill As Color = If(pastRow, _dvLaneBg, _dvAheadBg)
        Using lb As New SolidBrush(laneFill)
            e.Graphics.FillRectangle(lb, b)
        End Using

        Dim txt As String = String.Empty
        If e.FormattedValue IsNot Nothing Then txt = e.FormattedValue.ToString()
        Dim hasText As Boolean = (txt.Trim().Length > 0)

        Dim chip As Rectangle = Rectangle.Empty
        Dim chipFont As Font = e.CellStyle.Font
        ' textLeft reserves room at the chip's left for the icon (drawn at chip.X + 6) plus a gap
        ' before the text.
        Dim textLeft As Integer = DV_ICON + 12
        If hasText Then
            Dim chipH As Integer = Math.Min(DV_CHIP_MAX_H, b.Height - 2)
            Dim cTop As Integer = b.Y + (b.Height - chipH) \ 2
            ' hz is the widest the text may be: the cell width minus a 12-pixel outer margin, the
            ' icon area and 10 pixels of right padding. It is never smaller than the chip height.
            ' Example: a 300-wide cell with textLeft 28 gives hz = 250.
            Dim hz As Integer = b.Width - 12 - textLeft - 10
            If hz < DV_CHIP_MAX_H Then hz = DV_CHIP_MAX_H
            Dim tw As Integer = TextRenderer.MeasureText(e.Graphics, txt, chipFont, _
                New Size(hz, chipH), TextFormatFlags.NoPadding).Width
            If tw > hz Then tw = hz
            ' The chip hugs the text. Continuing the example, 100-pixel-wide text gives 28 + 100 +
            ' 10 = 138, capped at the cell width minus 12.
            Dim chipW As Integer = textLeft + tw + 10
            Dim maxChipW As Integer = b.Width - 12
            If chipW > maxChipW Then chipW = maxChipW
            chip = New Rectangle(b.X + 4, cTop, chipW, chipH)
        End If

        If DvIsCaptionRow(e.RowIndex) Then
            Dim lineY As Integer = b.Y + b.Height \ 2
            Dim lineX As Integer = b.X + 6
            ' On caption rows the mid-height rule starts 8 pixels after the chip when there is
            ' one. It is skipped when fewer than 12 pixels would remain, so it is never drawn
            ' backwards.
            If hasText Then lineX = chip.Right + 8
            If lineX < b.Right - 12 Then
                Using lp As New Pen(_dvCaptionLine)
                    e.Graphics.DrawLine(lp, lineX, lineY, b.Right - 10, lineY)
                End Using
            End If
        End If

        If Not hasText Then
            ' An empty slot shows only a soft selection band, since there is no chip to outline.
            If selected Then
                Using sb2 As New SolidBrush(DvMix(ROW_SEL_BG_COLOR, laneFill, 0.4))
                    e.Graphics.FillRectangle(sb2, New Rectangle(b.X + 4, b.Y + 2, b.Width - DV_ICON, b.Height - 4))
                End Using
            End If
        Else
            Dim accent As Color = DvAccent(e.RowIndex)
            ' The chip tint is stronger when selected (0.3 against 0.18), and a selected chip also
            ' gets a ring in the selection colour.
            Dim fillMix As Double = If(selected, 0.3, 0.18)
            ' Antialiasing is switched on only for the rounded path. The previous mode is restored
            ' afterwards so later cell painting is unaffected.
            Dim sm As SmoothingMode = e.Graphics.SmoothingMode
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            Using path As GraphicsPath = DvRoundRect(chip, chip.Height \ 2)
                Using rb As New SolidBrush(DvMix(accent, laneFill, fillMix))
                    e.Graphics.FillPath(rb, path)
                End Using
                If selected Then
                    Using rp As New Pen(DvMix(_dvSelRing, laneFill, 0.85))
                        e.Graphics.DrawPath(rp, path)
                    End Using
                End If
            End Using
            e.Graphics.SmoothingMode = sm

            Try
                Dim rt = TryCast(dgvReminder(2, e.RowIndex), BELREDOR.Common.ReminderTextAndImageCell)
                If rt IsNot Nothing AndAlso rt.Image IsNot Nothing Then
                    ' The icon is drawn as a DV_ICON square, vertically centred and 6 pixels
                    ' inside the chip. Any failure here is swallowed so the text is still drawn.
                    e.Graphics.DrawImage(rt.Image, chip.X + 6, chip.Y + (chip.Height - DV_ICON) \ 2, DV_ICON, DV_ICON)
                End If
            Catch
            End Try

            Dim flags As TextFormatFlags = TextFormatFlags.VerticalCenter Or TextFormatFlags.WordEllipsis Or TextFormatFlags.NoPadding
            ' Right-to-left text is right-aligned inside the text box, next to the chip's right
            ' padding.
            If Func.IsRTL(txt) Then
                flags = flags Or TextFormatFlags.RightToLeft Or TextFormatFlags.Right
            End If
            ' The text box starts after the icon area and stops 8 pixels before the chip's right
            ' end; WordEllipsis trims anything longer.
            Dim tr As New Rectangle(chip.X + textLeft, chip.Y, chip.Width - textLeft - 8, chip.Height)
            TextRenderer.DrawText(e.Graphics, txt, chipFont, tr, e.CellStyle.ForeColor, flags)
        End If
    End Sub
#End Region

#Region "ListView Scroll"

    Private Sub dgvReminder_Scroll(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles dgvReminder.Scroll
        Try
            ' The form's Tag holds the row index that was at the top on the previous scroll. The
            ' handler exits early when that row's cell reports IsMeeting = 7 or a priority of
            ' "00".
            If CType(dgvReminder(2, Tag), BELREDOR.Common.ReminderTextAndImageCell).IsMeeting = 7 Then
                Exit Sub
            End If
            If CType(dgvReminder(2, Tag), BELREDOR.Common.ReminderTextAndImageCell).priority = "00" Then
                Exit Sub
            End If
            If dgvReminder(0, dgvReminder.FirstDisplayedScrollingRowIndex).Value = Nothing Then
                pnlTopReminder.Tag = dgvReminder(1, dgvReminder.FirstDisplayedScrollingRowIndex).Value
            End If
            ' Rows at or after minute 720 (12:00) count as PM.
            Dim strAmPm As String = IIf(dgvReminder(0, dgvReminder.FirstDisplayedScrollingRowIndex).Tag >= 12 * 60, "1", "")
            ' The top row's column-1 text is saved into the cell's dvalue before it is overwritten
            ' with "AM" or "PM".
            CType(dgvReminder(2, dgvReminder.FirstDisplayedScrollingRowIndex), BELREDOR.Common.ReminderTextAndImageCell).dvalue = dgvReminder(1, dgvReminder.FirstDisplayedScrollingRowIndex).Value
            dgvReminder(1, dgvReminder.FirstDisplayedScrollingRowIndex).Value = IIf(strAmPm = Nothing, "AM", "PM")
            ' When the top row has changed, column 1 of the previous top row is restored: to the
            ' cell's priority when its column-0 value is empty, otherwise to "00".
            If Tag <> dgvReminder.FirstDisplayedScrollingRowIndex Then
                If dgvReminder(0, Tag).Value = Nothing Then
                    dgvReminder(1, Tag).Value = CType(dgvReminder(2, Tag), BELREDOR.Common.ReminderTextAndImageCell).priority
                Else
                    dgvReminder(1, Tag).Value = "00"
                End If
            End If
            Tag = dgvReminder.FirstDisplayedScrollingRowIndex
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Reminder"

    Public Sub ClearReminder(ByVal lRowData As Integer)
        Try
            ' lRowData is the row's tag value, not an index; GetRowByTag turns it into the row
            ' index.
            Dim rowIndex As Integer = GetRowByTag(lRowData)
            ClearReminderByIndex(rowIndex)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    'this function clear reminder according to row index
    Public Sub ClearReminderByIndex(ByVal indx As Short, Optional ByVal reminderDate As Date = #1/1/1900#, Optional ByVal edit As Boolean = False)
        Try
            ' An index of -1 means no row was found, and nothing is changed.
            If indx <> -1 AndAlso dgvReminder.RowCount > 0 Then
                ' The 1x1 bitmap serves as a blank image. With empty text and ReminderType -1, the
                ' lane painter draws no chip and DvAccent falls back to the neutral colour.
                Dim bm As New Bitmap(1, 1)
                dgvReminder(2, indx).Value = String.Empty
                CurrentRowIndex = indx
                CType(dgvReminder(2, indx), BELREDOR.Common.ReminderTextAndImageCell).Image = bm
                CType(dgvReminder(2, indx), BELREDOR.Common.ReminderTextAndImageCell).ReminderID = 0
                CType(dgvReminder(2, indx), BELREDOR.Common.ReminderTextAndImageCell).ReminderType = -1
                CType(dgvReminder(2, indx), BELREDOR.Common.ReminderTextAndImageCell).ModuleType = String.Empty
                CType(dgvReminder(2, indx), BELREDOR.Common.ReminderTextAndImageCell).HavePermission = False
                CType(dgvReminder(2, indx), BELREDOR.Common.ReminderTextAndImageCell).IsSelfApproval = False
                CType(dgvReminder(2, indx), BELREDOR.Common.ReminderTextAndImageCell).RemoteServerID = 0
                ' Except during an edit, a row is deleted rather than left blank when its column-0
                ' Tag is 0 and its cell's IsMeeting is set.
                If Not edit Then
                    If dgvReminder(0, indx).Tag = 0 AndAlso CType(dgvReminder(2, indx), BELREDOR.Common.ReminderTextAndImageCell).IsMeeting Then
                        dgvReminder.Rows.RemoveAt(indx)
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    'this function clear reminder according to reminder ID
    Public Sub ClearReminderByReminderID(ByVal reminderID As Long, Optional ByVal reminderDate As Date = #1/1/1900#, Optional ByVal eventType As Short = 0, Optional edit As Boolean = False, Optional remoteServerID As Long = 0)
        Try
            ' The row is found by reminder ID, event type and remote server together, and edit is
            ' passed on so an edited reminder's row is kept.
            Dim rowIndex As Integer = GetRowByReminderID(reminderID, eventType, remoteServerID)
            ClearReminderByIndex(rowIndex, reminderDate, edit)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub CheckLeaveFinishedEventInDayView(pItmx As BELREDOR.OMDB.DTO.Reminder, rowindex As Integer)
        Try
            ' A type-10 reminder whose event has finished as of now is flagged IsLeaveApproved on
            ' its cell.
            If IsFinishedEvent(pItmx.ReminderID, pItmx.Type, Date.Now, pItmx.StartTime, pItmx.EndTime, pItmx.Repeat, pItmx.Duration, pItmx.ModuleID) Then
                CType(dgvReminder(2, rowindex), BELREDOR.Common.ReminderTextAndImageCell).IsLeaveApproved = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub DisplayIconAndText(ByVal pRow As Integer, ByVal pType As Integer, ByVal pText As String, ByVal pDate As Date, Optional ByVal pbolClr As Boolean = False, Optional ByVal pItmx As BELREDOR.OMDB.DTO.Reminder = Nothing, Optional ByVal repeat As Boolean = False, Optional ByVal reminderID As Long = 0, Optional ByVal reminderUsers As String = "", Optional havePermissionToEdit As Boolean = False, Optional ByVal moduleID As Long = 0, Optional ByVal remoteServerID As Long = 0)
        Try
            Dim dgv = dgvReminder
            CurrentRowIndex = pRow
            ' Doubling "&" stops TextRenderer, which the lane painter uses without a no-prefix
            ' flag, from reading it as a mnemonic marker, so a literal ampersand is shown.
            pText = pText.Replace("&", "&&")
            dgvReminder(2, pRow).Value = pText
            dgvReminder(2, pRow).Tag = ConvertFullDate(pDate)
            dgvReminder(2, pRow).Selected = True
            CType(dgvReminder(2, pRow), BELREDOR.Common.ReminderTextAndImageCell).ReminderType = pType
            CType(dgvReminder(2, pRow), BELREDOR.Common.ReminderTextAndImageCell).ReminderID = reminderID
            CType(dgvReminder(2, pRow), BELREDOR.Common.ReminderTextAndImageCell).RemoteServerID = remoteServerID
            If pItmx IsNot Nothing Then
                If pItmx.Type = 10 Then
                    CheckLeaveFinishedEventInDayView(pItmx, pRow)
                End If
                ' An empty Repeat is set to False first so that the Boolean conversion below does
                ' not fail on an empty string.
                If String.IsNullOrEmpty(pItmx.Repeat) Then
                    pItmx.Repeat = False
                End If
                CType(dgvReminder(2, pRow), BELREDOR.Common.ReminderTextAndImageCell).notification = CType(pItmx.Repeat, Boolean)
                CType(dgvReminder(2, pRow), BELREDOR.Common.ReminderTextAndImageCell).ModuleType = pItmx.ModuleType
                CType(dgvReminder(2, pRow), BELREDOR.Common.ReminderTextAndImageCell).IsSelfApproval = pItmx.CreatedBy = pItmx.Organizer
                ' When a Reminder item is given, edit permission is worked out from it and
                ' replaces the havePermissionToEdit argument.
                havePermissionToEdit = ReminderActions.HavePermissionToEdit(pItmx.Organizer, pItmx.CreatedBy, ConvertTypeToSource(pType), pItmx.ModuleID, pItmx.UserRole, pItmx.OriginatedBy, "", 0, 0, False)
            ElseIf repeat Then
                CType(dgvReminder(2, pRow), BELREDOR.Common.ReminderTextAndImageCell).notification = repeat
            End If
            CType(dgvReminder(2, pRow), BELREDOR.Common.ReminderTextAndImageCell).HavePermission = havePermissionToEdit

            ' With pbolClr set, a row whose minute offset is at or before the current minute is
            ' greyed with the disabled colour. Rows already greyed are left as they are.
            If pbolClr = True AndAlso dgvReminder(2, pRow).Style.BackColor <> _disabledColor Then
                If dgvReminder(0, pRow).Tag <= Hour(Now) * 60 + Minute(Now) Then
                    CurrentRowIndex = pRow
                    dgvReminder(2, pRow).Style.BackColor = _disabledColor
                End If
                CurrentRowIndex = pRow
            End If
            Dim moduleType As String = String.Empty

            ' The item's module type and module ID take precedence over the arguments when
            ' choosing the icon.
            If pItmx IsNot Nothing Then
                moduleType = pItmx.ModuleType
                moduleID = pItmx.ModuleID
            End If
            Dim ttype = pType
            If pItmx IsNot Nothing AndAlso Not String.IsNullOrEmpty(pItmx.Users) Then
                reminderUsers = pItmx.Users
            End If
            ' A type-1 reminder whose only user is the current user gets the type-0 icon. The cell
            ' still keeps type 1.
            If pType = 1 AndAlso Not String.IsNullOrEmpty(reminderUsers) AndAlso ContainsCurrentUserOnly(reminderUsers) Then
                ttype = 0
            End If
            CType(dgvReminder(2, pRow), BELREDOR.Common.ReminderTextAndImageCell).Image = GetEventImage(ttype, moduleType, moduleID)
            ' Refresh repaints the grid at once so the new chip appears without waiting for the
            ' minute timer.
            dgvReminder.Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region


End Class
