' Derives card colours from the theme template by lightening, darkening or blending its base
' colours, and provides the title font, note date labels and word-wrapped text drawing for note
' cards. DrawWrappedText measures the text and splits it into lines with WrapLines, which adds
' lines through AddLine until the box is full and measures each candidate with TextWidth. When
' text is cut off, Ellipsize shortens the last line. The only shared state is the cached title
' font family, which is looked up once and reused.
Imports BELREDOR.Common

Public Class NotesCardStyle
    Public Shared ReadOnly Property CardBackColor As Color
        Get
            ' Dark themes lift the base background and light themes darken it. The border and
            ' hover properties below follow the same pattern with larger offsets, so a hovered or
            ' bordered card stands out further from the base colour.
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 12, -8))
        End Get
    End Property

    Public Shared ReadOnly Property CardBorderColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 22, -20))
        End Get
    End Property

    Public Shared ReadOnly Property CardHoverBackColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 20, -14))
        End Get
    End Property

    Public Shared ReadOnly Property CardHoverBorderColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 34, -34))
        End Get
    End Property

    Public Shared ReadOnly Property CardSelectedBackColor As Color
        Get
            ' A stronger tint is used on dark themes, at 0.26, than on light ones, at 0.12, moving
            ' the background toward the selection colour.
            Return Blend(Template.LEFT_BG_COLOR, Template.SELECT_BLUE_COLOR, If(Template.IS_DARK_THEME, 0.26F, 0.12F))
        End Get
    End Property

    Public Shared ReadOnly Property CardSelectedBorderColor As Color
        Get
            Return Template.SELECT_BLUE_COLOR
        End Get
    End Property

    Public Shared ReadOnly Property TitleColor As Color
        Get
            Return If(Template.IS_DARK_THEME,
                      Template.ROW_SEL_FORE_COLOR,
                      Modcommon.ToColor("#3C4043"))
        End Get
    End Property

    Public Shared ReadOnly Property DetailColor As Color
        Get
            Return If(Template.IS_DARK_THEME,
                      Template.PLUGIN_FORE_COLOR3,
                      Shade(Template.PLUGIN_FORE_COLOR3, -30))
        End Get
    End Property

    Public Shared ReadOnly Property MetaColor As Color
        Get
            ' Both themes darken the detail foreground here, so meta text stays dimmer than detail
            ' text.
            Return Shade(Template.PLUGIN_FORE_COLOR3, If(Template.IS_DARK_THEME, -18, -6))
        End Get
    End Property

    ''' <summary>
    ''' Adds the same offset to R, G and B and keeps alpha. Each channel is clamped, so 250 + 12
    ''' gives 255 and 5 - 8 gives 0, instead of FromArgb throwing.
    ''' </summary>
    Public Shared Function Shade(ByVal c As Color, ByVal amount As Integer) As Color
        Return Color.FromArgb(
            CInt(c.A),
            Clamp(CInt(c.R) + amount),
            Clamp(CInt(c.G) + amount),
            Clamp(CInt(c.B) + amount)
        )
    End Function

    ''' <summary>
    ''' Moves each channel linearly from one colour toward the other. A ratio outside 0 to 1 is
    ''' clamped first. For example, R from 40 toward 200 at 0.26 gives 40 + 160 * 0.26 = 81.6, which
    ''' CInt rounds to 82. Alpha always comes from the starting colour.
    ''' </summary>
    Public Shared Function Blend(ByVal from As Color, ByVal towards As Color, ByVal ratio As Single) As Color
        If ratio < 0F Then ratio = 0F
        If ratio > 1F Then ratio = 1F
        Return Color.FromArgb(
            CInt(from.A),
            Clamp(CInt(CInt(from.R) + (CInt(towards.R) - CInt(from.R)) * ratio)),
            Clamp(CInt(CInt(from.G) + (CInt(towards.G) - CInt(from.G)) * ratio)),
            Clamp(CInt(CInt(from.B) + (CInt(towards.B) - CInt(from.B)) * ratio))
        )
    End Function

    ''' <summary>
    ''' Nothing means the installed fonts have not been searched yet. An empty string means the
    ''' search ran and found no match, so the fallback font is used.
    ''' </summary>
    Private Shared _titleFamily As String = Nothing

    ''' <summary>
    ''' Each call returns a new Font that the caller owns and should dispose.
    ''' </summary>
    Public Shared Function TitleFont(ByVal size As Single) As Font
        If _titleFamily Is Nothing Then
            ' Set before searching so that a search that fails or throws is not repeated on later
            ' calls.
            _titleFamily = String.Empty
            Try
                For Each ff As FontFamily In FontFamily.Families
                    If String.Equals(ff.Name, "Segoe UI Semibold", StringComparison.OrdinalIgnoreCase) _
                        AndAlso ff.IsStyleAvailable(FontStyle.Regular) Then
                        _titleFamily = ff.Name
                        Exit For
                    End If
                Next
            Catch ex As Exception
            End Try
        End If
        Try
            If _titleFamily <> String.Empty Then
                Return New Font(_titleFamily, size, FontStyle.Regular)
            End If
        Catch ex As Exception
        End Try
        ' Reached when no matching family was found or creating that font failed. Bold weight
        ' stands in for the semibold face.
        Return New Font("Segoe UI", size, FontStyle.Bold)
    End Function

    Private Shared Function Clamp(ByVal v As Integer) As Integer
        If v < 0 Then Return 0
        If v > 255 Then Return 255
        Return v
    End Function

    ''' <summary>
    ''' Returns a short relative label for today and yesterday, and a date otherwise. The year is
    ''' omitted when the date falls in the current year. Any failure gives an empty string.
    ''' </summary>
    Public Shared Function FormatNoteDate(ByVal dt As Date, ByVal compact As Boolean) As String
        Try
            ' Treats a default or unset Date, whose year is 1, as having no date.
            If dt.Year <= 1 Then Return String.Empty
            ' Counts whole calendar days between the two dates rather than elapsed hours, so 23:59
            ' yesterday and 00:01 today differ by 1. Future dates give negative counts and fall
            ' through to the date formats.
            Dim days As Long = DateDiff(DateInterval.Day, dt.Date, Now.Date)
            If days = 0 Then Return dt.ToShortTimeString
            If days = 1 Then Return If(compact, "Yest.", "Yesterday")
            If dt.Year = Now.Year Then Return dt.ToString("dd MMM")
            If compact Then Return dt.ToString("dd MMM yy")
            Return dt.ToString("dd MMM yyyy")
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Draws text inside a box, wrapping at word boundaries and breaking words wider than the box
    ''' by character. It stops at as many whole lines as fit and shortens the last line when text
    ''' remains. Null or empty input, or a box narrower than 8 pixels or shorter than one line,
    ''' draws nothing.
    ''' </summary>
    Public Shared Sub DrawWrappedText(ByVal g As Graphics,
                                      ByVal text As String,
                                      ByVal font As Font,
                                      ByVal bounds As Rectangle,
                                      ByVal foreColor As Color,
                                      ByVal flags As TextFormatFlags)
        Try
            If g Is Nothing OrElse font Is Nothing OrElse String.IsNullOrEmpty(text) Then Return
            Dim lineHeight As Integer = font.Height
            If lineHeight < 1 OrElse bounds.Width < 8 OrElse bounds.Height < lineHeight Then Return
            ' Only whole lines are drawn: a 50-pixel box with a 16-pixel font gives 3 lines.
            Dim maxLines As Integer = bounds.Height \ lineHeight
            ' Wrapping and the ellipsis are done here, so the renderer is forced to single-line
            ' mode. Otherwise it could wrap or trim each line again inside its one-line rectangle.
            Dim singleLineFlags As TextFormatFlags = (flags Or TextFormatFlags.SingleLine) And Not (TextFormatFlags.WordBreak Or TextFormatFlags.EndEllipsis)
            Dim truncated As Boolean = False
            Dim lines As List(Of String) = WrapLines(g, text, font, bounds.Width, maxLines, singleLineFlags, truncated)
            If lines.Count = 0 Then Return
            If truncated Then
                lines(lines.Count - 1) = Ellipsize(g, lines(lines.Count - 1), font, bounds.Width, singleLineFlags)
            End If
            Dim y As Integer = bounds.Y
            For i As Integer = 0 To lines.Count - 1
                TextRenderer.DrawText(g, lines(i), font,
                    New Rectangle(bounds.X, y, bounds.Width, lineHeight),
                    foreColor, Color.Transparent, singleLineFlags)
                y += lineHeight
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps greedily, adding words to the current line while the measured width fits. Line breaks
    ''' start new paragraphs and runs of spaces collapse to one. When maxLines would be exceeded, it
    ''' sets truncated and returns the lines gathered so far.
    ''' </summary>
    Private Shared Function WrapLines(ByVal g As Graphics,
                                      ByVal text As String,
                                      ByVal font As Font,
                                      ByVal maxWidth As Integer,
                                      ByVal maxLines As Integer,
                                      ByVal flags As TextFormatFlags,
                                      ByRef truncated As Boolean) As List(Of String)
        Dim lines As New List(Of String)
        truncated = False
        ' Converts CRLF and lone CR to LF, so every line-break style splits paragraphs in the same
        ' way.
        Dim paragraphs() As String = text.Replace(ControlChars.CrLf, ControlChars.Lf).Replace(ControlChars.Cr, ControlChars.Lf).Split(ControlChars.Lf)
        For p As Integer = 0 To paragraphs.Length - 1
            Dim words() As String = paragraphs(p).Split(" "c)
            Dim current As String = String.Empty
            For w As Integer = 0 To words.Length - 1
                Dim word As String = words(w)
                If word.Length = 0 Then Continue For
                Dim candidate As String = If(current.Length = 0, word, current & " " & word)
                If TextWidth(g, candidate, font, flags) <= maxWidth Then
                    current = candidate
                Else
                    If current.Length > 0 Then
                        If Not AddLine(lines, current, maxLines, truncated) Then Return lines
                        current = String.Empty
                    End If
                    If TextWidth(g, word, font, flags) <= maxWidth Then
                        current = word
                    Else
                        Dim piece As String = String.Empty
                        For c As Integer = 0 To word.Length - 1
                            Dim candidatePiece As String = piece & word.Substring(c, 1)
                            If piece.Length > 0 AndAlso TextWidth(g, candidatePiece, font, flags) > maxWidth Then
                                If Not AddLine(lines, piece, maxLines, truncated) Then Return lines
                                piece = word.Substring(c, 1)
                            Else
                                piece = candidatePiece
                            End If
                        Next
                        ' The last piece of a broken word stays open, so following words can
                        ' continue on the same line.
                        current = piece
                    End If
                End If
            Next
            If current.Length > 0 Then
                If Not AddLine(lines, current, maxLines, truncated) Then Return lines
            ElseIf paragraphs(p).Length = 0 AndAlso lines.Count > 0 AndAlso p < paragraphs.Length - 1 Then
                If Not AddLine(lines, String.Empty, maxLines, truncated) Then Return lines
            End If
        Next
        Return lines
    End Function

    ''' <summary>
    ''' Returns False and marks truncation when the list already holds maxLines. Callers then stop
    ''' wrapping at once.
    ''' </summary>
    Private Shared Function AddLine(ByVal lines As List(Of String), ByVal line As String, ByVal maxLines As Integer, ByRef truncated As Boolean) As Boolean
        If lines.Count >= maxLines Then
            truncated = True
            Return False
        End If
        lines.Add(line)
        Return True
    End Function

    Private Shared Function Ellipsize(ByVal g As Graphics,
                                      ByVal line As String,
                                      ByVal font As Font,
                                      ByVal maxWidth As Integer,
                                      ByVal flags As TextFormatFlags) As String
        Dim suffix As String = ChrW(&H2026)
        Dim trimmed As String = line.TrimEnd()
        ' Removes characters from the end, along with trailing spaces, until the line plus the
        ' suffix fits. If nothing fits, only the suffix is returned.
        While trimmed.Length > 0 AndAlso TextWidth(g, trimmed & suffix, font, flags) > maxWidth
            trimmed = trimmed.Substring(0, trimmed.Length - 1).TrimEnd()
        End While
        Return trimmed & suffix
    End Function

    Private Shared Function TextWidth(ByVal g As Graphics,
                                      ByVal s As String,
                                      ByVal font As Font,
                                      ByVal flags As TextFormatFlags) As Integer
        If String.IsNullOrEmpty(s) Then Return 0
        ' Measures against an unbounded size so the result is the full single-line width, not a
        ' width limited by wrapping.
        Return TextRenderer.MeasureText(g, s, font, New Size(Integer.MaxValue, Integer.MaxValue), flags).Width
    End Function
End Class
