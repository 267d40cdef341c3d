Imports System.ComponentModel
Imports System.Drawing.Drawing2D

''' <summary>
''' A flat ComboBox (CBox) inside a frame with rounded corners. ComboBoxEnabled greys the text
''' while the list stays as it is; FlatBackColor fills the frame and the box.
''' </summary>
Public Class Roundedcombobox
    Inherits UserControl

    Public WithEvents CBox As New ComboBox With {.FlatStyle = FlatStyle.Flat, .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 9.0!)}

    Private _comboBoxEnabled As Boolean = True
    Private _flatBackColor As Color = Color.White
    Private _hideBottomBorder As Boolean

    Public Sub New()
        Padding = New Padding(6, 4, 6, 3)
        Controls.Add(CBox)
        SetStyle(ControlStyles.ResizeRedraw, True)
        Size = New Size(200, 30)
    End Sub

    ''' <summary> The corner radius of the frame. </summary>
    Protected Overridable ReadOnly Property Radius As Integer
        Get
            Return 6
        End Get
    End Property

    <Category("Appearance")>
    Public Property ComboBoxEnabled As Boolean
        Get
            Return _comboBoxEnabled
        End Get
        Set(ByVal value As Boolean)
            _comboBoxEnabled = value
            CBox.ForeColor = If(value, Template.FORE_COLOR, Template.DISABLED_COLOR)
            Invalidate()
        End Set
    End Property

    <Category("Appearance")>
    Public Property DropDownStyle As ComboBoxStyle
        Get
            Return CBox.DropDownStyle
        End Get
        Set(ByVal value As ComboBoxStyle)
            CBox.DropDownStyle = value
        End Set
    End Property

    <Category("Appearance")>
    Public Property FlatBackColor As Color
        Get
            Return _flatBackColor
        End Get
        Set(ByVal value As Color)
            _flatBackColor = value
            If value.A = 255 Then CBox.BackColor = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance")>
    Public Property HideBottomBorder As Boolean
        Get
            Return _hideBottomBorder
        End Get
        Set(ByVal value As Boolean)
            _hideBottomBorder = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim r As New Rectangle(0, 0, Width - 1, Height - 1)
        Using b As New SolidBrush(_flatBackColor), p As New Pen(Template.EDIT_BORDER_COLOR)
            If Radius > 0 Then
                GraphicsHelper.FillRoundedRectangle(e.Graphics, r, b, Radius)
                If Not _hideBottomBorder Then GraphicsHelper.DrawRoundedRectangle(e.Graphics, p, ClientRectangle, Radius)
            Else
                e.Graphics.FillRectangle(b, r)
                If Not _hideBottomBorder Then e.Graphics.DrawRectangle(p, r)
            End If
            If _hideBottomBorder Then
                e.Graphics.DrawLines(p, {New Point(0, Height), New Point(0, 0), New Point(Width - 1, 0), New Point(Width - 1, Height)})
            End If
        End Using
    End Sub

End Class
