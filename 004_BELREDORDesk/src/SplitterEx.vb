' Draws a splitter as a flat band in the template background color with a one-pixel line in the
' control's BackColor, with double buffering and user painting turned on so OnPaint does all the
' drawing.
#Region " Using "

Imports System.Windows.Forms
Imports BELREDOR.Common

#End Region

Public Class SplitterEX
	Inherits Splitter

	Public Sub New()
		MyBase.New()
		DoubleBuffered = True

		Dim SetStyleMethod As Reflection.MethodInfo = GetType(Control).GetMethod("SetStyle", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
		Dim Paras = New Object() {ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True}

		SetStyleMethod.Invoke(Me, Paras)
	End Sub

	Protected Overrides Sub OnPaint(e As PaintEventArgs)
		Dim ReadRec As New Rectangle
		Dim SplitLine As New Rectangle

		With e.ClipRectangle
			' The band takes the clip's X and width but the full control Height; the line sits 2
			' pixels below the clip top, so a clip at Y=0 draws it at Y=2.
			ReadRec = New Rectangle(.X, .Y, .Width, Height)
			SplitLine = New Rectangle(.X, .Y + 2, .Width, 1)
		End With

		Using VisibleBrush As New SolidBrush(BackColor)
			Using bg As New SolidBrush(Template.BACKGROUND_COLOR)

				e.Graphics.FillRectangle(bg, ReadRec)
				e.Graphics.FillRectangle(VisibleBrush, SplitLine)
			End Using
		End Using
	End Sub
End Class
