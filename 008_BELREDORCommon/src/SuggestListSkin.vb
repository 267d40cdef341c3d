''' <summary>
''' Turns a DataGridView into a rounded, themed suggestion dropdown with hover and selection pills
''' and a bold, coloured highlight of the query match. Attach wraps the grid in a panel it builds
''' (or a host the caller supplies), restyles the grid, hooks mouse and row events and adds a slim
''' overlay scrollbar. Detach undoes all of this and, for a panel it built, puts the grid back into
''' its old slot. Hover state lives in _hotRow and changes only through SetHotRow, which repaints
''' the rows involved; PaintRow reads that state when the caller forwards CellPainting arguments to
''' it. SizeToRows sets the card height from the row count, MaxVisibleRows and the room left in the
''' parent.
''' </summary>
Public Class SuggestListSkin
    ''' <summary>
    ''' Public so callers can size rows to match; it is also the row template height and the unit of
    ''' every height calculation below.
    ''' </summary>
    Public Const ROW_HEIGHT As Integer = 34

    Private Const FRAME As Integer = 1
    ''' <summary>
    ''' The card's top and bottom padding is CARD_PAD + 1 (5 px each), and the height math adds the
    ''' same 10 px.
    ''' </summary>
    Private Const CARD_PAD As Integer = 4
    ''' <summary>
    ''' Kept free below the card when VisibleRowCapacity measures the parent's remaining space.
    ''' </summary>
    Private Const FIT_BOTTOM_GAP As Integer = 6
    Private Const PILL_INSET_X As Integer = 8
    Private Const PILL_INSET_Y As Integer = 2
    Private Const SCROLL_STRIP As Integer = 8
    Private Const SCROLL_THUMB As Integer = 4
    Private Const AVATAR_SIZE As Integer = 26
    Private Const AVATAR_LEFT As Integer = 6
    Private Const ROOM_GLYPH As Integer = 18
    Private Const TEXT_GAP As Integer = 9
    Private Const TEXT_RIGHT_PAD As Integer = 8

    Private _grid As DataGridView
    Private _card As Control
    Private _ownsCard As Boolean
    Private _bar As SlimGridScrollBar

    ''' <summary>
    ''' -1 means no row is under the mouse.
    ''' </summary>
    Private _hotRow As Integer = -1
    Private _maxRows As Integer = 5
    Private _query As String = String.Empty

    Public Property MaxVisibleRows As Integer
        Get
            Return _maxRows
        End Get
        Set(value As Integer)
            ' Clamped so zero or negative input still allows one row.
            _maxRows = Math.Max(1, value)
        End Set
    End Property

    Public Property Query As String
        Get
            Return _query
        End Get
        Set(value As String)
            ' Nothing becomes empty, and surrounding spaces are trimmed; an empty query turns
            ' match highlighting off in DrawName.
            _query = If(value, String.Empty).Trim()
        End Set
    End Property

    Public ReadOnly Property SurfaceColor As Color
        Get
            Return If(Template.IS_DARK_THEME, Template.BACKGROUND_COLOR, Color.White)
        End Get
    End Property

    Public ReadOnly Property Card As Control
        Get
            Return _card
        End Get
    End Property

    Public Property ListVisible As Boolean
        Get
            Return _card IsNot Nothing AndAlso _card.Visible
        End Get
        Set(value As Boolean)
            Try
                If _card Is Nothing Then
                    Exit Property
                End If
                ' Assigned only when it differs, so no redundant visibility change is raised.
                If _card.Visible <> value Then
                    _card.Visible = value
                End If
                ' Showing raises the card above its siblings so it overlays them; hiding clears
                ' the hover so a reopened list shows no stale highlight.
                If value Then
                    _card.BringToFront()
                Else
                    SetHotRow(-1)
                End If
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End Set
    End Property

    Public Sub Attach(ByVal grid As DataGridView, Optional ByVal host As Control = Nothing)
        Try
            If grid Is Nothing Then
                Exit Sub
            End If

            ' Detaching first means a second Attach does not stack handlers or leave an earlier
            ' built panel in the parent.
            Detach()
            _grid = grid

            ' A supplied host is not owned, so Detach leaves it in place and does not dispose it.
            If host Is Nothing Then
                _card = BuildCard(grid)
                _ownsCard = True
            Else
                _card = host
                _ownsCard = False
            End If

            ' BuildCard returns Nothing when the grid has no parent; the grid is then remembered
            ' but left unstyled and unhooked.
            If _card Is Nothing Then
                Exit Sub
            End If

            ' The 1 px side padding keeps the docked grid off the border Card_Paint draws on the
            ' card's edge.
            _card.Padding = New Padding(FRAME, CARD_PAD + 1, FRAME, CARD_PAD + 1)
            Moddoublebuffer.DoubleBuffered(_card)
            AddHandler _card.Paint, AddressOf Card_Paint
            AddHandler _card.SizeChanged, AddressOf Card_SizeChanged

            grid.Dock = DockStyle.Fill
            grid.BorderStyle = BorderStyle.None
            grid.CellBorderStyle = DataGridViewCellBorderStyle.None
            grid.ColumnHeadersVisible = False
            grid.RowHeadersVisible = False
            grid.AllowUserToResizeRows = False
            grid.AllowUserToResizeColumns = False
            grid.MultiSelect = False
            grid.ShowCellToolTips = False
            ' A fixed row height keeps HeightForRows and VisibleRowCapacity exact.
            grid.RowTemplate.Height = ROW_HEIGHT
            Moddoublebuffer.DoubleBuffered(grid)

            AddHandler grid.CellMouseEnter, AddressOf Grid_CellMouseEnter
            AddHandler grid.CellMouseLeave, AddressOf Grid_CellMouseLeave
            AddHandler grid.MouseLeave, AddressOf Grid_MouseLeave
            AddHandler grid.RowsRemoved, AddressOf Grid_RowsRemoved

            _bar = New SlimGridScrollBar()
            _bar.UseTheme = True
            _bar.OverlayContent = True
            _bar.ThumbWidth = SCROLL_THUMB
            _bar.BarWidth = SCROLL_STRIP
            _bar.ShowTrackRail = True
            _bar.Attach(grid)

            ApplyTheme()
            ' The rounded clip is applied here once; afterwards Card_SizeChanged reapplies it on
            ' every resize.
            RoundCard()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The new panel takes the grid's bounds, visibility and z-order slot, and the grid moves
    ''' inside it.
    ''' </summary>
    Private Function BuildCard(ByVal grid As DataGridView) As Control
        Try
            Dim parent As Control = grid.Parent
            If parent Is Nothing Then
                Return Nothing
            End If

            Dim cardPanel As New Panel
            cardPanel.Name = grid.Name & "Card"
            cardPanel.Bounds = grid.Bounds
            cardPanel.Margin = Padding.Empty
            cardPanel.Visible = grid.Visible

            parent.Controls.Add(cardPanel)
            ' The z-order index is read while the grid is still a child, so the panel lands in the
            ' grid's position before the grid is removed.
            parent.Controls.SetChildIndex(cardPanel, parent.Controls.GetChildIndex(grid))
            parent.Controls.Remove(grid)
            cardPanel.Controls.Add(grid)

            ' The panel now carries the original visibility, so the grid itself stays visible
            ' inside it.
            grid.Visible = True

            Return cardPanel
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return Nothing
    End Function

    Public Sub Detach()
        Try
            If _grid IsNot Nothing Then
                RemoveHandler _grid.CellMouseEnter, AddressOf Grid_CellMouseEnter
                RemoveHandler _grid.CellMouseLeave, AddressOf Grid_CellMouseLeave
                RemoveHandler _grid.MouseLeave, AddressOf Grid_MouseLeave
                RemoveHandler _grid.RowsRemoved, AddressOf Grid_RowsRemoved
            End If

            If _card IsNot Nothing Then
                RemoveHandler _card.Paint, AddressOf Card_Paint
                RemoveHandler _card.SizeChanged, AddressOf Card_SizeChanged
            End If

            If _bar IsNot Nothing Then
                _bar.Detach()
                _bar = Nothing
            End If

            ' A card built by this skin is taken down and the grid put back in its place.
            If _ownsCard AndAlso _card IsNot Nothing AndAlso _grid IsNot Nothing Then
                Dim parent As Control = _card.Parent
                _card.Controls.Remove(_grid)
                If parent IsNot Nothing Then
                    ' Dock is cleared first; otherwise Fill would override the restored bounds in
                    ' the parent.
                    _grid.Dock = DockStyle.None
                    _grid.Bounds = _card.Bounds
                    _grid.Visible = _card.Visible
                    parent.Controls.Add(_grid)
                    parent.Controls.SetChildIndex(_grid, parent.Controls.GetChildIndex(_card))
                    parent.Controls.Remove(_card)
                End If
                ' The grid was removed from the panel above, so disposing the panel does not
                ' dispose the grid.
                _card.Dispose()
            End If

            ' Cleared even when nothing was attached, so the skin is ready for a fresh Attach.
            _grid = Nothing
            _card = Nothing
            _ownsCard = False
            _hotRow = -1
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub ApplyTheme()
        Try
            If _grid Is Nothing Then
                Exit Sub
            End If

            Dim surface As Color = SurfaceColor
            If _card IsNot Nothing Then
                _card.BackColor = surface
            End If

            ' The selection colours equal the surface, so default painting shows no selection
            ' block; PaintRow draws selection as a pill instead.
            _grid.BackgroundColor = surface
            _grid.GridColor = surface
            _grid.BorderStyle = BorderStyle.None
            _grid.DefaultCellStyle.BackColor = surface
            _grid.DefaultCellStyle.ForeColor = CommonCardStyle.TitleColor
            _grid.DefaultCellStyle.SelectionBackColor = surface
            _grid.DefaultCellStyle.SelectionForeColor = CommonCardStyle.TitleColor

            If _bar IsNot Nothing Then
                _bar.ApplyTheme()
            End If

            If _card IsNot Nothing Then
                _card.Invalidate()
            End If

            _grid.Invalidate()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Function CardHeightFor(ByVal rowCount As Integer) As Integer
        ' Only MaxVisibleRows limits this, not parent space. Example: 8 rows with a maximum of 5
        ' gives 10 + 5 × 34 = 180 px.
        Return HeightForRows(Math.Min(rowCount, _maxRows))
    End Function

    Private Function HeightForRows(ByVal rows As Integer) As Integer
        ' Fewer than one row still counts as one, so an empty list is 10 + 34 = 44 px tall.
        Return CARD_PAD + 1 + CARD_PAD + 1 + (Math.Max(1, rows) * ROW_HEIGHT)
    End Function

    Public Function VisibleRowCapacity() As Integer
        Dim capacity As Integer = _maxRows

        Try
            If _card Is Nothing OrElse _card.Parent Is Nothing Then
                Return capacity
            End If

            ' Example: parent client height 400 and card top 200 give 400 − 200 − 6 − 10 = 184
            ' free pixels, 184 \ 34 = 5 rows.
            Dim free As Integer = _card.Parent.ClientSize.Height - _card.Top - FIT_BOTTOM_GAP - (CARD_PAD + 1 + CARD_PAD + 1)
            Dim visible As Integer = free \ ROW_HEIGHT
            ' If the card sits too low, a zero or negative row count is raised to 1 so the card
            ' never collapses.
            capacity = Math.Max(1, Math.Min(capacity, visible))
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return capacity
    End Function

    Public Sub SizeToRows()
        Try
            If _card Is Nothing OrElse _grid Is Nothing Then
                Exit Sub
            End If

            ' Rows shown are the smaller of the actual count and the capacity; the bar is resynced
            ' afterwards so its thumb matches the new height.
            Dim height As Integer = HeightForRows(Math.Min(_grid.RowCount, VisibleRowCapacity()))
            If _card.Height <> height Then
                _card.Height = height
            End If

            If _bar IsNot Nothing Then
                _bar.SyncBar()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub Card_SizeChanged(ByVal sender As Object, ByVal e As EventArgs)
        RoundCard()
    End Sub

    Private Sub RoundCard()
        Try
            ' A zero-sized card is skipped; it has no area to clip.
            If _card Is Nothing OrElse _card.Width <= 0 OrElse _card.Height <= 0 Then
                Exit Sub
            End If

            ' The old region is kept so it can be disposed after the new one is assigned.
            Dim previous As Region = _card.Region
            Using path As Drawing2D.GraphicsPath = CommonCardStyle.BuildRoundedPath(New Rectangle(0, 0, _card.Width, _card.Height), 6)
                _card.Region = New Region(path)
            End Using

            If previous IsNot Nothing Then
                previous.Dispose()
            End If

            _card.Invalidate()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub Card_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Try
            If _card Is Nothing Then
                Exit Sub
            End If

            Dim g As Graphics = e.Graphics
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            ' Width − 1 and Height − 1 keep the right and bottom strokes inside the client area,
            ' so the whole border shows.
            Using outer As Drawing2D.GraphicsPath = CommonCardStyle.BuildRoundedPath(New Rectangle(0, 0, _card.Width - 1, _card.Height - 1), 6)
                Using border As New Pen(CommonCardStyle.CardBorderColor)
                    g.DrawPath(border, outer)
                End Using
            End Using

            ' Smoothing is reset so the grid's later drawing is not antialiased by this handler.
            g.SmoothingMode = Drawing2D.SmoothingMode.Default
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub Grid_CellMouseEnter(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        SetHotRow(e.RowIndex)
    End Sub

    Private Sub Grid_CellMouseLeave(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        ' Only a leave from the current hot row clears it, so a late leave from another row cannot
        ' wipe a newer hover.
        If _hotRow = e.RowIndex Then
            SetHotRow(-1)
        End If
    End Sub

    Private Sub Grid_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        SetHotRow(-1)
    End Sub

    Private Sub Grid_RowsRemoved(ByVal sender As Object, ByVal e As DataGridViewRowsRemovedEventArgs)
        ' The hot index may no longer exist after removal, so it is reset without invalidating
        ' that row.
        _hotRow = -1
    End Sub

    Private Sub SetHotRow(ByVal row As Integer)
        Try
            ' Setting the same row again is a no-op, so repeated mouse events cause no repaint.
            If _grid Is Nothing OrElse _hotRow = row Then
                Exit Sub
            End If

            Dim previous As Integer = _hotRow
            _hotRow = row

            ' Both the old and new rows are repainted, each only when its index is within the
            ' current row count.
            If previous >= 0 AndAlso previous < _grid.RowCount Then
                _grid.InvalidateRow(previous)
            End If

            If row >= 0 AndAlso row < _grid.RowCount Then
                _grid.InvalidateRow(row)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub PaintRow(ByVal e As DataGridViewCellPaintingEventArgs)
        Try
            If _grid Is Nothing OrElse e Is Nothing Then
                Exit Sub
            End If

            ' Header cells have index -1 and are left to default painting.
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then
                Exit Sub
            End If

            If e.RowIndex >= _grid.RowCount Then
                Exit Sub
            End If

            Dim g As Graphics = e.Graphics

            Using cellBrush As New SolidBrush(SurfaceColor)
                ' The whole cell is filled with the surface first, so the margin around the pill
                ' matches the card.
                g.FillRectangle(cellBrush, e.CellBounds)
            End Using

            ' Example: a 300 × 34 cell at (0, 0) gives a pill at (8, 2) sized 284 × 30.
            Dim pill As New Rectangle(e.CellBounds.X + PILL_INSET_X, e.CellBounds.Y + PILL_INSET_Y, e.CellBounds.Width - (PILL_INSET_X * 2), e.CellBounds.Height - (PILL_INSET_Y * 2))
            ' Too small for avatar and text; the cell keeps only the background fill.
            If pill.Width < 40 OrElse pill.Height < 10 Then
                Exit Sub
            End If

            Dim cell As DataGridViewCell = _grid(e.ColumnIndex, e.RowIndex)
            Dim selected As Boolean = cell.Selected
            Dim hot As Boolean = (e.RowIndex = _hotRow)

            Dim smooth As Drawing2D.SmoothingMode = g.SmoothingMode
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            If selected Then
                ' When selected and hovered, the blue is blended 14% toward white so hovering
                ' still shows on the selected row.
                FillPill(g, pill, If(hot, CommonCardStyle.Blend(Template.SELECT_BLUE_COLOR, Color.White, 0.14F), Template.SELECT_BLUE_COLOR))
            ElseIf hot Then
                FillPill(g, pill, CommonCardStyle.RowHoverBackColor)
            End If
            g.SmoothingMode = smooth

            Dim textAndImage As PlainTextAndImageCell = TryCast(cell, PlainTextAndImageCell)
            ' The 26 px avatar is centred vertically; in a 30 px pill it sits (30 − 26) \ 2 = 2 px
            ' down.
            Dim avatar As New Rectangle(pill.X + AVATAR_LEFT, pill.Y + Math.Max(0, (pill.Height - AVATAR_SIZE) \ 2), AVATAR_SIZE, AVATAR_SIZE)

            If textAndImage IsNot Nothing AndAlso textAndImage.Image IsNot Nothing Then
                Dim roomCell As Boolean = IsRoom(textAndImage)
                Dim imageRect As Rectangle = avatar
                ' A room image is drawn at 18 px, centred in the avatar box (4 px inset), over a
                ' filled circular badge.
                If roomCell Then
                    imageRect = New Rectangle(avatar.X + (avatar.Width - ROOM_GLYPH) \ 2, avatar.Y + (avatar.Height - ROOM_GLYPH) \ 2, ROOM_GLYPH, ROOM_GLYPH)
                    Dim smoothMode As Drawing2D.SmoothingMode = g.SmoothingMode
                    g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                    Using badge As New SolidBrush(If(selected, CommonCardStyle.Blend(Template.SELECT_BLUE_COLOR, Color.White, 0.3F), CommonCardStyle.ChipBackColor))
                        g.FillEllipse(badge, avatar)
                    End Using
                    g.SmoothingMode = smoothMode
                End If
                Dim interpolation As Drawing2D.InterpolationMode = g.InterpolationMode
                g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                g.DrawImage(textAndImage.Image, imageRect)
                g.InterpolationMode = interpolation
            End If

            ' With the avatar 6 px into the pill and 26 px wide, text starts 6 + 26 + 9 = 41 px
            ' from the pill's left edge.
            Dim textLeft As Integer = avatar.Right + TEXT_GAP
            Dim textRight As Integer = pill.Right - TEXT_RIGHT_PAD
            If textRight <= textLeft Then
                Exit Sub
            End If

            Dim name As String = Convert.ToString(e.FormattedValue)
            DrawName(g, name, New Rectangle(textLeft, pill.Y, textRight - textLeft, pill.Height), selected)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' NoPadding makes measured widths line up with drawn widths, so separately drawn runs join
    ''' without gaps.
    ''' </summary>
    Private Const RUN_FLAGS As TextFormatFlags = TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding

    ''' <summary>
    ''' Bold variant of the row font, created once on first use and then reused.
    ''' </summary>
    Private _matchFont As Font

    Private Sub DrawName(ByVal g As Graphics, ByVal name As String, ByVal bounds As Rectangle, ByVal selected As Boolean)
        Try
            If String.IsNullOrEmpty(name) Then
                Exit Sub
            End If

            Dim baseFont As Font = CommonCardStyle.RowFont
            Dim baseFore As Color = If(selected, Color.White, CommonCardStyle.TitleColor)

            Dim matchIndex As Integer = -1
            If _query.Length > 0 Then
                ' Only the first occurrence of the query, ignoring case, is highlighted.
                matchIndex = name.IndexOf(_query, StringComparison.OrdinalIgnoreCase)
            End If

            If matchIndex < 0 Then
                TextRenderer.DrawText(g, name, baseFont, bounds, baseFore, Color.Transparent, TextFormatFlags.EndEllipsis Or RUN_FLAGS)
                Exit Sub
            End If

            Dim prefix As String = name.Substring(0, matchIndex)
            ' Substring lengths come from the query, which is valid here because IndexOf found the
            ' query inside the name.
            Dim matched As String = name.Substring(matchIndex, _query.Length)
            Dim suffix As String = name.Substring(matchIndex + _query.Length)

            Dim boldFont As Font = MatchFont()
            Dim prefixWidth As Integer = Measure(g, prefix, baseFont)
            Dim matchedWidth As Integer = Measure(g, matched, boldFont)
            Dim suffixWidth As Integer = Measure(g, suffix, baseFont)

            ' The three runs are drawn without ellipsis, so if their total width overflows, the
            ' plain ellipsized name is drawn instead and the highlight is dropped.
            If prefixWidth + matchedWidth + suffixWidth > bounds.Width Then
                TextRenderer.DrawText(g, name, baseFont, bounds, baseFore, Color.Transparent, TextFormatFlags.EndEllipsis Or RUN_FLAGS)
                Exit Sub
            End If

            ' Runs go left to right, each starting where the previous measured width ended.
            Dim x As Integer = bounds.X
            If prefix.Length > 0 Then
                TextRenderer.DrawText(g, prefix, baseFont, RunBox(x, bounds, prefixWidth), baseFore, Color.Transparent, RUN_FLAGS)
                x += prefixWidth
            End If

            ' The match is blue normally and white on a selected pill, so it stays visible against
            ' the blue fill.
            TextRenderer.DrawText(g, matched, boldFont, RunBox(x, bounds, matchedWidth), If(selected, Color.White, Template.SELECT_BLUE_COLOR), Color.Transparent, RUN_FLAGS)
            x += matchedWidth

            If suffix.Length > 0 Then
                TextRenderer.DrawText(g, suffix, baseFont, RunBox(x, bounds, suffixWidth), baseFore, Color.Transparent, RUN_FLAGS)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Function MatchFont() As Font
        If _matchFont Is Nothing Then
            _matchFont = New Font(CommonCardStyle.RowFont, FontStyle.Bold)
        End If

        Return _matchFont
    End Function

    Private Shared Function RunBox(ByVal x As Integer, ByVal bounds As Rectangle, ByVal width As Integer) As Rectangle
        ' Two extra pixels give each run some room past its measured width; the next run still
        ' starts at the measured width itself.
        Return New Rectangle(x, bounds.Y, width + 2, bounds.Height)
    End Function

    Private Shared Function Measure(ByVal g As Graphics, ByVal text As String, ByVal font As Font) As Integer
        ' Empty runs measure as zero, so a match at the start or end adds nothing.
        If String.IsNullOrEmpty(text) Then
            Return 0
        End If

        ' Size.Empty places no limit, so this is the single-line width the run needs with
        ' RUN_FLAGS.
        Return TextRenderer.MeasureText(g, text, font, Size.Empty, RUN_FLAGS).Width
    End Function

    Private Shared Sub FillPill(ByVal g As Graphics, ByVal pill As Rectangle, ByVal fill As Color)
        ' The pill uses a 5 px corner radius, slightly tighter than the card's 6.
        Using path As Drawing2D.GraphicsPath = CommonCardStyle.BuildRoundedPath(pill, 5)
            Using brush As New SolidBrush(fill)
                g.FillPath(brush, path)
            End Using
        End Using
    End Sub

    Private Shared Function IsRoom(ByVal cell As DataGridViewCell) As Boolean
        Try
            If cell Is Nothing OrElse cell.Tag Is Nothing Then
                Return False
            End If

            ' A cell is treated as a room when its Tag text contains "conference" in any case; any
            ' error here is logged and counts as not a room.
            Return Convert.ToString(cell.Tag).IndexOf("conference", StringComparison.OrdinalIgnoreCase) >= 0
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return False
    End Function
End Class
