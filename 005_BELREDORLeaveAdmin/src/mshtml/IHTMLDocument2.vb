' Compile-only stand-in for the MSHTML interfaces LeaveManagement uses (the mshtml interop
' assembly is Windows-only; under Mono the WebBrowser has no document). Friend, as an embedded
' interop copy would be, so it does not meet 001's copy.
Namespace Global.mshtml
    Friend Interface IHTMLDocument2
        ReadOnly Property styleSheets() As HTMLStyleSheetsCollection
        Function createStyleSheet(Optional bstrHref As String = "", Optional lIndex As Integer = -1) As IHTMLStyleSheet2
    End Interface

    Friend Interface HTMLStyleSheetsCollection
        ReadOnly Property length() As Integer
    End Interface

    Friend Interface IHTMLStyleSheet2
        Property cssText() As String
    End Interface

    Friend Interface IHTMLScriptElement
        Property text() As String
    End Interface
End Namespace
