' Represents a serializable five-pointed star fitted to the box between (X1,Y1) and (X2,Y2), with
' the same select, move and corner-resize handling as the rectangle shape. GetStarPoints computes
' the ten vertices from the current coordinates and serves drawing, selection and the move test.
' Draw caches those vertices in pts for ApplyShadow. While selected, Draw copies the working rect
' into X1..Y2 and rebuilds the corner hit areas; while unselected, it refreshes rect from
' GetBounds. Here each resize or move step writes rect back into X1..Y2 at once, and the minimum
' size is 50x50.
Imports System.Drawing
Imports System.Windows.Forms

<Serializable()> _
Public Class DrawableStar
	Inherits Drawable
	Private rcLT As Rectangle
	Private rcRT As Rectangle
	Private rcLB As Rectangle
	Private rcRB As Rectangle
	''' <summary>
	''' Side of each hit area; 7 after the parameterized constructor, and 0 after the parameterless
	''' one, which leaves the hit areas unable to contain a point.
	''' </summary>
	Private nsize As Integer
	''' <summary>
	''' Press point from IsAt, then the previous pointer position during a body drag.
	''' </summary>
	Private ptOld As New Point(0, 0)
	Private rect As Rectangle
	''' <summary>
	''' Vertices cached by Draw, from which ApplyShadow builds its path.
	''' </summary>
	Private pts As PointF()
	Private shadowpath As New Drawing2D.GraphicsPath
	Private shadowsize As Integer = 7

	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New(ByVal fore_color As Color, ByVal fill_color As Color, _
		Optional ByVal line_width As Integer = 0, _
		Optional ByVal new_x1 As Integer = 0, _
		Optional ByVal new_y1 As Integer = 0, _
		Optional ByVal new_x2 As Integer = 1, _
		Optional ByVal new_y2 As Integer = 1)
		' The defaults give a 1x1 box from (0,0) to (1,1).
		MyBase.New(fore_color, fill_color, line_width)
		X1 = new_x1
		Y1 = new_y1
		X2 = new_x2
		Y2 = new_y2
		nsize = 7
	End Sub

	''' <summary>
	''' Corners are tested before the star body. Each corner branch also clears nrect, so an earlier
	''' body drag cannot outlast a corner press. A miss changes no flag.
	''' </summary>
	Private Sub MouseDownevent(ByVal pt As Point)

		Try
			If rcLT.Contains(pt) Then
				MiscGraphics.nResizeLT = 1
				MiscGraphics.nResizeRB = 0
				MiscGraphics.nResizeBL = 0
				MiscGraphics.nResizeRT = 0
				MiscGraphics.nrect = 0
			ElseIf rcRT.Contains(pt) Then
				MiscGraphics.nResizeRT = 1
				MiscGraphics.nResizeRB = 0
				MiscGraphics.nResizeBL = 0
				MiscGraphics.nResizeLT = 0
				MiscGraphics.nrect = 0
			ElseIf rcLB.Contains(pt) Then
				MiscGraphics.nResizeBL = 1
				MiscGraphics.nResizeRB = 0
				MiscGraphics.nResizeRT = 0
				MiscGraphics.nResizeLT = 0
				MiscGraphics.nrect = 0
			ElseIf rcRB.Contains(pt) Then
				MiscGraphics.nResizeRB = 1
				MiscGraphics.nResizeBL = 0
				MiscGraphics.nResizeRT = 0
				MiscGraphics.nResizeLT = 0
				MiscGraphics.nrect = 0
			ElseIf Geometry.PointNearPolygon(pt.X, pt.Y, GetStarPoints) Then
				MiscGraphics.nResizeRB = 0
				MiscGraphics.nResizeBL = 0
				MiscGraphics.nResizeRT = 0
				MiscGraphics.nResizeLT = 0
				MiscGraphics.nrect = 1
			End If
		Catch ex As Exception
		End Try

	End Sub

	''' <summary>
	''' Stage one sets the cursor and the shared flags from what the pointer is over; stage two
	''' applies the armed edit only while Dragstart is set. Off the star, the cursor falls back to
	''' Arrow unless an edit is under way.
	''' </summary>
	Private Sub MouseMoveEvent(ByVal pt As Point)
		Try


			If rcLT.Contains(pt) Then
				If Not Windows.Forms.Cursor.Current.ToString.Contains("SizeNWSE") Then
					Windows.Forms.Cursor.Current = Cursors.SizeNWSE
				End If
				MiscGraphics.resizee = True
				MiscGraphics.Resizeall = False
			ElseIf rcRT.Contains(pt) Then
				If Not Windows.Forms.Cursor.Current.ToString.Contains("SizeNESW") Then
					Windows.Forms.Cursor.Current = Cursors.SizeNESW
				End If
				MiscGraphics.resizee = True
				MiscGraphics.Resizeall = False
			ElseIf rcLB.Contains(pt) Then
				If Not Windows.Forms.Cursor.Current.ToString.Contains("SizeNESW") Then
					Windows.Forms.Cursor.Current = Cursors.SizeNESW
				End If
				MiscGraphics.resizee = True
				MiscGraphics.Resizeall = False
			ElseIf rcRB.Contains(pt) Then
				If Not Windows.Forms.Cursor.Current.ToString.Contains("SizeNWSE") Then
					Windows.Forms.Cursor.Current = Cursors.SizeNWSE
				End If
				MiscGraphics.resizee = True
				MiscGraphics.Resizeall = False
			ElseIf Geometry.PointNearPolygon(pt.X, pt.Y, GetStarPoints) Then
				MiscGraphics.Resizeall = True
				If Not Windows.Forms.Cursor.Current.ToString.Contains("SizeAll") Then
					Windows.Forms.Cursor.Current = Cursors.SizeAll
				End If
				MiscGraphics.resizee = True
			Else
				If Not MiscGraphics.resizee Then
					Windows.Forms.Cursor.Current = Cursors.Arrow
				End If

			End If

			If MiscGraphics.resizee Then
				If MiscGraphics.Dragstart Then
					' After each corner edit, rect is copied to X1..Y2, so the next GetStarPoints
					' call, used by hit testing, already sees the new size.
					If MiscGraphics.nResizeRB = 1 Then
						With MiscGraphics.rectn
							.X = rect.X
							.Y = rect.Y
							.Width = pt.X - .Left
							.Height = pt.Y - .Top
							If (.X > .Right) Then
								.Offset(-MiscGraphics.nWd, 0)
								If (.X < 0) Then .X = 0
							End If
							If (.Y > .Bottom) Then
								.Offset(0, -MiscGraphics.nHt)
								If (.Y < 0) Then .Y = 0
							End If
							' The 50x50 minimum keeps the star's points apart; e.g. dragging 20
							' pixels right of the left edge gives width 20, raised to 50.
							If .Height < 50 Then .Height = 50
							If .Width < 50 Then .Width = 50
							rect = MiscGraphics.rectn
							Me.X1 = rect.X
							Me.X2 = rect.X + rect.Width
							Me.Y1 = rect.Y
							Me.Y2 = rect.Y + rect.Height
						End With
					ElseIf MiscGraphics.nResizeBL = 1 Then
						With MiscGraphics.rectn
							' Bottom-left: the right edge is held at rect.Right; if the width
							' turns negative, the box is shifted right by nWd.
							.X = pt.X
							.Y = rect.Y
							.Width = rect.Right - pt.X
							.Height = pt.Y - .Top
							If (.X > .Right) Then
								.Offset(MiscGraphics.nWd, 0)
							End If
							If (.Y > .Bottom) Then
								.Offset(0, -MiscGraphics.nHt)
								If (.Y < 0) Then .Y = 0
							End If
							If .Height < 50 Then .Height = 50
							If .Width < 50 Then .Width = 50
							rect = MiscGraphics.rectn
							Me.X1 = rect.X
							Me.X2 = rect.X + rect.Width
							Me.Y1 = rect.Y
							Me.Y2 = rect.Y + rect.Height
						End With
					ElseIf MiscGraphics.nResizeRT = 1 Then
						With MiscGraphics.rectn
							' Top-right: the top follows the pointer, and Y is clamped at 0 after
							' any offset.
							.X = rect.X
							.Y = pt.Y
							.Width = pt.X - .Left
							.Height = rect.Bottom - pt.Y
							If (.X > .Right) Then
								.Offset(-MiscGraphics.nWd, 0)
								If (.X < 0) Then .X = 0
							End If
							If (.Y > .Bottom) Then
								.Offset(0, MiscGraphics.nHt)
							End If
							If (.Y < 0) Then .Y = 0
							If .Height < 50 Then .Height = 50
							If .Width < 50 Then .Width = 50
							rect = MiscGraphics.rectn
							Me.X1 = rect.X
							Me.X2 = rect.X + rect.Width
							Me.Y1 = rect.Y
							Me.Y2 = rect.Y + rect.Height
						End With
					ElseIf MiscGraphics.nResizeLT = 1 Then
						With MiscGraphics.rectn
							' Top-left: the right and bottom edges stay fixed while this corner
							' follows the pointer.
							.X = pt.X
							.Y = pt.Y
							.Width = rect.Right - pt.X
							.Height = rect.Bottom - pt.Y
							If (.X > .Right) Then .Offset(MiscGraphics.nWd, 0)
							If (.Y > .Bottom) Then .Offset(0, MiscGraphics.nHt)
							If .Height < 50 Then .Height = 50
							If .Width < 50 Then .Width = 50
							rect = MiscGraphics.rectn
							Me.X1 = rect.X
							Me.X2 = rect.X + rect.Width
							Me.Y1 = rect.Y
							Me.Y2 = rect.Y + rect.Height
						End With
					ElseIf MiscGraphics.nrect = 1 Then
						'if cursor inside rectangle move it along with cursor
						Dim difx As Integer = pt.X - ptOld.X
						Dim dify As Integer = pt.Y - ptOld.Y
						' Moves by the pointer change since ptOld, then syncs the coordinates so
						' the star redraws at the new place.
						rect.Offset(difx, dify)
						ptOld = pt
						Me.X1 = rect.X
						Me.X2 = rect.X + rect.Width
						Me.Y1 = rect.Y
						Me.Y2 = rect.Y + rect.Height
					End If
				End If
			End If
		Catch ex As Exception
		End Try
	End Sub

	Public Overrides Sub NewPointResize(ByVal x As Integer, ByVal y As Integer)
		Try


			Dim pt As New Point(x, y)
			' Events are ignored unless the star is selected; the dmousedown flag is consumed so
			' that the hit test runs once per press.
			If Not IsSelected Then Return

			' First MouseDown then MouseMove on previously drawn objects
			If MiscGraphics.dmousedown Then
				MiscGraphics.dmousedown = False
				Me.MouseDownevent(pt)
			End If
			' Handle the MouseMove Event
			Me.MouseMoveEvent(pt)
		Catch ex As Exception
		End Try
	End Sub


	Public Overrides Sub Draw(ByVal gr As Graphics)

		' pts must be refreshed before either branch calls ApplyShadow, which draws from it.
		pts = GetStarPoints()
		If IsSelected Then
			ApplyShadow(gr)
			If Me.IsShadow AndAlso Not FillColor.Equals(Color.Transparent) Then
				shadowsize = 7
			Else
				shadowsize = 0
			End If

			Me.X1 = rect.X
			Me.X2 = rect.X + rect.Width
			Me.Y1 = rect.Y
			Me.Y2 = rect.Y + rect.Height
			rcLT = New Rectangle((Me.X1 - shadowsize), Me.Y1 - shadowsize, nsize, nsize)
			rcLB = New Rectangle((Me.X1 - shadowsize), Me.Y2 - shadowsize, nsize, nsize)
			rcRB = New Rectangle((Me.X2 - shadowsize), Me.Y2 - shadowsize, nsize, nsize)
			rcRT = New Rectangle((Me.X2 - shadowsize), Me.Y1 - shadowsize, nsize, nsize)

			MiscGraphics.DrawGrabHandle(gr, Me.X1 - shadowsize, Me.Y1 - shadowsize)
			MiscGraphics.DrawGrabHandle(gr, Me.X1 - shadowsize, Me.Y2 - shadowsize)
			MiscGraphics.DrawGrabHandle(gr, Me.X2 - shadowsize, Me.Y2 - shadowsize)
			MiscGraphics.DrawGrabHandle(gr, Me.X2 - shadowsize, Me.Y1 - shadowsize)
		Else
			rect = Me.GetBounds()
			ApplyShadow(gr)
		End If
	End Sub

	' Return this polygon's points.
	Private Function GetStarPoints() As PointF()
		' Builds a unit star with outer radius 1 and inner radius 0.5, placing a vertex every 36
		' degrees and alternating outer and inner. It starts at -90 degrees, which points up
		' because screen Y grows downward.
		Dim r_outer As Double = 1.0
		Dim r_inner As Double = 0.5
		Dim dtheta As Double = Math.PI / 5
		Dim theta As Double = -Math.PI / 2
		Dim pts As PointF() = New PointF(9) {}
		Dim i As Integer
		For i = 0 To 9 Step 2
			pts(i).X = CSng(r_outer * Math.Cos(theta))
			pts(i).Y = CSng(r_outer * Math.Sin(theta))
			theta += dtheta
			pts(i + 1).X = CSng(r_inner * Math.Cos(theta))
			pts(i + 1).Y = CSng(r_inner * Math.Sin(theta))
			theta += dtheta
		Next i

		' Translate into the bounding box.
		Dim xmin As Double = Math.Abs(X2 - X1) / 2
		Dim ymin As Double = Math.Abs(Y2 - Y1) / 2
		Dim cx As Double = (X2 + X1) / 2
		Dim cy As Double = (Y2 + Y1) / 2
		For i = 0 To 9
			pts(i).X = CSng((pts(i).X * xmin + cx))
			pts(i).Y = CSng((pts(i).Y * ymin + cy))
		Next i

		Return pts
	End Function

	''' <summary>
	''' Uses the same shadow, fill and outline sequence as the rectangle, but traces the star
	''' polygon in pts instead of a box.
	''' </summary>
	Private Sub ApplyShadow(ByVal gr As Graphics)
		Try
			shadowpath.Reset()
			shadowpath.AddPolygon(pts)
			If (Me.IsShadow) AndAlso Not FillColor.Equals(Color.Transparent) Then
				Using pgr As New System.Drawing.Drawing2D.PathGradientBrush(shadowpath)
					pgr.WrapMode = System.Drawing.Drawing2D.WrapMode.Clamp
					Dim cb As New System.Drawing.Drawing2D.ColorBlend(3)
					cb.Colors = New Color() {Color.Transparent, Color.FromArgb(120, Color.DimGray), Color.FromArgb(120, Color.DimGray)}
					cb.Positions = New Single() {0.0F, 0.1F, 1.0F}
					pgr.InterpolationColors = cb
					gr.FillPath(pgr, shadowpath)
				End Using
				Using matrix As New System.Drawing.Drawing2D.Matrix()
					matrix.Translate(-7.0F, -7.0F)
					shadowpath.Transform(matrix)
				End Using
			End If
			Using brush As New SolidBrush(FillColor)
				gr.FillPath(brush, shadowpath)
			End Using
			Using pen As New Pen(ForeColor, LineWidth)
				gr.DrawPath(pen, shadowpath)
			End Using
			shadowpath.CloseFigure()
		Catch ex As Exception
		End Try
	End Sub
	''' <summary>
	''' Sorting the corners keeps the size non-negative; e.g. Y1=90, Y2=30 gives Y=30, Height=60.
	''' </summary>
	Public Overrides Function GetBounds() As Rectangle
		Return New Rectangle( _
			Math.Min(Me.X1, Me.X2), Math.Min(Me.Y1, Me.Y2), _
			Math.Abs(Me.X2 - Me.X1), Math.Abs(Me.Y2 - Me.Y1))

	End Function

	''' <summary>
	''' Selection follows the star outline through Geometry.PointNearPolygon rather than the
	''' bounding box; the point is still stored as the drag origin.
	''' </summary>
	Public Overrides Function IsAt(ByVal x As Integer, ByVal y As Integer) As Boolean

		ptOld = New Point(x, y)
		Return Geometry.PointNearPolygon(x, y, GetStarPoints)
	End Function


	''' <summary>
	''' Only the second corner moves, so the star grows from the fixed first corner while it is
	''' drawn.
	''' </summary>
	Public Overrides Sub NewPoint(ByVal x As Integer, ByVal y As Integer)
		Me.X2 = x
		Me.Y2 = y
	End Sub
	''' <summary>
	''' True only when both corners coincide, which gives no area for the star.
	''' </summary>
	Public Overrides Function IsEmpty() As Boolean
		Return Me.X1 = Me.X2 AndAlso Me.Y1 = Me.Y2
	End Function
End Class
