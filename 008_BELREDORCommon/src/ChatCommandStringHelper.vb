Imports System.Runtime.InteropServices

''' <summary>
''' Caret, selection and text-measuring helpers for placing command popups next to text boxes.
''' </summary>
Public Class ChatCommandStringHelper


#Region "declaration"
    ''' <summary>
    ''' Win32 fills p with the caret position in client coordinates of the window that owns the
    ''' caret.
    ''' </summary>
    <DllImport("user32")> Private Shared Function GetCaretPos(ByRef p As Point) As Integer
    End Function

    <DllImport("user32")> Private Shared Function SetCaretPos(x As Integer, y As Integer) As Integer
    End Function
#End Region

#Region "cursor position"

    ''' <summary>
    '''   determine current caret position
    ''' </summary>
    ''' <returns>is Nothing if any error occurs</returns>
    Public Shared Function GetCurLocation() As Point
        ' The return code is ignored. On an exception the function ends without Return and yields
        ' Point.Empty.
        Try
            Dim p As New Point
            GetCaretPos(p)
            Return p
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    '''   get text before curpos as single String
    ''' </summary>
    ''' <param name="text"></param>
    ''' <param name="curPos"></param>
    ''' <returns>is Nothing or Empty String if any error occurs</returns>
    Public Shared Function BeforeCurPosition(ByVal text As String, ByVal curPos As Short) As String
        ' curPos is a Short, so positions above 32767 cannot be passed. An out-of-range position
        ' is logged and Nothing is returned.
        Try
            Return text.Substring(0, curPos)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    '''   get text after curpos as single String
    ''' </summary>
    ''' <param name="text"></param>
    ''' <param name="curPos"></param>
    ''' <returns>is Nothing or Empty String if any error occurs</returns>
    Public Shared Function AfterCurPosition(ByVal text As String, ByVal curPos As Short) As String
        Try
            ' "abc" with curPos 1 gives "bc".
            Return text.Substring(curPos, text.Length - curPos)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Shared Function BeforeCurPosition(ByVal tBox As TextBox) As String
        Try
            Dim curPos As Short = GetCurPosition(tBox)
            ' The third argument reaches TextBox.Select as a length, so (0, curPos) selects the
            ' first curPos characters.
            Dim text As String = GetSelectionText(tBox, 0, curPos)
            ' Puts the caret back with an empty selection. Any selection the user had is lost.
            SetCurPosition(tBox, curPos, 0)
            Return text
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Shared Function AfterCurPosition(ByVal tBox As TextBox) As String
        Try
            Dim curPos As Short = GetCurPosition(tBox)
            ' The length runs from the caret to the end of the text.
            Dim text As String = GetSelectionText(tBox, curPos, tBox.TextLength - curPos)
            SetCurPosition(tBox, curPos, 0)
            Return text
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    '''   get curpos of textbox
    ''' </summary>
    ''' <param name="tBox"></param>
    ''' <returns>is Nothing if any error occurs</returns>
    Public Shared Function GetCurPosition(ByVal tBox As TextBox) As Short
        ' A SelectionStart above 32767 overflows Short. The exception is logged and 0 is returned.
        Try
            Return tBox.SelectionStart
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    '''   get text of selection in textbox
    ''' </summary>
    ''' <param name="tBox"></param>
    ''' <param name="startPos">starting position</param>
    ''' <param name="endPos">endingPos, equal to starting positions if length is zero</param>
    ''' <returns>is Nothing or Empty String if any error occurs</returns>
    Public Shared Function GetSelectionText(ByVal tBox As TextBox, ByVal startPos As Short, ByVal endPos As Short) As String
        Try
            SetCurPosition(tBox, startPos, endPos)
            Return tBox.SelectedText
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    '''   set curpos for textbox
    ''' </summary>
    ''' <param name="tBox"></param>
    ''' <param name="startPos">starting position</param>
    ''' <param name="endPos">end position, equal to starting position if length is zero</param>
    Public Shared Sub SetCurPosition(ByVal tBox As TextBox, ByVal startPos As Short, ByVal endPos As Short)
        Try
            tBox.Select(startPos, endPos)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    '''   determine location of current curser location
    ''' </summary>
    ''' <param name="tBox">textbox</param>
    ''' <returns>below and to the character left </returns>
    Public Shared Function CurrentCharacterPosition(ByVal tBox As TextBox) As Point
        Try
            ' Measures the text before the caret, with a 5-pixel shift.
            Return CurrentCharacterPosition(tBox, GetTextUntilCurPosition(tBox), 5)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    '''   determine location of given position in text
    '''   text is presented in given textbox
    ''' </summary>
    ''' <param name="tBox">textbox that displays given text</param>
    ''' <param name="text">text to measure cursor location</param>
    ''' <param name="addWidth">slightly left from original cursorLocation by adding width so we don't hide 1st letter</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CurrentCharacterPosition(ByVal tBox As TextBox, ByVal text As String, ByVal addWidth As Short) As Point
        Try
            Dim curPos As Integer = tBox.SelectionStart
            Dim curLine As Integer = tBox.GetLineFromCharIndex(curPos)
            Dim curChar As Integer = curPos - tBox.GetFirstCharIndexFromLine(curLine)

            ' Empty text measures as SizeF.Empty, so the popup sits at the box's top-left plus
            ' addWidth.
            Dim nSize As System.Drawing.SizeF = MeasureString(tBox.Font, text)
            ' TextBox lines end in CR LF, so every piece after the first starts with LF. The width
            ' comes from the last line of the text.
            Dim aText() As String = text.Split(Chr(13))
            Dim curHeight As Short = nSize.Height
            If CShort(aText.Length) > 1 Then
                curHeight = GetLocationOfCurPosition(tBox, aText).Y
                nSize = MeasureString(tBox.Font, aText(aText.Length - 1))
            End If
            ' The result is in the box's parent coordinates, since Left and Top are added.
            Return New Point(tBox.Left + nSize.Width + addWidth, tBox.Top + curHeight)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Shared Function GetTextUntilCurPosition(ByVal tBox As TextBox) As String
        ' Strings.Left returns the whole text when the count exceeds its length.
        Return Left(tBox.Text, tBox.SelectionStart)
    End Function

    Public Shared Function GetTextAfterCurPosition(tBox As TextBox) As String
        Try
            ' Exceptions are swallowed and Nothing is returned.
            Return tBox.Text.Substring(tBox.SelectionStart)
        Catch ex As Exception
            'do nothing
        End Try
    End Function


    ''' <summary>
    ''' A hidden RichTextBox with tBox's size and font gives the pixel position of the last
    ''' character before the caret. The Y is pushed one line down: by 35 when the last line is
    ''' blank, by 20 otherwise.
    ''' </summary>
    Private Shared Function GetLocationOfCurPosition(ByVal tBox As TextBox, ByVal aText As String()) As Point
        Try
            Using teller As New RichTextBox
                Dim counter As Short = aText.Length
                teller.Visible = False
                teller.Text = GetTextUntilCurPosition(tBox)
                teller.Size = tBox.Size
                teller.Font = tBox.Font
                Dim curCursorPos As Point = teller.GetPositionFromCharIndex(teller.Text.Length - 1)
                ' Trim removes the LF left by splitting on CR, so a line holding only a line break
                ' counts as blank.
                If String.IsNullOrEmpty(aText(counter - 1).Trim()) Then
                    curCursorPos.Y = curCursorPos.Y + 35
                Else
                    curCursorPos.Y = curCursorPos.Y + 20
                End If
                Return curCursorPos
            End Using
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
#End Region

#Region "measure"
    Public Shared Function MeasureString(tBox As TextBox) As System.Drawing.SizeF
        Try
            Return MeasureString(tBox.Font, tBox.Text)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    '''   determines width and height of text based upon given font
    ''' </summary>
    ''' <param name="f">used font: current font of textbox</param>
    ''' <param name="t">displayed text: all visible text in textbox</param>
    ''' <returns>is Nothing if any error occurs</returns>
    Public Shared Function MeasureString(ByVal f As Font, ByVal t As String) As System.Drawing.SizeF
        ' Nothing here is SizeF.Empty, a 0 by 0 size.
        If f Is Nothing OrElse String.IsNullOrEmpty(t) Then Return Nothing

        Try
            ' The 1x1 bitmap only supplies a Graphics for measuring. Its size does not limit the
            ' result.
            Using teller As New Bitmap(1, 1)
                Using gToTest As Graphics = Graphics.FromImage(teller)
                    Return gToTest.MeasureString(t, f)
                End Using
            End Using
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return Nothing
    End Function
#End Region

End Class
