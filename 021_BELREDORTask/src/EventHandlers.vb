''' <summary>
''' Raises a shared task-status event, logging any handler exception rather than letting it
''' propagate.
''' </summary>
Public Class EventHandlers

    Public Shared Event UpdateTaskStatus()


    Public Shared Sub RaiseUpdateTaskStatus()
        Try
            RaiseEvent UpdateTaskStatus()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

    End Sub


End Class
