Imports System.Data.Entity
Imports BELREDOR.OMDB.Entity

Namespace OMDB.Provider

    ''' <summary>
    ''' [Install] 安裝
    ''' </summary>
    Public Class InstallService


        Public Sub New()

        End Sub

        ''' <summary>
        ''' 載入 DBProvider
        ''' </summary>
        Public Sub Initialize()
            '設置 Provider
            Database.DefaultConnectionFactory = New SQLiteConnectionFactory
            '設置資料庫 Schema, 檢查 Table 不存在時 建立
            Database.SetInitializer(Of OMEntities)(New SQLiteCreateTablesIfNotExist(Of OMEntities))
            ' Initializers apply per context type, so OMLogEntities needs its own registration;
            ' this must run before either context is first used.
            Database.SetInitializer(Of OMLogEntities)(New SQLiteCreateTablesIfNotExist(Of OMLogEntities))

        End Sub

    End Class

End Namespace
