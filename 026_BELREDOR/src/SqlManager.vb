' Schema upgrade list for an existing database. GetSqlChanges builds an ordered list of column
' additions and table creations. ExecuteSqlChanges walks that list and runs each statement only
' when INFORMATION_SCHEMA shows the target column or table is absent. Because every step checks
' first, the whole list can run on every startup, skipping steps already applied. No transaction
' wraps the run, so a failing statement stops the loop; earlier changes stay in place and the next
' run skips them.
Imports System.Data.Entity
Imports BELREDOR.CALTANIA.DTO

Public Class SqlManager
    ''' <summary>
    ''' List order is execution order: a column addition for a table created here must come after
    ''' that table's CreateTable entry.
    ''' </summary>
    Public Shared Function GetSqlChanges() As List(Of NewSqlChanges)
        Dim listChanges = New List(Of NewSqlChanges)
        ' New columns are nullable so the ALTER succeeds on tables that already hold rows; those
        ' rows receive NULL.
        listChanges.Add(New NewSqlChanges With {
                        .TableName = "om_user_master",
                        .ColumnName = "hideoffline",
                        .Sql = "ALTER TABLE om_user_master add hideoffline bit null",
                        .SqlType = SQLType.AddColumn
                        })
        listChanges.Add(New NewSqlChanges With {
                .TableName = "om_group_master",
                .ColumnName = "hideoffline",
                .Sql = "ALTER TABLE om_group_master add hideoffline bit null",
                .SqlType = SQLType.AddColumn
                })
        listChanges.Add(New NewSqlChanges With {
                      .TableName = "om_user_master",
                      .ColumnName = "cluster_linkserver_id",
                      .Sql = "ALTER TABLE om_user_master add cluster_linkserver_id int null",
                      .SqlType = SQLType.AddColumn
                      })
        listChanges.Add(New NewSqlChanges With {
          .TableName = "om_user_master",
          .ColumnName = "cluster_user_id",
          .Sql = "ALTER TABLE om_user_master add cluster_user_id int null",
          .SqlType = SQLType.AddColumn
                      })
        listChanges.Add(New NewSqlChanges With {
          .TableName = "om_user_master",
          .ColumnName = "cluster_display_name",
          .Sql = "ALTER TABLE om_user_master add cluster_display_name nvarchar(50) null",
          .SqlType = SQLType.AddColumn
                      })
        listChanges.Add(New NewSqlChanges With {
           .TableName = "om_user_master",
           .ColumnName = "cluster_group_name",
           .Sql = "ALTER TABLE om_user_master add cluster_group_name nvarchar(100) null",
           .SqlType = SQLType.AddColumn
                      })

        listChanges.Add(New NewSqlChanges With {
          .TableName = "om_user_master",
          .ColumnName = "cluster_user",
          .Sql = "ALTER TABLE om_user_master add cluster_user bit null",
          .SqlType = SQLType.AddColumn
                      })

        Dim Sql = "CREATE TABLE [om_cluster_linkserver] ( cluster_linkserver_id INT IDENTITY(1, 1) NOT NULL, " _
                 & " linkserver_ip NVARCHAR(100) NOT NULL, unique_identification_name NVARCHAR(100) NOT NULL, " _
                 & " unique_id INT NOT NULL, " _
                 & " last_connected_time DATETIME NULL, " _
                 & " user_type NVARCHAR(1) NULL, " _
                 & " status_message ntext NULL, " _
                 & " available_new_user bit NULL, " _
                 & " login_success bit NULL, " _
                 & " accept_all_users bit NULL " _
                 & " );"
        listChanges.Add(New NewSqlChanges With {
                        .TableName = "om_cluster_linkserver",
                        .Sql = Sql,
                        .SqlType = SQLType.CreateTable
                        })
        Sql = "CREATE TABLE [om_share_user] ( " _
                & " share_user_id INT IDENTITY(1, 1) NOT NULL, " _
                & " cluster_linkserver_id INT NOT NULL, " _
                & " user_id INT NOT NULL, " _
                & " group_id INT NOT NULL, " _
                & " is_accepted BIT NULL " _
                & " );"
        listChanges.Add(New NewSqlChanges With {
                        .TableName = "om_share_user",
                        .Sql = Sql,
                        .SqlType = SQLType.CreateTable
                        })
        ' This definition omits is_accept; the AddColumn entry after it adds that column both on
        ' fresh creation and on older copies of the table.
        Sql = "CREATE TABLE [om_cluster_user] ( [cluster_user_id] int IDENTITY(1, 1) NOT NULL," _
                  & " [linkserver_id] int NULL," _
                  & " [user_id] int NOT NULL," _
                  & " [created_date] datetime NULL," _
                  & " [name] nvarchar(50) NOT NULL," _
                  & " [login_name] nvarchar(100) NOT NULL," _
                  & " [password] nvarchar(100) NULL," _
                  & " [mobile_phone] nvarchar(20) NULL," _
                  & " [gender] nvarchar(1) NULL," _
                  & " [group_id] int NULL," _
                  & " [group_name] nvarchar(100) NULL,  " _
                  & " [email] nvarchar(200) NULL," _
                  & " [display_name] nvarchar(50) NULL," _
                  & " [cluster_user] bit NULL," _
                  & " [error_message] nvarchar(500) NULL)"
        listChanges.Add(New NewSqlChanges With {
                        .TableName = "om_cluster_user",
                        .Sql = Sql,
                        .SqlType = SQLType.CreateTable
                        })
        ' Must stay after the om_cluster_user CreateTable entry: if run first, its column check
        ' would report the column absent and the ALTER would hit a missing table.
        listChanges.Add(New NewSqlChanges With {
                     .TableName = "om_cluster_user",
                     .ColumnName = "is_accept",
                     .Sql = "ALTER TABLE om_cluster_user add is_accept bit null",
                     .SqlType = SQLType.AddColumn
                                 })
        Return listChanges
    End Function

    ''' <summary>
    ''' Matches by table name alone, so a same-named table in any schema counts as present.
    ''' </summary>
    Private Shared Function CheckTable(context As DbContext, ByVal tableName As String) As Boolean
        Dim sql = "SELECT Count(*) from INFORMATION_SCHEMA.tables WHERE table_name = {0}"
        ' The {0} placeholder is sent as a query parameter, not spliced into the text; Count(*)
        ' yields one row, and a count of 0 means the table is absent.
        Return context.Database.SqlQuery(Of Integer)(sql, tableName).FirstOrDefault() <> 0
    End Function
    Private Shared Function CheckColumn(context As DbContext, ByVal tableName As String, ByVal columnName As String) As Boolean
        Dim sql = "SELECT Count(*) from INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = {0} and COLUMN_NAME = {1}"
        Return context.Database.SqlQuery(Of Integer)(sql, tableName, columnName).FirstOrDefault() <> 0
    End Function
    Public Shared Sub ExecuteSqlChanges(context As DbContext)
        Dim listChanges = GetSqlChanges()
        Dim tableName = String.Empty
        Dim columnName = String.Empty
        ' Example: on a database lacking hideoffline, the first run executes its ALTER; the next
        ' run counts 1 for that column and skips it.
        For Each sqlChange In listChanges
            Select Case sqlChange.SqlType
                Case SQLType.AddColumn
                    If CheckColumn(context, sqlChange.TableName, sqlChange.ColumnName) = False Then
                        context.Database.ExecuteSqlCommand(sqlChange.Sql)
                    End If
                Case SQLType.CreateTable
                    ' Only existence is checked, so a table that exists with different columns is
                    ' left unchanged.
                    If CheckTable(context, sqlChange.TableName) = False Then
                        context.Database.ExecuteSqlCommand(sqlChange.Sql)
                    End If
                Case SQLType.Other
            End Select
        Next
    End Sub

End Class
''' <summary>
''' One upgrade step: ColumnName is used only for AddColumn, and TableName is the object the
''' existence check looks up.
''' </summary>
Public Class NewSqlChanges
    Public TableName As String
    Public ColumnName As String
    Public Sql As String
    Public Version As Integer
    Public SqlType As SQLType
End Class

''' <summary>
''' Selects which existence check ExecuteSqlChanges runs before a step's SQL.
''' </summary>
Public Enum SQLType
    CreateTable
    AddColumn
    Other
End Enum
