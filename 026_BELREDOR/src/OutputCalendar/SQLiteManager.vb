' Produces the SQLite schema for the task, project, workflow, leave-approver and calendar tables
' as an ordered list of NewSqlChanges records. It also supplies SQLite versions of the table,
' index and column checks that SqlManager declares. Each record carries a table name, an optional
' column name, the SQL text and a SQLType of CreateTable, AddColumn or Update. OTDatabase creates
' an instance in its constructor and passes itself to ExecuteSqlChanges. The checks query or
' change the database through the OTDatabase they are given.
Imports System.Xml.Linq

Namespace OutputCalendar
Public Class SQLiteManager
    Inherits SqlManager
    ''' <summary>
    ''' Builds a new list on every call, with nothing cached. For each table the CreateTable entry
    ''' comes first. Each added column then gets an AddColumn entry followed at once by an Update
    ''' entry for the same column, because the update names a column the ALTER statement must
    ''' already have added.
    ''' </summary>
    Public Overrides Function GetSqlChanges() As List(Of NewSqlChanges)
        Dim lstSQLChanges As New List(Of NewSqlChanges)

        Dim sql As String
        ' A CDATA section inside an XML literal lets a multi-line CREATE statement be written as
        ' it is. x.Value returns that text, including the surrounding line breaks and indentation,
        ' which SQLite ignores.
        Dim x = New XElement("sql",
        <![CDATA[
                CREATE TABLE [om_task_user] (
                  [om_user_id] Integer NULL
                )
            ]]>)
        sql = x.Value
        ' om_task_user, om_task_settings and om_ot_user_map have no declared primary key, so their
        ' rows are identified only by SQLite's implicit rowid.
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_task_user", .Sql = sql, .SqlType = SQLType.CreateTable})

        ' SQLite does not enforce lengths such as nvarchar(100). Such a column gets TEXT affinity
        ' and still accepts longer strings.
        x = New XElement("sql",
        <![CDATA[
                CREATE TABLE [om_task_settings] (
                  [type] nvarchar(100) NULL,
                  [value] NTEXT NULL
                )
            ]]>)
        sql = x.Value
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_task_settings", .Sql = sql, .SqlType = SQLType.CreateTable})

        x = New XElement("sql",
        <![CDATA[
                CREATE TABLE [om_ot_user_map] (
                  [om_user_id] Integer NULL,
                  [ot_user_id] Integer NULL,
                  [token] nvarchar(200) NULL
                )
            ]]>)
        sql = x.Value
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_ot_user_map", .Sql = sql, .SqlType = SQLType.CreateTable})

        x = New XElement("sql",
        <![CDATA[
                CREATE TABLE [om_deleted_task] (
                  [om_user_id] Integer NULL,
                  [task_id] Integer NULL,
                  [deleted_date] DATETIME,
                  [type] nvarchar(50) NULL
                )
            ]]>)
        sql = x.Value
        ' The CREATE script already contains type. The AddColumn and Update pair below is for an
        ' om_deleted_task table that lacks that column.
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_deleted_task", .Sql = sql, .SqlType = SQLType.CreateTable})
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_deleted_task", .ColumnName = "type", .Sql = "ALTER TABLE om_deleted_task add type nvarchar(50) null", .SqlType = SQLType.AddColumn})
        ' Only rows where type is null are touched, so running the update again after the first
        ' fill changes nothing. Existing rows get an empty string instead of null.
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_deleted_task", .ColumnName = "type", .Sql = "update om_deleted_task set type='' where type is null", .SqlType = SQLType.Update})


        ' INTEGER PRIMARY KEY AUTOINCREMENT makes project_id an alias of the rowid. SQLite never
        ' reuses an id, even after the row holding the largest id is deleted.
        x = New XElement("sql",
        <![CDATA[
            CREATE TABLE [om_project] (
              [project_id] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL, 
              [project_name] nvarchar(100),
              [bg_color] NVARCHAR(7),
              [modified_date] DATETIME,
              [source] nvarchar(2)
            )
            ]]>)
        sql = x.Value
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_project", .Sql = sql, .SqlType = SQLType.CreateTable})

        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_project", .ColumnName = "source", .Sql = "ALTER TABLE om_project add source nvarchar(2) null", .SqlType = SQLType.AddColumn})
        ' This is the same backfill pattern used throughout the list: an empty string for text
        ' columns and 0 for numeric and boolean ones, always limited to rows that are still null.
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_project", .ColumnName = "source", .Sql = "update om_project set source='' where source is null", .SqlType = SQLType.Update})

        ' Columns declared BOOLEAN get numeric affinity in SQLite, so is_closed, is_workflow and
        ' similar columns hold integers. That is why the is_workflow backfill below writes 0.
        x = New XElement("sql",
        <![CDATA[
            CREATE TABLE [om_project_task] ( 
              [task_id] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL, 
              [entity_id] INTEGER,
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
              [repeat] nvarchar(3),
              [sort_order] INTEGER,
							[source] nvarchar(2),
              [attachment_files] TEXT,
              [originated_by] INTEGER,
              [notify_message] TEXT,
              [is_workflow] BOOLEAN,
              [message_id] nvarchar(50)
             )
            ]]>)
        sql = x.Value
        ' Every column the pairs below add already appears in the CREATE script above. On a table
        ' built from that script, the ALTER statements therefore name columns that already exist.
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_project_task", .Sql = sql, .SqlType = SQLType.CreateTable})
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_project_task", .ColumnName = "sort_order", .Sql = "ALTER TABLE om_project_task add sort_order INTEGER null", .SqlType = SQLType.AddColumn})
        ' Unlike the other backfills, sort_order is copied from task_id, so rows without an order
        ' sort by id. For example, task 12 gets sort_order 12.
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_project_task", .ColumnName = "sort_order", .Sql = "update om_project_task set sort_order=task_id where sort_order is null", .SqlType = SQLType.Update})

        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_project_task", .ColumnName = "source", .Sql = "ALTER TABLE om_project_task add source nvarchar(2) null", .SqlType = SQLType.AddColumn})
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_project_task", .ColumnName = "source", .Sql = "update om_project_task set source='' where source is null", .SqlType = SQLType.Update})
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_project_task", .ColumnName = "attachment_files", .Sql = "ALTER TABLE om_project_task add attachment_files TEXT null", .SqlType = SQLType.AddColumn})
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_project_task", .ColumnName = "attachment_files", .Sql = "update om_project_task set attachment_files='' where attachment_files is null", .SqlType = SQLType.Update})

        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_project_task", .ColumnName = "originated_by", .Sql = "ALTER TABLE om_project_task add originated_by INTEGER null", .SqlType = SQLType.AddColumn})
        ' originated_by is numeric, so its null rows get 0 rather than an empty string.
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_project_task", .ColumnName = "originated_by", .Sql = "update om_project_task set originated_by=0 where originated_by is null", .SqlType = SQLType.Update})
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_project_task", .ColumnName = "notify_message", .Sql = "ALTER TABLE om_project_task add notify_message TEXT null", .SqlType = SQLType.AddColumn})
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_project_task", .ColumnName = "notify_message", .Sql = "update om_project_task set notify_message='' where notify_message is null", .SqlType = SQLType.Update})


        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_project_task", .ColumnName = "is_workflow", .Sql = "ALTER TABLE om_project_task add is_workflow BOOLEAN null", .SqlType = SQLType.AddColumn})
        ' is_workflow is declared BOOLEAN, and its null rows become 0.
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_project_task", .ColumnName = "is_workflow", .Sql = "update om_project_task set is_workflow=0 where is_workflow is null", .SqlType = SQLType.Update})

        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_project_task", .ColumnName = "message_id", .Sql = "ALTER TABLE om_project_task add message_id nvarchar(50) null", .SqlType = SQLType.AddColumn})
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_project_task", .ColumnName = "message_id", .Sql = "update om_project_task set message_id='' where message_id is null", .SqlType = SQLType.Update})


        ' Brackets quote each name as an identifier. This lets key, a word SQLite uses in PRIMARY
        ' KEY, serve as a column name here.
        x = New XElement("sql",
        <![CDATA[
            CREATE TABLE [om_project_task_users] (
              [project_task_user_id] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL, 
              [entity_id] INTEGER, 
              [task_id] INTEGER, 
              [user_id] INTEGER,
              [type] nvarchar(2),
              [key] nvarchar(100),
              [is_new] BOOLEAN,
              [is_active] BOOLEAN,
              [modified_date] DATETIME
              )
            ]]>)
        sql = x.Value
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_project_task_users", .Sql = sql, .SqlType = SQLType.CreateTable})


        x = New XElement("sql",
        <![CDATA[
            CREATE TABLE [om_task_status] (
              [status_id] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL, 
              [status_name] nvarchar(100),
              [text_color] NVARCHAR(7),
              [bg_color] NVARCHAR(7),
              [is_closed] BOOLEAN,
              [system_defined] NVARCHAR(1),
              [modified_date] DATETIME,
              [source] nvarchar(2)
            )
            ]]>)
        sql = x.Value
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_task_status", .Sql = sql, .SqlType = SQLType.CreateTable})

        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_task_status", .ColumnName = "source", .Sql = "ALTER TABLE om_task_status add source nvarchar(2) null", .SqlType = SQLType.AddColumn})
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_task_status", .ColumnName = "source", .Sql = "update om_task_status set source='' where source is null", .SqlType = SQLType.Update})


        x = New XElement("sql",
        <![CDATA[
            CREATE TABLE [om_leave_approver] (
              [approver_id] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL, 
              [user_id] INTEGER,
              [users] TEXT,
              [is_default] BOOLEAN,
              [modified_date] DATETIME,
              [notify_users] TEXT
            )
            ]]>)
        sql = x.Value
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_leave_approver", .Sql = sql, .SqlType = SQLType.CreateTable})
        ' notify_users is already in the CREATE script above. This pair adds it to an
        ' om_leave_approver table that lacks it, then fills its null rows with an empty string.
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_leave_approver", .ColumnName = "notify_users", .Sql = "ALTER TABLE om_leave_approver add notify_users TEXT null", .SqlType = SQLType.AddColumn})
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_leave_approver", .ColumnName = "notify_users", .Sql = "update om_leave_approver set notify_users='' where notify_users is null", .SqlType = SQLType.Update})

        ' This is the table OMUserCalendar reads and writes. It has no AddColumn entries, so its
        ' columns come only from this script, and nothing in the schema stops one user_id from
        ' having several rows.
        x = New XElement("sql",
        <![CDATA[
            CREATE TABLE [om_user_calendar] (
              [calendar_id] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL,
              [user_id] INTEGER,
              [value] TEXT,
              [modified_date] DATETIME
            )
            ]]>)
        sql = x.Value
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_user_calendar", .Sql = sql, .SqlType = SQLType.CreateTable})

        x = New XElement("sql",
        <![CDATA[
            CREATE TABLE [om_workflow] ( 
              [workflow_id] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL, 
              [workflow_name] nvarchar(255), 
              [description] TEXT,
              [condition_type] nvarchar(50),
              [condition_message] TEXT,
              [when_type] nvarchar(50),
              [action_type] nvarchar(50),
              [action_message] TEXT,
              [start_date] DATETIME,
              [repeat] nvarchar(3),
              [is_active] BOOLEAN,
              [created_by] INTEGER,
              [created_date] DATETIME,
              [modified_by] INTEGER,
              [modified_date] DATETIME,
              [error_message] TEXT,
              [message_id] nvarchar(50),
              [repeat_date] DATETIME,
              [repeat_balance] INTEGER
             )
            ]]>)
        sql = x.Value
        ' Each of the six pairs below names a column that also appears in this CREATE script.
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_workflow", .Sql = sql, .SqlType = SQLType.CreateTable})

        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_workflow", .ColumnName = "condition_type", .Sql = "ALTER TABLE om_workflow add condition_type nvarchar(50) null", .SqlType = SQLType.AddColumn})
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_workflow", .ColumnName = "condition_type", .Sql = "update om_workflow set condition_type='' where condition_type is null", .SqlType = SQLType.Update})

        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_workflow", .ColumnName = "condition_message", .Sql = "ALTER TABLE om_workflow add condition_message TEXT null", .SqlType = SQLType.AddColumn})
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_workflow", .ColumnName = "condition_message", .Sql = "update om_workflow set condition_message='' where condition_message is null", .SqlType = SQLType.Update})

        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_workflow", .ColumnName = "error_message", .Sql = "ALTER TABLE om_workflow add error_message TEXT null", .SqlType = SQLType.AddColumn})
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_workflow", .ColumnName = "error_message", .Sql = "update om_workflow set error_message='' where error_message is null", .SqlType = SQLType.Update})

        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_workflow", .ColumnName = "message_id", .Sql = "ALTER TABLE om_workflow add message_id nvarchar(50) null", .SqlType = SQLType.AddColumn})
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_workflow", .ColumnName = "message_id", .Sql = "update om_workflow set message_id='' where message_id is null", .SqlType = SQLType.Update})


        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_workflow", .ColumnName = "repeat_date", .Sql = "ALTER TABLE om_workflow add repeat_date DATETIME null", .SqlType = SQLType.AddColumn})
        ' repeat_date is filled with the fixed date literal written in the statement, not with the
        ' current time, so every backfilled row gets the same value.
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_workflow", .ColumnName = "repeat_date", .Sql = "update om_workflow set repeat_date='1900-01-01' where repeat_date is null", .SqlType = SQLType.Update})

        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_workflow", .ColumnName = "repeat_balance", .Sql = "ALTER TABLE om_workflow add repeat_balance INTEGER null", .SqlType = SQLType.AddColumn})
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_workflow", .ColumnName = "repeat_balance", .Sql = "update om_workflow set repeat_balance=0 where repeat_balance is null", .SqlType = SQLType.Update})

        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_workflow", .ColumnName = "action_message", .Sql = "ALTER TABLE om_workflow add action_message TEXT null", .SqlType = SQLType.AddColumn})
        lstSQLChanges.Add(New NewSqlChanges With {.TableName = "om_workflow", .ColumnName = "action_message", .Sql = "update om_workflow set action_message='' where action_message is null", .SqlType = SQLType.Update})


        ' If the entries are applied in list order, moving an Update above its AddColumn would
        ' make it name a column that may not exist yet.
        Return lstSQLChanges
    End Function

    ''' <summary>
    ''' Counts the sqlite_master entries of type table whose tbl_name equals the given name. SQLite
    ''' compares that text exactly by default, so letter case must match.
    ''' </summary>
    Protected Friend Overrides Function CheckTable(db As OTDatabase, tableName As String) As Boolean
        Try
            Dim strSql As String
            strSql = String.Format("SELECT count(*) from sqlite_master where type = 'table' and tbl_name= '{0}'", tableName)
            Return db.ExecuteScalar(strSql, DataType.integer) > 0
        Catch ex As Exception
            ' On any error the stack trace goes to the debug output and control falls off the end
            ' of the function. In VB that returns False, so a failed check reads as a missing
            ' table.
            Debug.Print(ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same sqlite_master lookup narrowed to index entries matching both the table name
    ''' and the index name. Unlike CheckTable, errors here propagate to the caller.
    ''' </summary>
    Protected Friend Overrides Function CheckIndex(db As OTDatabase, tableName As String, indexName As String) As Boolean
        Dim strSql As String
        strSql = String.Format("SELECT count(*) from sqlite_master where type = 'index' and tbl_name= '{0}' and name ='{1}'", tableName, indexName)
        Return db.ExecuteScalar(strSql, DataType.integer) > 0
    End Function

    ''' <summary>
    ''' tableName and columnName are not used. The method runs sqlQuery exactly as given and reports
    ''' the column as present whatever the outcome.
    ''' </summary>
    Protected Friend Overrides Function CheckColumn(db As OTDatabase, tableName As String, columnName As String, sqlQuery As String) As Boolean
        Try

            Dim strsql = sqlQuery
            ' An ALTER TABLE add for a column that already exists makes SQLite raise a duplicate
            ' column error, and the empty Catch discards it.
            db.Execute(strsql)
        Catch ex As Exception

        End Try

        ' Reached on every path, so callers always get True.
        Return True
    End Function
End Class
End Namespace
