Imports System.Runtime.InteropServices
Imports System.Security.Permissions

''' <summary>
''' window.external of the task board page (TaskBoardHtmlHelper.GetJS): new task, settings menu, open a card,
''' more cards of a column, and the switch of view (due date, status, list) or chat room.
''' </summary>
<ComVisible(True), PermissionSet(SecurityAction.Demand, Name:="FullTrust")>
Public NotInheritable Class TaskBoardScriptHelper
    Private ReadOnly _board As TaskBoard

    Public Sub New(board As TaskBoard)
        _board = board
    End Sub

    Public Sub OpenNewTask()
        _board.OpenNewTask()
    End Sub

    Public Sub ShowMoreSettings()
        _board.ShowMoreSettings()
    End Sub

    Public Sub OpenTask(id As String, source As String, remoteServerID As String)
        _board.OpenTask(id, source, CLng(Val(remoteServerID)))
    End Sub

    Public Sub ShowContextMenu(id As String, source As String, remoteServerID As String)
        _board.ShowContextMenu(id, source, CLng(Val(remoteServerID)))
    End Sub

    Public Sub ShowMoreTask(column As String)
        _board.ShowMoreTask(column, _board.IsDueDateView)
    End Sub

    Public Sub LoadMoreListTasks()
        _board.LoadMoreListTasks()
    End Sub

    ''' <summary>view "D" due date, "S" status (columns per status), "L" list.</summary>
    Public Sub ShowView(view As String)
        Try
            If view = "L" Then
                _board.LoadListTask()
                Return
            End If
            _board.IsListView = False
            _board.IsDueDateView = (view = "D")
            _board.InitializeTaskVariable()
            _board.LoadTask()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>"M" my tasks, "A" all, else a chat room key.</summary>
    Public Sub SelectChatRoom(key As String)
        Try
            Dim sett As New OTSettings()
            sett.AddSetting(OTDB, "taskboard_selected_menu_key", key)
            _board.SetProjectModeAndKey(If(key = "M" OrElse key = "A", TaskModes.DEFAULT, TaskModes.PROJECT), key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SetSeparateWindow(enable As String)
        _board.SetSeparateWindowChange(enable = "1")
    End Sub
End Class
