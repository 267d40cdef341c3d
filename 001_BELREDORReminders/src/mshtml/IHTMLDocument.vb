' Compile-only stand-in for the rest of the MSHTML interfaces the calendar's pages use (the
' mshtml interop assembly is Windows-only; under Mono the WebBrowser has no document).
Namespace Global.mshtml
    Public Interface IHTMLDocument
        ReadOnly Property styleSheets() As HTMLStyleSheetsCollection
        Function createStyleSheet(Optional bstrHref As String = "", Optional lIndex As Integer = -1) As IHTMLStyleSheet
    End Interface

    Public Interface HTMLStyleSheetsCollection
        ReadOnly Property length() As Integer
    End Interface

    Public Interface IHTMLStyleSheet2
        Property cssText() As String
    End Interface
End Namespace
