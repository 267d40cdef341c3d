' This part of the repository covers chat-room membership lookups and deletions, escape-message
' storage, raw SQL execution, a shared in-memory settings cache and drive-file loading. Most data
' methods open their own OMEntities context on _connectionString and dispose it before returning,
' so no tracked entity outlives a call. The two chat-room loaders instead pass one context to the
' helper lookups. The settings cache is one shared list: it is filled by SetSettingsToMemory,
' updated in place by the UpdateSettingsInMemory overloads only while it holds entries, and
' dropped by ClearSettingsFromMemory. Failures are usually logged through DebugLog.LogData and
' turned into False or Nothing, but several delete and add methods let exceptions reach the
' caller.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports BELREDOR.OMDB.Entity
Imports BELREDOR.OMDB.Model

Imports BELREDOR.OMDB.DTO
Imports System.Configuration

Imports System.IO

Namespace OMDB
 
Partial Public Class OMRepository
#Region " cTor & Private variables "


#End Region
#Region " DbData "
    ''' <summary>
    ''' CheckMachineConfigIssue compares a provider exception's message to this text with exact,
    ''' case-sensitive equality, so any other wording does not raise the event.
    ''' </summary>
    Private Const _machineConfigException As String = "The 'DbProviderFactories' section can only appear once per config file."
    ''' <summary>
    ''' Instance event, raised only from CheckMachineConfigIssue.
    ''' </summary>
    Public Event OnModifyMachineConfig As OnModifyMachineConfigEventHandler
    ''' <summary>
    ''' Shared event, so handlers attach to the type rather than to an instance; it is raised
    ''' through RaiseClearSyncMessageID.
    ''' </summary>
    Public Shared Event OnClearSyncMessageID As OnClearSyncMessageIDEventHandler


    ''' <summary>
    ''' Shared by every instance; it stays Nothing until SetSettingsToMemory stores the caller's
    ''' list, and the same list object is then mutated in place.
    ''' </summary>
    Private Shared _allSettings As List(Of Settings)


#End Region
#Region " cChatRoom "


    ''' <summary>
    ''' Joins membership rows to rooms on chatroom_id and filters by room key and server user id;
    ''' any match gives True. An exception is logged and also yields False, so a failure looks the
    ''' same as "not a member".
    ''' </summary>
    Public Function CheckRoomUserExists(ByVal chatroomKey As String, ByVal userID As Long) As Boolean
        Dim bRet As Boolean = False

        Try

            Using dataContext As New OMEntities(_connectionString)
                Return (From cu In dataContext.om_chatroom_user
                        Join c In dataContext.om_chatroom
                        On cu.chatroom_id Equals c.chatroom_id
                        Where c.chatroom_key = chatroomKey _
                        AndAlso
                        cu.server_user_id = userID).Count > 0
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' ToList gives an empty list rather than Nothing, so with no members the loop is skipped and
    ''' SaveChanges writes nothing. All removals go out in one SaveChanges. The result is always
    ''' True, and exceptions are not caught here.
    ''' </summary>
    Public Function DeleteChatRoomUsers(ByVal chatRoomID As Integer) As Boolean

        Using dataContext As New OMEntities(_connectionString)
            Dim xUsers = (From g In dataContext.om_chatroom_user
                         Where g.chatroom_id = chatRoomID).ToList

            If xUsers IsNot Nothing Then
                For Each user In xUsers
                    dataContext.om_chatroom_user.Remove(user)
                Next
                dataContext.SaveChanges()
            End If

            Return True

        End Using

    End Function

    ''' <summary>
    ''' Removes only the first matching row. When none matches, nothing is saved, and the result is
    ''' True either way, so callers cannot tell whether a row was deleted.
    ''' </summary>
    Public Function DeleteChatRoomUser(ByVal chatRoomID As Integer, ByVal userID As Integer) As Boolean

        Using dataContext As New OMEntities(_connectionString)
            Dim xUsers = (From g In dataContext.om_chatroom_user
                         Where g.chatroom_id = chatRoomID AndAlso
                              g.server_user_id = userID).FirstOrDefault

            If xUsers IsNot Nothing Then
                dataContext.om_chatroom_user.Remove(xUsers)
                dataContext.SaveChanges()
            End If

            Return True

        End Using

    End Function

#Region " Escape Message "

    ''' <summary>
    ''' Looks up the row by the text itself and assigns that same text back, marking the entity
    ''' Modified. The result is True only when a row with exactly that text exists.
    ''' </summary>
    Public Function UpdateEscapeMessage(ByVal escapemsg As String) As Boolean
        Using dataContext As New OMEntities(_connectionString)
            Dim xEscape = (From u In
                               dataContext.om_escape_message
                           Where u.escapemsg = escapemsg).FirstOrDefault
            Dim bRet As Boolean

            If xEscape IsNot Nothing Then
                xEscape.escapemsg = escapemsg
                dataContext.Entry(xEscape).State = System.Data.Entity.EntityState.Modified
                dataContext.SaveChanges()
                bRet = True
            End If

            Return bRet

        End Using

    End Function

    ''' <summary>
    ''' Removes every row through raw SQL. An exception from ExecuteSqlCommand is swallowed without
    ''' logging and reported as False.
    ''' </summary>
    Public Function DeleteCustomStatus() As Boolean

        Try
            Dim sql As String
            sql = String.Format("delete from om_custom_status")
            ExecuteSqlCommand(sql)
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Same pattern as DeleteCustomStatus, emptying the escape-message table and returning False on
    ''' any exception.
    ''' </summary>
    Public Function DeleteEscapeMessages() As Boolean


        Try
            Dim sql As String
            sql = String.Format("delete from om_escape_message")
            ExecuteSqlCommand(sql)
        Catch ex As Exception
            Return False
        End Try

        Return True


    End Function

    ''' <summary>
    ''' The projection runs inside the query, so only the id and text columns are read. On error it
    ''' logs and returns Nothing, so callers must handle Nothing as well as an empty list.
    ''' </summary>
    Public Function GetEscapeMessages() As List(Of EscapeMessage)
        Try
            Using DataContext As New OMEntities(_connectionString)


                Return (From s In DataContext.om_escape_message
                        Select New EscapeMessage With {
                             .EscapeMsgID = s.escapemsg_id,
                             .EscapeMsg = s.escapemsg}).ToList


            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Copies the caller's EscapeMsgID into the new row. The Finally disposes the context even when
    ''' SaveChanges throws, and the exception still reaches the caller.
    ''' </summary>
    Public Sub AddEscapeMsg(ByVal Escape As EscapeMessage)
        Dim myDataContext As New OMEntities(_connectionString)

        Dim xEscape As BELREDOR.OMDB.Model.om_escape_message

        Try

            xEscape = New Model.om_escape_message With {
                        .escapemsg_id = Escape.EscapeMsgID,
                        .escapemsg = Escape.EscapeMsg}
            myDataContext.AddToom_escape_message(xEscape)
            myDataContext.SaveChanges()
        Finally
            If myDataContext IsNot Nothing Then
                myDataContext.Dispose()
            End If

        End Try

    End Sub


    ''' <summary>
    ''' Only the text is copied, so escapemsg_id keeps its default value. All rows are added first
    ''' and written in one SaveChanges; an empty list writes nothing.
    ''' </summary>
    Public Sub AddEscapeMessages(ByVal eMessagees As List(Of EscapeMessage))
        Dim myDataContext As New OMEntities(_connectionString)

        Dim xEscape As BELREDOR.OMDB.Model.om_escape_message

        Try

            For Each e In eMessagees
                xEscape = New Model.om_escape_message With {
                             .escapemsg = e.EscapeMsg}
                myDataContext.AddToom_escape_message(xEscape)
            Next
            myDataContext.SaveChanges()
        Finally
            If myDataContext IsNot Nothing Then
                myDataContext.Dispose()
            End If

        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Runs the text directly against the database with no parameters, so sql must be complete. The
    ''' change-tracking and validation switches affect only this short-lived context. Exceptions
    ''' propagate, and the delete methods above rely on that.
    ''' </summary>
    Public Sub ExecuteSqlCommand(ByVal sql As String)
        Using dataContext As New OMEntities(_connectionString)

            dataContext.Configuration.AutoDetectChangesEnabled = False
            dataContext.Configuration.ValidateOnSaveEnabled = False
            dataContext.Database.ExecuteSqlCommand(sql)

        End Using

    End Sub

    ''' <summary>
    ''' RaiseEvent runs handlers synchronously, so an exception thrown by a handler, or a Nothing
    ''' providerEx, is caught and logged here.
    ''' </summary>
    Private Sub CheckMachineConfigIssue(providerEx As Exception)
        Try
            If providerEx.Message.Equals(_machineConfigException) Then
                RaiseEvent OnModifyMachineConfig()
            End If
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try

    End Sub

    Public Shared Sub RaiseClearSyncMessageID()

        RaiseEvent OnClearSyncMessageID()

    End Sub


    ''' <summary>
    ''' Both lookups share one context. cRoomUsers is left as passed in when the room is not found
    ''' or an error occurs. If ChatRoomID does not fit in an Integer, CInt throws; that is logged
    ''' and cRoomUsers is left unchanged.
    ''' </summary>
    Public Sub GetChatRoomWithUsers(ByVal chatRoomKey As String, ByRef cRoom As ChatRoom, _
                                    ByRef cRoomUsers As List(Of ChatRoomUser))

        Try
            Using dataContext As New OMEntities(_connectionString)

                cRoom = GetChatRoom(dataContext, chatRoomKey)
                If cRoom IsNot Nothing Then
                    cRoomUsers = GetChatRoomUsers(dataContext, CInt(cRoom.ChatRoomID))

                End If

            End Using
        Catch ex As Exception

            DebugLog.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Collects every found room id into an array so the users for all rooms come from one
    ''' GetChatRoomUsers call. cRoomUsers is untouched when no rooms match.
    ''' </summary>
    Public Sub GetChatRoomsWithUsers(ByVal aChatRoomKeys() As String, ByRef cRooms As List(Of ChatRoom), _
                                     ByRef cRoomUsers As List(Of ChatRoomUser))

        Try
            Using dataContext As New OMEntities(_connectionString)

                cRooms = GetChatRooms(dataContext, aChatRoomKeys)
                If cRooms IsNot Nothing AndAlso cRooms.Count > 0 Then
                    cRoomUsers = GetChatRoomUsers(dataContext, (From c As ChatRoom In cRooms Select c.ChatRoomID).ToArray)
                End If

            End Using
        Catch ex As Exception

            DebugLog.LogData(ex)
        End Try

    End Sub


#End Region

#Region " DbContext "


    ''' <summary>
    ''' Add all settings into memory for improving performance
    ''' </summary>
    ''' <param name="allSettings"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetSettingsToMemory(ByVal allSettings As List(Of Settings))

        Try
            _allSettings = allSettings

        Catch ex As Exception

            DebugLog.LogData(ex)

        End Try


    End Sub

    ''' <summary>
    ''' Get specific setting by type
    ''' </summary>
    ''' <param name="type"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSettingsFromMemory(ByVal type() As String) As List(Of Settings)

        ' Returns the entries whose Type is in the array, in cache order; for example {"A","B"}
        ' yields every "A" and "B" entry. If the cache is Nothing, enumeration throws
        ' ArgumentNullException, which is logged, and the result is Nothing.
        Try
            Return (From s As Settings In _allSettings
                    Where type.Contains(s.Type)).ToList

        Catch ex As Exception

            DebugLog.LogData(ex)

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Get setting value by type 
    ''' </summary>
    ''' <param name="type"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSettingsValueFromMemory(ByVal type As String) As String

        Try
            ' Returns the first matching entry's Value. The result is Nothing when no Type matches
            ' or when the lookup throws. String.Equals here is ordinal and case-sensitive.
            Return (From s As Settings In _allSettings
                    Where s.Type.Equals(type)).Select(Function(s) s.Value).FirstOrDefault

        Catch ex As Exception

            DebugLog.LogData(ex)

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Get setting bigvalue by type 
    ''' </summary>
    ''' <param name="type"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSettingsBigValueFromMemory(ByVal type As String) As String

        Try
            ' Same lookup as GetSettingsValueFromMemory but returns BigValue.
            Return (From s As Settings In _allSettings
                    Where s.Type.Equals(type)).Select(Function(s) s.BigValue).FirstOrDefault

        Catch ex As Exception

            DebugLog.LogData(ex)

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Update existing setting or insert new setting
    ''' </summary>
    ''' <param name="type"></param>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    Public Shared Sub UpdateSettingsInMemory(ByVal type As String, ByVal value As String)

        Try
            ' An unset or empty cache makes this a no-op, so values written before
            ' SetSettingsToMemory are lost rather than queued.
            If Not CheckMemorySettingsExists() Then
                Return
            End If

            Dim setting As Settings = (From s As Settings In _allSettings
                                       Where s.Type.Equals(type)).FirstOrDefault

            If setting IsNot Nothing Then

                'update setting
                setting.Value = Left(value, 100)
                setting.BigValue = value
            Else
                ' A new entry keeps at most 100 characters in Value and the full text in BigValue.
                ' For example, a 250-character value gives a 100-character Value and a
                ' 250-character BigValue. An existing entry is updated the same way.
                _allSettings.Add(New Settings() With {.Type = type, .Value = Left(value, 100), .BigValue = value})
            End If


        Catch ex As Exception

            DebugLog.LogData(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Value is always replaced, but BigValue is replaced only when the incoming one is non-empty.
    ''' For example, an incoming ("X","1","") keeps the old BigValue. Unmatched entries are added as
    ''' the caller's own objects.
    ''' </summary>
    Public Shared Sub UpdateSettingsInMemory(ByVal modifiedSettings As List(Of Settings))

        Try

            If Not CheckMemorySettingsExists() Then
                Return
            End If

            For Each s In modifiedSettings

                Dim tempSetting As Settings = (From x In _allSettings
                            Where x.Type.Equals(s.Type)).FirstOrDefault

                If tempSetting IsNot Nothing Then
                    tempSetting.Value = s.Value
                    If Not String.IsNullOrEmpty(s.BigValue) Then
                        tempSetting.BigValue = s.BigValue
                    End If
                Else
                    _allSettings.Add(s)
                End If
                
            Next

        Catch ex As Exception

            DebugLog.LogData(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Check all settings is empty or not, return false if empty
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CheckMemorySettingsExists() As Boolean

        ' An empty list counts as absent, so the update methods will not add entries to it either.
        Return _allSettings IsNot Nothing AndAlso _allSettings.Count > 0

    End Function

    ''' <summary>
    ''' Clear all memory settings
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub ClearSettingsFromMemory()

        Try
            ' After this, every lookup above throws internally, logs and returns Nothing until
            ' SetSettingsToMemory runs again.
            _allSettings = Nothing
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' The first ToArray loads all rows, so AssignDriveFile runs in memory on each row rather than
    ''' inside the query. On an exception the error is logged and control reaches End Function
    ''' without a Return, so the result is Nothing.
    ''' </summary>
    Public Function GetDriveFiles() As DriveFiles()
#Region "Get All DriveFiles"

        Try
            Using DataContext As New OMEntities(_connectionString)

                Return (From f In DataContext.om_drive_files
                         Select f).ToArray.Select(Function(f As Model.om_drive_files) AssignDriveFile(f)).ToArray
            End Using

        Catch ex As Exception
            DebugLog.LogData(ex)

        End Try

#End Region

    End Function

End Class

End Namespace
