Imports System.Data.Entity
Imports System.Data.Entity.Core.Metadata.Edm
Imports System.Data.Entity.Infrastructure

Namespace BELREDOR.CALTANIA.Provider
    ''' <summary>
    ''' Creates the tables of ServerDbContext's model (its Map classes) that a database lacks, and adds the
    ''' columns an older table lacks; the subclasses give each engine its names and types.
    ''' </summary>
    Public MustInherit Class ModelSchemaManager
        Protected MustOverride Function TypeName(p As EdmProperty) As String
        Protected MustOverride ReadOnly Property IdentityColumn As String
        Protected MustOverride Function TableExists(context As DbContext, table As String) As Boolean
        Protected MustOverride Function ColumnExists(context As DbContext, table As String, column As String) As Boolean

        Protected Shared Function StoreSets(context As DbContext) As IEnumerable(Of EntitySet)
            Dim ws = CType(context, IObjectContextAdapter).ObjectContext.MetadataWorkspace
            Return ws.GetItems(Of EntityContainer)(DataSpace.SSpace).First().BaseEntitySets.OfType(Of EntitySet)().ToList()
        End Function

        Private Function ColumnSql(p As EdmProperty, nullable As Boolean) As String
            Return String.Format("{0} {1} {2}", p.Name, TypeName(p), If(nullable, "NULL", "NOT NULL"))
        End Function

        Public Function CreateTableSql(es As EntitySet) As String
            Dim keys = es.ElementType.KeyProperties
            Dim cols As New List(Of String)
            Dim identity = keys.Count = 1 AndAlso keys(0).StoreGeneratedPattern = StoreGeneratedPattern.Identity
            For Each p In es.ElementType.Properties
                If identity AndAlso p Is keys(0) Then
                    cols.Add(p.Name & " " & IdentityColumn)
                Else
                    cols.Add(ColumnSql(p, p.Nullable))
                End If
            Next
            If Not identity Then cols.Add(String.Format("PRIMARY KEY ({0})", String.Join(", ", keys.Select(Function(k) k.Name))))
            Return String.Format("CREATE TABLE {0} ({1})", es.Table, String.Join(", ", cols))
        End Function

        Public Sub ExecuteSqlChanges(context As DbContext)
            For Each es In StoreSets(context)
                If Not TableExists(context, es.Table) Then
                    context.Database.ExecuteSqlCommand(CreateTableSql(es))
                Else
                    For Each p In es.ElementType.Properties
                        If Not ColumnExists(context, es.Table, p.Name) Then
                            context.Database.ExecuteSqlCommand(String.Format("ALTER TABLE {0} ADD {1}", es.Table, ColumnSql(p, True)))
                        End If
                    Next
                End If
            Next
        End Sub

        ''' <summary>
        ''' The whole create script, one statement per table; the model is read through a context
        ''' over a scratch SQLite file.
        ''' </summary>
        Public Function GetCreateQueries() As String
            Dim scratch = IO.Path.GetTempFileName()
            Try
                Using context As New Entity.ServerDbContext(LSDb.SQLiteConnectionString(scratch))
                    Return String.Join(";" & vbCrLf, StoreSets(context).Select(Function(es) CreateTableSql(es))) & ";"
                End Using
            Finally
                System.Data.SQLite.SQLiteConnection.ClearAllPools()
                IO.File.Delete(scratch)
            End Try
        End Function

        Protected Shared Function Kind(p As EdmProperty) As PrimitiveTypeKind
            Return p.PrimitiveType.PrimitiveTypeKind
        End Function

        Protected Shared Function MaxLength(p As EdmProperty) As Integer
            If p.IsMaxLength OrElse Not p.MaxLength.HasValue Then Return 0
            Return p.MaxLength.Value
        End Function
    End Class

    Public Class SQLiteManager
        Inherits ModelSchemaManager

        Protected Overrides ReadOnly Property IdentityColumn As String = "integer PRIMARY KEY AUTOINCREMENT NOT NULL"

        Protected Overrides Function TypeName(p As EdmProperty) As String
            Select Case Kind(p)
                Case PrimitiveTypeKind.Byte, PrimitiveTypeKind.Int16, PrimitiveTypeKind.Int32, PrimitiveTypeKind.Int64 : Return "integer"
                Case PrimitiveTypeKind.Boolean : Return "bit"
                Case PrimitiveTypeKind.DateTime, PrimitiveTypeKind.DateTimeOffset : Return "datetime"
                Case PrimitiveTypeKind.Decimal : Return "decimal"
                Case PrimitiveTypeKind.Double, PrimitiveTypeKind.Single : Return "real"
                Case PrimitiveTypeKind.Binary : Return "blob"
                Case PrimitiveTypeKind.Guid : Return "uniqueidentifier"
                Case Else : Return If(MaxLength(p) > 0, String.Format("nvarchar({0})", MaxLength(p)), "ntext")
            End Select
        End Function

        Protected Overrides Function TableExists(context As DbContext, table As String) As Boolean
            Return context.Database.SqlQuery(Of Long)("SELECT count(*) FROM sqlite_master WHERE type = 'table' AND name = @p0", table).First() > 0
        End Function

        Protected Overrides Function ColumnExists(context As DbContext, table As String, column As String) As Boolean
            Return context.Database.SqlQuery(Of String)("SELECT name FROM pragma_table_info(@p0)", table).ToList().Contains(column, StringComparer.OrdinalIgnoreCase)
        End Function
    End Class

    Public Class MySQLManager
        Inherits ModelSchemaManager

        Protected Overrides ReadOnly Property IdentityColumn As String = "bigint NOT NULL AUTO_INCREMENT PRIMARY KEY"

        Protected Overrides Function TypeName(p As EdmProperty) As String
            Select Case Kind(p)
                Case PrimitiveTypeKind.Byte, PrimitiveTypeKind.Int16, PrimitiveTypeKind.Int32 : Return "int"
                Case PrimitiveTypeKind.Int64 : Return "bigint"
                Case PrimitiveTypeKind.Boolean : Return "tinyint(1)"
                Case PrimitiveTypeKind.DateTime, PrimitiveTypeKind.DateTimeOffset : Return "datetime"
                Case PrimitiveTypeKind.Decimal : Return "decimal(18,4)"
                Case PrimitiveTypeKind.Double, PrimitiveTypeKind.Single : Return "double"
                Case PrimitiveTypeKind.Binary : Return "longblob"
                Case PrimitiveTypeKind.Guid : Return "char(36)"
                Case Else : Return If(MaxLength(p) > 0, String.Format("varchar({0})", MaxLength(p)), "longtext")
            End Select
        End Function

        Protected Overrides Function TableExists(context As DbContext, table As String) As Boolean
            Return context.Database.SqlQuery(Of Long)("SELECT count(*) FROM information_schema.tables WHERE table_schema = DATABASE() AND table_name = @p0", table).First() > 0
        End Function

        Protected Overrides Function ColumnExists(context As DbContext, table As String, column As String) As Boolean
            Return context.Database.SqlQuery(Of Long)("SELECT count(*) FROM information_schema.columns WHERE table_schema = DATABASE() AND table_name = @p0 AND column_name = @p1", table, column).First() > 0
        End Function
    End Class

    Public Class SqlServerManager
        Inherits ModelSchemaManager

        Protected Overrides ReadOnly Property IdentityColumn As String = "bigint IDENTITY(1, 1) NOT NULL PRIMARY KEY"

        Protected Overrides Function TypeName(p As EdmProperty) As String
            Select Case Kind(p)
                Case PrimitiveTypeKind.Byte, PrimitiveTypeKind.Int16, PrimitiveTypeKind.Int32 : Return "int"
                Case PrimitiveTypeKind.Int64 : Return "bigint"
                Case PrimitiveTypeKind.Boolean : Return "bit"
                Case PrimitiveTypeKind.DateTime, PrimitiveTypeKind.DateTimeOffset : Return "datetime"
                Case PrimitiveTypeKind.Decimal : Return "decimal(18,4)"
                Case PrimitiveTypeKind.Double, PrimitiveTypeKind.Single : Return "float"
                Case PrimitiveTypeKind.Binary : Return "varbinary(max)"
                Case PrimitiveTypeKind.Guid : Return "uniqueidentifier"
                Case Else : Return If(MaxLength(p) > 0, String.Format("nvarchar({0})", MaxLength(p)), "nvarchar(max)")
            End Select
        End Function

        Protected Overrides Function TableExists(context As DbContext, table As String) As Boolean
            Return context.Database.SqlQuery(Of Integer)("SELECT count(*) FROM INFORMATION_SCHEMA.tables WHERE table_name = @p0", table).First() > 0
        End Function

        Protected Overrides Function ColumnExists(context As DbContext, table As String, column As String) As Boolean
            Return context.Database.SqlQuery(Of Integer)("SELECT count(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE table_name = @p0 AND column_name = @p1", table, column).First() > 0
        End Function
    End Class

    ''' <summary>
    ''' The SQLite connection Entity Framework makes from a plain connection string.
    ''' </summary>
    Public Class SQLiteConnectionFactory
        Implements IDbConnectionFactory
        Public Function CreateConnection(nameOrConnectionString As String) As System.Data.Common.DbConnection Implements IDbConnectionFactory.CreateConnection
            Return New System.Data.SQLite.SQLiteConnection(nameOrConnectionString)
        End Function
    End Class

    ''' <summary>
    ''' Registers System.Data.SQLite as the Entity Framework provider in code (as 012 does), so the
    ''' server needs no provider entries in its config file; a plain connection string opens SQLite
    ''' (database type D, the default).
    ''' </summary>
    Public Class SQLiteConfiguration
        Inherits DbConfiguration
        Public Sub New()
            SetProviderFactory("System.Data.SQLite", System.Data.SQLite.SQLiteFactory.Instance)
            SetProviderFactory("System.Data.SQLite.EF6", System.Data.SQLite.EF6.SQLiteProviderFactory.Instance)
            SetProviderServices("System.Data.SQLite", CType(System.Data.SQLite.EF6.SQLiteProviderFactory.Instance.GetService(GetType(System.Data.Entity.Core.Common.DbProviderServices)), System.Data.Entity.Core.Common.DbProviderServices))
            SetDefaultConnectionFactory(New SQLiteConnectionFactory())
        End Sub
    End Class
End Namespace

Namespace BELREDOR.CALTANIA.DTO
    ''' <summary>
    ''' SQL Server initializer: creates the missing tables of the model (the tables the caller
    ''' lists are among them) and their missing columns, then runs SqlManager's changes.
    ''' </summary>
    Public Class CreateTablesIfNotExist(Of TContext As DbContext)
        Implements IDatabaseInitializer(Of TContext)
        Public Sub New(tableNames As String())
        End Sub
        Public Sub InitializeDatabase(context As TContext) Implements IDatabaseInitializer(Of TContext).InitializeDatabase
            Call New Provider.SqlServerManager().ExecuteSqlChanges(context)
            SqlManager.ExecuteSqlChanges(context)
        End Sub
    End Class
End Namespace
