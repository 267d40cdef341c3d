' Provides a popup emoticon picker for a mail compose form, laid out as a grid of at most 8
' columns by 6 rows in picEmotion. MouseMove stores the pointer and invalidates; Paint then calls
' GetRectangle, which turns the pointer into a clamped cell, records it in _selectedPos and
' returns the highlight box, and sets the tooltip from GetEmotion. Click reads the same
' _selectedPos, so the inserted symbol is the cell last painted. The picker hides and disposes
' itself on a click or when it loses focus.
Imports System.IO
Imports BELREDOR.Common

Partial Public Class frmEmotion
    Inherits Form

    Dim fmail As frmMailCompose
    Private _currentPos As Point
    Private _selectedPos As Point
    Public Event CloseEmotion()
    ''' <summary>
    ''' Cell height; cell width is the literal 25 used in GetRectangle.
    ''' </summary>
    Private Const IMG_SIZE = 26

    Private Sub frmEmotion_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

    End Sub
    Public Sub New(ByVal frm As frmMailCompose)
        MyBase.New()
        InitializeComponent()
        Me.fmail = frm
        Me.Location = New Point(0, 0)
    End Sub

    Private Function turnImageToByteArray(ByVal img As Image) As Byte()
        Dim strm As New MemoryStream
        img.Save(strm, System.Drawing.Imaging.ImageFormat.Gif)
        Return strm.ToArray
    End Function

    Private Sub MouseHoverLabel(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim lbl As Label = CType(sender, Label)
        ' Draws straight onto the label, outside its paint cycle; MouseLeaveLabel's Refresh
        ' repaints it to erase the outline.
        Using g As Graphics = lbl.CreateGraphics(), pen As Pen = New Pen(Color.LightBlue, 1)
            GraphicsHelper.DrawRoundedRectangle(g, pen, lbl.ClientRectangle(), 3)
        End Using
    End Sub

    Private Sub MouseLeaveLabel(ByVal sender As Object, ByVal e As System.EventArgs)
        CType(sender, Label).Refresh()
    End Sub

    Private Sub frmEmotion_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.LostFocus
        Me.Hide()
        Me.Dispose(True)
    End Sub

    Private Sub picEmotion_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picEmotion.Paint

        Using pen As Pen = New Pen(Color.LightBlue, 1)
            GraphicsHelper.DrawRoundedRectangle(e.Graphics, pen, picEmotion.ClientRectangle, 2)

            GraphicsHelper.DrawRoundedRectangleByAddArc(e.Graphics, pen, GetRectangle(), 5)
        End Using

        Dim em As EmotionInfo = GetEmotion()
        ToolTip1.SetToolTip(picEmotion, ChangeLanguageForText(em.Caption))
    End Sub

    Private Sub picEmotion_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picEmotion.Click
        Dim sym As String = GetEmotion().Symbol
        ' Replacing Text resets the caret, so it is moved to just after the inserted symbol.
        Dim pos As Integer = fmail.txtMail.SelectionStart
        fmail.txtMail.Text = fmail.txtMail.Text.Insert(pos, sym)
        fmail.txtMail.SelectionStart = pos + sym.Length
        fmail.txtMail.Focus()
        RaiseEvent CloseEmotion()
        Me.Hide()
        Me.Dispose(True)
    End Sub
    ''' <summary>
    ''' Removes only upper-case paragraph tags; the Replace calls are case-sensitive.
    ''' </summary>
    Function ReplaceParagraphTagOnly(ByVal content As String) As String
        content = content.Replace("<P>", "")
        Return content.Replace("</P>", "")
    End Function

    Private Function GetEmotion() As EmotionInfo
        ' Cells are numbered row by row from 1: column 3, row 2 gives 3 + 16 + 1 = 20.
        Return Emotions.GetEmotion(_selectedPos.X + _selectedPos.Y * 8 + 1)
    End Function
    Private Sub picEmotion_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picEmotion.MouseMove
        _currentPos = e.Location
        picEmotion.Invalidate()
    End Sub

    Private Function GetRectangle() As Rectangle
        Dim X As Integer = _currentPos.X
        Dim Y As Integer = _currentPos.Y
        ' Pointer (110, 60) gives column 4 and row 2, and a highlight at (105, 57) sized 25 by 26.
        Dim col As Integer = X \ 25
        Dim row As Integer = Y \ IMG_SIZE
        Dim margin As Integer = 5

        ' Clamping keeps a pointer past the grid's right or bottom edge on the last cell.
        If col > 7 Then col = 7
        If row > 5 Then row = 5
        _selectedPos = New Point(col, row)

        X = col * 25
        Y = row * IMG_SIZE
        Return New Rectangle(New Point(X + margin, Y + margin), New Size() With {.Width = 25, .Height = IMG_SIZE})
    End Function
End Class
