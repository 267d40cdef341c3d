' Draws a highlighter mark: a translucent yellow rectangle, with a dashed black outline and four
' corner grab handles added while selected. Unselected drawing copies the corners X1..Y2 into
' rect, the mouse code edits rect, and selected drawing writes rect back into the corners.
' NewPointResize chooses the corner or body grabbed on the first call after a press, then resizes
' or moves rect on every call through the shared MiscGraphics flags and rectn. IsAt tests the last
' drawn rect with a margin and seeds ptOld for body drags.
Imports System.Drawing
Imports System.Windows.Forms

<Serializable()> _
Public Class DrawableHighlighter
    Inherits Drawable

    Dim rcLT As Rectangle
    Dim rcRT As Rectangle
    Dim rcLB As Rectangle
    Dim rcRB As Rectangle
    ''' <summary>
    ''' Side of the corner hit boxes: 7 after the full constructor, 0 after the parameterless one.
    ''' </summary>
    Dim nsize As Integer
    Dim ptOld As New Point(0, 0)
    ''' <summary>
    ''' Bounds drawn and edited while selected. Only the unselected Draw refreshes it from the
    ''' corners, and IsAt reads it.
    ''' </summary>
    Dim rect As Rectangle

    Public Sub New()
        MyBase.New()
    End Sub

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
                ' Alpha 150 of 255 lets the content underneath show through the yellow.
                Dim brush As New SolidBrush(Color.FromArgb(150, 255, 255, 1))
                gr.FillRectangle(brush, rect)
                brush.Dispose()
                Dim bpen As New Pen(Color.Black, Me.LineWidth)
                bpen.DashStyle = Drawing2D.DashStyle.Dash
                gr.DrawRectangle(bpen, rect)
                bpen.Dispose()
                ' Copy the edited rect back into the corners so that later GetBounds calls and
                ' unselected draws keep it; rect (100,50,80,40) gives X1=100, X2=180, Y1=50,
                ' Y2=90.
                X1 = rect.X
                X2 = rect.X + rect.Width
                Y1 = rect.Y
                Y2 = rect.Y + rect.Height

                ' Each hit box starts at its corner and extends nsize px right and down. For rect
                ' (100,50,80,40), the bottom-right box covers x 180..186 and y 90..96.
                rcLT = New Rectangle(X1, Y1, nsize, nsize) 'corners
                rcLB = New Rectangle(X1, Y2, nsize, nsize)
                rcRB = New Rectangle(X2, Y2, nsize, nsize)
                rcRT = New Rectangle(X2, Y1, nsize, nsize)
                MiscGraphics.DrawGrabHandle(gr, X1, Y1)
                MiscGraphics.DrawGrabHandle(gr, X1, Y2)
                MiscGraphics.DrawGrabHandle(gr, X2, Y2)
                MiscGraphics.DrawGrabHandle(gr, X2, Y1)

            Else
                ' Resync rect from the corners, so a mark stretched through NewPoint is filled at
                ' its current size; an unselected mark has no outline.
                rect = GetBounds()
                Dim brush As New SolidBrush(Color.FromArgb(150, 255, 255, 1))
                gr.FillRectangle(brush, rect)
                brush.Dispose()
            End If
        Catch ex As Exception
        End Try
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

    ''' <summary>
    ''' The test box reaches 25 px beyond the left and top edges but only 5 px beyond the right and
    ''' bottom, because 30 is added to the size after the origin moves back 25. For example, rect
    ''' (100,50,80,40) gives (75,25,110,70), which covers x 75..184 and y 25..94. Storing ptOld here
    ''' seeds a following body drag.
    ''' </summary>
    Public Overrides Function IsAt(ByVal x As Integer, ByVal y As Integer) As Boolean
        ptOld = New Point(x, y)
        Dim rct As New Rectangle(rect.X - 25, rect.Y - 25, rect.Width + 30, rect.Height + 30)

        Return rct.Contains(x, y)

    End Function

    ''' <summary>
    ''' Assigns value to target and returns it, so an assignment can sit inside an expression.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function

    ''' <summary>
    ''' Only the second corner follows the pointer during creation; the first stays where the press
    ''' started.
    ''' </summary>
    Public Overrides Sub NewPoint(ByVal x As Integer, ByVal y As Integer)
        X2 = x
        Y2 = y
    End Sub

    ''' <summary>
    ''' Chooses the grab target once per press by testing the top-left, top-right, bottom-left and
    ''' bottom-right hit boxes, then the body; the first match wins. A corner sets its own flag and
    ''' clears the other three; the body clears all four and sets nrect, which move handling checks
    ''' last. A miss leaves all flags unchanged.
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
    ''' Sets the cursor from what is under the pointer. Then, while both resizee and Dragstart are
    ''' set, it reshapes or moves rect according to the flags MouseDownevent chose. Each resize
    ''' works in the shared MiscGraphics.rectn, keeps width and height at 5 or more, and copies the
    ''' result into rect.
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
                Cursor.Current = Cursors.SizeAll
                MiscGraphics.resizee = True
                MiscGraphics.Resizeall = True

            ElseIf Cursor.Current.ToString().Contains("Cross") Then
                Cursor.Current = Cursors.Cross
            Else
                Cursor.Current = Cursors.Arrow
            End If
            If MiscGraphics.resizee = True And MiscGraphics.Dragstart = True Then
                ' Bottom-right: the top-left corner stays fixed; rect (100,50,80,40) and pointer
                ' (200,120) give (100,50,100,70). A pointer left of or above the fixed corner
                ' gives a negative size, so the box is shifted back by nWd or nHt and kept at 0 or
                ' more.
                If MiscGraphics.nResizeRB = 1 Then
                    MiscGraphics.rectn.X = rect.X
                    MiscGraphics.rectn.Y = rect.Y
                    MiscGraphics.rectn.Width = pt.X - MiscGraphics.rectn.Left
                    MiscGraphics.rectn.Height = pt.Y - MiscGraphics.rectn.Top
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
                    MiscGraphics.rectn.X = pt.X
                    MiscGraphics.rectn.Y = rect.Y
                    MiscGraphics.rectn.Width = rect.Right - pt.X
                    MiscGraphics.rectn.Height = pt.Y - MiscGraphics.rectn.Top
                    If MiscGraphics.rectn.X > MiscGraphics.rectn.Right Then
                        MiscGraphics.rectn.Offset(MiscGraphics.nWd, 0)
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
    ''' Does nothing unless the mark is selected. The first call after a press clears dmousedown, so
    ''' the grab target is picked once per press and every later call only moves or resizes.
    ''' </summary>
    Public Overrides Sub NewPointResize(ByVal x As Integer, ByVal y As Integer)
        Try
            Dim pt As New Point(x, y)
            If IsSelected = True Then
                If MiscGraphics.dmousedown = True Then
                    MiscGraphics.dmousedown = False
                    MouseDownevent(pt)
                End If
                MouseMoveEvent(pt)
            End If
        Catch ex As Exception
        End Try
    End Sub
    Public Overrides Function IsEmpty() As Boolean
        ' The mark is empty only when both corners coincide; a zero width or height alone does not
        ' count.
        Return X1 = X2 AndAlso Y1 = Y2
    End Function

End Class
