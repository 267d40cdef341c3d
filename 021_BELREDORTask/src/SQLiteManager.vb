Imports System.Data.SqlClient
Imports System.Xml.Linq

''' <summary>
''' Supplies the SQLite side of the schema upgrade: the ordered list of table, column and data
''' changes, plus the existence checks. Each check runs as SQL through the OTDatabase it is given.
''' </summary>
Public Class SQLiteManager
    Inherits SqlManager

    ''' <summary>
    ''' Builds a fresh list on each call, in the order the changes are added: each table's CREATE
    ''' comes before any ALTER on it, and a new column is added before the updates that fill it.
    ''' </summary>
    Public Overrides Function GetSqlChanges() As List(Of NewSqlChanges)

        Dim allSqlChanges As New List(Of NewSqlChanges)

        'om project fields
        '----------------------------------------------------
        Dim projectTableSql = New XElement("sql")
        ' The statement is added as a text node and read back through Value, which returns the
        ' multi-line literal with its whitespace intact. There is no key constraint, so project_id
        ' can repeat. SQLite treats lengths such as NVARCHAR(2) as type names only and does not
        ' enforce them.
        projectTableSql.Add("
            CREATE TABLE [om_project] (
              [project_id] INTEGER NOT NULL, 
              [project_name] nvarchar(100),
              [bg_color] NVARCHAR(7),
              [modified_date] DATETIME,
              [source] NVARCHAR(2)
            )
            ")

        Dim projectTableSql2 = projectTableSql.Value
        allSqlChanges.Add(New NewSqlChanges() With _
                          {
                            .TableName = "om_project",
                            .Sql = projectTableSql2,
                            .SqlType = SQLType.CreateTable
                          })
        'om project task fields
        '----------------------------------------------------
        Dim taskSql = New XElement("sql")

        ' task_id is the local autoincrement key, kept apart from server_task_id. sort_order is
        ' already part of this CREATE, so a table made from it has the column from the start.
        taskSql.Add("
            CREATE TABLE [om_project_task] ( 
              [task_id] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL,
              [server_task_id] INTEGER,
              [project_id] INTEGER, 
              [task_type_id] INTEGER, 
              [task_number] INTEGER, 
              [task_name] nvarchar(255), 
              [chatroom_key] nvarchar(100),
              [groupchat_key] nvarchar(100),
              [description] TEXT, 
              [duration] INTEGER, 
              [task_status_id] INTEGER, 
              [task_status] nvarchar(1),
              [start_date] DATETIME,
              [finish_date] DATETIME,
              [estimated_hours] FLOAT,
              [is_closed] BOOLEAN,
              [parent_task_id] INTEGER,
              [percentage_complete] INTEGER,
              [notes] TEXT,
              [worked_hours] FLOAT,
              [is_parent] BOOLEAN,
              [has_comments] BOOLEAN,
              [has_attachments] BOOLEAN,
              [created_by] INTEGER,
              [created_date] DATETIME,
              [modified_by] INTEGER,
              [modified_date] DATETIME,
              [task_priority] INTEGER,
              [assignee_id] INTEGER,
              [assignee_name] nvarchar(100),
              [map_assignee_id] INTEGER,
              [repeat] nvarchar(3),
              [is_new] BOOLEAN,
              [source] NVARCHAR(2),
              [sort_order] INTEGER
             )
            ")

        Dim taskSql2 = taskSql.Value
        ' Right after this CREATE comes an ALTER that adds sort_order as a nullable column for
        ' task tables created without it. The two updates below then fill it.
        allSqlChanges.Add(New NewSqlChanges() With _
                          {
                            .TableName = "om_project_task",
                            .Sql = taskSql2,
                            .SqlType = SQLType.CreateTable
                          })

        ' add column sort_order
        allSqlChanges.Add(New NewSqlChanges() With _
                  {
                    .TableName = "om_project_task",
                    .ColumnName = "sort_order",
                    .Sql = "ALTER TABLE om_project_task add sort_order INTEGER null",
                    .SqlType = SQLType.AddColumn
                  })

        ' Runs after that ALTER, so the column exists by then. Rows with an empty source take
        ' their server_task_id as the order; for example, server_task_id 42 gets sort_order 42.
        ' The "is null" filter leaves rows that already have an order untouched, so running it
        ' again changes nothing.
        allSqlChanges.Add(New NewSqlChanges() With _
                          {
                            .TableName = "om_project_task",
                            .ColumnName = "sort_order",
                            .Sql = "update om_project_task set sort_order=server_task_id where sort_order is null and source=''",
                            .SqlType = SQLType.Update
                          })

        ' Rows with source 'ot' get 0 instead. Rows with any other source keep a NULL sort_order.
        allSqlChanges.Add(New NewSqlChanges() With _
                                  {
                                    .TableName = "om_project_task",
                                    .ColumnName = "sort_order",
                                    .Sql = "update om_project_task set sort_order=0 where sort_order is null and source='ot'",
                                    .SqlType = SQLType.Update
                                  })

        'om project task users
        '----------------------------------------------------
        Dim taskUserSql = New XElement("sql")
        ' Rows refer to tasks by server_task_id rather than by the local task_id key.
        taskUserSql.Add("
            CREATE TABLE [om_project_task_users] (
              [project_task_user_id] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL, 
              [server_task_id] INTEGER, 
              [user_id] INTEGER,
              [type] nvarchar(2),
              [key] nvarchar(100),
              [is_active] BOOLEAN,
              [source] NVARCHAR(2)
              )
            ")

        Dim taskUserSql2 = taskUserSql.Value
        allSqlChanges.Add(New NewSqlChanges() With _
                          {
                            .TableName = "om_project_task_users",
                            .Sql = taskUserSql2,
                            .SqlType = SQLType.CreateTable
                          })


        '-----------------------------
        Dim settingsSql = New XElement("sql")

        ' A loose type/value store with no key constraint, so the same type can appear in more
        ' than one row.
        settingsSql.Add("
                CREATE TABLE [om_task_settings] (
                  [type] nvarchar(100) NULL,
                  [value] NTEXT NULL
                )
            ")

        Dim settingsSql2 = settingsSql.Value
        allSqlChanges.Add(New NewSqlChanges() With _
                          {
                            .TableName = "om_task_settings",
                            .Sql = settingsSql2,
                            .SqlType = SQLType.CreateTable
                          })

        'om project status fields
        '----------------------------------------------------
        Dim taskStatusSql = New XElement("sql")
        taskStatusSql.Add("
            CREATE TABLE [om_task_status] (
              [status_id] INTEGER NOT NULL, 
              [status_name] nvarchar(100),
              [text_color] NVARCHAR(7),
              [bg_color] NVARCHAR(7),
              [is_closed] BOOLEAN,
              [system_defined] NVARCHAR(1),
              [modified_date] DATETIME,
              [source] NVARCHAR(2)
            )
            ")
        ' projectTableSql2 is reused to hold this statement and the next one. Strings are
        ' immutable and each Add captures the current value, so reusing the variable leaves
        ' earlier entries as they were.
        projectTableSql2 = taskStatusSql.Value
        allSqlChanges.Add(New NewSqlChanges() With _
                          {
                            .TableName = "om_task_status",
                            .Sql = projectTableSql2,
                            .SqlType = SQLType.CreateTable
                          })

        'om task type fields
        '----------------------------------------------------
        Dim taskTypeSql = New XElement("sql")
        ' Unlike the other tables, this one has no source column.
        taskTypeSql.Add("
            CREATE TABLE [om_task_type] (
              [task_type_id] INTEGER NOT NULL, 
              [task_type_name] nvarchar(100),
              [modified_date] DATETIME
            )
            ")
        projectTableSql2 = taskTypeSql.Value
        allSqlChanges.Add(New NewSqlChanges() With _
                          {
                            .TableName = "om_task_type",
                            .Sql = projectTableSql2,
                            .SqlType = SQLType.CreateTable
                          })

        Return allSqlChanges
    End Function
    ''' <summary>
    ''' Counts sqlite_master rows of type 'table' with this name. The name is quote-escaped through
    ''' DbCommon.ToSQL before it is spliced into the query, and any error is rethrown unchanged.
    ''' </summary>
    Protected Friend Overrides Function CheckTable(db As OTDatabase, tableName As String) As Boolean
        Try
            Dim checkSql As String = String.Format("SELECT count(*) from sqlite_master where type = 'table' and tbl_name= '{0}'", DbCommon.ToSQL(tableName))
            ' ExecuteScalar returns Object, so the comparison with 0 is late-bound on the boxed
            ' Int32 count.
            Return db.ExecuteScalar(checkSql, DataType.integer) > 0
        Catch ex As Exception
            Throw

        End Try
    End Function

    Protected Friend Overrides Function CheckIndex(db As OTDatabase, tableName As String, indexName As String) As Boolean
        ' The same lookup for an index, matched on both the table name and the index name. An
        ' index row's tbl_name is the table the index belongs to.
        Dim checkSql As String = String.Format("SELECT count(*) from sqlite_master where type = 'index' and tbl_name= '{0}' and name ='{1}'", DbCommon.ToSQL(tableName), DbCommon.ToSQL(indexName))
        Return db.ExecuteScalar(checkSql, DataType.integer) > 0
    End Function

    ''' <summary>
    ''' Does not inspect the schema: it runs sqlQuery, such as the sort_order ALTER, and ignores any
    ''' error, for example a duplicate column when the column already exists. It then returns True
    ''' in every case, and it never reads tableName or columnName.
    ''' </summary>
    Protected Friend Overrides Function CheckColumn(db As OTDatabase, tableName As String, columnName As String, sqlQuery As String) As Boolean
        Try
            db.Execute(sqlQuery)
        Catch ex As Exception

        End Try
        Return True
    End Function
End Class
