Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms

Public Class ThemedDateTimePicker
    Inherits DateTimePicker

    'Owner-drawn date-time picker. Its arrow buttons are replaced with flat,
    'text-consistent glyphs on a Template-toned surface.
    '
    'The strip right of the text holds one of two buttons:
    '   - ShowUpDown : an up/down spinner. The native spinner is hidden and a custom
    '     one is drawn over its footprint.
    '   - otherwise  : a calendar dropdown, drawn as a flat caret.
    PROPERTY CenterText As Boolean
        Set(ByVal value As Boolean)
            _centerText = value
            Invalidate()
        End Set
        Get
            Return _centerText
        End Get
    End Property
    Private _centerText As Boolean = False

    'Colour drawn behind Text (keeps the surface uniform with the field's).
    'When set it supersedes Template.BACKGROUND_COLOR so the picker blends with a
    'non-default background a caller has applied to the card.
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    PROPERTY SurfaceColor As Color
        Set(ByVal value As System.Drawing.Color)
            _surfaceColor = value
            Invalidate()
        End Set
        Get
            Return _surfaceColor
        End Get
    End Property
    Private _surfaceColor As Color = Color.Empty

    'Points the internal calendar's colours at the active Template and repaints.
    PUBLIC SUB ApplyTheme()
        Try
            Me.CalendarForeColor = Template.FORE_COLOR
            Me.CalendarMonthBackground = Template.BACKGROUND_COLOR
            Me.CalendarTitleBackColor = Template.BACKGROUND_COLOR
            Me.CalendarTitleForeColor = Template.FORE_COLOR
            Me.CalendarTrailingForeColor = CommonCardStyle.CaptionColor
            ' Has no effect until the handle exists. OnHandleCreated re-sends
            ' CalendarMonthBackground, which the line above sets.
            SetCalendarFrameColor(Template.BACKGROUND_COLOR)
            Invalidate()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    'Recolours the rounded wrapper's outline as the picker gains and loses focus.
    PUBLIC SHARED SUB HookFocusBorder(ByVal picker As DateTimePicker, ByVal wrapper As RoundedPanel)
        Try
            If Not picker Is Nothing AndAlso Not wrapper Is Nothing Then
                ' Each call adds another pair of handlers. The lambdas are not kept, so the pair
                ' stays attached for the picker's lifetime.
                AddHandler picker.Enter, Sub() PaintFocusBorder(wrapper, True)
                AddHandler picker.Leave, Sub() PaintFocusBorder(wrapper, False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    'Picks the wrapper outline for the given focus state: the selection blue
    'when the picker has focus, the standard edit border at rest, so the
    'control announces focus with the same colour the rest of the UI uses.
    PRIVATE SHARED SUB PaintFocusBorder(ByVal wrapper As RoundedPanel, ByVal focused As Boolean)
        Try
            wrapper.BorderColor = If(focused, Template.SELECT_BLUE_COLOR, Template.EDIT_BORDER_COLOR)
            wrapper.Invalidate()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#Region "Constants"

    'Inset of the text from the control's left edge, mirroring the native
    'picker's leading padding so the value starts flush with label / text inputs.
    PRIVATE CONST PAD_LEFT As Integer = 6

    'Width of the flat right-hand strip that carries the glyph when the native
    'spinner's footprint is not known.
    PRIVATE CONST GLYPH_BOX As Integer = 18

    'Pixel size of the calendar-dropdown caret.
    PRIVATE CONST CARET_WIDTH As Integer = 7
    PRIVATE CONST CARET_HEIGHT As Integer = 4

    'Pixel size of each half of the up/down spinner glyph.
    PRIVATE CONST SPIN_WIDTH As Integer = 7
    PRIVATE CONST SPIN_HEIGHT As Integer = 3

    'Hold-to-repeat timing mirroring the native picker: a pause before the run, then a
    'quicker steady cadence.
    PRIVATE CONST REPEAT_DELAY As Integer = 400
    PRIVATE CONST REPEAT_INTERVAL As Integer = 90

    'Native spinner window class, used to locate the picker's up/down control so it can
    'be hidden while the glyph is drawn in-house.
    PRIVATE CONST UPDOWN_CLASS As String = "msctls_updown32"

    'ShowWindow command.
    PRIVATE CONST SW_HIDE As Integer = 0

    'Keyboard and mouse messages, and the virtual keys routed to the native control.
    PRIVATE CONST WM_KEYDOWN As Integer = &H100
    PRIVATE CONST WM_KEYUP As Integer = &H101
    PRIVATE CONST WM_LBUTTONDOWN As Integer = &H201
    PRIVATE CONST WM_LBUTTONUP As Integer = &H202
    PRIVATE CONST WM_LBUTTONDBLCLK As Integer = &H203
    PRIVATE CONST VK_UP As Integer = &H26
    PRIVATE CONST VK_DOWN As Integer = &H28
    PRIVATE CONST VK_F4 As Integer = &H73
    PRIVATE CONST WM_SYSKEYDOWN As Integer = &H104

    'Picker message that reports its live layout, including the dropdown button's rectangle.
    PRIVATE CONST DTM_GETDATETIMEPICKERINFO As Integer = &H100E

    'How soon a click may reopen a calendar the same click just closed, in milliseconds.
    PRIVATE CONST REOPEN_GUARD As Integer = 300

    'Picker message that returns the child month-calendar window.
    PRIVATE CONST DTM_GETMONTHCAL As Integer = &H1008
    PRIVATE CONST DTM_SETMCCOLOR As Integer = &H1006
    'MCSC_BACKGROUND, the month-calendar colour slot for the surrounding frame.
    PRIVATE CONST MCSC_BACKGROUND As Integer = 0
    PRIVATE CONST RDW_INVALIDATE As Integer = &H1
    PRIVATE CONST RDW_ERASE As Integer = &H4
    PRIVATE CONST RDW_ALLCHILDREN As Integer = &H80
    PRIVATE CONST RDW_UPDATENOW As Integer = &H100
    PRIVATE CONST WM_PAINT As Integer = 15
    'WM_PRINTCLIENT and its flags, used to ask the native control to paint itself offscreen.
    PRIVATE CONST WM_PRINTCLIENT As Integer = &H318
    PRIVATE CONST PRF_CLIENT As Integer = 4
    PRIVATE CONST PRF_ERASEBKGND As Integer = 8

    'Width of the native control's border on each side; these pixels are skipped when
    'reading its rendered text.
    PRIVATE CONST NATIVE_EDGE As Integer = 2
    'Minimum count of selection-coloured pixels in a column for it to count as part of
    'the highlighted segment.
    PRIVATE CONST LIT_MIN_PIXELS As Integer = 2

    'Padding, in pixels, of the highlight box around the selected date segment.
    PRIVATE CONST SELECTED_PAD As Integer = 1

    'Corner radius, in pixels, of the rounded selected-segment highlight, so it stays
    'coherent with the card's rounded surfaces.
    PRIVATE CONST SELECTED_RADIUS As Integer = 3

#End Region

#Region "Declares"

    'Fills DATETIMEPICKERINFO with the picker's live layout, including the rectangle of its
    'calendar-dropdown button.
    PRIVATE DECLARE FUNCTION SendMessage_Info Lib "user32.dll" Alias "SendMessage" ( _
        ByVal hwnd As IntPtr, ByVal msg As Integer, _
        ByVal wParam As IntPtr, ByRef info As DATETIMEPICKERINFO) As IntPtr

    'Enumerates child windows of the picker so the native spinner can be located.
    Private DECLARE FUNCTION EnumChildWindows Lib "user32.dll" ( _
        ByVal parent As IntPtr, ByVal callback As EnumChildProc, _
        ByVal param As IntPtr) As Boolean

    'Reads a window's class name, used to identify the native up/down control.
    Private DECLARE UNICODE FUNCTION GetClassName Lib "user32.dll" ( _
        ByVal hwnd As IntPtr, ByVal buffer As StringBuilder, ByVal size As Integer) As Integer

    'Reads a window's screen bounds, used to place the glyph over the exact footprint
    'the native up/down control occupied.
    Private DECLARE FUNCTION GetWindowRect Lib "user32.dll" ( _
        ByVal hwnd As IntPtr, ByRef rect As RECT) As Boolean

    'Shows or hides the native spinner window.
    Private DECLARE FUNCTION ShowWindow Lib "user32.dll" (ByVal hwnd As IntPtr, _
        ByVal command As Integer) As Boolean

    'Sends messages to the native control: keystrokes that step a date segment, and
    'picker messages.
    Private DECLARE FUNCTION SendMessage Lib "user32.dll" ( _
        ByVal hwnd As IntPtr, ByVal msg As Integer, _
        ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    'Forces a window to repaint, used to refresh the month calendar.
    Private DECLARE FUNCTION RedrawWindow Lib "user32.dll" ( _
        ByVal hwnd As IntPtr, ByVal rect As IntPtr, _
        ByVal region As IntPtr, ByVal flags As Integer) As Boolean

    'Invalidates a window's client area.
    Private DECLARE FUNCTION InvalidateRect Lib "user32.dll" ( _
        ByVal hwnd As IntPtr, ByVal rect As IntPtr, _
        ByVal eraseBackground As Boolean) As Boolean

    'Detaches a common control from its visual style, the shipped mechanism
    'for a control with no colour property of its own.
    PRIVATE DECLARE UNICODE FUNCTION SetWindowTheme LIB "uxtheme.dll" ( _
        BYVAL hwnd AS System.IntPtr, BYVAL appName AS String, _
        BYVAL idList AS String) AS Integer

#End Region

#Region "Type Definitions"

    'Matches Win32 RECT.
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    'Matches Win32 DATETIMEPICKERINFO. Only rcButton is read.
    Private Structure DATETIMEPICKERINFO
        Public cbSize As Integer
        Public rcCheck As RECT
        Public stateCheck As Integer
        Public rcButton As RECT
        Public stateButton As Integer
        Public hwndEdit As IntPtr
        Public hwndUD As IntPtr
        Public hwndDropDown As IntPtr
    End Structure

    'Signature of the callback driven by EnumChildWindows.
    Private Delegate Function EnumChildProc(ByVal hwnd As IntPtr, _
        ByVal param As IntPtr) As Boolean

#End Region

#Region "Properties"

    'Repeat timer for the in-house arrows. Created lazily on first arrow
    'press; stopped on release, leave or dispose.
    Private WithEvents _repeat As Timer
    'Which arrow is currently hot (1 up, -1 down, 0 none) and which is held
    '(1 up, -1 down, 0 none).
    Private _hotArrow As Integer = 0
    Private _heldArrow As Integer = 0
    'Window of the native up/down control, once located and hidden. Looked up by window
    'class name.
    Private _spinner As IntPtr = IntPtr.Zero
    'The theme-synced calendar shown for dark, non-spinner pickers, created lazily on first use.
    Private _calendar As ThemedCalendarDropDown
    'When the open calendar was last dismissed, so the click that dismissed it does not
    'at once reopen it.
    Private _calendarClosedAt As DateTime = DateTime.MinValue

    'Where the rendered text last landed, and how wide it ran, set each
    'paint so a click can be mapped back to a field offset.
    Private _textOrigin As Integer = 0
    Private _textWidth As Integer = 0

    'Last measured native text extent, as client x bounds, -1 until measured; used to
    'map clicks into the native control's coordinates.
    Private _nativeTextLeft As Integer = -1
    Private _nativeTextRight As Integer = -1

#End Region

#Region "Lifecycle"

    'Owner-paints the control, double-buffered, so the default theme never draws.
    Public Sub New()
        ' With UserPaint set, OnPaint draws everything shown. The native rendering is only read
        ' back, through ReadNativeLayout.
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer Or _
                    ControlStyles.AllPaintingInWmPaint Or _
                    ControlStyles.ResizeRedraw Or _
                    ControlStyles.UserPaint, True)
    End Sub

#End Region

#Region "Paint"

    'The field surface: the caller's SurfaceColor when set, else the Template background.
    Private Function FillColor() As Color
        ' Color.Empty means no override, so assigning it restores the Template background.
        If Not _surfaceColor.IsEmpty Then Return _surfaceColor
        Return Template.BACKGROUND_COLOR
    End Function

    'The text colour, dimmed to the caption colour while disabled.
    Private Function InkColor() As Color
        If Not Me.Enabled Then Return CommonCardStyle.CaptionColor
        Return Template.FORE_COLOR
    End Function

    'The resting colour of the caret and spinner glyphs.
    Private Function GlyphColor() As Color
        Return CommonCardStyle.CaptionColor
    End Function

    'The colour of a spinner arrow under the mouse.
    Private Function HotGlyphColor() As Color
        Return Template.SELECT_BLUE_COLOR
    End Function

    'The value formatted as the picker's Format shows it.
    Private Function DisplayText() As String
        Try
            Select Case Me.Format
                Case DateTimePickerFormat.Short
                    Return Me.Value.ToShortDateString()
                Case DateTimePickerFormat.Long
                    Return Me.Value.ToLongDateString()
                Case DateTimePickerFormat.Time
                    Return Me.Value.ToLongTimeString()
                Case DateTimePickerFormat.Custom
                    ' An empty custom format falls through to the short date.
                    If Not String.IsNullOrEmpty(Me.CustomFormat) Then Return Me.Value.ToString(Me.CustomFormat)
            End Select
            Return Me.Value.ToShortDateString()
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        ' Returned only after a formatting failure. The paint then draws nothing and no highlight
        ' is measured.
        Return String.Empty
    End Function

    'Owner-paints the whole control: a uniform field surface, the
    'text, and whichever right-hand button the layout calls for - an up/down
    'spinner or a calendar dropdown.
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Try
            Dim g As Graphics = e.Graphics

            Using surface As New SolidBrush(FillColor())
                g.FillRectangle(surface, Me.ClientRectangle)
            End Using

            Dim gbox As Rectangle = GlyphBounds()

            'The text takes the area between the left padding and the glyph strip.
            Dim textRect As New Rectangle(PAD_LEFT, 0, Math.Max(0, gbox.Left - PAD_LEFT), Me.ClientSize.Height)
            ' Reset every paint so a failed or skipped measurement cannot leave a stale width for
            ' MapToNative.
            _textWidth = 0
            If textRect.Width > 0 Then
                Dim display As String = DisplayText()
                'Vertically centred, no prefix processing, no padding, ellipsised
                'when the value is too long.
                Dim textFlags As TextFormatFlags _
                    = TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix _
                      Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding
                'Honour the caller's alignment, so the default left-aligned field is
                'untouched and an opting caller gets centred text.
                textFlags = textFlags Or If(_centerText, TextFormatFlags.HorizontalCenter, TextFormatFlags.Left)

                'Highlight the date segment the native control has selected, when there is one.
                Dim selected As Rectangle = SelectedFieldBounds(g, display, textRect)
                If selected.IsEmpty Then
                    TextRenderer.DrawText(g, display, Me.Font, textRect, _
                                          InkColor(), textFlags)
                Else
                    DrawTextWithSelection(g, display, textRect, textFlags, selected)
                End If
            End If
            'The glyph is antialiased against the surface: a caret for the calendar
            'dropdown, or the two-part spinner when the up/down arrows are shown.
            g.SmoothingMode = SmoothingMode.AntiAlias
            If ShowUpDown Then
                DrawSpinner(g, gbox)
            Else
                DrawCaret(g, gbox)
            End If
            g.SmoothingMode = SmoothingMode.Default
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    'The right-hand glyph strip: the hidden native spinner's footprint once it has been
    'located, otherwise a fixed-width strip at the right edge.
    Private Function GlyphBounds() As Rectangle
        ' A 120-wide client gives the strip x 102, width 18. A 10-wide client gives x 0, width 10.
        Dim fallback As New Rectangle(Math.Max(0, Me.ClientSize.Width - GLYPH_BOX), 0, _
                                      Math.Min(GLYPH_BOX, Me.ClientSize.Width), Me.ClientSize.Height)
        If _spinner = IntPtr.Zero Then Return fallback

        Try
            Dim spinnerRect As RECT
            If Not GetWindowRect(_spinner, spinnerRect) Then Return fallback

            ' GetWindowRect reports screen coordinates. The hidden spinner keeps its rectangle, so
            ' its footprint is still usable.
            Dim origin As Point = Me.PointToClient(New Point(spinnerRect.Left, spinnerRect.Top))
            Dim box As New Rectangle(origin.X, origin.Y, spinnerRect.Right - spinnerRect.Left, _
                                     spinnerRect.Bottom - spinnerRect.Top)
            If box.Width <= 0 OrElse box.Height <= 0 Then Return fallback

            Return box
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return fallback
    End Function

    'Measures the date segment the native control currently shows selected: the centre
    'of the native highlight is mapped onto this text, and the letter-or-digit run nearest
    'to it is taken. Empty when nothing is selected or the text does not fit.
    Private Function SelectedFieldBounds(ByVal g As Graphics, ByVal text As String, _
                                         ByVal textRect As Rectangle) As Rectangle
        Try
            If String.IsNullOrEmpty(text) Then Return Rectangle.Empty

            Dim flags As TextFormatFlags _
                = TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding
            Dim full As Size = MeasureRun(g, text, flags)
            ' Wider text is ellipsised, so its positions would no longer match the native layout.
            ' In that case no highlight is drawn and _textWidth stays 0, which makes MapToNative
            ' pass clicks through unchanged.
            If full.Width <= 0 OrElse full.Width > textRect.Width Then _
                Return Rectangle.Empty

            'Record exactly where this text lands: centred when asked, otherwise at the
            'left edge, so a click can be mapped back to a field offset.
            _textOrigin = If(_centerText, textRect.X + (textRect.Width - full.Width) \ 2, _
                                          textRect.X)
            _textWidth = full.Width
            'Keep the measured native text extent too, for mapping a click into the
            'native control's own coordinates.
            Dim native As NativeLayout = ReadNativeLayout()
            _nativeTextLeft = native.TextLeft
            _nativeTextRight = native.TextRight

            'A selection is only shown while the control is focused and enabled.
            If Not Me.Focused OrElse Not Me.Enabled Then Return Rectangle.Empty

            'Without a measured native text span and highlight there is nothing to map.
            If native.TextRight <= native.TextLeft Then Return Rectangle.Empty
            If native.SelectedRight <= native.SelectedLeft Then Return Rectangle.Empty
            ' This is the selection's centre as a fraction of the native text span. Native text at
            ' 10..110 with the selection at 60..80 gives (70 - 10) / 100 = 0.6. With full.Width
            ' 90, the mapped centre tx is 54.
            Dim pt As Double = ((native.SelectedLeft + native.SelectedRight) / 2 _
                                - native.TextLeft) / (native.TextRight - native.TextLeft)
            Dim tx As Double = pt * full.Width

            'Each date segment's span in the text is a letter-or-digit run. Take the run
            'whose middle sits nearest the mapped centre of the native selection.
            Dim bestLeft As Integer = 0, bestRight As Integer = 0
            Dim bestDistance As Double = Double.MaxValue
            Dim i As Integer = 0
            While i < text.Length
                If Char.IsLetterOrDigit(text(i)) Then
                    Dim start As Integer = i
                    While i < text.Length AndAlso Char.IsLetterOrDigit(text(i)) : i += 1 : End While

                    ' The run's edges are the widths of the text before it and through it. This
                    ' keeps any spacing between runs out of the box.
                    Dim left As Integer = MeasureRun(g, text.Substring(0, start), flags).Width
                    Dim right As Integer = MeasureRun(g, text.Substring(0, i), flags).Width
                    Dim distance As Double = System.Math.Abs((left + right) / 2 - tx)
                    ' Strict less-than, so when two runs are equally near, the earlier one wins.
                    If distance < bestDistance Then
                        bestDistance = distance
                        bestLeft = left
                        bestRight = right
                    End If
                Else
                    i += 1
                End If
            End While
            ' Text with no letter or digit has no segment to highlight.
            If bestRight <= bestLeft Then Return Rectangle.Empty

            Dim textY As Integer = textRect.Y + (textRect.Height - full.Height) \ 2
            ' With SELECTED_PAD 1, a run 20 wide and 15 tall gives a box 22 by 17, starting one
            ' pixel up and left of the run.
            Return New Rectangle(_textOrigin + bestLeft - SELECTED_PAD, _
                                 textY - SELECTED_PAD, bestRight - bestLeft + SELECTED_PAD * 2, _
                                 full.Height + SELECTED_PAD * 2)
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return Rectangle.Empty
    End Function

    'Measures one run of text exactly as it will be drawn, using the picker's font.
    Private Function MeasureRun(ByVal g As Graphics, ByVal text As String, _
                                ByVal flags As TextFormatFlags) As Size
        ' Empty text measures as zero, so a run at the start of the text has a left edge of 0.
        If String.IsNullOrEmpty(text) Then Return Size.Empty

        ' An unbounded size keeps the measurement on one line, with no wrapping.
        Return TextRenderer.MeasureText(g, text, Me.Font, _
                                        New Size(Int32.MaxValue, Int32.MaxValue), flags)
    End Function

    'Draws the text with the selected segment highlighted: a rounded accent box, the
    'text outside it in the field's ink and the text inside it in the selection ink.
    Private Sub DrawTextWithSelection(ByVal g As Graphics, ByVal text As String, _
                                      ByVal textRect As Rectangle, ByVal flags As TextFormatFlags, _
                                      ByVal selected As Rectangle)
        ' TextRenderer ignores the Graphics clip unless PreserveGraphicsClipping is set, and both
        ' passes below depend on that clip.
        Dim drawFlags As TextFormatFlags = flags Or TextFormatFlags.PreserveGraphicsClipping
        Try
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using box As GraphicsPath = CommonCardStyle.BuildRoundedPath(selected, SELECTED_RADIUS)
                Using brush As New SolidBrush(SelectedBackColor())
                    g.FillPath(brush, box)
                End Using
            End Using
            g.SmoothingMode = SmoothingMode.Default

            ' The text is drawn twice, outside the box in field ink and inside it in selection
            ' ink. Each glyph is split cleanly at the box edge.
            g.SetClip(selected, CombineMode.Exclude)
            TextRenderer.DrawText(g, text, Me.Font, textRect, InkColor(), drawFlags)
            g.SetClip(selected, CombineMode.Replace)
            TextRenderer.DrawText(g, text, Me.Font, textRect, SelectedInkColor(), drawFlags)
        Catch ex As Exception
            Func.LogData(ex)
        Finally
            ' The clip is always cleared, so the glyph painting that follows is not confined to
            ' the box.
            g.ResetClip()
        End Try
    End Sub

    'The accent behind the selected date segment.
    Private Function SelectedBackColor() As Color
        Return Template.SELECT_BLUE_COLOR
    End Function

    'The selected segment's glyphs, drawn in white on the accent.
    Private Function SelectedInkColor() As Color
        Return Color.White
    End Function

    'The native control's text extent and its highlighted-segment extent, as client x
    'bounds.
    Private Structure NativeLayout
        Public TextLeft As Integer
        Public TextRight As Integer
        Public SelectedLeft As Integer
        Public SelectedRight As Integer
    End Structure

    'Renders the native control into a bitmap and reads back its pixels: columns that
    'differ from the most common (ground) colour hold text, and columns with enough
    'system-highlight pixels hold the selected segment. All bounds are -1 when unknown.
    Private Function ReadNativeLayout() As NativeLayout
        Dim empty As New NativeLayout
        empty.TextLeft = -1 : empty.TextRight = -1 : empty.SelectedLeft = -1 : empty.SelectedRight = -1

        Try
            If Not Me.IsHandleCreated Then Return empty

            Dim width As Integer = Me.ClientSize.Width
            Dim height As Integer = Me.ClientSize.Height
            'The text ends where the glyph strip or the native button begins.
            Dim limit As Integer = Math.Min(NativeTextLimit(), width - NATIVE_EDGE)
            Dim top As Integer = NATIVE_EDGE
            Dim bottom As Integer = height - NATIVE_EDGE
            If (limit <= NATIVE_EDGE) OrElse (bottom <= top) Then Return empty

            ' One Integer per pixel. A 32bpp bitmap's stride is always width * 4 bytes, so pixel
            ' (x, y) is bits(y * width + x) with no row padding to skip.
            Dim bits(width * height - 1) As Integer
            Using bmp As New Bitmap(width, height, System.Drawing.Imaging.PixelFormat.Format32bppRgb)
                Using gfx As Graphics = Graphics.FromImage(bmp)
                    Dim hdc As IntPtr = gfx.GetHdc()
                    Try
                        ' The message goes to MyBase.DefWndProc, straight to the native window
                        ' procedure, so this class's owner paint is bypassed and the bitmap holds
                        ' the native control's own rendering. That is what gets scanned for text
                        ' and highlight extents.
                        Dim paint As Message = Message.Create(Me.Handle, WM_PRINTCLIENT, hdc, New IntPtr(PRF_CLIENT Or PRF_ERASEBKGND))
                        MyBase.DefWndProc(paint)
                    Finally
                        gfx.ReleaseHdc(hdc)
                    End Try
                End Using
                Dim data As System.Drawing.Imaging.BitmapData = bmp.LockBits( _
                    New Rectangle(0, 0, width, height), System.Drawing.Imaging.ImageLockMode.ReadOnly, System.Drawing.Imaging.PixelFormat.Format32bppRgb)
                Try
                    Marshal.Copy(data.Scan0, bits, 0, bits.Length)
                Finally
                    bmp.UnlockBits(data)
                End Try
            End Using

            'The ground is the colour most pixels share.
            Dim tally As New Dictionary(Of Integer, Integer)()
            ' The ground starts as black with no votes. The first pixel scanned always takes it
            ' over.
            Dim groundArgb As Integer = 0, groundVotes As Integer = 0
            For y As Integer = NATIVE_EDGE To height - NATIVE_EDGE - 1
                For x As Integer = NATIVE_EDGE To limit - 1
                    ' The high byte of a Format32bppRgb pixel is not a real alpha, so only the RGB
                    ' part is compared.
                    Dim color As Integer = bits(y * width + x) And &HFFFFFF
                    Dim votes As Integer = 0
                    tally.TryGetValue(color, votes)
                    votes += 1
                    tally(color) = votes
                    ' Strictly greater, so on a tie the colour that reached the count first stays
                    ' the ground.
                    If votes > groundVotes Then
                        groundVotes = votes
                        groundArgb = color
                    End If
                Next
            Next
            Dim selectionArgb As Integer = SystemColors.Highlight.ToArgb() And &HFFFFFF

            For x As Integer = NATIVE_EDGE To limit - 1
                Dim inked As Boolean = False, mine As Integer = 0
                For y As Integer = NATIVE_EDGE To height - NATIVE_EDGE - 1
                    Dim color As Integer = bits(y * width + x) And &HFFFFFF
                    If color <> groundArgb Then inked = True
                    If color = selectionArgb Then mine += 1
                Next
                If inked Then
                    If empty.TextLeft < 0 Then empty.TextLeft = x
                    ' TextRight and SelectedRight are exclusive. Ink in columns 10 through 109
                    ' gives TextLeft 10 and TextRight 110.
                    empty.TextRight = x + 1
                End If
                ' If the ground itself were the highlight colour, every column would count as
                ' selected, so a highlight equal to the ground is never reported.
                If mine >= LIT_MIN_PIXELS AndAlso selectionArgb <> groundArgb Then
                    If empty.SelectedLeft < 0 Then empty.SelectedLeft = x
                    empty.SelectedRight = x + 1
                End If
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return empty
    End Function

    'The client x where the native text area ends: the glyph strip, or the native
    'dropdown button when that begins earlier.
    Private Function NativeTextLimit() As Integer
        Dim limit As Integer = GlyphBounds().Left

        If Not ShowUpDown Then
            Dim button As Rectangle = NativeButtonBounds()
            ' A zero-width or zero-left rectangle means no usable button rectangle was read, so
            ' the glyph strip alone sets the limit.
            If button.Width > 0 AndAlso button.Left > 0 Then
                limit = Math.Min(limit, button.Left)
            End If
        End If

        Return Math.Max(0, Math.Min(limit, Me.ClientSize.Width))
    End Function

    'Maps a click on the drawn text into the native control's coordinates, placing it
    'at the same fraction of the native text extent as it has of the drawn text, so the
    'native hit-test selects the segment that was clicked.
    Private Function MapToNative(ByVal location As Point) As Point
        If _textWidth <= 0 OrElse _nativeTextRight <= _nativeTextLeft Then Return location

        ' Click x 51 with origin 6 and width 90 gives a fraction of 0.5. Over a native span of
        ' 10..110 that lands at 60. A click outside the drawn text gives a fraction below 0 or
        ' above 1, which the clamp below bounds.
        Dim fraction As Double = CDbl(location.X - _textOrigin) / _textWidth
        Dim nativeX As Integer = _nativeTextLeft + _
            CInt(Math.Round(fraction * (_nativeTextRight - _nativeTextLeft)))
        ' Capped at one pixel short of the native text limit, so a mapped click never lands on the
        ' native dropdown button.
        nativeX = Math.Max(0, Math.Min(nativeX, NativeTextLimit() - 1))

        Return New Point(nativeX, location.Y)
    End Function

    'Paints a small, centred drop caret in the glyph colour, so the mark stays
    'subordinate to the value rather than competing with it.
    Private Sub DrawCaret(ByVal g As Graphics, ByVal box As Rectangle)
        Dim left As Integer = box.Left + (box.Width - CARET_WIDTH) \ 2
        ' The caret is centred on the whole client height, not on the box's.
        Dim top As Integer = (Me.ClientSize.Height - CARET_HEIGHT) \ 2

        Using pen As New Pen(GlyphColor(), 1.4F)
            pen.StartCap = LineCap.Round
            pen.EndCap = LineCap.Round

            g.DrawLine(pen, left, top, left + CARET_WIDTH \ 2, top + CARET_HEIGHT)
            g.DrawLine(pen, left + CARET_WIDTH \ 2, top + CARET_HEIGHT, left + CARET_WIDTH, top)
        End Using
    End Sub

    'Paints the up/down spinner in-house: two opposing chevrons stacked within the
    'button footprint.
    Private Sub DrawSpinner(ByVal g As Graphics, ByVal box As Rectangle)
        ' An odd height gives the extra row to the lower half: 21 splits into 10 and 11.
        Dim top As Integer = box.Height \ 2
        DrawArrow(g, New Rectangle(box.Left, box.Top, box.Width, top), True)
        DrawArrow(g, New Rectangle(box.Left, box.Top + top, box.Width, box.Height - top), False)
    End Sub

    'Paints one chevron centred in its half of the spinner, pointing up when pointUp
    'is True and down otherwise, brightening to the accent while hot.
    Private Sub DrawArrow(ByVal g As Graphics, ByVal box As Rectangle, ByVal pointUp As Boolean)
        Dim direction As Integer = If(pointUp, 1, -1)
        Dim ink As Color = If(Me.Enabled AndAlso _hotArrow = direction, _
                              HotGlyphColor(), GlyphColor())

        Dim left As Integer = box.X + (box.Width - SPIN_WIDTH) \ 2
        Dim top As Integer = box.Y + (box.Height - SPIN_HEIGHT) \ 2

        Using pen As New Pen(ink, 1.3F)
            pen.StartCap = LineCap.Round
            pen.EndCap = LineCap.Round

            If pointUp Then
                g.DrawLine(pen, left, top + SPIN_HEIGHT, left + SPIN_WIDTH \ 2, top)
                g.DrawLine(pen, left + SPIN_WIDTH \ 2, top, left + SPIN_WIDTH, top + SPIN_HEIGHT)
            Else
                g.DrawLine(pen, left, top, left + SPIN_WIDTH \ 2, top + SPIN_HEIGHT)
                g.DrawLine(pen, left + SPIN_WIDTH \ 2, top + SPIN_HEIGHT, left + SPIN_WIDTH, top)
            End If
        End Using
    End Sub

#End Region

#Region "State Invalidation"

    'Repaints the owner-drawn surface when the value, format, enabled, or focus
    'state changes so the text, ground, and glyph ink stay coherent.
    Protected Overrides Sub OnValueChanged(ByVal e As EventArgs)
        MyBase.OnValueChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnFormatChanged(ByVal e As EventArgs)
        MyBase.OnFormatChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)
        MyBase.OnEnabledChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
        MyBase.OnGotFocus(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
        MyBase.OnLostFocus(e)
        Invalidate()
    End Sub

#End Region

#Region "Mouse"

    'Reports which arrow the point sits on: 1 up, -1 down, 0 when off them or
    'in any layout but the up/down spinner.
    Private Function ArrowAt(ByVal location As Point) As Integer
        If Not ShowUpDown Then Return 0

        Dim gbox As Rectangle = GlyphBounds()
        If Not gbox.Contains(location) Then Return 0

        ' The midpoint row belongs to the down arrow. With height 20, rows 0 to 9 are up and 10
        ' onward are down.
        Return If(location.Y < gbox.Top + gbox.Height \ 2, 1, -1)
    End Function

    'Repaints to the new hot arrow, so the glyph brightens only when the point
    'is over it, and shows the hand cursor while over the spinner.
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)

        Dim arrow As Integer = ArrowAt(e.Location)
        If arrow <> _hotArrow Then
            _hotArrow = arrow
            ' The cursor changes only when the hot arrow changes, not on every move.
            Me.Cursor = If(arrow = 0, Cursors.Default, Cursors.Hand)
            Invalidate()
        End If
    End Sub

    'Falls back to the resting ink when the point leaves, and lets go of the
    'hold so a held click cannot keep repeating once the mouse is off.
    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)

        ' The repeat stops even when no arrow was hot.
        StopRepeat()
        If _hotArrow <> 0 Then
            _hotArrow = 0
            Me.Cursor = Cursors.Default
            Invalidate()
        End If
    End Sub

    'Handles clicks on the in-house spinner and dropdown button, maps clicks on the
    'text into the native control's coordinates, opens the themed calendar from the
    'keyboard, and repaints fully on a plain WM_PAINT.
    Protected Overrides Sub WndProc(ByRef m As Message)
        Try
            Select Case m.Msg
                Case WM_LBUTTONDOWN, WM_LBUTTONDBLCLK
                    Dim point As Point = PointFromMessage(m.LParam)
                    Dim arrow As Integer = ArrowAt(point)

                    If arrow <> 0 Then
                        ' Focus comes first so the native control has an active segment for the
                        ' arrow key that Nudge sends.
                        If Not Me.Focused Then Me.Focus()
                        Nudge(arrow)
                        StartRepeat(arrow)
                        ' Returning swallows the button-down, so the native control never sees
                        ' this press.
                        Return
                    End If

                    'A click over the dropdown button opens the themed calendar rather
                    'than passing through to the native control.
                    If UsesThemedCalendar() Then
                        If DropButtonBounds().Contains(point) Then
                            If Not Me.Focused Then Me.Focus()
                            OpenCalendar()
                            Return
                        End If
                    End If

                    'The native hit-test works in the native text layout, so pass it the
                    'point mapped there. A double-click maps the same way.
                    If point.X < GlyphBounds().Left Then
                        Dim mapped As Point = MapToNative(point)
                        ' LParam is rewritten only when the mapping moved the point.
                        If mapped <> point Then m.LParam = PointToMessage(mapped)
                    End If

                Case WM_PAINT
                    'A plain WM_PAINT (no device context supplied) invalidates the whole
                    'client area without erasing, so the owner-drawn surface repaints in full.
                    If m.WParam = IntPtr.Zero AndAlso Me.IsHandleCreated Then InvalidateRect(Me.Handle, IntPtr.Zero, False)

                Case WM_KEYDOWN
                    'F4 opens the themed calendar.
                    If UsesThemedCalendar() Then
                        If m.WParam.ToInt32() = VK_F4 Then
                            OpenCalendar()
                            ' Returning keeps F4 from also reaching the native control and opening
                            ' its own calendar.
                            Return
                        End If
                    End If

                ' With Alt held, arrow keys arrive as WM_SYSKEYDOWN rather than WM_KEYDOWN.
                Case WM_SYSKEYDOWN
                    'Alt+Up and Alt+Down open the themed calendar.
                    Dim vk As Integer = m.WParam.ToInt32()
                    If UsesThemedCalendar() Then
                        If vk = VK_DOWN OrElse vk = VK_UP Then
                            OpenCalendar()
                            Return
                        End If
                    End If

                Case WM_LBUTTONUP
                    ' The matching button-down was swallowed, so the release is swallowed too. The
                    ' repeat stops here because the base handler, and so OnMouseUp, is not
                    ' reached.
                    If _heldArrow <> 0 Then
                        StopRepeat()
                        Return
                    End If
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        MyBase.WndProc(m)
    End Sub

    'Unpacks the client point carried in a mouse message's LParam, sign-extending
    'each 16-bit half so points past the top or left edge come out negative.
    Private Shared Function PointFromMessage(ByVal lParam As IntPtr) As Point
        Dim packed As Integer = lParam.ToInt32()
        Dim x As Integer = packed And 65535
        Dim y As Integer = (packed >> 16) And 65535
        ' Each 16-bit half is signed. A raw x of 65535 becomes -1.
        If x > 32767 Then x -= 65536
        If y > 32767 Then y -= 65536
        Return New Point(x, y)
    End Function

    'Packs a client point back into the form a mouse message's LParam carries, the
    'inverse of PointFromMessage.
    Private Shared Function PointToMessage(ByVal location As Point) As IntPtr
        ' A point of x 60, y 40 packs to 40 * 65536 + 60 = 2621500. Negative halves wrap back to
        ' their 16-bit form.
        Return New IntPtr(((location.Y And 65535) << 16) Or (location.X And 65535))
    End Function

    'Releases the hold on mouse up.
    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        StopRepeat()
        MyBase.OnMouseUp(e)
    End Sub

    'Steps the selected field segment by sending the matching arrow key to the
    'control, since its own spinner is hidden.
    Private Sub Nudge(ByVal arrow As Integer)
        Try
            If Not Me.IsHandleCreated Then Return

            Dim vk As Integer = If(arrow > 0, VK_UP, VK_DOWN)
            SendMessage(Me.Handle, WM_KEYDOWN, New IntPtr(vk), IntPtr.Zero)
            SendMessage(Me.Handle, WM_KEYUP, New IntPtr(vk), IntPtr.Zero)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#Region "Repeat"

    'Starts the hold-to-repeat timer for an arrow: a longer first delay, then the
    'steady interval.
    Private Sub StartRepeat(ByVal arrow As Integer)
        Try
            _heldArrow = arrow
            ' _repeat is declared WithEvents, so assigning it here binds Repeat_Tick.
            If _repeat Is Nothing Then _repeat = New Timer()
            ' Reset on every press, because an earlier hold left the interval at REPEAT_INTERVAL.
            _repeat.Interval = REPEAT_DELAY
            _repeat.Start()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    'Ends the hold repeat if it's running so it can't fire after the
    'mouse has moved on.
    Private Sub StopRepeat()
        Try
            _heldArrow = 0
            If Not _repeat Is Nothing Then _repeat.Stop()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    'Runs the held repeat, nudging again until the button is released.
    Private Sub Repeat_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles _repeat.Tick
        Try
            ' Control.MouseButtons is read live, so a release that never arrived as a message
            ' still ends the repeat on the next tick.
            If _heldArrow = 0 OrElse Control.MouseButtons <> MouseButtons.Left Then
                StopRepeat()
                Return
            End If

            ' The first tick comes after REPEAT_DELAY and switches to REPEAT_INTERVAL. Holding for
            ' one second nudges at 0, 400, 490, 580 … 940 ms, eight steps in all.
            If _repeat.Interval <> REPEAT_INTERVAL Then _repeat.Interval = REPEAT_INTERVAL

            Nudge(_heldArrow)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#End Region

