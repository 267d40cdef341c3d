' Supplies theme-dependent colors, a title font and date text for note cards, plus a word-wrapping
' text painter. Most card colors start from the template's left background: Shade moves every RGB
' channel by a fixed step, lighter in the dark theme and darker in the light one, and Blend mixes
' toward the selection blue for selected cards. DrawWrappedText gets its lines from WrapLines,
' which measures with TextWidth and stops through AddLine at the box's line limit, then shortens
' the last line with Ellipsize and paints line by line.
Imports System.Drawing
Imports System.Windows.Forms
Imports BELREDOR.Common
Imports BELREDOR.Common.Modcommon

Public Class NotesCardStyle

    Public Shared ReadOnly Property CardBackColor As Color
        Get

            Dim base3 = BELREDOR.Common.Template.LEFT_BG_COLOR
            ' Example: a left background of (30,30,30) in the dark theme gives (42,42,42), and
            ' (240,240,240) in the light theme gives (232,232,232).
            Return Shade(base3, If(BELREDOR.Common.Template.IS_DARK_THEME, 12, -8))
        End Get
    End Property

    Public Shared ReadOnly Property CardBorderColor As Color
        Get
            Dim base3 = BELREDOR.Common.Template.LEFT_BG_COLOR
            Return Shade(base3, If(BELREDOR.Common.Template.IS_DARK_THEME, 22, -20))
        End Get
    End Property

    Public Shared ReadOnly Property CardHoverBackColor As Color
        Get

            Dim base3 = BELREDOR.Common.Template.LEFT_BG_COLOR
            Return Shade(base3, If(BELREDOR.Common.Template.IS_DARK_THEME, 20, -14))
        End Get
    End Property

    Public Shared ReadOnly Property CardHoverBorderColor As Color
        Get
            Dim base3 = BELREDOR.Common.Template.LEFT_BG_COLOR
            Return Shade(base3, If(BELREDOR.Common.Template.IS_DARK_THEME, 34, -34))
        End Get
    End Property

    Public Shared ReadOnly Property CardSelectedBackColor As Color
        Get

            Dim base3 = BELREDOR.Common.Template.LEFT_BG_COLOR
            ' Moves 26% of the way toward the selection blue in the dark theme and 12% in the
            ' light one; a red channel of 240 blending toward 0 at 0.12 becomes 211.
            Return Blend(base3, BELREDOR.Common.Template.SELECT_BLUE_COLOR, If(BELREDOR.Common.Template.IS_DARK_THEME, 0.26F, 0.12F))
        End Get
    End Property

    Public Shared ReadOnly Property CardSelectedBorderColor As Color
        Get
            Return BELREDOR.Common.Template.SELECT_BLUE_COLOR
        End Get
    End Property

    Public Shared ReadOnly Property TitleColor As Color
        Get
            If BELREDOR.Common.Template.IS_DARK_THEME Then
                Return BELREDOR.Common.Template.ROW_SEL_FORE_COLOR
            Else
                Return ToColor("#3C4043")
            End If
        End Get
    End Property

    Public Shared ReadOnly Property DetailColor As Color
        Get
            If BELREDOR.Common.Template.IS_DARK_THEME Then
                Return BELREDOR.Common.Template.PLUGIN_FORE_COLOR3
            End If
            Return Shade(BELREDOR.Common.Template.PLUGIN_FORE_COLOR3, -30)
        End Get
    End Property

    Public Shared ReadOnly Property MetaColor As Color
        Get
            Return Shade(BELREDOR.Common.Template.PLUGIN_FORE_COLOR3, If(BELREDOR.Common.Template.IS_DARK_THEME, -18, -6))
        End Get
    End Property

    ''' <summary>
    ''' Adds the same amount to R, G and B and keeps alpha; Clamp holds each channel in 0 to 255
    ''' because Color.FromArgb rejects anything outside it, so (250,100,5) shaded by 12 gives
    ''' (255,112,17).
    ''' </summary>
    Public Shared Function Shade(ByVal c As Color, ByVal amount As Integer) As Color
        Return Color.FromArgb(CInt(c.A), Clamp(c.R + amount), Clamp(c.G + amount), Clamp(c.B + amount))
    End Function

    ''' <summary>
    ''' Linear interpolation per channel, with the ratio first clamped to 0..1; from R=100 toward
    ''' R=200 at 0.25 gives 125.
    ''' </summary>
    Public Shared Function Blend(ByVal from As Color, ByVal towards As Color, ByVal ratio As Single) As Color
        If ratio < CSng(0) Then
            ratio = CSng(0)
        End If
        If ratio > CSng(1) Then
            ratio = CSng(1)
        End If
        ' towards.R is widened with CInt before subtracting so the difference is computed as
        ' Integer and may go negative.
        Return Color.FromArgb(CInt(from.A), Clamp(CInt(CSng(from.R) + CSng(CInt(towards.R) - from.R) * ratio)),
            Clamp(CInt(CSng(from.G) + CSng(CInt(towards.G) - from.G) * ratio)),
            Clamp(CInt(CSng(from.B) + CSng(CInt(towards.B) - from.B) * ratio)))
    End Function

    Private Shared Function Clamp(ByVal v As Integer) As Integer
        If v < 0 Then
            Return 0
        ElseIf v > 255 Then
            Return 255
        Else
            Return v
        End If
    End Function

    ''' <summary>
    ''' Nothing means the installed families have not been searched yet; String.Empty means the
    ''' search ran and found no usable family.
    ''' </summary>
    Private Shared _titleFamily As String = Nothing

    Public Shared Function TitleFont(ByVal size As Single) As Font
        If _titleFamily Is Nothing Then
            ' Set before searching so a failed or fruitless search is not repeated on later calls.
            _titleFamily = String.Empty
            Try
                For Each ff As FontFamily In FontFamily.Families
                    If String.Equals(ff.Name, "Segoe UI Semibold", StringComparison.OrdinalIgnoreCase) AndAlso ff.IsStyleAvailable(FontStyle.Regular) Then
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
        Return New Font("Segoe UI", size, FontStyle.Bold)
    End Function

    Public Shared Function FormatNoteDate(ByVal dt As DateTime, ByVal compact As Boolean) As String
        Try
            If dt.Year <= 1 Then
                Return String.Empty
            End If
            ' Counts calendar days, ignoring time of day, so 23:59 yesterday is one day old at
            ' 00:01 today; future dates give negative counts and fall through to the year checks.
            Dim days As Long = DateDiff(DateInterval.Day, dt.Date, Now.Date)
            If days = 0 Then
                Return dt.ToShortTimeString()
            End If
            If days = 1 Then
                Return If(compact, "Yest.", "Yesterday")
            End If
            If dt.Year = Now.Year Then
                Return dt.ToString("dd MMM")
            End If
            If compact Then
                Return dt.ToString("dd MMM yy")
            End If
            Return dt.ToString("dd MMM yyyy")
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Public Shared Sub DrawWrappedText(ByVal g As Graphics, ByVal text As String, ByVal font As Font, ByVal bounds As Rectangle, ByVal foreColor As Color, ByVal flags As TextFormatFlags)
        Try
            If g Is Nothing OrElse font Is Nothing OrElse String.IsNullOrEmpty(text) Then
                Return
            End If
            Dim lineH As Int32 = font.Height
            If lineH < 1 OrElse bounds.Width < 8 OrElse bounds.Height < lineH Then
                Return
            End If
            ' Whole lines only: a 50-pixel-high box with a 16-pixel font holds 3 lines.
            Dim maxLines As Int32 = bounds.Height \ lineH
            ' Forces single-line drawing and strips word breaking and end ellipsis, so
            ' TextRenderer neither rewraps nor trims; wrapping and ellipsis are done here, and the
            ' same flags are used for measuring so measured and drawn widths agree.
            Dim drawFlags As TextFormatFlags = (flags Or TextFormatFlags.SingleLine) And (Not (TextFormatFlags.WordBreak Or TextFormatFlags.EndEllipsis))

            Dim truncated As Boolean = False
            Dim lines As List(Of String) = WrapLines(g, text, font, bounds.Width, maxLines, drawFlags, truncated)
            If lines.Count = 0 Then
                Return
            End If
            If truncated Then
                ' Truncation means text remained after the last allowed line, so that line gets
                ' the ellipsis.
                lines(lines.Count - 1) = Ellipsize(g, lines(lines.Count - 1), font, bounds.Width, drawFlags)
            End If
            Dim y As Int32 = bounds.Y
            For i As Int32 = 0 To lines.Count - 1
                TextRenderer.DrawText(g, lines(i), font, New Rectangle(bounds.X, y, bounds.Width, lineH), foreColor, Color.Transparent, drawFlags)
                y += lineH
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Shared Function WrapLines(ByVal g As Graphics, ByVal text As String, ByVal font As Font, ByVal maxWidth As Int32, ByVal maxLines As Int32, ByVal flags As TextFormatFlags, ByRef truncated As Boolean) As List(Of String)
        Dim result As New List(Of String)
        truncated = False
        ' CRLF and lone CR are normalized to LF so every line-break style splits into the same
        ' paragraphs.
        Dim paragraphs As String() = text.Replace(ControlChars.CrLf, ControlChars.Lf).Replace(ControlChars.Cr, ControlChars.Lf).Split(ControlChars.Lf)
        For index As Int32 = 0 To paragraphs.Length - 1
            Dim paragraph As String = paragraphs(index)
            Dim words As String() = paragraph.Split(" "c)
            Dim current As String = String.Empty
            For Each word As String In words
                ' Splitting on single spaces leaves empty entries for repeated spaces; skipping
                ' them collapses runs of spaces to one.
                If word.Length = 0 Then
                    Continue For
                End If
                Dim candidate As String = If(current.Length = 0, word, current & " " & word)
                If TextWidth(g, candidate, font, flags) <= maxWidth Then
                    current = candidate
                    Continue For
                End If
                ' The word does not fit after the current text, so the current line is flushed; a
                ' False from AddLine means the line limit was hit and wrapping stops at once.
                If current.Length > 0 Then
                    If Not AddLine(result, current, maxLines, truncated) Then
                        Return result
                    End If
                    current = String.Empty
                End If
                If TextWidth(g, word, font, flags) <= maxWidth Then
                    current = word
                    Continue For
                End If
                Dim piece As String = String.Empty
                For i As Int32 = 0 To word.Length - 1
                    Dim nextPiece As String = piece & word.Substring(i, 1)
                    ' The first character is always accepted even if it alone is too wide, so each
                    ' piece is non-empty and the loop always moves forward; the last piece stays
                    ' open so following words can join its line.
                    If piece.Length > 0 AndAlso TextWidth(g, nextPiece, font, flags) > maxWidth Then
                        If Not AddLine(result, piece, maxLines, truncated) Then
                            Return result
                        End If
                        piece = word.Substring(i, 1)
                    Else
                        piece = nextPiece
                    End If
                Next
                current = piece
            Next
            If current.Length > 0 Then
                If Not AddLine(result, current, maxLines, truncated) Then
                    Return result
                End If
            ElseIf paragraph.Length = 0 AndAlso result.Count > 0 AndAlso index < paragraphs.Length - 1 Then
                If Not AddLine(result, String.Empty, maxLines, truncated) Then
                    Return result
                End If
            End If
        Next
        Return result
    End Function
    Private Shared Function AddLine(ByVal lines As List(Of String), ByVal line As String, ByVal maxLines As Int32, ByRef truncated As Boolean) As Boolean
        ' Truncated is set only when another line was actually waiting to be added past the limit.
        If lines.Count >= maxLines Then
            truncated = True
            Return False
        End If
        lines.Add(line)
        Return True
    End Function


    Private Shared Function Ellipsize(ByVal g As Graphics, ByVal line As String, ByVal font As Font, ByVal maxWidth As Int32, ByVal flags As TextFormatFlags) As String
        Const ell As String = "…"
        Dim s As String = line.TrimEnd()
        ' Drops characters from the end, trimming trailing spaces each round, until line plus
        ' ellipsis fits; if nothing fits, only the ellipsis is returned.
        While s.Length > 0 AndAlso TextWidth(g, s & ell, font, flags) > maxWidth
            s = s.Substring(0, s.Length - 1).TrimEnd()
        End While
        Return s & ell
    End Function

    Private Shared Function TextWidth(ByVal g As Graphics, ByVal s As String, ByVal font As Font, ByVal flags As TextFormatFlags) As Int32
        If String.IsNullOrEmpty(s) Then
            Return 0
        End If
        ' The proposed size is unbounded so the measurement reports the full single-line width
        ' rather than one limited to a box.
        Return TextRenderer.MeasureText(g, s, font, New Size(Int32.MaxValue, Int32.MaxValue), flags).Width
    End Function

End Class
