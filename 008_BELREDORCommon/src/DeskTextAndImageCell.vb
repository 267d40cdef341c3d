' A text-box grid cell that carries ticket fields and an optional image, and paints a background
' bitmap over selected or hovered rows. The Image getter falls back to the owning
' TextAndImageColumn's image when the cell has none of its own. The setter widens the left padding
' to the image width so the text starts after it. Paint draws the normal cell first, then overlays
' a theme-dependent bitmap inside a graphics container. mrow is only read during Paint, so setting
' it does not repaint the cell by itself.
Imports System.Drawing.Drawing2D

Public Class DeskTextAndImageCell
    Inherits DataGridViewTextBoxCell

    ''' <summary>
    ''' Image set directly on this cell; when it is Nothing, the getter uses the column's image
    ''' instead.
    ''' </summary>
    Private _imageValue As Image
    Private _imageSize As Size

    Public Property mrow As Boolean = False
    Public Property dblclickrow As Boolean = False

    Public Property TicketId As String = String.Empty
    Public Property TicketCode As String = String.Empty
    Public Property TicketLastReply As String = String.Empty
    Public Property TicketUpdatedDate As DateTime
    Public Property TicketClientUpdatedDate As DateTime
    Public Property TicketSubject As String = String.Empty
    Public Property TicketStatus As String = String.Empty
    Public Property TicketReplyCount As String = "0"
    Public Property FromName As String = String.Empty
    Public Property IsOperator As Boolean = False
    Public Property IsNewTicket As Boolean = False
    Public Property IsMyNewTicket As Boolean = False
    Public Property TicketAssignee As String = String.Empty
    Public Property TicketAssigneeID As String = String.Empty
    Public Property TicketDifferTime As String = String.Empty
    Public Property TicketImage As String = String.Empty
    Public Property LastRepliedID As String = String.Empty
    Public Property operator_rect As Rectangle

    Public Property Image As Image
        Get
            ' With no owning column, or a column that is not a TextAndImageColumn, there is
            ' nothing to fall back to, so only the cell's own image can be returned.
            If Me.OwningColumn Is Nothing OrElse Me.OwningTextAndImageColumn Is Nothing Then
                Return _imageValue
            ElseIf Me._imageValue IsNot Nothing Then
                Return _imageValue
            Else
                Return Me.OwningTextAndImageColumn.Image
            End If
        End Get
        Set(ByVal value As Image)
            _imageValue = value
            ' The setter needs a non-Nothing image, because its Size is read here.
            _imageSize = value.Size
            Dim r As Padding = Me.InheritedStyle.Padding
            ' Only the left padding is replaced, not added to. For example, a 16-pixel-wide image
            ' with inherited padding (2,3,4,5) gives padding (16,3,4,5).
            Me.Style.Padding = New Padding(_imageSize.Width, r.Top, r.Right, r.Bottom)
        End Set
    End Property

    Private ReadOnly Property OwningTextAndImageColumn() As TextAndImageColumn
        Get
            ' TryCast yields Nothing for any other column type, which the Image getter checks for.
            Return TryCast(Me.OwningColumn, TextAndImageColumn)
        End Get
    End Property


    Protected Overrides Sub Paint(ByVal graphics As Graphics, ByVal clipBounds As Rectangle, ByVal cellBounds As Rectangle, ByVal rowIndex As Integer, ByVal cellState As DataGridViewElementStates, ByVal value As Object, ByVal formattedValue As Object, ByVal errorText As String, ByVal cellStyle As DataGridViewCellStyle, ByVal advancedBorderStyle As DataGridViewAdvancedBorderStyle, ByVal paintParts As DataGridViewPaintParts)

        MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, value, formattedValue, errorText, cellStyle,
           advancedBorderStyle, paintParts)

        ' The container saves the graphics state, so the clip set below is undone by EndContainer
        ' and does not affect later painting.
        Dim gcont As GraphicsContainer = graphics.BeginContainer()
        If Me.DataGridView.Rows(rowIndex).Selected Then
            ' The overlay is drawn one pixel narrower than the cell.
            cellBounds.Width = cellBounds.Width - 1
            cellBounds.X = cellBounds.X
            graphics.SetClip(cellBounds)

            ' The bitmap is stretched over the whole clipped cell and covers what MyBase.Paint
            ' drew there. The theme flag picks which resource is used.
            graphics.DrawImage(IIf(Template.IS_DARK_THEME, My.Resources.bg3, My.Resources.bg2), cellBounds)
        ElseIf mrow() Then
            cellBounds.Width = cellBounds.Width - 1
            cellBounds.X = cellBounds.X
            graphics.SetClip(cellBounds)
            graphics.DrawImage(IIf(Template.IS_DARK_THEME, My.Resources.bg3_1, My.Resources.bg_mouse2), cellBounds)
        End If

        graphics.EndContainer(gcont)
    End Sub
End Class
