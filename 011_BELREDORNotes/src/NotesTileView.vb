' Draws each visible row of a bound DataGridView as a rounded tile in a two-column grid, painting
' everything itself and keeping its own vertical scroll offset, which it exposes through
' ISlimScrollHost. Setting SourceGrid subscribes to the grid's row-added, row-removed and
' cell-changed events, and each of them triggers RefreshTiles. LayoutTiles rebuilds parallel lists
' of source row indexes and tile rectangles in unscrolled content coordinates, and recomputes the
' content height. Painting, hover, clicks and EnsureRowVisible all shift those same rectangles by
' the scroll offset, and events report source row indexes, not tile positions.
Imports System.Drawing.Drawing2D

Public Class NotesTileView
    Inherits Panel

    Implements BELREDOR.Common.ISlimScrollHost

    ''' <summary>
    ''' rowIndex is the source grid row index; this event is raised only for non-right presses that
    ''' land on a tile.
    ''' </summary>
    Public Event TileClicked(rowIndex As Integer, e As MouseEventArgs)
    ''' <summary>
    ''' Raised for every right press, including presses on empty space, where rowIndex is -1.
    ''' </summary>
    Public Event TileRightClicked(rowIndex As Integer, e As MouseEventArgs)
    Public Event TileHovered(rowIndex As Integer)
    ''' <summary>
    ''' Raised by the ScrollOffset setter when the value changes, and also after every layout even
    ''' if the offset did not change.
    ''' </summary>
    Public Event ScrollOffsetChanged As EventHandler Implements BELREDOR.Common.ISlimScrollHost.ScrollOffsetChanged
    Private Const OUTER_PAD As Integer = 8
    Private Const GAP As Integer = 6
    Public Const SCROLL_GUTTER As Integer = 5
    Private Const TILE_HEIGHT As Integer = 94
    Private Const INNER_PAD As Integer = 6
    Private Const STAR_SIZE As Integer = 12

    Private _source As DataGridView
    ''' <summary>
    ''' Parallel to _tileRects: entry i is the source row shown by tile i. Hidden rows are skipped,
    ''' so tile index and row index can differ.
    ''' </summary>
    Private _rowIndexes As New List(Of Integer)
    ''' <summary>
    ''' Tile bounds in content coordinates; painting and hit testing subtract _scrollY.
    ''' </summary>
    Private _tileRects As New List(Of Rectangle)
    ''' <summary>
    ''' Tile index, not row index; -1 means no tile is hovered.
    ''' </summary>
    Private _hoverIndex As Integer = -1
    ''' <summary>
    ''' Splits a cell's text into title (before the first separator) and detail (after it).
    ''' </summary>
    Private _sep As String = ">D>"
    Private _titleFont As Font
    Private _detailFont As Font
    Private _metaFont As Font
    ''' <summary>
    ''' Re-entrancy guard for LayoutTiles.
    ''' </summary>
    Private _inLayout As Boolean = False

    Private _scrollY As Integer = 0
    Private _contentHeight As Integer = 0

    Public ReadOnly Property ScrollContentHeight As Integer Implements BELREDOR.Common.ISlimScrollHost.ScrollContentHeight
        Get
            Return _contentHeight
        End Get
    End Property

    Public ReadOnly Property ScrollViewHeight As Integer Implements BELREDOR.Common.ISlimScrollHost.ScrollViewHeight
        Get
            Return Me.ClientSize.Height
        End Get
    End Property

    Public Property ScrollOffset As Integer Implements BELREDOR.Common.ISlimScrollHost.ScrollOffset
        Get
            Return _scrollY
        End Get
        Set(value As Integer)
            ' Clamps to 0..max(0, content - view). Example: content 500, view 300 gives a max of
            ' 200, so 250 becomes 200 and -10 becomes 0.
            Dim maxOffset = Math.Max(0, _contentHeight - Me.ClientSize.Height)
            Dim newOffset = Math.Max(0, Math.Min(value, maxOffset))
            If newOffset <> _scrollY Then
                _scrollY = newOffset
                Me.Invalidate()
                RaiseEvent ScrollOffsetChanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property

    Public Sub New()
        ' Selectable lets OnMouseDown give this control focus; ResizeRedraw repaints on resize.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or
                 ControlStyles.Selectable, True)
        AutoScroll = False
        Me.TabStop = False
        ' The three fonts are owned by this control and disposed in Dispose.
        _titleFont = NotesCardStyle.TitleFont(9.75)
        _detailFont = New Font("Segoe UI", 9, FontStyle.Regular)
        _metaFont = New Font("Segoe UI", 8.25, FontStyle.Regular)
    End Sub

    Public Property Separator As String
        Get
            Return _sep
        End Get
        Set(value As String)
            _sep = value
        End Set
    End Property

    Public Property SourceGrid As DataGridView
        Get
            Return _source
        End Get
        Set(value As DataGridView)
            ' Assigning the same grid again returns here, so its handlers are not attached twice.
            If _source Is value Then Return
            ' Unhooks the old grid before the swap so it stops triggering refreshes.
            DetachSource()
            _source = value
            AttachSource()
            RefreshTiles()
        End Set
    End Property

    Private Sub AttachSource()
        Try
            If _source Is Nothing Then Return
            AddHandler _source.RowsAdded, AddressOf OnSourceRowsAdded
            AddHandler _source.RowsRemoved, AddressOf OnSourceRowsRemoved
            AddHandler _source.CellValueChanged, AddressOf OnSourceCellValueChanged
        Catch ex As Exception
            BELREDOR.Common.Func.LogData("NotesTileView.AttachSource", ex)
        End Try
    End Sub

    Private Sub DetachSource()
        Try
            If _source Is Nothing Then Return
            RemoveHandler _source.RowsAdded, AddressOf OnSourceRowsAdded
            RemoveHandler _source.RowsRemoved, AddressOf OnSourceRowsRemoved
            RemoveHandler _source.CellValueChanged, AddressOf OnSourceCellValueChanged
        Catch ex As Exception
            BELREDOR.Common.Func.LogData("NotesTileView.DetachSource", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every row or cell change rebuilds the whole layout; there is no incremental update.
    ''' </summary>
    Private Sub OnSourceRowsAdded(sender As Object, e As DataGridViewRowsAddedEventArgs)
        RefreshTiles()
    End Sub

    Private Sub OnSourceRowsRemoved(sender As Object, e As DataGridViewRowsRemovedEventArgs)
        RefreshTiles()
    End Sub

    Private Sub OnSourceCellValueChanged(sender As Object, e As DataGridViewCellEventArgs)
        RefreshTiles()
    End Sub

    Public Sub RefreshTiles()
        Try
            If Me.IsDisposed Then Return
            ' LayoutTiles raises ScrollOffsetChanged so the host can update its scrollbar.
            LayoutTiles()
            Me.Invalidate()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData("NotesTileView.RefreshTiles", ex)
        End Try
    End Sub

    ' Builds _rowIndexes/_tileRects and the content height; no Invalidate (caller's job).
    Private Sub LayoutTiles()
        ' If a ScrollOffsetChanged handler resizes this control, OnClientSizeChanged re-enters
        ' here, and the flag makes that nested call return.
        If _inLayout Then Return
        _inLayout = True
        Try
            LayoutTilesCore()
        Finally
            _inLayout = False
        End Try
    End Sub

    Private Sub LayoutTilesCore()
        _rowIndexes.Clear()
        _tileRects.Clear()
        ' With no grid, the height and offset drop to zero and the event still fires so the host
        ' sees the empty state.
        If _source Is Nothing Then
            _contentHeight = 0
            _scrollY = 0
            RaiseEvent ScrollOffsetChanged(Me, EventArgs.Empty)
            Return
        End If

        Dim cw = Me.ClientSize.Width
        ' Fit tiles to leave room for the scroll overlay gutter (ISlimScrollHost).
        Dim usable = cw - (OUTER_PAD * 2) - SCROLL_GUTTER - GAP
        Dim tileW = usable \ 2
        If tileW < 60 Then tileW = 60

        ' y is CONTENT coordinates (pre-scroll). Rects store content y; paint/hit
        ' subtract _scrollY.
        Dim col = 0
        Dim y = OUTER_PAD - 2
        For Each row As DataGridViewRow In _source.Rows
            ' After the second tile in a row, col wraps to 0 and y advances by 100.
            If row.Visible Then
                Dim x = OUTER_PAD + (col * (tileW + GAP))
                _rowIndexes.Add(row.Index)
                _tileRects.Add(New Rectangle(x, y, tileW, TILE_HEIGHT))
                col += 1
                If col > 1 Then
                    col = 0
                    y += TILE_HEIGHT + GAP
                End If
            End If
        Next
        ' An odd tile count leaves a half-filled last row, which still needs its height added.
        If col > 0 Then y += TILE_HEIGHT + GAP

        ' y already includes a trailing GAP, so it is swapped for the bottom pad. Example: 3 tiles
        ' give y = 6+100+100 = 206 and a content height of 208; no tiles give 8.
        _contentHeight = Math.Max(0, y + OUTER_PAD - GAP)
        Dim newMax = Math.Max(0, _contentHeight - Me.ClientSize.Height)
        ' Pulls the offset back when the content shrinks. This bypasses the setter, so the caller
        ' must invalidate.
        If _scrollY > newMax Then _scrollY = newMax
        RaiseEvent ScrollOffsetChanged(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnClientSizeChanged(e As EventArgs)
        MyBase.OnClientSizeChanged(e)
        ' A width change changes tileW, so a full relayout is needed.
        LayoutTiles()
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Try
            e.Graphics.Clear(BELREDOR.Common.Template.LEFT_BG_COLOR)
            If _source Is Nothing OrElse _tileRects.Count = 0 Then Return

            Dim off = -_scrollY
            ' Tiles that lie wholly outside the invalid region are skipped.
            Dim clip = e.ClipRectangle
            Dim prev = e.Graphics.SmoothingMode
            For i As Integer = 0 To _tileRects.Count - 1
                Dim r = _tileRects(i)
                r.Y += off
                If r.Bottom < clip.Top OrElse r.Top > clip.Bottom Then Continue For
                PaintTile(e.Graphics, r, _rowIndexes(i), i = _hoverIndex)
            Next
            ' PaintTile leaves SmoothingMode at Default, so the caller's mode is restored here.
            e.Graphics.SmoothingMode = prev
        Catch ex As Exception
            BELREDOR.Common.Func.LogData("NotesTileView.OnPaint", ex)
        End Try
    End Sub

    Private Sub PaintTile(g As Graphics, r As Rectangle, rowIndex As Integer, hover As Boolean)
        Dim nc As BELREDOR.Common.NotesTextAndImageCell = Nothing
        Try
            ' Column 0 must hold a NotesTextAndImageCell; otherwise, or if the row index is out of
            ' range, the tile is left undrawn.
            nc = TryCast(_source(0, rowIndex), BELREDOR.Common.NotesTextAndImageCell)
        Catch
        End Try
        If nc Is Nothing Then Return

        Dim selected = False
        Try
            selected = _source.Rows(rowIndex).Selected
        Catch
        End Try
        Dim bg = NotesCardStyle.CardBackColor
        Dim bdr = NotesCardStyle.CardBorderColor
        ' Selection takes precedence over hover.
        If selected Then
            bg = NotesCardStyle.CardSelectedBackColor
            bdr = NotesCardStyle.CardSelectedBorderColor
        ElseIf hover Then
            bg = NotesCardStyle.CardHoverBackColor
            bdr = NotesCardStyle.CardHoverBorderColor
        End If

        Using sb As New SolidBrush(bg)
            BELREDOR.Common.GraphicsHelper.FillRoundedRectangle(g, r, sb, 6)
        End Using
        ' Antialias only the rounded border stroke — setting SmoothingMode to
        ' AntiAlias before FillRoundedRectangle adds a blur-fringe gap between
        ' the fill and the stroke at the corners.
        g.SmoothingMode = SmoothingMode.AntiAlias
        Using bp As New Pen(bdr)
            ' Shrinking by one pixel keeps the right and bottom stroke inside the filled area.
            Using rr = BELREDOR.Common.GraphicsHelper.RoundedRectangle(New Rectangle(r.X, r.Y, r.Width - 1, r.Height - 1), 6)
                g.DrawPath(bp, rr)
            End Using
        End Using
        g.SmoothingMode = SmoothingMode.Default

        Dim raw As String = String.Empty
        Try
            If nc.Value IsNot Nothing Then raw = nc.Value.ToString()
        Catch
        End Try

        Dim title As String = raw
        Dim detail As String = String.Empty
        ' Only the first two parts are used; text with no separator becomes the whole title and
        ' leaves the detail empty.
        Dim parts = Split(raw, _sep)
        If parts.Length > 0 Then title = parts(0).Trim()
        If parts.Length > 1 Then detail = parts(1).Trim()

        ' The title box is narrowed further when starred so it stops before the star. Example: a
        ' 186 px tile gives tw = 174, and a starred title gets 159.
        Dim starW = If(nc.IsStar, STAR_SIZE + 3, 0)
        Dim tx = r.X + INNER_PAD
        Dim tw = (r.Width) - STAR_SIZE

        Dim ff = TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine
        ' Right-to-left is detected separately for the title and the detail.
        If BELREDOR.Common.Func.IsRTL(title) Then
            ff = ff Or TextFormatFlags.RightToLeft Or TextFormatFlags.Right
        End If
        Dim titleRect = New Rectangle(tx, r.Y + 5, tw - starW, 18)
        TextRenderer.DrawText(g, title, _titleFont, titleRect, NotesCardStyle.TitleColor, Color.Transparent, ff)

        Dim df = TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak
        If BELREDOR.Common.Func.IsRTL(detail) Then
            df = df Or TextFormatFlags.RightToLeft Or TextFormatFlags.Right
        End If
        Dim detailY As Integer = r.Y + 25
        ' For a 94 px tile, the detail area runs from 25 to 74 px (49 px tall); Math.Max stops a
        ' negative height.
        Dim detailRect = New Rectangle(tx, detailY, tw, Math.Max(0, r.Bottom - 20 - detailY))
        NotesCardStyle.DrawWrappedText(g, detail, _detailFont, detailRect, NotesCardStyle.DetailColor, df)

        Dim modified = NotesCardStyle.FormatNoteDate(nc.LastModifiedDate, True)
        ' The date line sits 19 px above the bottom edge and is 16 px narrower, leaving room for
        ' the share icon.
        Dim metaRect = New Rectangle(tx, r.Bottom - INNER_PAD - 13, tw - 16, 15)
        TextRenderer.DrawText(g, modified, _metaFont, metaRect, NotesCardStyle.MetaColor, Color.Transparent,
                              TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine)

        If nc.IsStar Then
            g.DrawImage(My.Resources.stary, r.Right - INNER_PAD - STAR_SIZE, r.Y + 5, STAR_SIZE, STAR_SIZE)
        End If

        ' The shared icon is drawn only when more than one user is counted.
        If nc.NotesUsersCount > 1 Then
            g.DrawImage(My.Resources.share_notes1, r.Right - INNER_PAD - 13, r.Bottom - 18, 13, 13)
        End If

    End Sub

    ''' <summary>
    ''' Takes client coordinates and returns the source row index under them, or -1.
    ''' </summary>
    Public Function HitTestRow(x As Integer, y As Integer) As Integer
        Dim i = HitTestTile(x, y)
        If i < 0 Then Return -1
        Return _rowIndexes(i)
    End Function

    Private Function HitTestTile(x As Integer, y As Integer) As Integer
        Dim off = -_scrollY
        For i As Integer = 0 To _tileRects.Count - 1
            Dim r = _tileRects(i)
            r.Y += off
            If r.Contains(x, y) Then Return i
        Next
        Return -1
    End Function

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim idx = HitTestTile(e.X, e.Y)
        ' Repaints only when the hovered tile changes; moving onto empty space clears the hover
        ' without raising TileHovered.
        If idx <> _hoverIndex Then
            _hoverIndex = idx
            Me.Invalidate()
            If idx >= 0 Then RaiseEvent TileHovered(_rowIndexes(idx))
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        If _hoverIndex <> -1 Then
            _hoverIndex = -1
            Me.Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Try
            If Me.CanFocus AndAlso Not Me.Focused Then Me.Focus()
            Dim rowIndex = HitTestRow(e.X, e.Y)
            If e.Button = MouseButtons.Right Then
                RaiseEvent TileRightClicked(rowIndex, e)
            ElseIf rowIndex >= 0 Then
                RaiseEvent TileClicked(rowIndex, e)
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData("NotesTileView.OnMouseDown", ex)
        End Try
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        Try
            ' Example: one notch down (Delta -120) adds 47 px; the setter clamps the sum.
            Dim delta = (-e.Delta \ 120) * 47
            Me.ScrollOffset = _scrollY + delta
        Catch
        End Try
    End Sub

    Public Sub EnsureRowVisible(rowIndex As Integer)
        Try
            ' Works from the current layout, so a hidden or not yet laid-out row does nothing.
            Dim idx = _rowIndexes.IndexOf(rowIndex)
            If idx < 0 Then Return
            Dim r = _tileRects(idx)
            Dim viewTop = _scrollY
            ' Scrolling up leaves the tile OUTER_PAD below the top. Scrolling down aligns its
            ' bottom OUTER_PAD above the view bottom. Example: view 300, tile bottom 400 gives an
            ' offset of 108.
            If r.Top < viewTop Then
                ScrollOffset = r.Top - OUTER_PAD
            ElseIf r.Bottom > viewTop + Me.ClientSize.Height Then
                ScrollOffset = r.Bottom - Me.ClientSize.Height + OUTER_PAD
            End If
            Me.Invalidate()
        Catch
        End Try
    End Sub

#Region " optimization "
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' Unhooks the grid so its events no longer reach this disposed control.
            DetachSource()
            If _titleFont IsNot Nothing Then _titleFont.Dispose()
            If _detailFont IsNot Nothing Then _detailFont.Dispose()
            If _metaFont IsNot Nothing Then _metaFont.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
#End Region

End Class
