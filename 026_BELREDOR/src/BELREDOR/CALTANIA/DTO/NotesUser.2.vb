Namespace BELREDOR.CALTANIA.DTO
''' <summary>
''' The employee number 024 sends with a reminder's users (BuiltInTask.ConvertReminderUser); nothing stores one yet, so it stays empty.
''' </summary>
Partial Public Class NotesUser
    Public Property EmployeeNo As String = String.Empty
End Class
End Namespace
