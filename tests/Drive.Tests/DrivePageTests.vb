Imports System.Text.RegularExpressions
Imports BELREDOR.Drive
Imports Xunit

''' <summary>
''' The Drive pages' scripts (HtmlHelper.GetJS, GetNotificationJS): each function that 023's VB side invokes or that
''' its page markup calls is defined, and each window.external call is a member of the script helper.
''' </summary>
Public Class DrivePageTests
    Private Shared ReadOnly Sources As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "023_BELREDOR", "src", "BELREDOR", "Drive"))

    ''' <summary>InvokeScript names and the handlers of on...= attributes (and the alert's button event) in these files.</summary>
    Private Shared Function Called(ParamArray files() As String) As List(Of String)
        Dim text = String.Join(vbLf, files.Select(Function(f) IO.File.ReadAllText(IO.Path.Combine(Sources, f))))
        Dim pattern = "InvokeScript\(""(\w+)""|(?:\bon\w+=['""]+|btnEvent = \$?"")(?:javascript:\s*)?(\w+)\("
        Return Regex.Matches(text, pattern).Cast(Of Match)().Select(Function(m) m.Groups(1).Value & m.Groups(2).Value).Distinct().ToList()
    End Function

    Private Shared Sub AssertComplete(js As String, ParamArray files() As String)
        Dim names = Called(files)
        Assert.True(names.Count > 5)
        Assert.Empty(names.Where(Function(n) Not Regex.IsMatch(js, "function " & n & "\(")))
        Dim helper = GetType(DriveFileScriptHelper).GetMethods().Select(Function(m) m.Name).ToList()
        Dim text = js & String.Join(vbLf, files.Select(Function(f) IO.File.ReadAllText(IO.Path.Combine(Sources, f))))
        Assert.Empty(Regex.Matches(text, "window\.external\.(\w+)").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).Where(Function(n) Not helper.Contains(n)))
    End Sub

    <Fact>
    Public Sub TheListPageScriptDefinesWhatTheListCalls()
        AssertComplete(HtmlHelper.GetJS(), "DriveFilesList.2.vb", "DriveFilesList.3.vb", "DriveFilesList.4.vb", "DriveFilesList.5.vb",
                       "DriveFilesList.6.vb", "DriveFilesList.7.vb", "DriveFileScriptHelper.vb", "FileWorker.vb")
    End Sub

    <Fact>
    Public Sub TheNotificationScriptDefinesWhatTheNotificationCalls()
        AssertComplete(HtmlHelper.GetNotificationJS(), "DriveFileNotification.vb")
    End Sub
End Class
