Imports System.ComponentModel

''' <summary>
''' A sign-in style text box: a borderless TextBox (TBox) over an underline, with a watermark
''' shown in grey while it is empty and unfocused.
''' </summary>
Public Class StyleTextBox
    Inherits UserControl

    Public WithEvents TBox As New TextBox With {.BorderStyle = BorderStyle.None, .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 10.0!)}

    Private _waterMarkText As String

    Public Sub New()
        Padding = New Padding(4, 6, 4, 4)
        Controls.Add(TBox)
        SetStyle(ControlStyles.ResizeRedraw, True)
    End Sub

    <Category("Appearance")>
    Public Property WaterMarkText() As String
        Get
            Return _waterMarkText
        End Get
        Set(ByVal value As String)
            _waterMarkText = value
            If TBox.Text.Length = 0 OrElse TBox.ForeColor = Template.DISABLED_COLOR Then ShowWaterMark()
        End Set
    End Property

    <Category("Behavior")>
    Public Property PasswordChar() As Char
        Get
            Return TBox.PasswordChar
        End Get
        Set(ByVal value As Char)
            TBox.PasswordChar = value
        End Set
    End Property

    ''' <summary> Takes the colours of the current theme. </summary>
    Public Sub SetThemeColor()
        BackColor = Template.STYLE_CONTROL_LEFT_BG_COLOR
        TBox.BackColor = BackColor
        If TBox.ForeColor <> Template.DISABLED_COLOR Then ChangeForeColor()
        Invalidate()
    End Sub

    ''' <summary> Shows the text as typed text (after code has filled TBox). </summary>
    Public Sub ChangeForeColor()
        TBox.ForeColor = Template.FORE_COLOR
    End Sub

    Private Sub ShowWaterMark()
        If String.IsNullOrEmpty(_waterMarkText) Then Return
        TBox.Text = _waterMarkText
        TBox.ForeColor = Template.DISABLED_COLOR
    End Sub

    Private Sub TBox_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles TBox.GotFocus
        If TBox.ForeColor = Template.DISABLED_COLOR AndAlso TBox.Text = _waterMarkText Then
            TBox.Text = String.Empty
            ChangeForeColor()
        End If
    End Sub

    Private Sub TBox_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles TBox.LostFocus
        If TBox.Text.Length = 0 Then ShowWaterMark()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using p As New Pen(If(TBox.Focused, Template.ACTIVE_BORDER_COLOR, Template.EDIT_BORDER_COLOR))
            e.Graphics.DrawLine(p, 0, Height - 1, Width, Height - 1)
        End Using
    End Sub

End Class
