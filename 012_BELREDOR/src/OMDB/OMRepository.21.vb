' Declares two parameterless delegate types, with no return value, for repository event handlers.
Imports System.Data.Entity
Imports System.Data.SQLite
Imports BELREDOR.OMDB.Entity
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.OMDB.Model

Namespace OMDB
    Partial Public Class OMRepository

#Region " 事件 "
        ''' <summary>
        ''' A handler gets no arguments, so the call signals only that something happened and
        ''' carries no data.
        ''' </summary>
        Public Delegate Sub OnClearSyncMessageIDEventHandler()
        Public Delegate Sub OnModifyMachineConfigEventHandler()
#End Region

    End Class
End Namespace
