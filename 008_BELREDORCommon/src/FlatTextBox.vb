Imports System.ComponentModel

''' <summary>
''' A borderless TextBox (TBox) on a panel (TPanel) that draws a flat one-pixel frame, with a
''' watermark shown in grey while the box is empty and unfocused.
''' </summary>
Public Class FlatTextBox
    Inherits UserControl

    Public WithEvents TBox As New TextBox With {.BorderStyle = BorderStyle.None, .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 9.0!)}
    Public WithEvents TPanel As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(6, 5, 6, 5), .BackColor = Color.White}

    Private _waterMarkText As String
    Private _textColor As Color = Color.Black
    Private _waterMarkColor As Color = Color.Gray

    Public Sub New()
        TPanel.Controls.Add(TBox)
        Controls.Add(TPanel)
        Size = New Size(200, 30)
    End Sub

    <Category("Appearance")>
    Public Property WaterMarkText() As String
        Get
            Return _waterMarkText
        End Get
        Set(ByVal value As String)
            _waterMarkText = value
            TBox.Text = _waterMarkText
            If Not String.IsNullOrEmpty(value) Then TBox.ForeColor = _waterMarkColor
        End Set
    End Property

    <Category("Appearance")>
    Public Property [ReadOnly]() As Boolean
        Get
            Return TBox.ReadOnly
        End Get
        Set(ByVal value As Boolean)
            TBox.ReadOnly = value
            If value Then TPanel.BackColor = TBox.BackColor
        End Set
    End Property

    ''' <summary> Only the first character of the value is used. </summary>
    <Category("Appearance")>
    Public Property FlatPasswordChar() As String
        Get
            Return TBox.PasswordChar
        End Get
        Set(ByVal value As String)
            TBox.PasswordChar = If(String.IsNullOrEmpty(value), ChrW(0), value(0))
        End Set
    End Property

    Private Sub TBox_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles TBox.GotFocus
        If Not String.IsNullOrEmpty(_waterMarkText) AndAlso TBox.Text.Equals(_waterMarkText) AndAlso TBox.ForeColor = _waterMarkColor Then
            TBox.Text = String.Empty
            TBox.ForeColor = _textColor
        End If
    End Sub

    Private Sub TBox_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles TBox.LostFocus
        If Not String.IsNullOrEmpty(_waterMarkText) AndAlso TBox.Text.Length = 0 Then
            TBox.Text = _waterMarkText
            TBox.ForeColor = _waterMarkColor
        End If
    End Sub

    Private Sub TPanel_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles TPanel.Paint
        Using p As New Pen(If(TBox.Focused, Template.ACTIVE_BORDER_COLOR, Template.EDIT_BORDER_COLOR))
            e.Graphics.DrawRectangle(p, 0, 0, TPanel.Width - 1, TPanel.Height - 1)
        End Using
    End Sub

    Private Sub TBox_FocusChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TBox.Enter, TBox.Leave
        TPanel.Invalidate()
    End Sub

    Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
        MyBase.OnGotFocus(e)
        TBox.Focus()
    End Sub

End Class
