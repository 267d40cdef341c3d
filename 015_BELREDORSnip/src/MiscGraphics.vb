''' <summary>
''' State the editor and its marks share: the current pen, fill and font (set by GrabScreen from the
''' saved settings and reported back by ImageEditor's SaveFontColor), the last selected tool, and the
''' flags of a mouse drag that moves or resizes the selected mark or the crop region.
''' </summary>
Public Module MiscGraphics
    Public m_CurrentForeColor As Color = Color.Red
    Public m_CurrentFillColor As Color = Color.Transparent
    Public m_CurrentLineWidth As Integer = 2
    Public FONT_NAME As String = "Segoe UI"
    Public FONT_SIZE As String = "10"
    Public FONT_BOLD, FONT_ITALIC, FONT_UNDERLINE As Boolean
    Public SELECTED_LABEL As String = ""
    Public PRODUCT_NAME As String = BELREDOR.Common.Modcommon.PRODUCT_NAME

    ' Hmousedown: a button is down on the picture. dmousedown: the selected mark still has to pick its
    ' handle (first move after a press). Dragstart: a move or resize drag is under way. resizee: the
    ' pointer is over the selected mark or one of its handles; Resizeall: over its body. newcrop: a
    ' new crop region is being dragged out.
    Public Hmousedown, dmousedown, Dragstart, resizee, Resizeall, newcrop As Boolean
    ' The handle being dragged (1 = yes): corners, the bubble's tail (RR), or the body (nrect).
    Public nResizeLT, nResizeRT, nResizeBL, nResizeRB, nResizeRR, nrect As Integer
    ' Working rectangle of a resize, and the shift used when a drag crosses the opposite edge.
    Public rectn As Rectangle
    Public nWd, nHt As Integer

    ''' <summary>Draws a 7-pixel grab handle with its top-left corner at (x, y).</summary>
    Public Sub DrawGrabHandle(ByVal gr As Graphics, ByVal x As Integer, ByVal y As Integer)
        gr.FillRectangle(Brushes.White, x, y, 7, 7)
        gr.DrawRectangle(Pens.Black, x, y, 7, 7)
    End Sub

    ''' <summary>The style of the FONT_BOLD, FONT_ITALIC and FONT_UNDERLINE settings.</summary>
    Public Function GetFontStyle() As FontStyle
        Return If(FONT_BOLD, FontStyle.Bold, FontStyle.Regular) Or If(FONT_ITALIC, FontStyle.Italic, FontStyle.Regular) Or If(FONT_UNDERLINE, FontStyle.Underline, FontStyle.Regular)
    End Function
End Module
