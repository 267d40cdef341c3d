Imports System.Drawing.Drawing2D

''' <summary>
''' Pill-shaped clickable label for a pill dropdown: colored rounded background,
''' optional caption (typically empty), optional image or caret at the right of
''' the pill, and the text.
''' </summary>
''' <remarks>
''' The 'pill' background is painted in the OnPaint method, either as a solid pill
''' color (default) or as an outline. The caption and the text are drawn inside the
''' pill, the caption first.
''' </remarks>
Public Class PillDropDownLabel
  Inherits Label

#Region "Constants ..."

  Private Const PILL_LEFT_GAP As Integer = 6 '' Horizontal space between the left of the control and the start of the Pill.
  Private Const PILL_HEIGHT As Integer = 22 '' Default height in pixles of the Pill.
  Private Const PILL_MIN_V_GAP As Integer = 2 '' Minimum vertical space between the Pill and the top and bottom of the control.
  Private Const TEXT_LEFT_PAD As Integer = 10 '' Horizontal space between the left of the Pill and the start of the Pill Text.
  Private Const TEXT_RIGHT_PAD As Integer = 10 '' Horizontal space between the right of the Pill and the end of the DropDown Pill Text.
  Private Const ARROW_GAP As Integer = 5 '' Horizontal space between the end of the Pill Text and the left of the DropDown Arrow.
  Private Const CARET_WIDTH As Integer = 7 '' Width in pixels of the DropDown Caret.
  Private Const CARET_HEIGHT As Integer = 4 '' Height in pixels of the DropDown Caret.
  Private Const CAPTION_GAP As Integer = 6 '' Horizontal space between the end of the control caption and the text.
  Private Const TEXT_TOP_NUDGE As Integer = 1 '' Manual adjustment in the positioning of the control text within the pill to match Vertical alignment in the caption.

#End Region

#Region "Fields ..."

  Private _pillColor As Color = Color.FromArgb(0, 122, 204)
  Private _image As Image = Nothing
  Private _style As PillFillStyle = PillFillStyle.Solid
  Private _borderColor As Color = Color.FromArgb(213, 217, 224)
  Private _caption As String = String.Empty
  Private _captionColor As Color = Color.FromArgb(140, 145, 154)
  Private _showCaret As Boolean = False
  ''' <summary>
  ''' Color.Empty means the caret uses ForeColor.
  ''' </summary>
  Private _caretColor As Color = Color.Empty
  Private _pillHeight As Integer = PILL_HEIGHT

#End Region

#Region "Ctor ..."

  Public Sub New()
    ' Width comes from GetPreferredWidth through the container, not from the base label's
    ' auto-size.
    Me.AutoSize = False
    Me.ForeColor = Color.White
    Me.Cursor = Cursors.Hand

    '' Support a transparent background and draw double-buffered.
    SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)

    ' Transparent is accepted only because SupportsTransparentBackColor was enabled just above.
    ' Setting it before that style throws.
    Me.BackColor = Color.Transparent
  End Sub

#End Region

#Region "Properties ..."

  Public Enum PillFillStyle
    Solid = 0
    Outline = 1
  End Enum

  ''' <summary>Solid pill background.</summary>
  Public Property PillColor As Color
    Get
      Return _pillColor
    End Get
    Set(value As Color)
      _pillColor = value
      Me.Invalidate()
    End Set
  End Property

  ''' <summary>Fill style of the pill.</summary>
  Public Property PillStyle As PillFillStyle
    Get
      Return _style
    End Get
    Set(value As PillFillStyle)
      _style = value
      Me.Invalidate()
    End Set
  End Property

  ''' <summary>Outline color of the pill when Style is Outline.</summary>
  Public Property PillBorderColor As Color
    Get
      Return _borderColor
    End Get
    Set(value As Color)
      _borderColor = value
      Me.Invalidate()
    End Set
  End Property

  ''' <summary>Caption text</summary>
  Public Property Caption As String
    Get
      Return _caption
    End Get
    Set(value As String)
      _caption = If(value, String.Empty)
      Me.Invalidate()
    End Set
  End Property

  ''' <summary>Caption color</summary>
  Public Property CaptionColor As Color
    Get
      Return _captionColor
    End Get
    Set(value As Color)
      _captionColor = value
      Me.Invalidate()
    End Set
  End Property

  ''' <summary>Displays a Dropdown Caret instead of an Image if set.</summary>
  Public Property ShowCaret As Boolean
    Get
      Return _showCaret
    End Get
    Set(value As Boolean)
      _showCaret = value
      Me.Invalidate()
    End Set
  End Property

  ''' <summary>Height in pixels of the Pill.</summary>
  Public Property PillHeight As Integer
    Get
      Return _pillHeight
    End Get
    Set(value As Integer)
      ' Heights below 8 are raised to 8.
      If value < 8 Then value = 8
      _pillHeight = value
      Me.Invalidate()
    End Set
  End Property

  ''' <summary>Color used by the Dropdown Caret when ShowCaret is set to true. Defaults to foreground color.</summary>
  Public Property CaretColor As Color
    Get
      Return _caretColor
    End Get
    Set(value As Color)
      _caretColor = value
      Me.Invalidate()
    End Set
  End Property

  ''' <summary>Optional image, drawn at the far right of the pill.</summary>
  Public Property Image As Image
    Get
      Return _image
    End Get
    Set(value As Image)
      _image = value
      Me.Invalidate()
    End Set
  End Property

