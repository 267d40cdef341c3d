' Draws an ellipse with an optional drop shadow, and lets the user resize it by four corner
' handles or drag it by its body. While the shape is unselected, Draw copies the corners X1..Y2
' into rect. While it is selected, the mouse code edits rect and each Draw writes rect back into
' X1..Y2, so rect is the working copy during editing. NewPointResize is the entry point for
' editing: on the first call after a press it runs MouseDownevent to choose a corner or the body
' through the shared MiscGraphics flags, then on every call it runs MouseMoveEvent to set the
' cursor and apply the change. IsAt records the press point that the first body drag measures
' from.
Imports System.Drawing
Imports System.Windows.Forms

<Serializable()> _
Public Class DrawableEllipse
    Inherits Drawable
    ''' <summary>
    ''' Corner hit boxes, rebuilt on each selected Draw; MouseDownevent and MouseMoveEvent test them
    ''' before the body rectangle, so a corner wins where they overlap.
    ''' </summary>
    Dim rcLT As Rectangle
    Dim rcRT As Rectangle
    Dim rcLB As Rectangle
    Dim rcRB As Rectangle
    ''' <summary>
    ''' Side of the square corner hit boxes. Only the full constructor sets it to 7; after the
    ''' parameterless constructor it stays 0, which gives hit boxes with no area.
    ''' </summary>
    Dim nsize As Integer
    ''' <summary>
    ''' Last pointer position for body drags. IsAt seeds it and each move advances it, so every
    ''' offset is relative to the previous call.
    ''' </summary>
    Dim ptOld As New Point(0, 0)
    ''' <summary>
    ''' Working bounds of the ellipse. Only the unselected branch of Draw fills it from GetBounds;
    ''' the resize and move code then edits it directly.
    ''' </summary>
    Dim rect As Rectangle
    ''' <summary>
    ''' Reused on every draw; ApplyShadow resets it first, so it only ever holds the current
    ''' ellipse.
    ''' </summary>
    Dim shadowpath As New Drawing2D.GraphicsPath
    Dim shadowsize As Integer = 7


    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Stores the two opposite corners as given. The defaults make a 1x1 shape at the origin, which
    ''' NewPoint can then stretch by moving the second corner while the first stays fixed.
    ''' </summary>
    Public Sub New(ByVal fore_color As Color, ByVal fill_color As Color, _
        Optional ByVal line_width As Integer = 0, _
        Optional ByVal new_x1 As Integer = 0, _
        Optional ByVal new_y1 As Integer = 0, _
        Optional ByVal new_x2 As Integer = 1, _
        Optional ByVal new_y2 As Integer = 1)
        MyBase.New(fore_color, fill_color, line_width)

        X1 = new_x1
        Y1 = new_y1
        X2 = new_x2
        Y2 = new_y2
        nsize = 7

    End Sub

    Public Overrides Sub Draw(ByVal gr As System.Drawing.Graphics)
        Try

            If IsSelected Then
                ' shadowsize is 7 whenever IsShadow is set and the fill is not transparent. This mirrors the 7 px translate that
                ' ApplyShadow applies when it draws a shadow, and it shifts the handles and their
                ' hit boxes by the same amount.
                If IsShadow = True AndAlso Not FillColor.Equals(Color.Transparent) Then shadowsize = 7 Else shadowsize = 0
                ApplyShadow(gr)

                ' Write the edited rect back to the corners so that GetBounds and the next
                ' unselected Draw keep the size and position reached by resizing or moving; rect
                ' (100,50,80,40) gives X1=100, X2=180, Y1=50, Y2=90.
                X1 = rect.X
                X2 = rect.X + rect.Width
                Y1 = rect.Y
                Y2 = rect.Y + rect.Height

                ' With a shadow, each handle and its hit box sit on the shifted ellipse: for rect
                ' (100,50,80,40) the top-left box starts at (93,43) and the bottom-right one at
                ' (173,83). Without a shadow they start at (100,50) and (180,90).
                rcLT = New Rectangle(X1 - shadowsize, Y1 - shadowsize, nsize, nsize)
                rcLB = New Rectangle(X1 - shadowsize, Y2 - shadowsize, nsize, nsize)
                rcRB = New Rectangle(X2 - shadowsize, Y2 - shadowsize, nsize, nsize)
                rcRT = New Rectangle(X2 - shadowsize, Y1 - shadowsize, nsize, nsize)
                MiscGraphics.DrawGrabHandle(gr, X1 - shadowsize, Y1 - shadowsize)
                MiscGraphics.DrawGrabHandle(gr, X1 - shadowsize, Y2 - shadowsize)
                MiscGraphics.DrawGrabHandle(gr, X2 - shadowsize, Y2 - shadowsize)
                MiscGraphics.DrawGrabHandle(gr, X2 - shadowsize, Y1 - shadowsize)
            Else
                ' Resync rect from the stored corners, so a shape stretched through NewPoint
                ' during creation is drawn at its current size.
                rect = GetBounds()
                ApplyShadow(gr)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ApplyShadow(ByVal gr As Graphics)
        Try
            ' Rebuild the path from rect on each call, because the previous call may have left it
            ' translated.
            shadowpath.Reset()
            shadowpath.AddEllipse(rect)

            If IsShadow = True AndAlso Not FillColor.Equals(Color.Transparent) Then
                ' The unshifted ellipse is filled as the shadow. A PathGradientBrush blend runs
                ' from the outline (position 0, transparent) to the centre (position 1), so only
                ' the outermost tenth fades and the rest is translucent grey.
                Using br As New Drawing2D.PathGradientBrush(shadowpath)

                    br.WrapMode = Drawing2D.WrapMode.Clamp
                    Dim cb As New Drawing2D.ColorBlend(3)
                    cb.Colors = New Color() {Color.Transparent, Color.FromArgb(120, Color.DimGray), Color.FromArgb(120, Color.DimGray)}
                    cb.Positions = New Single() {0.0F, 0.1F, 1.0F}
                    br.InterpolationColors = cb
                    gr.FillPath(br, shadowpath)
                End Using

                Using matrix As New Drawing2D.Matrix()
                ' Shift the path up and left by 7 px, so the shape drawn next covers the shadow
                ' and the shadow shows to the lower right.
                matrix.Translate(-7, -7)
                shadowpath.Transform(matrix)
                End Using
            End If
            ' Fill and outline use the path as it now stands: shifted when a shadow was drawn, and
            ' at rect otherwise.
            Using shadowfill As New SolidBrush(Me.FillColor)
                gr.FillPath(shadowfill, shadowpath)
            End Using
            Using shadowbr As New Pen(Me.ForeColor, Me.LineWidth)
                gr.DrawPath(shadowbr, shadowpath)
            End Using
            shadowpath.CloseFigure()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Decides what a press grabbed by testing the top-left, top-right, bottom-left and
    ''' bottom-right hit boxes, then the body, in that order. A corner sets its own flag to 1 and
    ''' clears the other three; the body clears all four and sets nrect. A press outside all of them
    ''' leaves every flag as it was.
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
                ' The corner branches do not clear nrect, but MouseMoveEvent tests the corner
                ' flags first, so a corner grab still takes precedence over a body drag.
                MiscGraphics.nrect = 1
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Runs for every pointer position while the shape is selected. The first block only sets the
    ''' cursor by hover and raises resizee. The second block changes rect only while Dragstart is
    ''' set, using whichever flag MouseDownevent chose. Each resize builds the new bounds in the
    ''' shared MiscGraphics.rectn, keeps width and height at 5 or more, and then copies the result
    ''' into rect.
    ''' </summary>
    Private Sub MouseMoveEvent(ByVal pt As Point)
        Try

            If rcLT.Contains(pt) Then

                Cursor.Current = Cursors.SizeNWSE
                MiscGraphics.resizee = True
                MiscGraphics.Resizeall = False
            ElseIf rcRT.Contains(pt) Then
                Cursor.Current = Cursors.SizeNESW
                MiscGraphics.resizee = True
                MiscGraphics.Resizeall = False
            ElseIf rcLB.Contains(pt) Then
                Cursor.Current = Cursors.SizeNESW
                MiscGraphics.resizee = True
                MiscGraphics.Resizeall = False
            ElseIf rcRB.Contains(pt) Then
                Cursor.Current = Cursors.SizeNWSE
                MiscGraphics.resizee = True
                MiscGraphics.Resizeall = False
            ElseIf rect.Contains(pt) Then
                MiscGraphics.Resizeall = True
                Cursor.Current = Cursors.SizeAll
                MiscGraphics.resizee = True
            ElseIf Cursor.Current.ToString().Contains("Cross") Then
                Cursor.Current = Cursors.Cross
            Else
                Cursor.Current = Cursors.Arrow
            End If

            If MiscGraphics.resizee = True And MiscGraphics.Dragstart = True Then
                ' Bottom-right: the top-left corner stays fixed and the pointer sets the opposite
                ' corner. For example, rect (100,50,80,40) and pointer (200,120) give
                ' (100,50,100,70).
                If MiscGraphics.nResizeRB = 1 Then
                    MiscGraphics.rectn.X = rect.X
                    MiscGraphics.rectn.Y = rect.Y
                    MiscGraphics.rectn.Width = pt.X - MiscGraphics.rectn.Left
                    MiscGraphics.rectn.Height = pt.Y - MiscGraphics.rectn.Top
                    ' A pointer left of the fixed edge makes the width negative, so Right falls
                    ' below X. The box is then shifted left by nWd and its X is kept at 0 or more.
                    If MiscGraphics.rectn.X > MiscGraphics.rectn.Right Then
                        MiscGraphics.rectn.Offset(-1 * MiscGraphics.nWd, 0)
                        If MiscGraphics.rectn.X < 0 Then MiscGraphics.rectn.X = 0
                    End If
                    If MiscGraphics.rectn.Y > MiscGraphics.rectn.Bottom Then
                        MiscGraphics.rectn.Offset(0, -1 * MiscGraphics.nHt)
                        If MiscGraphics.rectn.Y < 0 Then MiscGraphics.rectn.Y = 0
                    End If
                    If MiscGraphics.rectn.Height < 5 Then MiscGraphics.rectn.Height = 5
                    If MiscGraphics.rectn.Width < 5 Then MiscGraphics.rectn.Width = 5

                    rect = MiscGraphics.rectn
                ElseIf MiscGraphics.nResizeBL = 1 Then
                    MiscGraphics.rectn.Y = rect.Y
                    MiscGraphics.rectn.Width = rect.Right - pt.X
                    MiscGraphics.rectn.Height = pt.Y - MiscGraphics.rectn.Top
                    If pt.X > MiscGraphics.rectn.Right - 15 Then
                        MiscGraphics.rectn.Offset(MiscGraphics.nWd, 0)
                        MiscGraphics.rectn.X = MiscGraphics.rectn.X
                    Else
                        MiscGraphics.rectn.X = pt.X
                    End If
                    If MiscGraphics.rectn.Y > MiscGraphics.rectn.Bottom Then
                        MiscGraphics.rectn.Offset(0, -1 * MiscGraphics.nHt)
                        If MiscGraphics.rectn.Y < 0 Then MiscGraphics.rectn.Y = 0
                    End If
                    If MiscGraphics.rectn.Height < 5 Then MiscGraphics.rectn.Height = 5
                    If MiscGraphics.rectn.Width < 5 Then MiscGraphics.rectn.Width = 5

                    rect = MiscGraphics.rectn
                ElseIf MiscGraphics.nResizeRT = 1 Then
                    MiscGraphics.rectn.X = rect.X
                    MiscGraphics.rectn.Y = pt.Y
                    MiscGraphics.rectn.Width = pt.X - MiscGraphics.rectn.Left
                    MiscGraphics.rectn.Height = rect.Bottom - pt.Y
                    If MiscGraphics.rectn.X > MiscGraphics.rectn.Right Then
                        MiscGraphics.rectn.Offset(-1 * MiscGraphics.nWd, 0)
                        If MiscGraphics.rectn.X < 0 Then MiscGraphics.rectn.X = 0
                    End If
                    If MiscGraphics.rectn.Y > MiscGraphics.rectn.Bottom Then
                        MiscGraphics.rectn.Offset(0, MiscGraphics.nHt)
                    End If
                    If MiscGraphics.rectn.Y < 0 Then MiscGraphics.rectn.Y = 0
                    If MiscGraphics.rectn.Height < 5 Then MiscGraphics.rectn.Height = 5
                    If MiscGraphics.rectn.Width < 5 Then MiscGraphics.rectn.Width = 5

                    rect = MiscGraphics.rectn
                ElseIf MiscGraphics.nResizeLT = 1 Then
                    MiscGraphics.rectn.X = pt.X
                    MiscGraphics.rectn.Y = pt.Y
                    MiscGraphics.rectn.Width = rect.Right - pt.X
                    MiscGraphics.rectn.Height = rect.Bottom - pt.Y
                    If MiscGraphics.rectn.X > MiscGraphics.rectn.Right Then
                        MiscGraphics.rectn.Offset(MiscGraphics.nWd, 0)
                    End If
                    If MiscGraphics.rectn.Y > MiscGraphics.rectn.Bottom Then
                        MiscGraphics.rectn.Offset(0, MiscGraphics.nHt)
                    End If
                    If MiscGraphics.rectn.Height < 5 Then MiscGraphics.rectn.Height = 5
                    If MiscGraphics.rectn.Width < 5 Then MiscGraphics.rectn.Width = 5

                    rect = MiscGraphics.rectn
                ElseIf MiscGraphics.nrect = 1 Then
                    Dim dlgX As Integer = pt.X - ptOld.X
                    Dim dlgY As Integer = pt.Y - ptOld.Y
                    rect.Offset(dlgX, dlgY)
                    ptOld = pt
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Does nothing unless the shape is selected. The first call after a press clears dmousedown,
    ''' so the grab target is chosen once per press and later calls only move or resize.
    ''' </summary>
    Public Overrides Sub NewPointResize(ByVal x As Integer, ByVal y As Integer)
        Dim pt As New Point(x, y)
        If IsSelected = True Then
            If MiscGraphics.dmousedown = True Then
                MiscGraphics.dmousedown = False
                MouseDownevent(pt)
            End If
            MouseMoveEvent(pt)
        End If
    End Sub

    ''' <summary>
    ''' Orders the corners so that width and height are never negative; X1=180 and X2=100 give X=100
    ''' and Width=80.
    ''' </summary>
    Public Overrides Function GetBounds() As System.Drawing.Rectangle
        Return New Rectangle( _
            Math.Min(X1, X2), _
            Math.Min(Y1, Y2), _
            Math.Abs(X2 - X1), _
            Math.Abs(Y2 - Y1))
    End Function

    Public Overrides Function IsAt(ByVal x As Integer, ByVal y As Integer) As Boolean
        ' Recording the tested point here lets a following body drag measure its first offset from
        ' the click.
        ptOld = New Point(x, y)
        ' See if (x, y) is near the ellipse.
        Return Geometry.PointNearEllipse(x, y, Me.X1, Me.Y1, Me.X2, Me.Y2, 25)
    End Function


    ''' <summary>
    ''' Only the second corner moves, so the first click stays anchored while the ellipse is drawn
    ''' out.
    ''' </summary>
    Public Overrides Sub NewPoint(ByVal x As Integer, ByVal y As Integer)
        X2 = x
        Y2 = y
    End Sub
    Public Overrides Function IsEmpty() As Boolean
        ' The shape is empty only when both corners coincide; a zero width alone does not count.
        Return (Me.X1 = Me.X2) AndAlso (Me.Y1 = Me.Y2)
    End Function
End Class
