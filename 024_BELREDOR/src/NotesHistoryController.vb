Imports System.Web.Http
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.ValvaTec

''' <summary>
''' To provide notes history access.
''' </summary>
<System.Reflection.Obfuscation(Feature:="renaming", Exclude:=True)>
Public Class NotesHistoryController
    Inherits ApiController

    ''' <summary>
    ''' Get Notes History
    ''' </summary>
    ''' <param name="userid">UserID</param>
    ''' <param name="messageid">MessageID</param>
    ''' <returns>A list of notes, allow null</returns>
    <HttpGet>
    Public Function GetNotesHistory(userid As Integer, messageid As String) As Object
        Try
            Dim notesBackup As List(Of NotesBackup) = gLS.GetNotesBackup(userid, messageid)
            Return New NotesHistoryResponse With {
                .Notes = notesBackup
            }
        Catch ex As Exception
            Func.AppendFile("*** Error in NotesHistoryController-GetValue: ", ex)
        End Try
    End Function
End Class
