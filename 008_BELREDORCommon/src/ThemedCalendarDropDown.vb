' Provides a date-picking drop-down in which a custom-painted month calendar is hosted inside a
' ToolStripDropDown. ShowFor resets the grid's selection, month and date limits before showing the
' drop-down below its anchor. Mouse clicks and keys handled by the grid end in a DayPicked event,
' which the drop-down turns into a close followed by DatePicked. The drop-down forwards its own
' key input to the grid through HandleKey. A shared translator supplies the localized "Today"
' caption.
Imports System.Drawing.Drawing2D
Imports System.Globalization

''' <summary>
''' A drop-down that hosts a hand-drawn <see cref="CalendarGrid"/> and raises
''' <see cref="DatePicked"/> when the user chooses a day.
''' </summary>
Public Class ThemedCalendarDropDown
    Inherits ToolStripDropDown

    ''' <summary>
    ''' Vertical space in pixels between the bottom of the anchor control and the top of the
    ''' drop-down.
    ''' </summary>
    Private Const GAP = 4

    Private ReadOnly _grid As New CalendarGrid

    Public Event DatePicked(value As Date)

    ''' <summary>
    ''' Optional text localizer, shared by every instance; when left unset, captions are shown
    ''' unchanged.
    ''' </summary>
    Public Shared Property TextTranslator As Func(Of String, String)

    ''' <summary>
    ''' Falls back to the input text when no translator is set, when it returns null or empty, or
    ''' when it throws; a thrown exception is logged rather than passed on to painting code.
    ''' </summary>
    Friend Shared Function Translate(text As String) As String
        Try
            Dim fn = TextTranslator
            If fn Is Nothing Then Return text
            Dim result = fn(text)
            If String.IsNullOrEmpty(result) Then Return text
            Return result
        Catch ex As Exception
            LogData(ex)
        End Try
        Return text
    End Function

    Public Sub New()
        ' With AutoSize turned off on both the host and the drop-down and both sized to the grid,
        ' the drop-down is exactly as large as the 230x256 grid.
        Dim grid_host = New ToolStripControlHost(_grid)
        With grid_host
            .AutoSize = False
            .Margin = Padding.Empty
            .Padding = Padding.Empty
            .Size = _grid.Size
        End With

        AutoSize = False
        Padding = Padding.Empty
        Items.Add(grid_host)
        Size = _grid.Size
        CommonCardStyle.RoundMenu(Me)

        AddHandler _grid.DayPicked, AddressOf OnDayPicked
    End Sub

    Public Sub ShowFor(anchor As Control, value As Date, minDate As Date, maxDate As Date)
        ' Resetting before Show means the first paint already shows the new value, month and
        ' limits instead of those from the last opening.
        _grid.Reset(value, minDate, maxDate)
        ' The offset is in the anchor's client coordinates, so the drop-down opens GAP pixels
        ' below the anchor's bottom edge, aligned with its left edge.
        Me.Show(anchor, New Point(0, anchor.Height + GAP), ToolStripDropDownDirection.BelowRight)
    End Sub

    Private Sub OnDayPicked(value As Date)
        ' The drop-down closes before DatePicked is raised, so handlers already see it closed when
        ' they run.
        MyBase.Close(ToolStripDropDownCloseReason.ItemClicked)
        RaiseEvent DatePicked(value)
    End Sub

    ''' <summary>
    ''' Arrow, Enter and similar keys take the dialog-key path before OnKeyDown. Giving them to the
    ''' grid first stops the drop-down from using them for its own item navigation.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(keyData As Keys) As Boolean
        Return If(_grid.HandleKey(keyData), True, MyBase.ProcessDialogKey(keyData))
    End Function

    ''' <summary>
    ''' Keys that the grid does not claim fall through to the normal drop-down handling.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        If _grid.HandleKey(e.KeyData) Then
            e.Handled = True
        Else
            MyBase.OnKeyDown(e)
        End If
    End Sub

End Class

''' <summary>
''' A compact, hand-painted calendar grid with month navigation, a six-week day grid and a "today" footer.
''' </summary>
Friend Class CalendarGrid
    Inherits Control

    ''' <summary>
    ''' Layout in pixels. 2*PAD + 7*CELL_WIDTH = 230, the control width. GRID_TOP +
    ''' WEEKS*CELL_HEIGHT = 217, just above the footer rule at 219.
    ''' </summary>
    Private Const PAD = 10
    Private Const HEADER_TOP = 5
    Private Const HEADER_HEIGHT = 34
    Private Const DAY_NAME_TOP = 39
    Private Const DAY_NAME_HEIGHT = 22
    Private Const GRID_TOP = 61
    Private Const CELL_WIDTH = 30
    Private Const CELL_HEIGHT = 26
    Private Const WEEKS = 6
    Private Const FOOTER_TOP = 219
    Private Const FOOTER_HEIGHT = 32
    Private Const CHEVRON_BOX = 26
    Private Const CHEVRON_ARM = 4
    Private Const TODAY_SPACE = 6

    Private Enum HitPart
        None
        PrevMonth
        NextMonth
        Day
        Today
    End Enum

    Private Const CENTRED = TextFormatFlags.VerticalCenter Or TextFormatFlags.HorizontalCenter Or
                            TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding

    ''' <summary>
    ''' _month always holds the first day of the shown month. _selected is the value passed to Reset
    ''' and is changed only by Reset.
    ''' </summary>
    Private _month, _selected As Date
    ''' <summary>
    ''' These default to the DateTimePicker limits until Reset narrows them.
    ''' </summary>
    Private _minDate As Date = DateTimePicker.MinimumDateTime.Date
    Private _maxDate As Date = DateTimePicker.MaximumDateTime.Date

    Private _hot As HitPart = HitPart.None
    ''' <summary>
    ''' Holds the highlighted day only while _hot is Day. It also serves as the keyboard cursor in
    ''' HandleKey.
    ''' </summary>
    Private _hotDay As Date?

    Private ReadOnly _dayFont As New Font("Segoe UI", 9.0F)
    Private ReadOnly _titleFont As New Font("Segoe UI", 9.0F, FontStyle.Bold)
    Private ReadOnly _captionFont As New Font("Segoe UI", 8.0F)

    Public Event DayPicked(value As Date)

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or
                 ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer, True)
        ' The grid does not take focus, so keys arrive at the drop-down, which forwards them
        ' through HandleKey.
        SetStyle(ControlStyles.Selectable, False)
        Size = New Size(230, 256)
        _selected = Date.Today
        _month = FirstOfMonth(_selected)
    End Sub

    Public Sub Reset(value As Date, minDate As Date, maxDate As Date)
        _minDate = minDate.Date
        _maxDate = maxDate.Date
        _selected = value.Date
        _month = FirstOfMonth(_selected)
        _hot = HitPart.None
        _hotDay = Nothing
        Invalidate()
    End Sub

    Private Shared Function FirstOfMonth(value As Date) As Date
        Return New Date(value.Year, value.Month, 1)
    End Function

    ''' <summary>
    ''' Steps back from the 1st to the culture's first weekday. For example, if the 1st is a
    ''' Wednesday (3) and the week starts Monday (1), the offset is (3-1+7) Mod 7 = 2, so the grid
    ''' starts on the Monday two days earlier.
    ''' </summary>
    Private Function FirstShownDay() As Date
        Dim first_day = CultureInfo.CurrentCulture.DateTimeFormat.FirstDayOfWeek
        Dim offset = (CInt(_month.DayOfWeek) - CInt(first_day) + 7) Mod 7
        Return _month.AddDays(-offset)
    End Function

    Private Function IsEnabled(day As Date) As Boolean
        Return day >= _minDate AndAlso day <= _maxDate
    End Function

    ''' <summary>
    ''' Going back is allowed when any day of the target month is at or after _minDate, which is
    ''' checked on its last day. Going forward is allowed when its 1st is at or before _maxDate. For
    ''' example, with _month = 1 March and _minDate = 15 Feb, 29 Feb &gt;= 15 Feb, so back is
    ''' allowed. Moving past the DateTime range counts as not allowed.
    ''' </summary>
    Private Function CanShift(delta As Integer) As Boolean
        Try
            Dim next_month = _month.AddMonths(delta)
            If delta < 0 Then
                Return next_month.AddMonths(1).AddDays(-1) >= _minDate
            End If
            Return next_month <= _maxDate
        Catch ex As ArgumentOutOfRangeException
            Return False
        End Try
    End Function

    Private Sub ShiftMonth(delta As Integer)
        If CanShift(delta) Then
            _month = _month.AddMonths(delta)
            ' A hovered day belongs to the old month's layout, so it is cleared. Hover on a
            ' chevron or the footer stays.
            If _hot = HitPart.Day Then
                _hot = HitPart.None
                _hotDay = Nothing
            End If
            Invalidate()
        End If
    End Sub

    Private Function PrevBounds() As Rectangle
        Return New Rectangle(PAD, 9, CHEVRON_BOX, CHEVRON_BOX)
    End Function

    Private Function NextBounds() As Rectangle
        Return New Rectangle(Width - PAD - CHEVRON_BOX, 9, CHEVRON_BOX, CHEVRON_BOX)
    End Function

    ''' <summary>
    ''' Cells fill row by row. For example, index 9 is column 2, row 1, at x = 10+60 = 70 and y =
    ''' 61+26 = 87.
    ''' </summary>
    Private Function CellBounds(index As Integer) As Rectangle
        Return New Rectangle(PAD + (index Mod 7) * CELL_WIDTH,
                             GRID_TOP + (index \ 7) * CELL_HEIGHT, CELL_WIDTH, CELL_HEIGHT)
    End Function

    Private Function TodayBounds() As Rectangle
        Return New Rectangle(8, FOOTER_TOP + 4, Width - 16, FOOTER_HEIGHT - 8)
    End Function

    ''' <summary>
    ''' Disabled targets report None, so they get no hover, hand cursor or click. The day parameter
    ''' is set only when a grid cell is hit.
    ''' </summary>
    Private Function HitTest(location As Point, ByRef day As Date) As HitPart
        If PrevBounds().Contains(location) Then Return If(CanShift(-1), HitPart.PrevMonth, HitPart.None)
        If NextBounds().Contains(location) Then Return If(CanShift(1), HitPart.NextMonth, HitPart.None)
        If TodayBounds().Contains(location) Then Return If(IsEnabled(Date.Today), HitPart.Today, HitPart.None)
        Dim first = FirstShownDay()
        For index = 0 To WEEKS * 7 - 1
            If CellBounds(index).Contains(location) Then
                day = first.AddDays(index)
                Return If(IsEnabled(day), HitPart.Day, HitPart.None)
            End If
        Next
        Return HitPart.None
    End Function

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)

        Dim day As Date
        Dim hit = HitTest(e.Location, day)
        Dim hot_day As Date? = Nothing
        If hit = HitPart.Day Then hot_day = day
        ' Repaints only when the hot part or the hot day actually changes. Nullable.Equals also
        ' treats two empty values as equal.
        If hit <> _hot OrElse Not Nullable.Equals(hot_day, _hotDay) Then
            _hot = hit
            _hotDay = hot_day
            Me.Cursor = If(hit = HitPart.None, Cursors.Default, Cursors.Hand)
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        If _hot <> HitPart.None Then
            _hot = HitPart.None
            _hotDay = Nothing
            Me.Cursor = Cursors.Default
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> Windows.Forms.MouseButtons.Left Then Return
        Dim day As Date
        Select Case HitTest(e.Location, day)
            Case HitPart.PrevMonth : ShiftMonth(-1)
            Case HitPart.NextMonth : ShiftMonth(1)
            Case HitPart.Today
                RaiseEvent DayPicked(Date.Today)
            Case HitPart.Day
                RaiseEvent DayPicked(day)
        End Select
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' A positive wheel delta (rolling up) moves to the previous month; a negative one moves to
        ' the next.
        ShiftMonth(If(e.Delta > 0, -1, 1))
    End Sub

    Public Function HandleKey(keyData As Keys) As Boolean
        ' Keyboard moves start from the highlighted day when there is one, otherwise from the
        ' selected value.
        Dim current = If(_hotDay, _selected)
        Dim target As Date
        Try
            Select Case keyData
                Case Keys.Left : target = current.AddDays(-1)
                Case Keys.Right : target = current.AddDays(1)
                Case Keys.Up : target = current.AddDays(-7)
                Case Keys.Down : target = current.AddDays(7)
                Case Keys.PageUp : target = current.AddMonths(-1)
                Case Keys.PageDown : target = current.AddMonths(1)
                Case Keys.Home : target = FirstOfMonth(current)
                ' Gives the last day of the month. For example, 14 Feb 2024 becomes 1 Mar minus
                ' one day, which is 29 Feb.
                Case Keys.End : target = FirstOfMonth(current).AddMonths(1).AddDays(-1)
                ' Enter and Space are consumed even on a disabled day, so they never fall through
                ' to the drop-down.
                Case Keys.Enter, Keys.Space
                    If IsEnabled(current) Then RaiseEvent DayPicked(current)
                    Return True
                Case Else : Return False
            End Select
        Catch ex As ArgumentOutOfRangeException
            Return True
        End Try

        ' Targets are clamped into range, so the cursor never rests on a disabled day. The shown
        ' month then follows the cursor.
        If target < _minDate Then target = _minDate
        If target > _maxDate Then target = _maxDate
        _hotDay = target
        _hot = HitPart.Day
        _month = FirstOfMonth(target)
        Invalidate()
        Return True
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Try
            Dim g = e.Graphics

            Dim surface = Template.BACKGROUND_COLOR

            g.Clear(surface)

            g.SmoothingMode = SmoothingMode.AntiAlias
            Using path = CommonCardStyle.BuildRoundedPath(New Rectangle(0, 0, Width - 1, Height - 1), 6),
                  border_pen = New Pen(CommonCardStyle.CardBorderColor)
                g.DrawPath(border_pen, path)
            End Using
            g.SmoothingMode = SmoothingMode.Default

            Dim date_format = CultureInfo.CurrentCulture.DateTimeFormat

            ' The title leaves 36 pixels on each side (PAD + CHEVRON_BOX) so it never overlaps the
            ' chevrons.
            Dim title_bounds = New Rectangle(36, HEADER_TOP, Width - 72, HEADER_HEIGHT)
            TextRenderer.DrawText(g, _month.ToString(date_format.YearMonthPattern, CultureInfo.CurrentCulture), _titleFont, title_bounds,
                                  Template.FORE_COLOR, TextFormatFlags.EndEllipsis Or CENTRED)

            DrawChevron(g, PrevBounds(), True, HitPart.PrevMonth, CanShift(-1))
            DrawChevron(g, NextBounds(), False, HitPart.NextMonth, CanShift(1))

            Dim first_day = CInt(date_format.FirstDayOfWeek)
            For column = 0 To 6
                Dim day_cell = New Rectangle(PAD + column * CELL_WIDTH, DAY_NAME_TOP, CELL_WIDTH, DAY_NAME_HEIGHT)
                ' Day names are rotated to the culture's first weekday. With Monday (1) first,
                ' column 6 reads index (1+6) Mod 7 = 0, which is Sunday.
                TextRenderer.DrawText(g, date_format.ShortestDayNames((first_day + column) Mod 7), _captionFont,
                                      day_cell, CommonCardStyle.CaptionColor, CENTRED)
            Next

            Dim first = FirstShownDay()
            Dim today = Date.Today
            For index = 0 To WEEKS * 7 - 1
                DrawDay(g, CellBounds(index), first.AddDays(index), surface, today)
            Next

            ' a hairline sets the footer off from the calendar grid above it
            Using head_rule_pen = New Pen(CommonCardStyle.HeadRuleColor)
                g.DrawLine(head_rule_pen, PAD, FOOTER_TOP, Width - PAD - 1, FOOTER_TOP)
            End Using
            DrawToday(g, surface, today)

        Catch ex As Exception
            ' Paint errors are logged so that one failed frame does not raise an exception out of
            ' the paint message.
            LogData(ex)
        End Try
    End Sub

    Private Sub DrawDay(g As Graphics, cell As Rectangle, day As Date, surface As Color, today As Date)
        Dim enabled = IsEnabled(day)
        Dim in_month = day.Year = _month.Year AndAlso day.Month = _month.Month
        Dim is_selected = day = _selected
        ' Hover is drawn only on an enabled day that matches _hotDay while _hot is Day.
        Dim is_hot = enabled AndAlso _hot = HitPart.Day AndAlso _hotDay IsNot Nothing AndAlso _hotDay.Value = day
        ' Inset by 2 pixels horizontally and 1 vertically so neighbouring highlight chips do not
        ' touch.
        Dim shape = Rectangle.Inflate(cell, -2, -1)

        g.SmoothingMode = SmoothingMode.AntiAlias

        If is_selected Then
            FillChip(g, shape, If(is_hot,
                                   CommonCardStyle.Blend(Template.SELECT_BLUE_COLOR, Color.White, 0.14F),
                                   Template.SELECT_BLUE_COLOR))
        ElseIf is_hot Then
            FillChip(g, shape, CommonCardStyle.RowHoverBackColor)
        End If

        ' The today outline is skipped on the selected day, whose filled chip already stands out.
        If day = today AndAlso Not is_selected Then
            Using path = CommonCardStyle.BuildRoundedPath(New Rectangle(shape.X, shape.Y, shape.Width - 1, shape.Height - 1), 5),
              outline = New Pen(Template.SELECT_BLUE_COLOR)
                g.DrawPath(outline, path)
            End Using
        End If

        g.SmoothingMode = SmoothingMode.Default

        ' Text colour is chosen in priority order: selected, then disabled, then outside the shown
        ' month, then normal.
        Dim text_color As Color
        If is_selected Then
            text_color = Color.White
        ElseIf Not enabled Then
            text_color = CommonCardStyle.Blend(CommonCardStyle.CaptionColor, surface, 0.6F)
        ElseIf Not in_month Then
            text_color = CommonCardStyle.Blend(CommonCardStyle.CaptionColor, surface, 0.35F)
        Else
            text_color = Template.FORE_COLOR
        End If
        TextRenderer.DrawText(g, day.Day.ToString(CultureInfo.CurrentCulture), _dayFont, cell, text_color, CENTRED)
    End Sub

    Private Sub DrawToday(g As Graphics, surface As Color, today As Date)
        Dim faces = TodayBounds()

        Dim enabled = IsEnabled(today)
        Dim selected = enabled AndAlso _hot = HitPart.Today
        If selected Then
            g.SmoothingMode = SmoothingMode.AntiAlias
            FillChip(g, faces, CommonCardStyle.RowHoverBackColor)
            g.SmoothingMode = SmoothingMode.Default
        End If

        Dim text_flags = TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter
        Dim caption = ThemedCalendarDropDown.Translate("Today")
        Dim today_text = today.ToShortDateString
        Dim caption_width = TextRenderer.MeasureText(g, caption, _dayFont, Size.Empty, text_flags).Width
        Dim today_width = TextRenderer.MeasureText(g, today_text, _dayFont, Size.Empty, text_flags).Width
        ' Centres the caption, the gap and the date together as one unit. For example, with a face
        ' 214 wide, a caption 40 wide and a date 70 wide, (214-116)\2 = 49, so the caption starts
        ' at 8+49 = 57.
        Dim text_left = faces.X + (faces.Width - (caption_width + TODAY_SPACE + today_width)) \ 2

        ' the caption inks the blue so the whole link reads as the shortcut itself
        Dim caption_color = If(enabled, Template.SELECT_BLUE_COLOR, CommonCardStyle.Blend(CommonCardStyle.CaptionColor, surface, 0.6F))
        TextRenderer.DrawText(g, caption, _dayFont, New Rectangle(text_left, faces.Y, caption_width + 1, faces.Height), caption_color, text_flags)
        TextRenderer.DrawText(g, today_text, _dayFont,
                              New Rectangle(text_left + caption_width + TODAY_SPACE, faces.Y, today_width + 1, faces.Height),
                              CommonCardStyle.CaptionColor, text_flags)
    End Sub

    Private Sub DrawChevron(g As Graphics, box As Rectangle, pointLeft As Boolean, which As HitPart, enabled As Boolean)
        Dim ink = CommonCardStyle.CaptionColor
        g.SmoothingMode = SmoothingMode.AntiAlias
        If Not enabled Then
            ink = CommonCardStyle.Blend(CommonCardStyle.CaptionColor, Template.BACKGROUND_COLOR, 0.6F)
        ElseIf _hot = which Then
            ink = Template.SELECT_BLUE_COLOR
            FillChip(g, box, CommonCardStyle.RowHoverBackColor)
        End If

        ' With CHEVRON_ARM = 4 in a 26-pixel box, the tip sits 2 pixels to one side of the centre.
        ' The two arm ends sit 2 pixels to the other side, 4 pixels above and below the centre.
        Dim centre_x = box.X + box.Width \ 2
        Dim centre_y = box.Y + box.Height \ 2
        Dim point_x = If(pointLeft, centre_x - CHEVRON_ARM \ 2, centre_x + CHEVRON_ARM \ 2)
        Dim fan_x = If(pointLeft, centre_x + CHEVRON_ARM \ 2, centre_x - CHEVRON_ARM \ 2)
        Using arm_pen = New Pen(ink, 1.6F)
            arm_pen.StartCap = LineCap.Round
            arm_pen.EndCap = LineCap.Round
            arm_pen.LineJoin = LineJoin.Round
            g.DrawLines(arm_pen, {
                New Point(fan_x, centre_y - CHEVRON_ARM),
                New Point(point_x, centre_y),
                New Point(fan_x, centre_y + CHEVRON_ARM)
            })
        End Using
        g.SmoothingMode = SmoothingMode.Default
    End Sub

    Private Shared Sub FillChip(g As Graphics, bounds As Rectangle, fill As Color)
        Using path = CommonCardStyle.BuildRoundedPath(bounds, 5),
              brush = New SolidBrush(fill)
            g.FillPath(brush, path)
        End Using
    End Sub

    ''' <summary>
    ''' The three fonts are owned by this control and are released only on an explicit dispose.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _dayFont.Dispose()
            _titleFont.Dispose()
            _captionFont.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
