''' <summary>
''' Used to format ellipsis ('...') string content for paintting on a Form, e.g. for Notifier etc.
''' </summary>
<Flags()> _
Public Enum EllipsisFormat
    ''' <summary>
    ''' Start is 2 and Middle 3, so Middle shares its bits with End Or Start; Path is 4, Word 8.
    ''' </summary>
    None = 0
    ''' <summary>'...' at the End: "The quick brown ..."</summary>
    [End] = 1
    ''' <summary>'...' at the Start: "... brown fox jumps"</summary>
    Start
    ''' <summary>'...' in the Middle: "The quick...fox jumps"</summary>
    Middle
    ''' <summary>'...' both at the Start and End, showing the file name and parent path only</summary>
    Path
    ''' <summary>'...' at a Word boundary near the center: "The quick ... jumps"</summary>
    Word = 8
End Enum

''' <summary>
''' Shortens a text with '...' so that it fits the width of a control, as the EllipsisFormat flags say.
''' </summary>
Public NotInheritable Class Ellipsis
    Public Const EllipsisChars As String = "..."

    Public Shared Function Compact(ByVal text As String, ByVal ctrl As Control, ByVal options As EllipsisFormat) As String
        If String.IsNullOrEmpty(text) OrElse (options And EllipsisFormat.Middle) = 0 Then Return text
        Dim fits = Function(s As String) TextRenderer.MeasureText(s, ctrl.Font).Width <= ctrl.ClientSize.Width
        If fits(text) Then Return text
        ' The longest cut that fits: keep len characters, from the start (End), the end (Start) or both (Middle).
        Dim align As EllipsisFormat = options And EllipsisFormat.Middle
        Dim best As String = EllipsisChars
        For len As Integer = text.Length - 1 To 0 Step -1
            Dim head As String = text.Substring(0, If(align = EllipsisFormat.Start, 0, If(align = EllipsisFormat.Middle, (len + 1) \ 2, len)))
            Dim tail As String = text.Substring(text.Length - (len - head.Length))
            If (options And EllipsisFormat.Word) <> 0 AndAlso head.Contains(" ") AndAlso head.Length < text.Length AndAlso text(head.Length) <> " "c Then
                head = head.Substring(0, head.LastIndexOf(" "c) + 1)
            End If
            Dim candidate As String = head & EllipsisChars & tail
            If fits(candidate) Then
                best = candidate
                Exit For
            End If
        Next
        Return best
    End Function
End Class
