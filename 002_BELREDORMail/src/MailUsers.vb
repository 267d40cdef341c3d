' Shows one user name as a small rounded panel with a close label, so the name can be removed or
' dragged as a single item. The constructor keeps the name and the cc flag. Clicking the close
' label, or calling CloseUser, raises RemoveUser with both values, so the handler can tell which
' list the entry belongs to. Pressing on the name starts a drag that carries the panel itself.
Imports BELREDOR.Common

Partial Public Class MailUsers
    Inherits System.Windows.Forms.Panel
    Public Event RemoveUser(ByVal username As String, ByVal cc As Boolean)
    Private _userid As Integer
    Public uname As String
    Private _cc As Boolean
    Public Sub New(username As String, cc As Boolean)
        ' Double buffering and user painting together let the Paint handler draw the whole
        ' background without flicker.
        Me.DoubleBuffered = True
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)
        InitializeComponent()
        uname = username
        _cc = cc

        lblUserName.Text = username
        ' The size is set after the name is put in the label so it can follow the label widths: a
        ' 60-pixel name and a 16-pixel close label give an 86 by 20 panel.
        Me.Size = New Size(lblUserName.Width + lblClose.Width + 10, 20)
        Me.Margin = New Padding(3, 2, 3, 1)
    End Sub
    Public Sub SetBackColor()
        Me.BackColor = Template.BACKGROUND_COLOR
    End Sub
    Private Sub MailUsers_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Dim rectf As New RectangleF(6, 1, CType(Me.Width, Single), CType(Me.Height, Single))
        Using lgBrush As Brush = New Drawing2D.LinearGradientBrush(Me.ClientRectangle, ColorTranslator.FromHtml("#e5f1fe"), ColorTranslator.FromHtml(" #e5f1fe"), Drawing2D.LinearGradientMode.Vertical)

            Using pen As New Pen(Color.LightYellow, 1)
                ' The rounded fill covers the full client rectangle, with radius 8.
                GraphicsHelper.FillRoundedRectangle(e.Graphics, New Rectangle(Me.ClientRectangle.X, Me.ClientRectangle.Y, Me.ClientRectangle.Width, Me.ClientRectangle.Height), lgBrush, 8)
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' This lets code remove an entry the same way a click on the close label does.
    ''' </summary>
    Public Sub CloseUser()
        RaiseEvent RemoveUser(uname, _cc)
    End Sub

    Private Sub lblClose_Click(sender As System.Object, e As System.EventArgs) Handles lblClose.Click
        RaiseEvent RemoveUser(uname, _cc)
    End Sub
    Private Sub lblClose_MouseHover(sender As Object, e As System.EventArgs) Handles lblClose.MouseHover
        lblClose.Cursor = Cursors.Hand
        lblClose.Image = My.Resources.closegc1
    End Sub
    Private Sub lblClose_MouseLeave(sender As Object, e As System.EventArgs) Handles lblClose.MouseLeave
        lblClose.Cursor = Cursors.Default
        lblClose.Image = My.Resources.closegc
    End Sub

    Private Sub lblUserName_MouseDown(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles lblUserName.MouseDown
        ' Passing Me as the drag data lets a drop target take this panel itself and move it.
        DirectCast(sender, Label).DoDragDrop(Me, DragDropEffects.Move)
    End Sub
End Class
