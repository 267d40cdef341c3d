' A splitter that paints itself with colors taken from Template. When Template.TEMPLATE_FILE_NAME
' is empty or NoTemplateFile is set, it fills a full-height band with the toolbar color (or the
' chat background color when NoTemplateFile is set), then covers it with BackColor inset 2 pixels
' top and bottom, leaving thin lines at both edges. Otherwise it fills with MainColor and paints
' 5-pixel BackColor strips at the left and right ends.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Class SplitterEX
    Inherits Splitter

    Public Sub New()
        Me.DoubleBuffered = True
        ' Control.SetStyle is called through reflection to turn on UserPaint and buffered
        ' painting, so all drawing goes through OnPaint below.
        GetType(Control).GetMethod("SetStyle", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance). _
            Invoke(Me, New Object() {ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True})
    End Sub

    Private _mainColor As Color = Color.White
    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)>
    Public Property MainColor As Color
        Get
            Return _mainColor
        End Get
        Set(ByVal value As Color)
            _mainColor = value

        End Set
    End Property

    Private _NoTemplateFile As Boolean = False
    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)>
    Public Property NoTemplateFile() As Boolean
        Get
            Return _NoTemplateFile
        End Get
        Set(ByVal value As Boolean)
            _NoTemplateFile = value
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)

        Dim mainRect As New Rectangle
        Dim oneRect As New Rectangle
        Dim twoRect As New Rectangle
        ' Only the horizontal extent of the clip rectangle is used; every fill spans the
        ' splitter's full height.
        Dim rClip As Rectangle = e.ClipRectangle


        If String.IsNullOrEmpty(Template.TEMPLATE_FILE_NAME) OrElse NoTemplateFile = True Then
            mainRect = New Rectangle(rClip.X, 0, rClip.Width, Me.Height)
            ' For a 10-pixel-high splitter, the BackColor fill covers y = 2 to 8, leaving 2-pixel
            ' bands of col at the top and bottom.
            oneRect = New Rectangle(rClip.X, 2, rClip.Width, Me.Height - 4)

            Dim col As Color = Template.CHAT_TOOLBAR_COLOR
            If NoTemplateFile = True Then col = Template.CHAT_BG_COLOR

            Using brush As New SolidBrush(col)
                e.Graphics.FillRectangle(brush, mainRect)
            End Using
            Using brush As New SolidBrush(BackColor)
                e.Graphics.FillRectangle(brush, oneRect)
            End Using

        Else
            mainRect = New Rectangle(rClip.X, rClip.Y, rClip.Width, Me.Height)
            oneRect = New Rectangle(0, 0, 5, Me.Height)
            ' For a 100-pixel-wide splitter, the strips cover x = 0 to 5 and x = 95 to 100.
            twoRect = New Rectangle(Me.Width - 5, 0, 5, Me.Height)
            Using brush As New SolidBrush(MainColor)
                e.Graphics.FillRectangle(brush, mainRect)
            End Using
            Using brush As New SolidBrush(BackColor)
                e.Graphics.FillRectangle(brush, oneRect)
            End Using
            Using brush As New SolidBrush(BackColor)
                e.Graphics.FillRectangle(brush, twoRect)
            End Using
        End If


    End Sub

End Class
