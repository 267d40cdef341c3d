' Draws and edits a speech bubble: a rounded rectangle filled and outlined in the shape's colours,
' a triangular tail rotated about the bubble's centre, and text centred inside. The text and its
' font live in a hidden TextBox that the constructor builds, and drawing renders that box's
' content. Pointer input arrives through NewPointResize. It runs the MouseDownevent hit test once
' per press, then lets MouseMoveEvent resize, move or rotate. The working rectangle rect is shared
' state: Draw rebuilds it from X1..Y2 while the bubble is unselected, and writes it back into them
' while selected.
Imports System.Drawing.Drawing2D
Imports System.Runtime.Serialization
<Serializable()>
Public Class DrawableBubble
    Inherits Drawable
    Private _pic As PictureBox
    Private _pnlfont As Panel
    Private newFontStyle As FontStyle
    Private fg_pen As Pen
    Dim rcLT As Rectangle
    Dim rcRT As Rectangle
    Dim rcLB As Rectangle
    Dim rcRB As Rectangle
    Dim rcRR As Rectangle
    ''' <summary>
    ''' Side length in pixels of each square grab handle; the full constructor sets it to 7, while
    ''' the parameterless one leaves it at 0.
    ''' </summary>
    Dim nsize As Integer
    ''' <summary>
    ''' Last pointer position, set by IsAt and by each body-drag step, so a move offsets rect by the
    ''' change since the previous point.
    ''' </summary>
    Dim ptOld As New Point(0, 0)
    ''' <summary>
    ''' Working rectangle in picture coordinates; while selected it is the one edited by drags, and
    ''' every handle rectangle is laid out from it.
    ''' </summary>
    Dim rect As Rectangle
    Dim startingRotation As Single = 0

    ''' <summary>
    ''' Used only to place the tail handle in Draw; ApplyShadow computes its own tail width in a
    ''' local of the same name.
    ''' </summary>
    Dim TailBaseWidth As Integer = 25
    Dim TailLength As Integer = 75

    Dim cc As Integer = 0

    ''' <summary>
    ''' Bubble outline built with its top-left at (0,0), so drawing translates it to rect's corner
    ''' instead of rebuilding it for each position.
    ''' </summary>
    Dim Path As New GraphicsPath()
    Dim Bounds As New Rectangle(0, 0, 200, 100)
    Dim MyFont As New Font("Comic Sans MS", 9)
    Private RectangleCornerRadius As Integer = 10
    ''' <summary>
    ''' Offset in pixels that Draw subtracts from each corner handle's position: 7 with a shadow, 0
    ''' without.
    ''' </summary>
    Dim shadowsize As Integer = 7
    Public Sub New()
    End Sub
    Public Sub New(fore_color As Color,
                   fill_color As Color,
                   pic As PictureBox,
                   pnlfont As Panel,
                   Optional ByVal line_width As Integer = 0,
             Optional ByVal new_x1 As Integer = 0,
             Optional ByVal new_y1 As Integer = 0,
             Optional ByVal new_x2 As Integer = 1,
             Optional ByVal new_y2 As Integer = 1,
             Optional ByVal ttext1 As String = "",
             Optional ByVal fontname1 As String = "Segoe UI",
             Optional ByVal fontsize1 As Integer = 10,
             Optional ByVal fontbold1 As Boolean = False,
             Optional ByVal fontitalic1 As Boolean = False,
             Optional ByVal fontunderline1 As Boolean = False,
             Optional ByVal textcolor1 As Color = Nothing)
        MyBase.New(fore_color, fill_color, line_width)
        X1 = new_x1
        Y1 = new_y1
        X2 = new_x2
        Y2 = new_y2
        _pic = pic
        _pnlfont = pnlfont

        Me.bubble = True

        ' A transparent fill becomes white, so the bubble is solid behind its text.
        If (Me.FillColor.Equals(Color.Transparent)) Then
            Me.FillColor = Color.White
        End If

        ' Gives Path a figure before the first CreateRectanglePath call; Draw resets and rebuilds
        ' it before every paint.
        Path.AddRectangle(New Rectangle(X1, Y1, X2, Y2))

        Me.ttext = ttext1
        textcolor = textcolor1
        ' Adds the FontStyle bit values (Bold 1, Italic 2, Underline 4) to Regular, so bold plus
        ' underline gives 5.
        If (FONT_BOLD) Then
            newFontStyle = CType((CType(newFontStyle, Int32) + 1), FontStyle)
        End If
        If (FONT_ITALIC) Then
            newFontStyle = CType((CType(newFontStyle, Int32) + 2), FontStyle)
        End If
        If (FONT_UNDERLINE) Then
            newFontStyle = CType((CType(newFontStyle, Int32) + 4), FontStyle)
        End If

        MyFont = New Font(FONT_NAME, CInt(FONT_SIZE), newFontStyle)
        nsize = 7
        CreateTextBox()
    End Sub

    <OnSerializing()>
    Private Sub SetValuesOnSerializing(ByVal context As StreamingContext)
    End Sub

    ''' <summary>
    ''' Builds the editor that holds the bubble's text; multiline with tab and return accepted so
    ''' Enter and Tab go into the text instead of moving focus. It starts hidden, and HideTxtBox is
    ''' what takes it off _pic.
    ''' </summary>
    Private Sub CreateTextBox()
        Try
            _textbox = New TextBox()
            _textbox.Multiline = True
            _textbox.AcceptsTab = True
            _textbox.AcceptsReturn = True
            _textbox.Font = MyFont
            _textbox.Text = ttext
            _textbox.ForeColor = textcolor
            AddHandler _textbox.LostFocus, AddressOf textBox_LostFocus
            AddHandler _textbox.KeyDown, AddressOf textBox_KeyDown
            _textbox.BorderStyle = BorderStyle.None
            _textbox.Visible = False
            SetFontStyle()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub SetFontStyle()
        ' This local hides the field and starts at Regular on each call, so the style is
        ' recomputed from the flags instead of being added to an earlier result.
        Dim newFontStyle As FontStyle
        Try

            If (FONT_BOLD) Then
                newFontStyle = CType((CType(newFontStyle, Int32) + 1), FontStyle)
            End If
            If (FONT_ITALIC) Then
                newFontStyle = CType((CType(newFontStyle, Int32) + 2), FontStyle)
            End If
            If (FONT_UNDERLINE) Then
                newFontStyle = CType((CType(newFontStyle, Int32) + 4), FontStyle)
            End If
            ' Keeps the family and size of the box's current font and replaces only its style.
            _textbox.Font = New System.Drawing.Font(_textbox.Font, newFontStyle)

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Private Sub textBox_LostFocus(ByVal sender As Object, ByVal e As EventArgs)
        Try
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Private Sub textBox_KeyDown(ByVal sender As Object,
     ByVal e As KeyEventArgs)
        Try
            ' Alt must be up, so Ctrl+Alt+A combinations are left to the box.
            If (e.Control AndAlso e.KeyCode = Keys.A AndAlso Not e.Alt) Then
                _textbox.SelectAll()
            End If
            If (e.KeyCode = Keys.Escape) Then
                HideTxtBox()
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Private Sub HideTxtBox()
        Try
            ' Ends editing: hides the font panel, takes the box off the picture and repaints so
            ' Draw shows the text again.
            _pnlfont.Visible = False
            _pic.Controls.Remove(_textbox)
            _pic.Invalidate()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Draw the object.
    ''' </summary>
    ''' <param name="gr"></param>
    ''' <remarks></remarks>
    Public Overrides Sub Draw(ByVal gr As Graphics)
        Try
            Dim brush As GraphicsPath = New GraphicsPath()
            Dim fill_brush As SolidBrush =
                New SolidBrush(FillColor)

            Dim text_brush As SolidBrush =
            New SolidBrush(textcolor)
            Dim fg_pen As Pen =
                New Pen(ForeColor, LineWidth)
            Dim sf As StringFormat = New StringFormat()
            ' Selected: rect is kept as the last drag left it. Unselected: rect is rebuilt from
            ' the points.
            If IsSelected Then
                ' Bubbles under 50 pixels wide or high are not painted, and neither are their
                ' handles; drags only clamp to 5, so a rect between 5 and 50 stays invisible until
                ' enlarged.
                If rect.Width < 50 Then
                    Return
                End If
                If rect.Height < 50 Then
                    Return
                End If
                ' The path must be rebuilt first because ApplyShadow fills and strokes Path at
                ' rect's current size.
                CreateRectanglePath()
                ApplyShadow(gr)
                ' Set after painting, so it only shifts the handles drawn below.
                If IsShadow = True Then
                    shadowsize = 7
                Else
                    shadowsize = 0
                End If
                ' Writes rect back into the points so GetBounds, IsEmpty and the unselected branch
                ' see the dragged size; rect (100,100,200,100) gives X1=100, X2=300, Y1=100,
                ' Y2=200.
                X1 = rect.X
                X2 = rect.X + rect.Width
                Y1 = rect.Y
                Y2 = rect.Y + rect.Height

                ' Each corner handle is an nsize square whose top-left sits shadowsize up and left
                ' of the corner; with a shadow, corner (100,100) gives a hit square covering
                ' 93..99 on both axes.
                rcLT = New Rectangle(X1 - shadowsize, Y1 - shadowsize,
                                       nsize, nsize)

                rcLB = New Rectangle(X1 - shadowsize, Y2 - shadowsize,
                             nsize, nsize)

                rcRB = New Rectangle(X2 - shadowsize, Y2 - shadowsize,
                             nsize, nsize)

                rcRT = New Rectangle(X2 - shadowsize, Y1 - shadowsize,
                             nsize, nsize)

                DrawGrabHandle(gr, X1 - shadowsize, Y1 - shadowsize)
                DrawGrabHandle(gr, X1 - shadowsize, Y2 - shadowsize)
                DrawGrabHandle(gr, X2 - shadowsize, Y2 - shadowsize)
                DrawGrabHandle(gr, X2 - shadowsize, Y1 - shadowsize)
                ' r comes from GeometryHelper.Distance2D between the centre and the top-left
                ' corner, and sets how far right and down the tail handle starts.
                Dim r As Integer = GeometryHelper.Distance2D(rect.Left + rect.Width / 2,
                                                    rect.Top + rect.Height / 2,
                                                    rect.Left,
                                                    rect.Top)
                ' The tail handle is placed here only when it has never been placed (X is 0), or
                ' when resizee is set and the tail is not the active handle; during a rotation
                ' drag MouseMoveEvent keeps it under the pointer instead.
                If rcRR.X = 0 OrElse (resizee AndAlso nResizeRR = 0) Then

                    rcRR = New Rectangle(rect.Left + rect.Width / 2 + r + TailBaseWidth - nsize,
                             rect.Top + rect.Height / 2 + r / 2 + nsize,
                             nsize, nsize)
                End If

                DrawGrabHandle(gr, rcRR.X, rcRR.Y)

            Else
                ' Unselected bubbles take their rectangle from the stored points and draw no
                ' handles.
                rect = GetBounds()
                If rect.Width < 50 Then
                    Return
                End If
                If rect.Height < 50 Then
                    Return
                End If
                CreateRectanglePath()
                ApplyShadow(gr)
                Return
            End If

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' ApplyShadow to Rect
    ''' </summary>
    ''' <param name="gr"></param>
    ''' <remarks></remarks>
    Private Sub ApplyShadow(ByVal gr As Graphics)
        ' Despite the name, paints the whole bubble in a fixed order: tail outline, bubble fill
        ' and outline, tail fill, then text. Filling the tail after the bubble covers the bubble
        ' border where the tail joins it, and the inner half of the tail's double-width outline,
        ' leaving one continuous outline around both.
        Dim gs As GraphicsState
        Try
            Dim Tailpath As New GraphicsPath()
            Dim fill_brush As SolidBrush =
                New SolidBrush(FillColor)

            Dim text_brush As SolidBrush =
            New SolidBrush(textcolor)

            Dim fg_pen As Pen =
                New Pen(ForeColor, LineWidth)
            Dim sf As StringFormat = New StringFormat()

            Dim MyBrush As New PathGradientBrush(Path)


            gr.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
            ' Anti-aliasing smooths the corner arcs and the tilted tail edges.
            gr.SmoothingMode = SmoothingMode.HighQuality
            'inflate points by 20units out of centre for drawing tail
            Dim r As Integer = GeometryHelper.Distance2D(rect.Left + rect.Width / 2,
                                   rect.Top + rect.Height / 2,
                                   rect.Left,
                                   rect.Top)
            r = r + 20

            'build tail outline so it's pointing to 0 degrees [right, at 3 oclock] relative to centre, we'll rotate it later
            Dim TailBaseWidth As Integer = Math.Min(Math.Abs(rect.Width) / 2,
                                         CInt((Math.Abs(rect.Width) + Math.Abs(rect.Height)) / 20))
            ' Half the tail base is the smallest of half the width, half the height and
            ' (width+height)/20; a 200x100 rect gives min(100, 15) then min(50, 15) = 15, a
            ' 30-pixel base.
            TailBaseWidth = Math.Min(Math.Abs(rect.Height) / 2, TailBaseWidth)
            ' Before rotation the tip is at (r,0), right of the centre, where AngleToPoint's angles
            ' start.
            Tailpath.AddLine(0, -TailBaseWidth, 0, TailBaseWidth)
            Tailpath.AddLine(0, TailBaseWidth, r, 0)
            ' Closing joins the tip back to (0,-TailBaseWidth), making a triangle.
            Tailpath.CloseFigure()


            'draw tail outline
            Dim tailPen As New Pen(ForeColor, LineWidth * 2)
            ' Each transform is bracketed by Save/Restore so the next step starts from the
            ' caller's transform. The tail is translated to the centre, then rotated by
            ' TailRotation degrees, the same clockwise-on-screen measure AngleToPoint returns.
            gs = gr.Save()
            gr.TranslateTransform(rect.Left + rect.Width / 2,
                                  rect.Top + rect.Height / 2)
            gr.RotateTransform(TailRotation)
            gr.DrawPath(tailPen, Tailpath)
            gr.Restore(gs)

            'draw bubble outline
            gs = gr.Save()
            ' Path is built at the origin, so it is shifted to rect's top-left before filling.
            gr.TranslateTransform(rect.Left, rect.Top)
            gr.FillPath(fill_brush, Path)
            gr.DrawPath(fg_pen, Path)
            gr.Restore(gs)

            'draw tail, need to apply rotation transform then reset transform so text ends up horizontal again
            gs = gr.Save()
            ' Same transform as the outline, so the fill lands exactly inside the stroked tail.
            gr.TranslateTransform(rect.Left + rect.Width / 2,
                                  rect.Top + rect.Height / 2)
            gr.RotateTransform(TailRotation)

            gr.FillPath(fill_brush, Tailpath)
            gr.Restore(gs)

            'draw text using default transform so it is horizontal
            sf.LineAlignment = StringAlignment.Center
            sf.Alignment = StringAlignment.Center
            ' Drawn after all restores, so the text stays horizontal; it is centred both ways in
            ' rect and wraps at rect's width.
            gr.DrawString(_textbox.Text, _textbox.Font, text_brush, rect, sf)

            fill_brush.Dispose()
            text_brush.Dispose()
            fg_pen.Dispose()

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Return the object's bounding rectangle.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetBounds() As Rectangle
        ' Normalises the two points, so it works whichever corner a drag started from: X1=300,
        ' X2=100 gives X 100 and width 200.
        Return New Rectangle(Math.Min(X1, X2),
            Math.Min(Y1, Y2),
            Math.Abs(X2 - X1),
            Math.Abs(Y2 - Y1))
    End Function

    ''' <summary>
    ''' Check if the point is near the object.
    ''' </summary>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function IsAt(ByVal x As Integer, ByVal y As Integer) As Boolean

        ' Every hit test records the point, so a body drag measures its first step from where the
        ' press was tested.
        ptOld = New Point(x, y)
        ' The hit area extends 25 pixels beyond rect on the left and top but only 5 on the right
        ' and bottom.
        Dim MouseOverRect As New Rectangle(rect.X - 25, rect.Y - 25, rect.Width + 30, rect.Height + 30)
        ' The tail handle is tested on its own because it usually lies outside the rectangle.
        If rcRR.Contains(x, y) Then
            Return True
        Else
            Return MouseOverRect.Contains(x, y)
        End If
    End Function

    ''' <summary>
    ''' Assigns value to target and returns it, so an assignment can sit inside an expression.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function

    ''' <summary>
    ''' Set the object's new point.
    ''' </summary>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <remarks></remarks>
    Public Overrides Sub NewPoint(x As Integer, y As Integer)
        ' While the bubble is being created, the first corner stays put and the second follows the
        ' pointer.
        Me.X2 = x
        Me.Y2 = y
    End Sub
    ''' <summary>
    ''' MouseDownevent
    ''' </summary>
    ''' <param name="pt"></param>
    ''' <remarks></remarks>
    Private Sub MouseDownevent(ByVal pt As Point)
        Try
            ' Test order decides which handle wins where they overlap: top-left, top-right, tail,
            ' bottom-left, bottom-right, then the body. A press outside all of them leaves every
            ' flag unchanged.
            If rcLT.Contains(pt) Then

                nResizeLT = 1
                nResizeRB = 0
                nResizeBL = 0
                nResizeRT = 0
                nResizeRR = 0
            ElseIf rcRT.Contains(pt) Then
                nResizeRT = 1
                nResizeRB = 0
                nResizeBL = 0
                nResizeLT = 0
                nResizeRR = 0
            ElseIf rcRR.Contains(pt) Then
                startingRotation = AngleToPoint(New Point(rcRR.X, rcRR.Y), pt)
                nResizeRR = 1
                nResizeRT = 0
                nResizeRB = 0
                nResizeBL = 0
                nResizeLT = 0
            ElseIf rcLB.Contains(pt) Then
                nResizeBL = 1
                nResizeRB = 0
                nResizeRT = 0
                nResizeLT = 0
                nResizeRR = 0
            ElseIf rcRB.Contains(pt) Then
                nResizeRB = 1
                nResizeBL = 0
                nResizeRT = 0
                nResizeLT = 0
                nResizeRR = 0
            ElseIf rect.Contains(pt) Then
                nResizeRB = 0
                nResizeBL = 0
                nResizeRT = 0
                nResizeLT = 0
                nResizeRR = 0
                ' The handle branches do not clear nrect, but MouseMoveEvent tests every handle
                ' flag before nrect, so an active handle still takes precedence.
                nrect = 1
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Function AngleToPoint(ByVal Origin As Point, ByVal Target As Point) As Single
        ' Returns degrees between -180 and 180 in screen coordinates, where y grows downward: a
        ' target straight below gives 90, one up and left gives -135. Target is a ByVal structure,
        ' so shifting it leaves the caller's point alone.
        Target.X -= Origin.X
        Target.Y -= Origin.Y
        Return CSng(Math.Atan2(Target.Y, Target.X) / (Math.PI / 180))
    End Function
    ''' <summary>
    ''' Rotate a point around a centre
    ''' </summary>
    ''' <param name="pointToRotate"></param>
    ''' <param name="centerPoint"></param>
    ''' <param name="angleInDegrees"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function RotatePoint(ByVal pointToRotate As Point, ByVal centerPoint As Point, ByVal angleInDegrees As Double) As Point
        ' Rotates about centerPoint; with y downward a positive angle turns clockwise on screen,
        ' so (10,0) about (0,0) by 90 gives (0,10). The Double results are rounded into the
        ' Integer fields.
        Dim angleInRadians As Double = angleInDegrees * (Math.PI / 180)
        Dim cosTheta As Double = Math.Cos(angleInRadians)
        Dim sinTheta As Double = Math.Sin(angleInRadians)
        Return New Point With {
            .X = (cosTheta * (pointToRotate.X - centerPoint.X) - sinTheta * (pointToRotate.Y - centerPoint.Y) + centerPoint.X),
            .Y = (sinTheta * (pointToRotate.X - centerPoint.X) + cosTheta * (pointToRotate.Y - centerPoint.Y) + centerPoint.Y)
    }
    End Function

    ''' <summary>
    ''' MouseMoveEvent
    ''' </summary>
    ''' <param name="pt"></param>
    ''' <remarks></remarks>
    Private Sub MouseMoveEvent(ByVal pt As Point)
        Try
            If IsSelected = False Then
                Return
            End If
            ' Hover phase: picks the cursor for the handle under the pointer and sets resizee,
            ' comparing ToString first to avoid resetting an identical cursor on every move.
            If rcLT.Contains(pt) Then
                If Not (Cursor.Current.ToString().Contains("SizeNWSE")) Then
                    Cursor.Current = Cursors.SizeNWSE
                End If

                resizee = True
                Resizeall = False
            ElseIf rcRT.Contains(pt) Then
                If Not (Cursor.Current.ToString().Contains("SizeNESW")) Then
                    Cursor.Current = Cursors.SizeNESW
                End If

                resizee = True
                Resizeall = False
            ElseIf rcRR.Contains(pt) Then
                If Not (Cursor.Current.ToString().Contains("SizeNESW")) Then
                    Cursor.Current = Cursors.SizeNESW
                End If

                resizee = True
                Resizeall = False
            ElseIf rcLB.Contains(pt) Then
                If Not (Cursor.Current.ToString().Contains("SizeNESW")) Then
                    Cursor.Current = Cursors.SizeNESW
                End If

                resizee = True
                Resizeall = False
            ElseIf rcRB.Contains(pt) Then
                If Not (Cursor.Current.ToString().Contains("SizeNWSE")) Then
                    Cursor.Current = Cursors.SizeNWSE
                End If

                resizee = True
                Resizeall = False
            ElseIf rect.Contains(pt) Then
                If Not (Cursor.Current.ToString().Contains("SizeAll")) Then
                    Cursor.Current = Cursors.SizeAll
                End If

                Resizeall = True
                resizee = True
            ElseIf (Cursor.Current.ToString().Contains("Cross")) Then
                Cursor.Current = Cursors.Cross
            ElseIf resizee <> True Then
                Cursor.Current = Cursors.Arrow
            End If


            ' Drag phase, only while Dragstart is set: the handle chosen in MouseDownevent decides
            ' the change, not the one now under the pointer.
            If (resizee = True AndAlso Dragstart = True) Then

                ' Top-left stays fixed and the bottom-right corner follows the pointer: rect
                ' (100,100,200,100) with the pointer at (250,180) becomes (100,100,150,80).
                If nResizeRB = 1 Then
                    rectn.X = rect.X
                    rectn.Y = rect.Y
                    rectn.Width = pt.X - rectn.Left
                    rectn.Height = pt.Y - rectn.Top
                    ' Width turns negative when the pointer crosses left of the fixed edge; the
                    ' rectangle is shifted by nWd and kept from leaving the left of the picture.
                    If rectn.X > rectn.Right Then
                        rectn.Offset(-nWd, 0) ' Resizing in opposite direction to right side
                        If rectn.X < 0 Then rectn.X = 0 ' Make sure rectangle stays in control boundary
                    End If
                    If rectn.Y > rectn.Bottom Then
                        rectn.Offset(0, -nHt) ' Resizing in opposite direction to bottom
                        If rectn.Y < 0 Then rectn.Y = 0 ' Make sure rectangle stays in control boundary
                    End If

                    ' Width and height are clamped to at least 5 pixels after any shift.
                    If rectn.Height < 5 Then rectn.Height = 5
                    If rectn.Width < 5 Then rectn.Width = 5
                    rect = rectn
                ElseIf nResizeRR = 1 Then

                    Dim Center As Point = New Point(CInt(rect.Left + rect.Width / 2),
                                       CInt(rect.Top + rect.Height / 2))
                    Dim newA As Single = AngleToPoint(Center, pt)
                    ' Mod 360 keeps the sign, so negatives are wrapped by the next checks into
                    ' 0..359: pointer up and left of centre gives -135, stored as 225.
                    newA = CInt(newA Mod 360)
                    TailRotation = newA
                    Dim newPoint As Point
                    If TailRotation >= 360 Then TailRotation -= 360
                    If TailRotation < 0 Then TailRotation += 360
                    ' The handle stays under the pointer, where the tail now points.
                    newPoint = pt
                    rcRR.X = newPoint.X
                    rcRR.Y = newPoint.Y
                ElseIf nResizeBL = 1 Then
                    ' The right edge and the top stay fixed; the left follows x and the bottom
                    ' follows y: rect (100,100,200,100) with the pointer at (150,250) becomes
                    ' (150,100,150,150).
                    rectn.X = pt.X
                    rectn.Y = rect.Y
                    rectn.Width = rect.Right - pt.X
                    rectn.Height = pt.Y - rectn.Top

                    If rectn.X > rectn.Right Then
                        rectn.Offset(nWd, 0) ' Resizing in opposite direction to right side
                    End If
                    If rectn.Y > rectn.Bottom Then
                        rectn.Offset(0, -nHt) ' Resizing in opposite direction to bottom
                        If rectn.Y < 0 Then rectn.Y = 0 ' Make sure rectangle stays in control boundary
                    End If

                    If rectn.Height < 5 Then rectn.Height = 5
                    If rectn.Width < 5 Then rectn.Width = 5
                    rect = rectn
                ElseIf nResizeRT = 1 Then
                    ' The left edge and the bottom stay fixed: rect (100,100,200,100) with the
                    ' pointer at (250,50) becomes (100,50,150,150).
                    rectn.X = rect.X
                    rectn.Y = pt.Y
                    rectn.Width = pt.X - rectn.Left
                    rectn.Height = rect.Bottom - pt.Y
                    If rectn.X > rectn.Right Then
                        rectn.Offset(-nWd, 0) ' Resizing in opposite direction to right side
                        If rectn.X < 0 Then rectn.X = 0 ' Make sure rectangle stays in control boundary
                    End If
                    If rectn.Y > rectn.Bottom Then
                        rectn.Offset(0, nHt) ' Resizing in opposite direction to bottom
                    End If

                    If rectn.Height < 5 Then rectn.Height = 5
                    If rectn.Width < 5 Then rectn.Width = 5
                    rect = rectn
                ElseIf nResizeLT = 1 Then

                    ' The right and bottom edges stay fixed: rect (100,100,200,100) with the
                    ' pointer at (120,130) becomes (120,130,180,70).
                    rectn.X = pt.X
                    rectn.Y = pt.Y
                    rectn.Width = rect.Right - pt.X
                    rectn.Height = rect.Bottom - pt.Y
                    If rectn.X > rectn.Right Then
                        rectn.Offset(nWd, 0) ' Resizing in opposite direction to right side
                    End If
                    If rectn.Y > rectn.Bottom Then
                        rectn.Offset(0, nHt) ' Resizing in opposite direction to bottom
                    End If

                    If rectn.Height < 5 Then rectn.Height = 5
                    If rectn.Width < 5 Then rectn.Width = 5
                    rect = rectn
                ElseIf nrect = 1 Then

                    ' The body moves by the change since the last point, then the anchor advances:
                    ' ptOld (50,50) and pt (60,45) shift rect by (10,-5).
                    Dim dx As Int32 = (pt.X - ptOld.X)
                    Dim dy As Int32 = (pt.Y - ptOld.Y)

                    rect.Offset(dx, dy)
                    ptOld = pt

                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

    Private Sub CreateRectanglePath()
        Try

            ' Rebuilt from rect's size: four straight edges joined by 90-degree arcs, clockwise
            ' from the top edge, with arcs starting at 270, 0, 90 and 180 degrees; GDI+ joins each
            ' segment to the next within the figure.
            Path.Reset()
            Path.AddLine(0 + RectangleCornerRadius, 0, 0 + rect.Width - (RectangleCornerRadius * 2), 0)
            Path.AddArc(0 + rect.Width - (RectangleCornerRadius * 2), 0, RectangleCornerRadius * 2, RectangleCornerRadius * 2, 270, 90)
            Path.AddLine(0 + rect.Width, 0 + RectangleCornerRadius, 0 + rect.Width, 0 + rect.Height - (RectangleCornerRadius * 2))
            Path.AddArc(0 + rect.Width - (RectangleCornerRadius * 2), 0 + rect.Height - (RectangleCornerRadius * 2), RectangleCornerRadius * 2, RectangleCornerRadius * 2, 0, 90)
            Path.AddLine(0 + rect.Width - (RectangleCornerRadius * 2), 0 + rect.Height, 0 + RectangleCornerRadius, 0 + rect.Height)
            Path.AddArc(0, 0 + rect.Height - (RectangleCornerRadius * 2), RectangleCornerRadius * 2, RectangleCornerRadius * 2, 90, 90)
            Path.AddLine(0, 0 + rect.Height - (RectangleCornerRadius * 2), 0, 0 + RectangleCornerRadius)
            Path.AddArc(0, 0, RectangleCornerRadius * 2, RectangleCornerRadius * 2, 180, 90)
            Path.CloseAllFigures()

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' NewPointResize
    ''' </summary>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <remarks></remarks>
    Public Overrides Sub NewPointResize(x As Integer, y As Integer)
        ' Entry point for pointer moves while the bubble is selected; unselected bubbles ignore
        ' it.
        Dim pt As New Point(x, y)
        If IsSelected = False Then
            Return
        End If
        ' Clearing dmousedown here means the hit test runs only on the first point after a press,
        ' and later moves keep that handle.
        If dmousedown = True Then
            dmousedown = False
            MouseDownevent(pt)
        End If
        MouseMoveEvent(pt)
    End Sub

    Public Overrides Function IsEmpty() As Boolean
        ' Empty only when both width and height are zero, as after a press and release at one
        ' point; a zero-width bubble with some height is not empty.
        Return (Me.X1 = Me.X2) AndAlso (Me.Y1 = Me.Y2)
    End Function
End Class
