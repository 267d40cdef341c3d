Partial Public Class HtmlHelper
    Private Shared _romeJS As String

    ''' <summary>
    ''' The leave page's whole script, injected once by LeaveManagement.AssignStyleSheet: the date
    ''' picker (rome) first, then the page, approver and context-menu functions.
    ''' </summary>
    Public Shared Function GetJS() As String
        Return GetRomeJS() & vbCrLf & GetMainJS() & vbCrLf & GetApproverJS() & vbCrLf & GetContextMenuJS()
    End Function

    ''' <summary>
    ''' The rome date picker (npm @bevacqua/rome 3.0.4, dist/rome.min.js, MIT), shipped in this
    ''' assembly as the resource rome.min.js; it defines window.rome.
    ''' </summary>
    Public Shared Function GetRomeJS() As String
        If _romeJS Is Nothing Then
            Using s = GetType(HtmlHelper).Assembly.GetManifestResourceStream("rome.min.js"), r As New IO.StreamReader(s)
                _romeJS = r.ReadToEnd()
            End Using
        End If
        Return _romeJS
    End Function
End Class
