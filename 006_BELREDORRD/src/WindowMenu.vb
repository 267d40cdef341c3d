''' <summary>The system menu (restore, minimise, maximise, close) of a borderless form; a choice raises SystemEvent
''' with its system command.</summary>
Public Class WindowMenu
    Public Event SystemEvent As WindowMenuEventHandler

    Private Const SC_RESTORE As Integer = &HF120, SC_MINIMIZE As Integer = &HF020, SC_MAXIMIZE As Integer = &HF030, SC_CLOSE As Integer = &HF060
    Private ReadOnly _form As Form
    Private ReadOnly _menu As New ContextMenuStrip

    Public Sub New(ByVal form As Form)
        _form = form
        For Each item In {New KeyValuePair(Of String, Integer)("Restore", SC_RESTORE), New KeyValuePair(Of String, Integer)("Minimize", SC_MINIMIZE),
                          New KeyValuePair(Of String, Integer)("Maximize", SC_MAXIMIZE), New KeyValuePair(Of String, Integer)("Close", SC_CLOSE)}
            Dim cmd = item.Value
            _menu.Items.Add(item.Key, Nothing, Sub() RaiseEvent SystemEvent(Me, New WindowMenuEventArgs(cmd)))
        Next
    End Sub

    Public Sub Show(ByVal control As Control, ByVal pos As Point)
        _menu.Items(0).Enabled = _form.WindowState <> FormWindowState.Normal
        _menu.Items(1).Enabled = _form.WindowState <> FormWindowState.Minimized
        _menu.Items(2).Enabled = _form.WindowState <> FormWindowState.Maximized
        _menu.Show(control, pos)
    End Sub
End Class

Public Class WindowMenuEventArgs
    Inherits EventArgs
    Public ReadOnly SystemCommand As Integer
    Public Sub New(ByVal command As Integer)
        SystemCommand = command
    End Sub
End Class
