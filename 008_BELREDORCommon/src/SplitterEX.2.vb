Imports System.Windows.Forms
Imports System.Drawing
Imports System.Reflection
Imports System.ComponentModel

Public Class SplitterEX

    Inherits Splitter

#Region "General Declarations"
    <Category("Appearance")>
    <RefreshProperties(RefreshProperties.All)>
    Property MainColor As Color = Color.White
    <Category("Appearance")>
    <RefreshProperties(RefreshProperties.All)>
    Property NoTemplateFile As Boolean = False
#End Region

    ''' <summary>Initializes a new instance of the <see cref="SplitterEx" /> class.</summary>
    Public Sub New()
        Me.DoubleBuffered = True
        ' reduce flickering

        ' Turn on double buffering
        Dim SetStyle As MethodInfo = GetType(Control).GetMethod("SetStyle", BindingFlags.Instance Or BindingFlags.NonPublic)
        ' UserPaint with AllPaintingInWmPaint sends all drawing through OnPaint and skips the
        ' background erase, so OnPaint has to cover the whole clip area.
        SetStyle.Invoke(Me, New Object() {ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True})
    End Sub
    ''' <summary>Raises the <see cref="System.Windows.Forms.Control.Paint" /> event.</summary>
    ''' <param name="e">A <see cref="System.Windows.Forms.PaintEventArgs" /> that contains the event data.</param>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

        Dim Rect As Rectangle = New Rectangle()
        Dim RectLeft As Rectangle = New Rectangle()
        Dim RectRight As Rectangle = New Rectangle()

        ' draw background
        Dim ClipRect As Rectangle = e.ClipRectangle

        ' Without a template file, or when NoTemplateFile is set, the splitter is a color band
        ' with a BackColor inset. It leaves 2-pixel strips at the top and bottom; a height of 10
        ' gives an inner area of 6 rows.
        If String.IsNullOrEmpty(Template.TEMPLATE_FILE_NAME) OrElse NoTemplateFile Then

            Rect = New Rectangle(ClipRect.X, 0, ClipRect.Width, Me.Height)

            RectLeft = New Rectangle(ClipRect.X, 2, ClipRect.Width, Me.Height - 4)

            Dim _bcolor As Color = Template.CHAT_TOOLBAR_COLOR
            ' NoTemplateFile switches the band from the toolbar color to the chat background
            ' color.
            If NoTemplateFile Then _bcolor = Template.CHAT_BG_COLOR
            Using B As SolidBrush = New SolidBrush(_bcolor)
                e.Graphics.FillRectangle(B, Rect)
            End Using
            Using B As SolidBrush = New SolidBrush(Me.BackColor)
                e.Graphics.FillRectangle(B, RectLeft)
            End Using

        Else
            ' With a template, the body is MainColor with a 5-pixel BackColor strip on each side.
            Rect = New Rectangle(ClipRect.X, ClipRect.Y, ClipRect.Width, Me.Height)

            RectLeft = New Rectangle(0, 0, 5, Me.Height)
            ' The strips are positioned from the control bounds, so they sit at the control edges
            ' whatever part of the control is being repainted.
            RectRight = New Rectangle(Me.Width - 5, 0, 5, Me.Height)
            ' draw the splitter itself
            Using B As SolidBrush = New SolidBrush(MainColor)
                e.Graphics.FillRectangle(B, Rect)
            End Using
            Using B As SolidBrush = New SolidBrush(Me.BackColor)
                e.Graphics.FillRectangle(B, RectLeft)
            End Using
            Using B As SolidBrush = New SolidBrush(Me.BackColor)
                e.Graphics.FillRectangle(B, RectRight)
            End Using

        End If

    End Sub

End Class
