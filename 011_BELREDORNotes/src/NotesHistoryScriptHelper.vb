' Exposes a COM-visible object, demanding full trust, that forwards close and restore-revision
' calls to the NotesHistory given at construction.
Option Strict On
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports System.Security

<ComVisible(True), _
    PermissionSet(SecurityAction.Demand, Name:="FullTrust")> _
Public NotInheritable Class NotesHistoryScriptHelper

    Friend WithEvents sfdMoveFile As SaveFileDialog
    Dim _notesHistory As NotesHistory

    ''' <summary>
    ''' Nothing is checked here, so passing Nothing makes both later calls throw
    ''' NullReferenceException.
    ''' </summary>
    Sub New(ByVal nHistory As NotesHistory)
        _notesHistory = nHistory
    End Sub

    Public Sub CloseHistory()
        _notesHistory.Close()
    End Sub

    ''' <summary>
    ''' Both strings pass through unchanged.
    ''' </summary>
    Public Sub RestoreRevision(ByVal subject As String, ByVal description As String)
        _notesHistory.RestoreRevision(subject, description)
    End Sub

End Class