#End Region

#Region "Layout helper ..."

  Public ReadOnly Property PillLeftGap() As Integer
    Get
      Return PILL_LEFT_GAP
    End Get
  End Property

  ''' <summary>
  ''' Where the dropdown should be positioned relative to this control: directly below
  ''' our pill, left-aligned with the pill's left edge. Use as:
  '''   menu.Show(_pill, _pill.DropDownOrigin)
  ''' </summary>
  Public ReadOnly Property DropDownOrigin() As Point
    Get
      ' Example: control height 30 and pill height 22 give a pill top of 4 and bottom of 26, so
      ' the origin is (6, 26).
      Return New Point(PILL_LEFT_GAP, GetPillBounds().Bottom)
    End Get
  End Property

  ''' <summary>
  ''' The width in pixels that this control should ask its container to
  ''' allocate for it, based on the currently selected Text and image.
  ''' </summary>
  Public Function GetPreferredWidth() As Integer
    ' This sum must mirror the OnPaint layout. Example: text 50, caret, no caption gives 6 + 10 +
    ' 0 + 50 + 12 + 10 = 88.
    Dim t_textWidth As Integer = TextRenderer.MeasureText(Me.Text, Me.Font).Width
    Dim t_imageWidth As Integer = If(_image Is Nothing, 0, _image.Width + ARROW_GAP) '' Add extra padding before the image.
    ' The caret is counted only when there is no image, because OnPaint draws the image instead of
    ' the caret.
    If (_image Is Nothing) AndAlso (_showCaret = True) Then t_imageWidth = CARET_WIDTH + ARROW_GAP '' Use the Caret to pad width.

    Dim t_captionWidth As Integer = 0
    If _caption.Length > 0 Then
      t_captionWidth = TextRenderer.MeasureText(_caption, Me.Font).Width + CAPTION_GAP '' Add Caption Gap between caption and text.
    End If

    Return PILL_LEFT_GAP + TEXT_LEFT_PAD + t_captionWidth + t_textWidth + t_imageWidth + TEXT_RIGHT_PAD
  End Function

  ''' <summary>
  ''' Computes the Pill's bounding rectangle within this control's client area.
  ''' Horizontally the pill starts PILL_LEFT_GAP from the control's left edge and
  ''' extends to the control's right edge. Vertically it is centered and
  ''' inset by at least PILL_MIN_V_GAP, subject to being no taller than the pill height.
  ''' </summary>
  Private Function GetPillBounds() As Rectangle
    ' The pill never exceeds the control height minus 2 px on each side. Example: control height
    ' 20 gives 16. Below 4 px the height is zero or negative, and OnPaint draws nothing.
    Dim t_tall As Integer = Math.Min(_pillHeight, Me.Height - (2 * PILL_MIN_V_GAP))
    ' Integer division puts any odd pixel below the pill.
    Dim t_top_ As Integer = (Me.Height - t_tall) \ 2
    ' This is zero or negative when the control is 6 px wide or less. OnPaint then exits.
    Dim t_width As Integer = Me.Width - PILL_LEFT_GAP '' Pill width extends to control's right edge.
    Return New Rectangle(PILL_LEFT_GAP, t_top_, t_width, t_tall)
  End Function

#End Region

#Region "Drawing ..."

  Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
    Dim G As Graphics = e.Graphics
    Dim t_pill As Rectangle = GetPillBounds()
    If (t_pill.Width <= 0) OrElse (t_pill.Height <= 0) Then Exit Sub

    ' One pixel off the width and height keeps the outline pen inside the pill bounds.
    Dim t_rect As New Rectangle(t_pill.X, t_pill.Y, t_pill.Width - 1, t_pill.Height - 1)

    ' Anti-aliasing applies only to the pill shape. It is reset before the image and text are
    ' drawn.
    G.SmoothingMode = SmoothingMode.AntiAlias
    Using t_path As GraphicsPath = BuildPillPath(t_rect)
      If _style = PillFillStyle.Outline Then
        Using p As New Pen(_borderColor)
          G.DrawPath(p, t_path)
        End Using
      Else
        Using b As New SolidBrush(_pillColor)
          G.FillPath(b, t_path)
        End Using
      End If
    End Using

    G.SmoothingMode = SmoothingMode.Default

    '' Additional stuff after drawing the Pill + caret or image.
    Dim t_imageWidth As Integer = 0
    ' The image takes precedence over the caret. Both end TEXT_RIGHT_PAD from the pill's right
    ' edge.
    If _image IsNot Nothing Then
      '' Draw it centered vertically.
      t_imageWidth = _image.Width + ARROW_GAP '' Add extra padding before the image.
      Dim x As Integer = t_pill.Right - TEXT_RIGHT_PAD - _image.Width
      Dim y As Integer = t_pill.Y + (t_pill.Height - _image.Height) \ 2
      G.DrawImageUnscaled(_image, x, y)
    ElseIf _showCaret = True Then
      '' Optional caret when no image is used.
      t_imageWidth = CARET_WIDTH + ARROW_GAP '' Add extra padding before the caret.
      DrawCaret(G, t_pill)
    End If

    '' Draw the optional caption inside the pill.
    Dim t_captionLeft As Integer = t_pill.X + TEXT_LEFT_PAD
    If _caption.Length > 0 Then
      Dim t_captionWidth As Integer = TextRenderer.MeasureText(_caption, Me.Font).Width
      ' The caption is not clipped to the pill. The text gets whatever width remains after it.
      Dim t_rc As New Rectangle(t_captionLeft, t_pill.Y - TEXT_TOP_NUDGE, t_captionWidth, t_pill.Height)
      TextRenderer.DrawText(G, _caption, Me.Font, t_rc, _captionColor, TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding Or TextFormatFlags.VerticalCenter)
      t_captionLeft = t_captionLeft + (t_captionWidth + CAPTION_GAP) ''  Add gap between caption and text.
    End If

    '' finally, draw our text
    If Not String.IsNullOrEmpty(Me.Text) Then
      ' Example: a control 88 wide gives pill right 88. With caret 12 and no caption, the text
      ' starts at 16 and is 88 - 10 - 12 - 16 = 50 wide.
      Dim t_textBounds As New Rectangle(t_captionLeft, t_pill.Y - TEXT_TOP_NUDGE, t_pill.Right - TEXT_RIGHT_PAD - t_imageWidth - t_captionLeft, t_pill.Height)
      ' A zero or negative width skips the text. A narrower width ends the text with an ellipsis.
      If t_textBounds.Width > 0 Then
        TextRenderer.DrawText(G, Me.Text, Me.Font, t_textBounds, Me.ForeColor, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding Or TextFormatFlags.VerticalCenter)
      End If
    End If
  End Sub

  ''' <summary>Draws a caret (Chevron) at the right of the pill.</summary>
  Private Sub DrawCaret(ByVal g As Graphics, ByVal pill As Rectangle)
    Dim t_caretColor As Color = If(_caretColor.IsEmpty, Me.ForeColor, _caretColor)

    ' The chevron is 7 by 4 px, with its tip 3 px in from the left, right-aligned like an image
    ' would be.
    Dim t_x As Integer = pill.Right - TEXT_RIGHT_PAD - CARET_WIDTH
    Dim t_y As Integer = pill.Y + (pill.Height - CARET_HEIGHT) \ 2

    ' The caller's smoothing mode is restored so the text drawn afterwards is not anti-aliased.
    Dim t_oldSmoothing As SmoothingMode = g.SmoothingMode
    g.SmoothingMode = SmoothingMode.AntiAlias
    Using p As New Pen(t_caretColor, 1.4F)
      p.StartCap = LineCap.Round
      p.EndCap = LineCap.Round
      g.DrawLine(p, t_x, t_y, t_x + 3, t_y + 4)
      g.DrawLine(p, t_x + 3, t_y + 4, t_x + CARET_WIDTH, t_y)
    End Using
    g.SmoothingMode = t_oldSmoothing
  End Sub

  ''' <summary>
  ''' Builds a rounded-rectangle path for the pill. With radius chosen so the
  ''' shape's left and right ends are perfect half-circles (a capsule).
  ''' When the rectangle has no size, a plain rectangle is used.
  ''' </summary>
  Private Function BuildPillPath(ByVal rect As Rectangle) As GraphicsPath
    Dim t_path As New GraphicsPath
    ' The diameter is normally the height, giving half-circle ends. Example: 81 x 21 gives 21.
    ' When the width is smaller, the ends shrink to fit.
    Dim t_diameter As Integer = Math.Min(rect.Height, rect.Width)
    ' Zero or negative size gets a plain rectangle, since an arc needs a positive diameter.
    If t_diameter <= 0 Then
      t_path.AddRectangle(rect)
    Else
      ' The left arc sweeps from 90 to 270 degrees, and the right arc from 270 to 90. The straight
      ' top and bottom come from joining them.
      t_path.AddArc(rect.X, rect.Y, t_diameter, t_diameter, 90, 180)
      t_path.AddArc(rect.Right - t_diameter, rect.Y, t_diameter, t_diameter, 270, 180)
    End If
    t_path.CloseFigure() '' Connects the last arc end to the first arc start.
    Return t_path
  End Function

  ''' <summary>Base control doesn't know our background is transparent, bulk repaint to fix.</summary>
  Protected Overrides Sub OnParentBackColorChanged(ByVal e As System.EventArgs)
    MyBase.OnParentBackColorChanged(e)
    ' The transparent background shows the parent's color, so a repaint is needed when that color
    ' changes.
    Me.Invalidate()
  End Sub

#End Region

End Class