#Region "Calendar Dropdown"

    'Reports whether the themed calendar replaces the native one: only in the
    'dropdown layout, and only for a dark month background.
    Private Function UsesThemedCalendar() As Boolean
        ' Brightness runs from 0 to 1. A background of RGB 30,30,30 is about 0.12, so it gets the
        ' themed calendar. Keep this threshold in step with the one in OnDropDown.
        Return Not ShowUpDown AndAlso CalendarMonthBackground.GetBrightness() < 0.5F
    End Function

    'The area that opens the calendar: the glyph's own box joined with the native
    'control's button rectangle once a handle has supplied one.
    Private Function DropButtonBounds() As Rectangle
        Dim box As Rectangle = GlyphBounds()
        Dim native As Rectangle = NativeButtonBounds()
        ' Before a handle exists NativeButtonBounds is empty, so only the glyph box counts.
        If native.Width > 0 AndAlso native.Height > 0 Then _
            box = Rectangle.Union(box, native)
        Return box
    End Function

    'Reads the native control's calendar-button rectangle through
    'DTM_GETDATETIMEPICKERINFO.
    Private Function NativeButtonBounds() As Rectangle
        Try
            If Me.IsHandleCreated Then
                Dim info As New DATETIMEPICKERINFO()
                ' cbSize has to be set before the message is sent. If the call fills nothing,
                ' rcButton stays all zero, and the result has zero width.
                info.cbSize = Marshal.SizeOf(GetType(DATETIMEPICKERINFO))
                SendMessage_Info(Me.Handle, DTM_GETDATETIMEPICKERINFO, IntPtr.Zero, info)
                Return Rectangle.FromLTRB(info.rcButton.Left, info.rcButton.Top, _
                                          info.rcButton.Right, info.rcButton.Bottom)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return Rectangle.Empty
    End Function

    'Shows the themed calendar beneath the field for the current value, anchored to the
    'rounded wrapper when there is one.
    Private Sub OpenCalendar()
        Try
            ' A second request while the calendar is showing is ignored.
            If Not _calendar Is Nothing AndAlso _calendar.Visible Then Return

            'A click on the button that just dismissed the calendar belongs to that
            'dismissal, so it does not reopen it.
            If (DateTime.UtcNow - _calendarClosedAt).TotalMilliseconds < REOPEN_GUARD Then Return

            If _calendar Is Nothing Then
                _calendar = New ThemedCalendarDropDown()
                ' Handlers are attached once, when the calendar is created, and detached in
                ' Dispose.
                AddHandler _calendar.DatePicked, AddressOf Calendar_DatePicked
                AddHandler _calendar.Closed, AddressOf Calendar_Closed
            End If

            'Anchor to the rounded wrapper that contains the field, when there is one.
            Dim host As Control = Me
            ' Only a direct RoundedPanel parent is used as the anchor. Any other parent anchors to
            ' the field itself.
            If TypeOf Me.Parent Is RoundedPanel Then host = Me.Parent
            _calendar.ShowFor(host, Me.Value, Me.MinDate, Me.MaxDate)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    'Stamps the dismissal time, whatever closed the calendar, so the guard in
    'OpenCalendar recognises the click on the button that did the closing.
    Private Sub Calendar_Closed(ByVal sender As Object, ByVal e As ToolStripDropDownClosedEventArgs)
        _calendarClosedAt = DateTime.UtcNow
    End Sub

    'Takes a picked day into the value, keeping the existing time of day and
    'clamping within MinDate..MaxDate, then hands focus back to the field.
    Private Sub Calendar_DatePicked(ByVal picked As Date)
        Try
            ' The picked day's own time is dropped and the field's time of day kept. A field at
            ' 14:30 stays at 14:30 on the new day.
            Dim target As Date = picked.Date.Add(Me.Value.TimeOfDay)
            If target < Me.MinDate Then target = Me.MinDate
            ' The clamp runs after the time is added, so a picked last day whose time passes
            ' MaxDate becomes MaxDate exactly.
            If target > Me.MaxDate Then target = Me.MaxDate
            Me.Value = target
            If Me.CanFocus AndAlso Not Me.Focused Then Me.Focus()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Native Spinner"

    'Hides the native spinner and sets the month calendar's frame colour as soon as
    'the handle exists.
    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)

        HideNativeSpinner()
        ' DTM_SETMCCOLOR needs a handle, so a colour set by ApplyTheme before creation is sent
        ' again here.
        SetCalendarFrameColor(Me.CalendarMonthBackground)
    End Sub

    'Sets the native month calendar's frame colour through DTM_SETMCCOLOR.
    Private Sub SetCalendarFrameColor(ByVal value As Color)
        Try
            If Not Me.IsHandleCreated Then Return

            SendMessage(Me.Handle, DTM_SETMCCOLOR, New IntPtr(MCSC_BACKGROUND), New IntPtr(ColorTranslator.ToWin32(value)))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    'Releases the handle-dependent references before the window is torn down,
    'and closes any open calendar rather than leave it floating unowned.
    Protected Overrides Sub OnHandleDestroyed(ByVal e As EventArgs)
        ' The spinner window is gone with the handle. Clearing it makes GlyphBounds fall back to
        ' the fixed strip.
        _spinner = IntPtr.Zero
        ' Only a visible calendar is closed here. The instance itself is released in Dispose.
        If Not _calendar Is Nothing AndAlso _calendar.Visible Then _calendar.Close()
        MyBase.OnHandleDestroyed(e)
    End Sub

    'Releases the repeat timer and the calendar. The hidden native spinner is
    'left to the control's own teardown.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' The repeat stops before the timer is disposed, so no tick fires into a
            ' half-torn-down control.
            StopRepeat()
            If Not _calendar Is Nothing Then
                RemoveHandler _calendar.DatePicked, AddressOf Calendar_DatePicked
                RemoveHandler _calendar.Closed, AddressOf Calendar_Closed
                _calendar.Dispose()
                _calendar = Nothing
            End If
            If Not _repeat Is Nothing Then
                _repeat.Dispose()
                _repeat = Nothing
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Locates the native up/down control by its window class and hides it, in the
    'spinner layout where the glyph is drawn in-house.
    Private Sub HideNativeSpinner()
        Try
            ' Cleared first, so a dropdown layout, or a handle with no spinner, falls back to the
            ' fixed glyph strip.
            _spinner = IntPtr.Zero

            If Not ShowUpDown Then Return

            Dim spinner As IntPtr = IntPtr.Zero
            ' The callback returns False at the first up/down child, which ends the enumeration.
            ' The match is passed out through the captured local.
            EnumChildWindows(Me.Handle, Function(hwnd As IntPtr, param As IntPtr)
                                            ' Class names of 64 characters or more come back
                                            ' truncated and so never match. UPDOWN_CLASS is well
                                            ' within that.
                                            Dim className As New StringBuilder(64)
                                            GetClassName(hwnd, className, className.Capacity)
                                            If String.Equals(className.ToString(), UPDOWN_CLASS, StringComparison.OrdinalIgnoreCase) Then
                                                spinner = hwnd
                                                Return False
                                            End If
                                            Return True
                                        End Function, IntPtr.Zero)

            If Not spinner = IntPtr.Zero Then
                _spinner = spinner
                ShowWindow(spinner, SW_HIDE)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Calendar"

#Region "Colouring"

    'For a dark calendar, strips the native month calendar's visual style when it drops
    'down, so it paints with the configured colours instead of the themed white frame,
    'then repaints it.
    Protected Overrides Sub OnDropDown(ByVal e As EventArgs)
        MyBase.OnDropDown(e)

        Try
            If Not Me.IsHandleCreated Then Return

            ' Light backgrounds keep the native styled calendar. This is the same 0.5 threshold as
            ' UsesThemedCalendar.
            If CalendarMonthBackground.GetBrightness() >= 0.5F Then Return
            Dim monthCalendar As IntPtr = SendMessage(Me.Handle, DTM_GETMONTHCAL, IntPtr.Zero, IntPtr.Zero)
            If monthCalendar = IntPtr.Zero Then Return

            SetWindowTheme(monthCalendar, String.Empty, String.Empty)
            RedrawWindow(monthCalendar, IntPtr.Zero, IntPtr.Zero, RDW_INVALIDATE Or RDW_ERASE Or RDW_ALLCHILDREN Or RDW_UPDATENOW)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#End Region

End Class
