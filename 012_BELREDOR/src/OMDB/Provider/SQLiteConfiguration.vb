Imports System.Data.Entity
Imports System.Data.Entity.Core.Common
Imports System.Data.SQLite
Imports System.Data.SQLite.EF6

Namespace OMDB.Provider
    ''' <summary>
    ''' Registers System.Data.SQLite as the Entity Framework provider in code, so the program needs
    ''' no provider entries in its config file. EF6 finds it beside OMEntities in this assembly.
    ''' </summary>
    Public Class SQLiteConfiguration
        Inherits DbConfiguration

        Public Sub New()
            SetProviderFactory("System.Data.SQLite", SQLiteFactory.Instance)
            SetProviderFactory("System.Data.SQLite.EF6", SQLiteProviderFactory.Instance)
            SetProviderServices("System.Data.SQLite", CType(SQLiteProviderFactory.Instance.GetService(GetType(DbProviderServices)), DbProviderServices))
        End Sub
    End Class
End Namespace
