Imports System.Drawing.Drawing2D

''' <summary>
''' A mark drawn over the picture in ImageEditor. X1,Y1 is where the drag began and X2,Y2 where it
''' is now; the marks that are moved and resized with the pointer keep their own rect as well.
''' </summary>
<Serializable()>
Public MustInherit Class Drawable
    Public X1, Y1, X2, Y2 As Integer
    Public IsSelected As Boolean
    Public ForeColor As Color
    Public FillColor As Color
    Public LineWidth As Integer
    Public IsShadow As Boolean
    ''' <summary>Text and bubble marks: the editing box, and whether the dashed frame is hidden.</summary>
    Public _textbox As TextBox
    Public hideborder As Boolean
    Public bubble As Boolean
    Public TailRotation As Single
    Public ttext As String
    Public textcolor As Color
    ''' <summary>Free-hand marks: the stroke and its two ends.</summary>
    Protected mousePath As New GraphicsPath
    Protected startpoint, endpoint As Point
    Private dragFrom As Point

    Public Sub New()
    End Sub

    Public Sub New(ByVal fore_color As Color, ByVal fill_color As Color, Optional ByVal line_width As Integer = 0)
        ForeColor = fore_color
        FillColor = fill_color
        LineWidth = line_width
    End Sub

    Public MustOverride Sub Draw(ByVal gr As Graphics)
    Public MustOverride Function GetBounds() As Rectangle
    ''' <summary>True when (x, y) hits the mark; a hit is where a following drag starts.</summary>
    Public MustOverride Function IsAt(ByVal x As Integer, ByVal y As Integer) As Boolean
    ''' <summary>The pointer moves while the mark is being drawn.</summary>
    Public MustOverride Sub NewPoint(ByVal x As Integer, ByVal y As Integer)
    ''' <summary>The pointer moves over the selected mark, which it moves or resizes during a drag.</summary>
    Public MustOverride Sub NewPointResize(ByVal x As Integer, ByVal y As Integer)
    Public MustOverride Function IsEmpty() As Boolean

    ''' <summary>For the marks that are only moved with the pointer: records where a drag starts.</summary>
    Protected Sub StartDrag(ByVal x As Integer, ByVal y As Integer)
        dragFrom = New Point(x, y)
    End Sub

    ''' <summary>Moves the selected mark by the pointer's travel since the last call while a drag is on.</summary>
    Protected Sub DragTo(ByVal x As Integer, ByVal y As Integer)
        If IsSelected AndAlso MiscGraphics.Dragstart Then
            X1 += x - dragFrom.X : X2 += x - dragFrom.X
            Y1 += y - dragFrom.Y : Y2 += y - dragFrom.Y
        End If
        dragFrom = New Point(x, y)
    End Sub

    ''' <summary>X1..Y2 as a rectangle with a positive size.</summary>
    Protected Function Normalized() As Rectangle
        Return Rectangle.FromLTRB(Math.Min(X1, X2), Math.Min(Y1, Y2), Math.Max(X1, X2), Math.Max(Y1, Y2))
    End Function
End Class

''' <summary>The marks on one picture, drawn in order (the last on top), and the selected one.</summary>
Public Class DrawablePicture
    Public Drawables As New List(Of Drawable)
    Private m_Selected As Drawable

    ''' <summary>The picture is drawn over the image, so its background colour is not painted.</summary>
    Public Sub New(ByVal back_color As Color)
    End Sub

    Public Property SelectedDrawable As Drawable
        Get
            Return m_Selected
        End Get
        Set(ByVal value As Drawable)
            If m_Selected IsNot Nothing Then m_Selected.IsSelected = False
            m_Selected = value
            If m_Selected IsNot Nothing Then m_Selected.IsSelected = True
        End Set
    End Property

    Public Sub Add(ByVal d As Drawable)
        Drawables.Add(d)
    End Sub

    Public Sub Remove(ByVal d As Drawable)
        Drawables.Remove(d)
        If d Is m_Selected Then SelectedDrawable = Nothing
    End Sub

    Public Sub ClearDrawables(ByVal picture As DrawablePicture)
        picture.SelectedDrawable = Nothing
        picture.Drawables.Clear()
    End Sub

    Public Sub Draw(ByVal gr As Graphics)
        For Each d As Drawable In Drawables
            d.Draw(gr)
        Next
    End Sub

    ''' <summary>The area all marks cover; empty when there are none.</summary>
    Public Function GetBounds() As Rectangle
        Dim r As Rectangle = Rectangle.Empty
        For Each d As Drawable In Drawables
            r = If(r.IsEmpty, d.GetBounds(), Rectangle.Union(r, d.GetBounds()))
        Next
        Return r
    End Function

    ''' <summary>Selects the topmost mark at (x, y), or none.</summary>
    Public Sub SelectObjectAt(ByVal x As Integer, ByVal y As Integer)
        SelectedDrawable = Nothing
        For i As Integer = Drawables.Count - 1 To 0 Step -1
            If Drawables(i).IsAt(x, y) Then
                SelectedDrawable = Drawables(i)
                Exit For
            End If
        Next
    End Sub
End Class
