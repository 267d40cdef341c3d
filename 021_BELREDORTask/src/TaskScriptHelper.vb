Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Web.Script.Serialization
Imports BELREDOR.Plugin
Imports BELREDOR.Task.DB.SQLite

''' <summary>
''' Provides a bridge between the javascript in a web page and the .NET code.
''' </summary>
<ComVisibleAttribute(True)>
<PermissionSet(SecurityAction.Demand, Name:="FullTrust")> Public NotInheritable Class TaskScriptHelper

    ''' <summary>
    ''' Holds the window whose webStatus browser runs the page script; the methods below use it to
    ''' call back into that page.
    ''' </summary>
    Private _taskConfig As NewOutputTaskConfig
    Public Sub New(tConfig As NewOutputTaskConfig)
        _taskConfig = tConfig
    End Sub
    ''' <summary>
    ''' Parses the output of collectstatus, where ';' separates rows and '||' separates id, name,
    ''' color and text color. For example, '3||Open||#ffa500||;' gives id 3, name Open, color
    ''' #ffa500 and an empty text color.
    ''' </summary>
    Public Sub SaveTaskStatus(allStatus As String)
        Try
            Application.DoEvents()
            Dim statuses As String() = Split(allStatus, ";")
            Dim tStatusList As New List(Of TaskStatusInfo)
            Dim cols As String()
            For Each str As String In statuses
                ' The trailing ';' leaves an empty final element, which is skipped here.
                If String.IsNullOrEmpty(str) Then Continue For
                cols = Split(str, "||")
                ' A new row's id arrives as 0. A row with fewer than four parts, or an id that is
                ' not a number, throws, and the whole save is then abandoned and logged.
                tStatusList.Add(New TaskStatusInfo() With {.TaskStatusId = CLng(cols(0)),
                                                           .TaskStatusName = cols(1),
                                                           .BgColor = cols(2),
                                                           .TextColor = cols(3)})
            Next
            PLUGIN_HOST.AddTaskStatusList(tStatusList.ToArray())
            ' canceltask returns the page to display mode and hides the load icon before the
            ' refreshed labels are assigned.
            _taskConfig.webStatus.Document.InvokeScript("canceltask")
            _taskConfig.webStatus.Document.InvokeScript("assigndisplaystatus", New String() {HtmlHelper.GetTaskStatusDisplayHtml()})
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

    End Sub

    Public Sub EditTaskStatus()
        Try
            ' appendrows replaces the table body with the stored statuses and appends one blank
            ' row for a new entry.
            _taskConfig.webStatus.Document.InvokeScript("appendrows", New String() {HtmlHelper.GetTaskStatusWriteHtml()})
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Public Sub CloseTaskStatus()
        Try
            _taskConfig.ToggleTaskStatus(False)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

End Class
