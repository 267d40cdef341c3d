' Represents a serializable rectangle that can be drawn, selected, moved and resized by its corner
' handles. The private rect field holds the working bounds. While the shape is unselected, Draw
' refreshes rect from X1..Y2 through GetBounds. While it is selected, Draw copies rect back into
' X1..Y2 and rebuilds the four corner hit areas, so a mouse edit to rect becomes the shape's
' coordinates on the next paint. NewPointResize routes pointer input: the first call after a press
' picks a corner or the body, then each call updates the cursor and, once a drag has started,
' reshapes or moves rect. The edit mode and the scratch rectangle live in shared MiscGraphics
' fields.
Imports System.Drawing
Imports System.Windows.Forms

<Serializable()> _
Public Class DrawableRectangle
	Inherits Drawable
	''' <summary>
	''' Corner hit areas, nsize pixels square, rebuilt by Draw while selected and tested by the
	''' mouse handlers.
	''' </summary>
	Private rcLT As Rectangle
	Private rcRT As Rectangle
	Private rcLB As Rectangle
	Private rcRB As Rectangle
	''' <summary>
	''' Side of each hit area; the parameterized constructor sets it to 9, but after the
	''' parameterless one it stays 0, so the hit areas contain no point.
	''' </summary>
	Private nsize As Integer
	''' <summary>
	''' Last pointer position, seeded by IsAt and advanced during a body drag so each move offsets
	''' rect by the change since the previous event.
	''' </summary>
	Private ptOld As New Point(0, 0)
	Private rect As Rectangle

	Private shadowpath As New Drawing2D.GraphicsPath
	''' <summary>
	''' Amount the handles and hit areas are shifted up and left: 7 when a shadow is drawn, matching
	''' the -7 translation in ApplyShadow, otherwise 0.
	''' </summary>
	Private shadowsize As Integer = 7

	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New( _
		ByVal fore_color As Color, _
		ByVal fill_color As Color, _
		Optional ByVal line_width As Integer = 0, _
		Optional ByVal new_x1 As Integer = 0, _
		Optional ByVal new_y1 As Integer = 0, _
		Optional ByVal new_x2 As Integer = 1, _
		Optional ByVal new_y2 As Integer = 1 _
	)
		' The defaults give a 1x1 shape from (0,0) to (1,1), which IsEmpty does not report as
		' empty.
		MyBase.New(fore_color, fill_color, line_width)
		X1 = new_x1
		Y1 = new_y1
		X2 = new_x2
		Y2 = new_y2
		nsize = 9
	End Sub

	Public Overrides Sub Draw(ByVal gr As Graphics)
		Try
			' The shape is painted from the current rect first, and only then are the coordinates
			' and handles updated; e.g. rect (10,20,100,50) with a shadow puts the handles at
			' (3,13), (3,63), (103,63) and (103,13).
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
				' Unselected, rect follows X1..Y2, which NewPoint changes while the shape is first
				' being drawn.
				rect = Me.GetBounds()
				ApplyShadow(gr)
			End If
		Catch ex As Exception
		End Try
	End Sub

	Private Sub ApplyShadow(ByVal gr As Graphics)
		Try


			' The path is rebuilt on every call because an earlier call may have translated it.
			shadowpath.Reset()
			shadowpath.AddRectangle(rect)
			' The gradient shadow is filled at rect's own position, and then the path moves 7
			' pixels up and left, so the shape drawn next leaves only a bottom-right rim of shadow
			' showing.
			If (Me.IsShadow) AndAlso Not FillColor.Equals(Color.Transparent) Then
				Using pgr As New System.Drawing.Drawing2D.PathGradientBrush(shadowpath)
					pgr.WrapMode = System.Drawing.Drawing2D.WrapMode.Clamp
					Dim cb As New System.Drawing.Drawing2D.ColorBlend(3)
					cb.Colors = New Color() {Color.Transparent, Color.FromArgb(120, Color.DimGray), Color.FromArgb(120, Color.DimGray)}
					' Position 0 is the path boundary and 1 the centre, so the shadow fades from
					' transparent at its edge to 120-alpha gray within the outer tenth.
					cb.Positions = New Single() {0.0F, 0.1F, 1.0F}
					pgr.InterpolationColors = cb
					gr.FillPath(pgr, shadowpath)
				End Using
				Using matrix As New System.Drawing.Drawing2D.Matrix()
					matrix.Translate(-7.0F, -7.0F)
					shadowpath.Transform(matrix)
				End Using
			End If
			' The fill and outline use the path as it now stands, so with a shadow the visible
			' shape sits at rect offset by (-7,-7).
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
	''' Sorting the corners keeps width and height non-negative; e.g. X1=50, X2=10 gives X=10,
	''' Width=40.
	''' </summary>
	Public Overrides Function GetBounds() As Rectangle
		Return New Rectangle( _
			Math.Min(Me.X1, Me.X2), Math.Min(Me.Y1, Me.Y2), _
			Math.Abs(Me.X2 - Me.X1), Math.Abs(Me.Y2 - Me.Y1))
	End Function

	''' <summary>
	''' Records the press point as the drag origin. The accepted area reaches 25 pixels past rect's
	''' left and top edges but only 5 past its right and bottom; e.g. rect (100,100,50,50) accepts x
	''' from 75 to 154.
	''' </summary>
	Public Overrides Function IsAt(ByVal x As Integer, ByVal y As Integer) As Boolean
		ptOld = New Point(x, y)
		Dim area As New Rectangle(rect.X - 25, rect.Y - 25, rect.Width + 30, rect.Height + 30)
		Return area.Contains(x, y)
	End Function


	''' <summary>
	''' Assigns value to target and returns it, so an assignment can be used inside an expression.
	''' </summary>
	Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
		target = value
		Return value
	End Function

	''' <summary>
	''' Only the second corner moves, so X1,Y1 stays the anchor while a new shape is being dragged
	''' out.
	''' </summary>
	Public Overrides Sub NewPoint(ByVal x As Integer, ByVal y As Integer)
		Me.X2 = x
		Me.Y2 = y
	End Sub

	''' <summary>
	''' Sets the edit mode once per press, testing the corners before the body. A corner hit leaves
	''' nrect unchanged, but MouseMoveEvent checks the corner flags before nrect, so the corner
	''' still wins. A miss changes no flag.
	''' </summary>
	Private Sub MouseDownevent(ByVal pt As Point)

		Try
			If rcLT.Contains(pt) Then
				MiscGraphics.nResizeLT = 1
				MiscGraphics.nResizeRB = 0
				MiscGraphics.nResizeBL = 0
				MiscGraphics.nResizeRT = 0
			ElseIf rcRT.Contains(pt) Then
				MiscGraphics.nResizeRT = 1
				MiscGraphics.nResizeRB = 0
				MiscGraphics.nResizeBL = 0
				MiscGraphics.nResizeLT = 0
			ElseIf rcLB.Contains(pt) Then
				MiscGraphics.nResizeBL = 1
				MiscGraphics.nResizeRB = 0
				MiscGraphics.nResizeRT = 0
				MiscGraphics.nResizeLT = 0
			ElseIf rcRB.Contains(pt) Then
				MiscGraphics.nResizeRB = 1
				MiscGraphics.nResizeBL = 0
				MiscGraphics.nResizeRT = 0
				MiscGraphics.nResizeLT = 0
			ElseIf rect.Contains(pt) Then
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
	''' First sets the cursor and the shared resizee and Resizeall flags from what the pointer is
	''' over. Then, if resizing is armed and a drag has started, it rebuilds MiscGraphics.rectn from
	''' rect and the pointer for the active mode and copies the result into rect.
	''' </summary>
	Private Sub MouseMoveEvent(ByVal pt As Point)
		Try
			If rcLT.Contains(pt) Then
				Windows.Forms.Cursor.Current = Cursors.SizeNWSE
				MiscGraphics.resizee = True
				MiscGraphics.Resizeall = False
			ElseIf rcRT.Contains(pt) Then
				' The ToString text of a standard cursor contains its name, so this check skips
				' reassigning the cursor already shown.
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
			ElseIf rect.Contains(pt) Then
				If Not Windows.Forms.Cursor.Current.ToString.Contains("SizeAll") Then
					Windows.Forms.Cursor.Current = Cursors.SizeAll
				End If
				MiscGraphics.resizee = True
				MiscGraphics.Resizeall = True
			Else
				' Off the shape, the cursor changes only while no edit is armed, switching Cross
				' to Arrow and any other cursor to Cross.
				If Not Windows.Forms.Cursor.Current.ToString.Contains("Cross") Then
					If Not MiscGraphics.resizee Then
						Windows.Forms.Cursor.Current = Cursors.Cross
					End If
				Else
					If Not MiscGraphics.resizee Then
						Windows.Forms.Cursor.Current = Cursors.Arrow
					End If
				End If
			End If

			If MiscGraphics.resizee Then
				If MiscGraphics.Dragstart Then
					If MiscGraphics.nResizeRB = 1 Then
						' Bottom-right: the top-left stays at rect's and the size runs to the
						' pointer; e.g. rect at (10,10) with the pointer at (60,40) gives 50x30.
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
							' The 5x5 minimum is applied after the offsets, so a collapsed drag
							' still leaves a visible box.
							If .Height < 5 Then .Height = 5
							If .Width < 5 Then .Width = 5
							rect = MiscGraphics.rectn
						End With
					ElseIf MiscGraphics.nResizeBL = 1 Then
						With MiscGraphics.rectn
							' Bottom-left: the right edge stays at rect.Right while the left
							' follows the pointer; within 7 pixels of that edge, X is set 5 to its
							' left.
							.X = pt.X
							.Y = rect.Y
							.Width = rect.Right - pt.X
							.Height = pt.Y - .Top
							If (.X > .Right - 7) Then
								.X = .Right - 5
							End If
							If (.Y > .Bottom) Then
								.Offset(0, -MiscGraphics.nHt)
								If (.Y < 0) Then .Y = 0
							End If
							If .Height < 5 Then .Height = 5
							If .Width < 5 Then .Width = 5
							rect = MiscGraphics.rectn
						End With
					ElseIf MiscGraphics.nResizeRT = 1 Then
						With MiscGraphics.rectn
							' Top-right: the left and bottom edges stay fixed while the top and
							' right follow the pointer.
							.X = rect.X
							.Y = pt.Y
							.Width = pt.X - rect.Left
							.Height = rect.Bottom - pt.Y
							If (.X > .Right) Then
								.Offset(-MiscGraphics.nWd, 0)
								If (.X < 0) Then .X = 0
							End If
							If (.Y > .Bottom) Then
								.Offset(0, MiscGraphics.nHt)
							End If
							If .Height < 5 Then .Height = 5
							If .Width < 5 Then .Width = 5
							rect = MiscGraphics.rectn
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
							If .Height < 5 Then .Height = 5
							If .Width < 5 Then .Width = 5
							rect = MiscGraphics.rectn
						End With
					ElseIf MiscGraphics.nrect = 1 Then
						'if cursor inside rectangle move it along with cursor
						Dim difx As Integer = pt.X - ptOld.X
						Dim dify As Integer = pt.Y - ptOld.Y
						' ptOld was seeded by IsAt at the press, so a press at (50,50) followed by
						' a move to (55,48) shifts rect by (5,-2).
						rect.Offset(difx, dify)
						ptOld = pt
					End If
				End If

			End If
		Catch ex As Exception
		End Try
	End Sub

	Public Overrides Sub NewPointResize(ByVal x As Integer, ByVal y As Integer)


		' The shared dmousedown flag is cleared here, so only the first call after a press runs
		' the hit test, and later calls go straight to the move handler.
		Dim pt As New Point(x, y)
		If IsSelected Then
			' First MouseDown then MouseMove on previously drawn objects
			If MiscGraphics.dmousedown Then
				MiscGraphics.dmousedown = False
				Me.MouseDownevent(pt)
			End If
			' Handle the MouseMove Event
			Me.MouseMoveEvent(pt)
		End If

	End Sub
	''' <summary>
	''' True only when both corners coincide, so a zero-width but tall shape is not empty.
	''' </summary>
	Public Overrides Function IsEmpty() As Boolean
		Return Me.X1 = Me.X2 AndAlso Me.Y1 = Me.Y2
	End Function
End Class
