''' <summary>
''' The joining functions of the task pages (their scripts and the style sheets GetStyles and GetDetailStyles
''' name), which the HtmlHelper pieces leave out.
''' </summary>
Partial Public Class HtmlHelper
    ''' <summary>The task list page's whole script (TaskList.AssignStyleSheet): list, drag sort, menus, progress circles, sign-in.</summary>
    Public Shared Function GetJS() As String
        Return GetMainJS() & vbCrLf & GetTaskSortOrderJS() & vbCrLf & GetContextMenuJS() & vbCrLf & GetPercentageCircleJS() & vbCrLf & GetLoginJS()
    End Function

    ''' <summary>The task detail page's script: the date picker (rome, one copy in 005) first, then the page and its menus.</summary>
    Public Shared Function GetDetailJS() As String
        Return BELREDOR.Leave.Admin.HtmlHelper.GetRomeJS() & vbCrLf & GetTaskDetailJS() & vbCrLf & GetContextMenuJS()
    End Function

    ''' <summary>The pop-up menus (class popover, entries popover-item) of both pages; hidden until the script shows them.</summary>
    Private Shared Function GetContextMenuCSS() As String
        Return "
.popover { position: absolute; z-index: 1010; display: none; min-width: 150px; max-height: 300px; overflow-y: auto; padding: 4px 0; background: #fff; border: 1px solid #ccc; border-radius: 4px; box-shadow: 0 2px 8px rgba(0,0,0,.2); font-size: 12px; }
.popover-content, .popover-list { margin: 0; padding: 0; list-style: none; }
.popover-item { padding: 5px 12px; cursor: pointer; white-space: nowrap; }
.popover-item:hover, .popover-item.active { background: #e8f0fe; }
"
    End Function

    ''' <summary>A task's custom status on the list (span class task-status, coloured by the status).</summary>
    Private Shared Function GetTaskStatusCSS() As String
        Return "
.task-status { display: inline-block; margin-left: 6px; padding: 0 6px; border: 1px solid currentColor; border-radius: 8px; font-size: 11px; line-height: 16px; }
"
    End Function

    ''' <summary>The detail form: rows of columns, captions and inputs, the user pickers and the reminder box.</summary>
    Private Shared Function GetDetailCSS() As String
        Return "
body { font-family: 'Segoe UI', Arial, sans-serif; font-size: 13px; color: #333; }
.clear { clear: both; }
.column { float: left; box-sizing: border-box; padding: 4px 8px; }
.column-100 { width: 100%; } .column-70 { width: 70%; } .column-only-30 { width: 30%; }
.clear-padding-left { padding-left: 0; } .padding-top { padding-top: 6px; } .no-height { height: auto; }
.caption { color: #888; font-size: 12px; padding-bottom: 2px; }
.control-box { position: relative; }
.form-control { width: 100%; box-sizing: border-box; padding: 4px 6px; border: 1px solid #ddd; border-radius: 3px; font-size: 13px; }
.form-control:focus { border-color: #66afe9; outline: none; }
.text-area { min-height: 28px; resize: none; overflow: hidden; }
.search-user { margin: 0; padding: 0; list-style: none; }
.project-header { padding: 6px 8px; font-weight: bold; } .project-img { vertical-align: middle; margin-right: 4px; }
.created-by { color: #888; font-size: 11px; padding: 4px 8px; }
.reminder-round-box { position: relative; display: inline-block; }
.pull-right { float: right; } .margin-left-5 { margin-left: 5px; } .noborder { border: 0; }
"
    End Function

    ''' <summary>The Save and Cancel buttons (btn, btn-xs, btn-success, btn-secondary).</summary>
    Private Shared Function GetButtonStyles() As String
        Return "
.btn { display: inline-block; padding: 6px 12px; font-size: 13px; line-height: 1.4; text-align: center; cursor: pointer; border: 1px solid transparent; border-radius: 3px; }
.btn:focus { outline: none; }
.btn-success { color: #fff; background: #5cb85c; border-color: #4cae4c; } .btn-success:hover { background: #449d44; }
.btn-secondary { color: #333; background: #fff; border-color: #ccc; } .btn-secondary:hover { background: #e6e6e6; }
.btn-xs { padding: 2px 8px; font-size: 12px; }
"
    End Function
End Class
