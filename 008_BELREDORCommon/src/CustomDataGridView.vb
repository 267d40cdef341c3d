''' <summary>
''' Shows a borderless single-column list of users, each row a name with an optional 24-px photo,
''' that can be popped up above another control and hidden again. Init must run first: it hides the
''' grid, sets its look and inserts the single text-and-image column that every other method
''' addresses as column 0. AddUser and AddUsers build rows through UpateShortCutUserDataGridRow and
''' attach photos only after the rows are in the grid. The CellPainting handler lets the grid paint
''' everything except the cell text, which RenderCellText draws itself so the text can shift right
''' past the photo.
''' </summary>
Public Class CustomDataGridView
    Inherits DataGridView
    Public Sub Init()
        Try
            Me.SuspendLayout()

            ' The grid stays hidden after setup until one of the ShowMe overloads is called.
            Me.Visible = False
            Me.AllowUserToAddRows = False
            Me.AllowUserToDeleteRows = False
            Me.AllowUserToResizeColumns = False
            Me.AllowUserToResizeRows = False
            Me.BackgroundColor = Color.White
            Me.CellBorderStyle = DataGridViewCellBorderStyle.None
            Me.ColumnHeadersVisible = False
            Me.GridColor = Color.White
            Me.Location = New Point(0, 0)
            Me.MultiSelect = False
            Me.RowHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
            Me.RowHeadersVisible = False
            Me.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing
            Me.ScrollBars = ScrollBars.Vertical
            Me.ShowCellErrors = False
            Me.ShowCellToolTips = False
            Me.ShowEditingIcon = False
            Me.ShowRowErrors = False

            Me.BorderStyle = BorderStyle.Fixed3D
            ' This second assignment replaces the white GridColor set above.
            Me.GridColor = ToColor("#D3D3D3")

            Me.TabIndex = 15

            Dim textColumn As TextAndImageColumn = New TextAndImageColumn(TextAndImageType.Plain)
            textColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            textColumn.ReadOnly = True
            textColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            ' RenderCellText and AddUser read this column's cells back as PlainTextAndImageCell,
            ' and every row built in this class holds that cell type.
            Me.Columns.Insert(0, textColumn)

            Me.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells

            Me.ResumeLayout()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub ShowMe(parent As Control)
        Try
            ' Aligns the grid's right edge with the parent's right edge and its bottom with the
            ' parent's top, in the coordinates of the parent's container; for example, a parent at
            ' 200,300 with width 150 and a 180x100 grid gives 170,200. A result outside the Short
            ' range raises an exception, which is logged.
            Dim x As Short = parent.Location.X + parent.Width - Me.Width
            Dim y As Short = parent.Location.Y - Me.Height

            ShowMe(New Point(x, y))

            ' make sure it has focus, otherwise it won't hide if you click off it
            Me.Focus()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub ShowMe(p As System.Drawing.Point)
        Try
            ' The grid is made visible and brought to the front before it is moved.
            ShowMe()
            Me.Location = p
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub ShowMe()
        Me.Visible = True
        Me.BringToFront()
    End Sub

    Public Sub HideMe()
        Me.Visible = False
    End Sub

    Private Sub DataGridViewEx_CellPainting(sender As Object, e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles Me.CellPainting
        ' ContentForeground is left out, so the grid draws backgrounds, borders and selection but
        ' no text; setting Handled then stops the default painting.
        e.Paint(e.CellBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or DataGridViewPaintParts.ContentBackground Or DataGridViewPaintParts.ErrorIcon Or DataGridViewPaintParts.Focus Or DataGridViewPaintParts.SelectionBackground)
        RenderCellText(e, Me)
        e.Handled = True
    End Sub

    Private Sub RenderCellText(e As System.Windows.Forms.DataGridViewCellPaintingEventArgs, dgv As System.Windows.Forms.DataGridView)
        Try
            Dim point As Point = New Point(e.CellBounds.X, e.CellBounds.Y + 9)
            ' The cell is always read from column 0 of the painted row, whichever column is being
            ' painted.
            Dim dgc As DataGridViewCell = dgv.Item(0, e.RowIndex)

            Dim font As Drawing.Font = dgc.Style.Font
            Dim foreColor As Color = dgc.Style.ForeColor

            If CType(dgc, PlainTextAndImageCell).Image IsNot Nothing Then
                ' The photo is drawn at 24x24 px, 2 px in and 6 px down, and the text moves 30 px
                ' right to clear it.
                e.Graphics.DrawImage(CType(dgc, PlainTextAndImageCell).Image, e.CellBounds.X + 2, e.CellBounds.Y + 6, 24, 24)

                point.X = point.X + 30
            End If

            If dgc.Selected = True Then
                foreColor = dgc.Style.SelectionForeColor
            End If

            ' A cell whose Value is Nothing raises an exception here, which is logged, and that
            ' cell gets no text.
            TextRenderer.DrawText(e.Graphics, dgc.Value.ToString(), font, point, foreColor)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub AddUser(detail As CustomDataGridViewDetail)
        Try
            ' A detail whose name equals the current user's name is not added; AddUsers makes no
            ' such check.
            If detail.Name = BELREDOR.User.UserServices.GetCurrentUser().Name Then
                Exit Sub
            End If

            Dim cellFont As Font = GetFont()
            Dim height As Short = GetRowHeight()
            Dim selectionBackColor As Color = GetSelectionBackColor()

            Dim dgrRow As DataGridViewRow = UpateShortCutUserDataGridRow(New DataGridViewRow() With {.Height = height, .Tag = detail.Key}, detail, cellFont, selectionBackColor)

            ' Because AllowUserToAddRows is off, the last row after Add is the one just added.
            Me.Rows.Add(dgrRow)
            ' The cell takes its image once it is in the grid: the setter reads the grid's inherited style.
            If detail.Photo IsNot Nothing Then CType(Me.Rows(Me.Rows.Count - 1).Cells(0), PlainTextAndImageCell).Image = detail.Photo
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Function GetSelectionBackColor() As Color
        Return ToColor("#0078D7")
    End Function

    Private _cellFont As Font

    Private Function GetFont() As Font
        ' One Font instance is created on first use and shared by every cell.
        If _cellFont Is Nothing Then
            _cellFont = New Font("Segoe UI", 11, FontStyle.Regular)
        End If
        Return _cellFont
    End Function

    Private Function GetRowHeight() As Short
        Return 35
    End Function

    Public Sub AddUsers(details As List(Of CustomDataGridViewDetail))
        Try
            Dim cellFont As Font = GetFont()
            Dim height As Short = GetRowHeight()
            Dim selectionBackColor As Color = GetSelectionBackColor()

            Me.Rows.Clear()

            ' Each row and its name cell carry the detail's Key as Tag, and every row gets height
            ' 35 and the shared font.
            Dim dgrRows() As DataGridViewRow = details.Select(Function(u As CustomDataGridViewDetail) UpateShortCutUserDataGridRow(New DataGridViewRow() With {.Height = height, .Tag = u.Key}, u, cellFont, selectionBackColor)).ToArray()

            Me.Rows.AddRange(dgrRows)
            For i As Integer = 0 To dgrRows.Length - 1
                ' Row i matches details(i) because the grid was cleared above and has no new-row
                ' placeholder.
                If details(i).Photo IsNot Nothing Then CType(Me.Rows(i).Cells(0), PlainTextAndImageCell).Image = details(i).Photo
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Function UpateShortCutUserDataGridRow(dgrRow As DataGridViewRow, u As CustomDataGridViewDetail, cellFont As Font, selectionBackColor As Color) As DataGridViewRow
        Dim cellNameValue As PlainTextAndImageCell = New PlainTextAndImageCell()

        cellNameValue.Value = u.Name
        cellNameValue.Style.ForeColor = Color.Black
        cellNameValue.Style.SelectionForeColor = Color.White
        cellNameValue.Style.Font = cellFont
        cellNameValue.Tag = u.Key

        dgrRow.Cells.Add(cellNameValue)
        ' ReadOnly is set only after the cell has been added to the row.
        cellNameValue.ReadOnly = True
        dgrRow.DefaultCellStyle.SelectionBackColor = selectionBackColor

        Return dgrRow
    End Function
End Class
