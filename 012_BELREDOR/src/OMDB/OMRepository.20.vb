' Saves drive-file renames and AI chat settings through the Entity Framework context OMEntities,
' and runs raw SQLite queries through a small command helper. Each repository method opens its own
' OMEntities on _connectionString and disposes it before returning, so no tracked entity outlives
' a call. The write methods find one row by key with FirstOrDefault, change it and call
' SaveChanges on that same context. The AI chat readers turn om_ai_chat rows into AIChat objects
' inside the query and load them into memory before the context closes. NotesUserDatabase opens a
' fresh SQLiteConnection for each query and passes its command to SQLiteHelper, which returns the
' rows as a DataTable; NoteUser holds one row of such a result.
Imports BELREDOR.OMDB.Model
Imports System.Data.Entity
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.OMDB.Entity
Imports System.Data.SQLite
Imports System.IO

Namespace OMDB
Partial Public Class OMRepository

    ''' <summary>
    ''' Renames a drive file by updating only its database row; no file on disk is moved here. An
    ''' unknown fileKey does nothing.
    ''' </summary>
    Public Sub UpdateDriveFileName(fileKey As String, newFileName As String)
        Using db As New OMEntities(_connectionString)
            Dim driveFile As om_drive_files = db.om_drive_files.Where(Function(u) u.file_key = fileKey).FirstOrDefault()
            If driveFile IsNot Nothing Then
                Dim filePath As String
                ' The top folder is the owning user's id when user_id is positive, otherwise the
                ' room_key, so room files and user files get separate trees.
                If driveFile.user_id > 0 Then
                    filePath = CStr(driveFile.user_id)
                Else
                    filePath = driveFile.room_key
                End If
                ' Example: user_id 42, file_key "abc" and newFileName "report.pdf" give
                ' "42\abc\report.pdf" on Windows, with the file key as the middle folder.
                filePath = Path.Combine(filePath, driveFile.file_key, newFileName)
                driveFile.file_name = newFileName
                driveFile.file_path = filePath
                driveFile.last_access_date = Now
                db.Entry(driveFile).State = EntityState.Modified
                db.SaveChanges()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Inserts when no row has chat.AIChatID, otherwise updates that row. A failed lookup is
    ''' passed on to the caller.
    ''' </summary>
    Public Function AddAIChat(chat As AIChat) As Integer
        Using db As New OMEntities(_connectionString)
            Dim aiChat As om_ai_chat = Nothing
            Try
                ' The catch rethrows unchanged, so a failed query reaches the caller. This differs
                ' from UpdateAIChat, which logs the error and returns False.
                aiChat = db.om_ai_chat.Where(Function(g) g.aichat_id = chat.AIChatID).FirstOrDefault()
            Catch ex As Exception
                Throw
            End Try
            ' When inserting, is_active is always True and chat.IsActive is ignored. The update
            ' path copies chat.IsActive and leaves created_date as it was.
            If aiChat Is Nothing Then
                aiChat = New om_ai_chat With {
                    .aichat_name = chat.AIChatName,
                    .server_url = chat.ServerUrl,
                    .api_key = chat.ApiKey,
                    .model_name = chat.ModelName,
                    .system_prompt = chat.SystemPrompt,
                    .max_history_messages = chat.MaxHistoryMessages,
                    .temperature = chat.Temperature,
                    .max_tokens = chat.MaxTokens,
                    .provider_name = chat.ProviderName,
                    .is_active = True,
                    .created_date = Now,
                    .modified_date = Now
                }
                db.AddToom_ai_chat(aiChat)
                db.SaveChanges()
                ' After SaveChanges the key generated by the database is on the entity, and it is
                ' written back so the caller's object now refers to the stored row.
                chat.AIChatID = aiChat.aichat_id
            Else
                aiChat.aichat_name = chat.AIChatName
                aiChat.server_url = chat.ServerUrl
                aiChat.api_key = chat.ApiKey
                aiChat.model_name = chat.ModelName
                aiChat.system_prompt = chat.SystemPrompt
                aiChat.max_history_messages = chat.MaxHistoryMessages
                aiChat.temperature = chat.Temperature
                aiChat.max_tokens = chat.MaxTokens
                aiChat.provider_name = chat.ProviderName
                aiChat.is_active = chat.IsActive
                aiChat.modified_date = Now
                db.Entry(aiChat).State = EntityState.Modified
                db.SaveChanges()
            End If
            ' CInt throws OverflowException if the id is above Integer.MaxValue.
            Return CInt(aiChat.aichat_id)
        End Using
    End Function

    ''' <summary>
    ''' Returns True only when a row with chat.AIChatID exists and saves. A missing row returns
    ''' False, and so does any exception, which is logged first. It never inserts, unlike AddAIChat.
    ''' </summary>
    Public Function UpdateAIChat(chat As AIChat) As Boolean
        Try
            Using db As New OMEntities(_connectionString)
                Dim aiChat As om_ai_chat = db.om_ai_chat.Where(Function(g) g.aichat_id = chat.AIChatID).FirstOrDefault()
                If aiChat IsNot Nothing Then
                    aiChat.aichat_name = chat.AIChatName
                    aiChat.server_url = chat.ServerUrl
                    aiChat.api_key = chat.ApiKey
                    aiChat.model_name = chat.ModelName
                    aiChat.system_prompt = chat.SystemPrompt
                    aiChat.max_history_messages = chat.MaxHistoryMessages
                    aiChat.temperature = chat.Temperature
                    aiChat.max_tokens = chat.MaxTokens
                    aiChat.provider_name = chat.ProviderName
                    aiChat.is_active = chat.IsActive
                    aiChat.modified_date = Now
                    db.Entry(aiChat).State = EntityState.Modified
                    db.SaveChanges()
                    Return True
                End If
            End Using
        Catch ex As Exception
            DebugLog.LogData("UpdateAIChat", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Does nothing for an unknown id. Exceptions from the query or the delete reach the caller.
    ''' </summary>
    Public Sub DeleteAIChat(aichatID As Long)
        Using db As New OMEntities(_connectionString)
            Dim aiChat As om_ai_chat = db.om_ai_chat.Where(Function(u) u.aichat_id = aichatID).FirstOrDefault()
            If aiChat IsNot Nothing Then
                db.om_ai_chat.Remove(aiChat)
                db.SaveChanges()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Returns every row, active or not. The result is an empty list when the table is empty but
    ''' Nothing after a logged failure, so callers must handle both.
    ''' </summary>
    Public Function GetAIChats() As List(Of AIChat)
        Try
            Using db As New OMEntities(_connectionString)
                ' The AIChat mapping is translated into the SQL query, and ToList runs inside the
                ' Using block because the context is disposed when the block ends.
                Return db.om_ai_chat.Select(Function(c) New AIChat With {
                    .AIChatID = c.aichat_id,
                    .AIChatName = c.aichat_name,
                    .ServerUrl = c.server_url,
                    .ApiKey = c.api_key,
                    .ModelName = c.model_name,
                    .SystemPrompt = c.system_prompt,
                    .MaxHistoryMessages = c.max_history_messages,
                    .Temperature = c.temperature,
                    .MaxTokens = c.max_tokens,
                    .ProviderName = c.provider_name,
                    .IsActive = c.is_active,
                    .CreatedDate = c.created_date,
                    .ModifiedDate = c.modified_date
                }).ToList()
            End Using
        Catch ex As Exception
            DebugLog.LogData("GetAIChats", ex)
            Return Nothing
        End Try
    End Function

    Public Function GetAIChat(aichatID As Long) As AIChat
        Try
            Using db As New OMEntities(_connectionString)
                ' Returns Nothing both when no row matches and when the query fails, so a Nothing
                ' result alone cannot tell the two cases apart.
                Return db.om_ai_chat.Where(Function(c) c.aichat_id = aichatID).Select(Function(c) New AIChat With {
                    .AIChatID = c.aichat_id,
                    .AIChatName = c.aichat_name,
                    .ServerUrl = c.server_url,
                    .ApiKey = c.api_key,
                    .ModelName = c.model_name,
                    .SystemPrompt = c.system_prompt,
                    .MaxHistoryMessages = c.max_history_messages,
                    .Temperature = c.temperature,
                    .MaxTokens = c.max_tokens,
                    .ProviderName = c.provider_name,
                    .IsActive = c.is_active,
                    .CreatedDate = c.created_date,
                    .ModifiedDate = c.modified_date
                }).FirstOrDefault()
            End Using
        Catch ex As Exception
            DebugLog.LogData("GetAIChat", ex)
            Return Nothing
        End Try
    End Function

    Public Function GetActiveAIChats() As List(Of AIChat)
        Try
            Using db As New OMEntities(_connectionString)
                ' Same mapping as GetAIChats, but only rows with is_active set are returned,
                ' ordered as the database returns them.
                Return db.om_ai_chat.Where(Function(c) c.is_active = True).Select(Function(c) New AIChat With {
                    .AIChatID = c.aichat_id,
                    .AIChatName = c.aichat_name,
                    .ServerUrl = c.server_url,
                    .ApiKey = c.api_key,
                    .ModelName = c.model_name,
                    .SystemPrompt = c.system_prompt,
                    .MaxHistoryMessages = c.max_history_messages,
                    .Temperature = c.temperature,
                    .MaxTokens = c.max_tokens,
                    .ProviderName = c.provider_name,
                    .IsActive = c.is_active,
                    .CreatedDate = c.created_date,
                    .ModifiedDate = c.modified_date
                }).ToList()
            End Using
        Catch ex As Exception
            DebugLog.LogData("GetActiveAIChats", ex)
            Return Nothing
        End Try
    End Function


#Region "Command Results"

    ''' <summary>
    ''' Wraps a command that the caller creates and owns. The helper never opens, closes or disposes
    ''' it, so the caller must attach a connection first.
    ''' </summary>
    Public Class SQLiteHelper
        Private cmd As SQLiteCommand = Nothing

        Public Sub New(command As SQLiteCommand)
            cmd = command
        End Sub

        ''' <summary>
        ''' Passes an empty parameter list, so sql must be complete with no placeholders.
        ''' </summary>
        Public Function [Select](sql As String) As DataTable
            Return [Select](sql, New List(Of SQLiteParameter)())
        End Function

        ''' <summary>
        ''' A Nothing parameters argument is treated the same as an empty list.
        ''' </summary>
        Public Function [Select](sql As String, parameters As IEnumerable(Of SQLiteParameter)) As DataTable
            cmd.CommandText = sql
            Dim dt As DataTable
            If parameters IsNot Nothing Then
                For Each parameter As SQLiteParameter In parameters
                    cmd.Parameters.Add(parameter)
                Next
            End If
            Dim adapter As New SQLiteDataAdapter(cmd)
            dt = New DataTable()
            ' Fill creates the DataTable's columns from the result set, so its shape follows
            ' whatever columns the SQL selects.
            adapter.Fill(dt)
            Return dt
        End Function

        ''' <summary>Runs a statement (used by the task database OTDatabase).</summary>
        Public Function Execute(sql As String) As Integer
            cmd.CommandText = sql
            Return cmd.ExecuteNonQuery()
        End Function

        ''' <summary>First column of the first row as T; the default of T when there is none.</summary>
        Public Function ExecuteScalar(Of T)(sql As String) As T
            cmd.CommandText = sql
            Dim o As Object = cmd.ExecuteScalar()
            ' A missing row and a database NULL both give the default of T, for example 0 for
            ' Integer.
            If o Is Nothing OrElse IsDBNull(o) Then Return Nothing
            Return CType(o, T)
        End Function
    End Class

    Public Class NotesUserDatabase
        ''' <summary>
        ''' Each call opens and closes its own connection using the enclosing repository's
        ''' _connectionString. Any error from the query is swallowed, so the caller receives Nothing
        ''' rather than an exception.
        ''' </summary>
        Public Function [Select](query As String) As DataTable
            Dim dt As DataTable = Nothing
            Using conn As New SQLiteConnection(_connectionString, True)
                Using cmd As New SQLiteCommand()
                    conn.Open()
                    cmd.Connection = conn
                    Dim helper As New SQLiteHelper(cmd)
                    Try
                        ' The query goes through the no-parameter overload, so query must already
                        ' contain all of its values as SQL text.
                        dt = helper.Select(query)
                    Catch ex As Exception
                    End Try
                    conn.Close()
                    Return dt
                End Using
            End Using
        End Function
    End Class

#Region "Classes for storing command results"
    ''' <summary>
    ''' Holds one note-user row. Role starts as an empty string while Name starts as Nothing, so
    ''' only Role can be used without a null check.
    ''' </summary>
    Public Class NoteUser
        Public Property NoteUserID() As Long
        Public Property NoteID() As Long
        Public Property UserID() As Long
        Public Property Role As String = String.Empty
        Public Property IsActive() As Boolean
        Public Property Name() As String
    End Class
#End Region

#End Region
End Class
End Namespace
