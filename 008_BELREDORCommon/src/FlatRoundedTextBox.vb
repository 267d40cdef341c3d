' A composite control in which a text box, TBox, sits inside a panel, TPanel, whose Paint handler
' draws a rounded fill and border. The watermark is ordinary text written into TBox in the
' watermark colour. The focus handlers clear it when focus arrives and put it back when focus
' leaves an empty box. The stored colour fields are shared by the paint and focus handlers and are
' changed together through SetThemeColors. An optional close label clears the text, but only when
' ShowCloseIcon allows it. On load and on each resize, TPanel's padding is recalculated so the box
' stays vertically centred.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

''' <summary>
''' Custom textbox control for adding flat, rounded corner textboxes.
''' </summary>
Partial Public Class FlatRoundedTextBox

    Private _waterMarkText As String

    Private _fillColor As Color = Color.White
    Private _borderColor As Color = Color.LightGray
    Private _textColor As Color = Color.Black
    Private _waterMarkColor As Color = Color.Gray

    Private _showCloseIcon As Boolean
    Private _showSearchIcon As Boolean


    Public Sub New()
        InitializeComponent()
    End Sub

    <Category("Appearance")>
    Public Property WaterMarkText() As String
        Get
            Return _waterMarkText
        End Get
        Set(ByVal value As String)
            _waterMarkText = value
            ' Assigning a watermark overwrites whatever text the box holds. An empty value leaves
            ' the current ForeColor unchanged.
            TBox.Text = _waterMarkText
            If Not String.IsNullOrEmpty(value) Then
                TBox.ForeColor = _waterMarkColor
            End If
        End Set
    End Property

    <Category("Appearance")>
    Public Property [ReadOnly]() As Boolean
        Get
            Return TBox.ReadOnly
        End Get
        Set(ByVal value As Boolean)
            TBox.ReadOnly = value
            If value Then
                ' The panel only copies the box colour when read-only is switched on. Switching it
                ' off does not restore the earlier panel colour.
                TPanel.BackColor = TBox.BackColor
            End If
        End Set
    End Property

    <Category("Appearance")>
    Public Property FlatPasswordChar() As String
        Get
            Return TBox.PasswordChar
        End Get
        Set(ByVal value As String)
            ' Only the first character of the string is used as the password character.
            TBox.PasswordChar = CChar(value)
        End Set
    End Property

    <Category("Appearance")>
    Public Property ShowCloseIcon() As Boolean
        Get
            Return _showCloseIcon
        End Get
        Set(ByVal value As Boolean)
            ' This only gates later calls to ToggleCloseIcon and does not show or hide the label
            ' immediately.
            _showCloseIcon = value
        End Set
    End Property

    <Category("Appearance")>
    Public Property ShowSearchIcon() As Boolean
        Get
            Return _showSearchIcon
        End Get
        Set(ByVal value As Boolean)
            _showSearchIcon = value
        End Set
    End Property

    Public Sub SetThemeColors(ByVal outerColor As Color, ByVal fillColor As Color, ByVal borderColor As Color, ByVal textColor As Color, ByVal waterMarkColor As Color)
        ' This is evaluated before the colour fields are replaced. It treats the watermark as
        ' displayed only when the box is unfocused and its text equals the watermark, and it
        ' chooses which new colour the text receives.
        Dim isWaterMarkShown As Boolean = (Not String.IsNullOrEmpty(_waterMarkText)) AndAlso TBox.Text.Equals(_waterMarkText) AndAlso TBox.Focused = False

        _fillColor = fillColor
        _borderColor = borderColor
        _textColor = textColor
        _waterMarkColor = waterMarkColor

        Me.BackColor = outerColor
        TPanel.BackColor = outerColor
        TBox.BackColor = fillColor
        lblClose.BackColor = fillColor
        TBox.ForeColor = If((isWaterMarkShown), waterMarkColor, textColor)
        ' Invalidating the panel makes TPanel_Paint redraw with the new fill and border colours.
        TPanel.Invalidate()
    End Sub

    Private Sub TBox_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles TBox.GotFocus
        If Not String.IsNullOrEmpty(WaterMarkText) Then
            ' Text that happens to equal the watermark, even if the user typed it, is cleared
            ' here.
            If TBox.Text.Equals(WaterMarkText) Then
                TBox.Text = String.Empty
                TBox.ForeColor = _textColor
            ElseIf TBox.ForeColor = _waterMarkColor Then
                TBox.ForeColor = _textColor
            End If
        End If
    End Sub

    Private Sub TPanel_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles TPanel.Paint
        Dim panel As Panel = DirectCast(sender, Panel)
        Dim G As Graphics = e.Graphics
        G.SmoothingMode = SmoothingMode.AntiAlias

        Dim baseRect As New Rectangle(panel.ClientRectangle.Location, panel.ClientRectangle.Size)
        '- decrease a pixel to rectangle
        baseRect.Width -= 1
        ' Shrinking the rectangle by one pixel keeps the right and bottom border strokes inside
        ' the client area.
        baseRect.Height -= 1
        '- rounded corner
        Dim curveSize As Integer = 5
        Using path As GraphicsPath = New GraphicsPath()
            path.StartFigure()
            ' The arcs run clockwise from the top-left corner, covering 180 to 270, then 270 to
            ' 360, 0 to 90 and 90 to 180 degrees. The value of curveSize is the corner ellipse's
            ' diameter, so each corner has a radius of 2.5 pixels.
            path.AddArc(baseRect.X, baseRect.Y, curveSize, curveSize, 180, 90)
            path.AddArc(baseRect.Right - curveSize, baseRect.Y, curveSize, curveSize, 270, 90)
            path.AddArc(baseRect.Right - curveSize, baseRect.Bottom - curveSize, curveSize, curveSize, 0, 90)
            path.AddArc(baseRect.X, baseRect.Bottom - curveSize, curveSize, curveSize, 90, 90)
            path.CloseFigure()

            Using fillBrush As SolidBrush = New SolidBrush(_fillColor)
                G.FillPath(fillBrush, path)
            End Using

            Using borderPen As Pen = New Pen(_borderColor, 1)
                G.DrawPath(borderPen, path)
            End Using

        End Using
    End Sub

    Private Sub TBox_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles TBox.LostFocus
        If (Not String.IsNullOrEmpty(WaterMarkText)) AndAlso String.IsNullOrEmpty(TBox.Text) Then
            TBox.Text = WaterMarkText
            TBox.ForeColor = _waterMarkColor

            ' A restored watermark counts as empty, so the close label is hidden.
            ToggleCloseIcon(False)
        End If
    End Sub

    Private Sub TBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TBox.TextChanged
        Try
            If Not _showCloseIcon Then
                Exit Sub
            End If

            Dim txt As String = TBox.Text

            ' The watermark text counts as no input, so it never shows the close label.
            If (Not String.IsNullOrEmpty(txt)) AndAlso txt <> _waterMarkText Then
                ToggleCloseIcon(True)
            Else
                ToggleCloseIcon(False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblClose.Click
        ' The watermark is not restored here. That happens only when focus leaves the empty box.
        TBox.Text = String.Empty
        ToggleCloseIcon(False)
    End Sub

    Private Sub ToggleCloseIcon(ByVal val As Boolean)
        If Not _showCloseIcon Then
            Exit Sub
        End If

        lblClose.Visible = val
    End Sub

    Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
        MyBase.OnVisibleChanged(e)
        If Me.Visible AndAlso Me.IsHandleCreated Then
            ' BeginInvoke needs a window handle, hence the check above. It postpones the repaint
            ' until the messages already queued by the visibility change have been processed.
            Me.BeginInvoke(CType((Sub()
                                      TPanel.Invalidate()
                                      TPanel.Update()
                                  End Sub), MethodInvoker))
        End If
    End Sub

    Private Sub FlatTextBox_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Re-parenting TBox into TPanel lets the padding set by AdjustControlHeight position it.
        TBox.Parent = TPanel
        AdjustControlHeight()
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        AdjustControlHeight()
    End Sub

    ''' <summary>
    ''' Keeps the textbox height consistent relative to control height
    ''' </summary>
    Private Sub AdjustControlHeight()
        ' OnResize can run during InitializeComponent, before these child controls exist.
        If TPanel Is Nothing OrElse TBox Is Nothing Then Exit Sub

        Dim pad As Integer = 1

        Dim boxHeight As Integer = TBox.PreferredHeight
        ' For example, a PreferredHeight of 20 gives a minimum height of 20 + 2 + 2 = 24.
        Dim minControlHeight As Integer = boxHeight + pad * 2 + 2

        If Me.Height < minControlHeight Then
            Me.Height = minControlHeight
        End If

        Dim extraSpace As Integer = Me.Height - boxHeight
        If extraSpace < 0 Then extraSpace = 0

        Dim topPadding As Integer = extraSpace \ 2
        ' Any odd pixel goes to the bottom. A Height of 25 with a box height of 20 leaves 5, split
        ' as top 2 and bottom 3.
        Dim bottomPadding As Integer = extraSpace - topPadding

        Dim existing As Padding = TPanel.Padding
        ' Padding is reassigned only when it differs, which avoids a needless relayout on every
        ' resize.
        If existing.Top <> topPadding OrElse existing.Bottom <> bottomPadding Then
            TPanel.Padding = New Padding(existing.Left, topPadding, existing.Right, bottomPadding)
        End If
    End Sub

End Class
