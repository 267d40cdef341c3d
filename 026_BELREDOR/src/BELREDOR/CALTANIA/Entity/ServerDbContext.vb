' Entity Framework context for the server's tables. When EF builds the model, it registers the
' mapping configurations and drops the metadata convention. It exposes a DbSet for each mapped
' entity and offers AddTo… helpers that only stage inserts. Staged rows reach the database when
' the caller runs SaveChanges, but ExecuteSqlCommand sends SQL at once. Disposal releases the base
' context only once and logs any errors instead of throwing them.
Imports System.Data.Entity

Namespace BELREDOR.CALTANIA.Entity
Public Class ServerDbContext : Inherits DbContext : Implements IDisposable

    ''' <summary>
    ''' With no argument, DbContext follows its conventions and derives the database or
    ''' connection-string name from this class's full name.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' DbContext accepts either a connection string or a name such as "name=X", which it looks up
    ''' in the configuration file.
    ''' </summary>
    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub

    ''' <summary>
    ''' EF builds the model once per context type and caches it, so this runs on first use only, not
    ''' for every new ServerDbContext.
    ''' </summary>
    Protected Overrides Sub OnModelCreating(modelBuilder As DbModelBuilder)
        ' Each configuration sets how one entity type maps to its table and columns. Adding a new
        ' entity needs a line here as well as a DbSet property below.
        modelBuilder.Configurations.Add(New DTO.om_client_settings_map())
        modelBuilder.Configurations.Add(New [Map].om_group_master_map())
        modelBuilder.Configurations.Add(New [Map].om_user_master_map())
        modelBuilder.Configurations.Add(New [Map].om_group_restriction_map())
        modelBuilder.Configurations.Add(New [Map].om_user_favorite_map())
        modelBuilder.Configurations.Add(New [Map].om_user_photo_map())
        modelBuilder.Configurations.Add(New [Map].om_company_master_map())
        modelBuilder.Configurations.Add(New [Map].om_company_user_map())
        modelBuilder.Configurations.Add(New [Map].om_notes_map())
        modelBuilder.Configurations.Add(New [Map].om_notes_user_map())
        modelBuilder.Configurations.Add(New [Map].om_notes_backup_map())
        modelBuilder.Configurations.Add(New [Map].om_offline_message_map())
        modelBuilder.Configurations.Add(New [Map].om_user_status_map())
        modelBuilder.Configurations.Add(New [Map].om_settings_map())
        modelBuilder.Configurations.Add(New [Map].om_chat_room_map())
        modelBuilder.Configurations.Add(New [Map].om_chat_room_user_map())
        modelBuilder.Configurations.Add(New [Map].om_api_map())
        modelBuilder.Configurations.Add(New [Map].om_plugins_map())
        modelBuilder.Configurations.Add(New [Map].om_push_notification_map())
        modelBuilder.Configurations.Add(New [Map].om_server_master_map())
        modelBuilder.Configurations.Add(New [Map].om_ip_range_map())
        modelBuilder.Configurations.Add(New [Map].om_ip_range_user_map())
        modelBuilder.Configurations.Add(New [Map].om_custom_group_map())
        modelBuilder.Configurations.Add(New [Map].om_custom_group_user_map())
        modelBuilder.Configurations.Add(New [Map].om_drive_files_map())
        modelBuilder.Configurations.Add(New [Map].om_drive_shared_users_map())
        modelBuilder.Configurations.Add(New [Map].om_device_info_map())
        ' Removing this convention stops EF from keeping the EdmMetadata table with a model hash,
        ' so EF does not check the model against the database through that table.
        modelBuilder.Conventions.Remove(Of System.Data.Entity.Infrastructure.IncludeMetadataConvention)()
        MyBase.OnModelCreating(modelBuilder)
    End Sub


    ''' <summary>
    ''' DbContext finds public DbSet properties and fills them when the context is constructed. That
    ''' is why the AddTo… methods can use them without setting them first.
    ''' </summary>
    Public Property om_client_settings As DbSet(Of Model.om_client_settings)
    Public Property om_group_master As DbSet(Of Model.om_group_master)
    Public Property om_user_master As DbSet(Of Model.om_user_master)
    Public Property om_group_restriction As DbSet(Of Model.om_group_restriction)
    Public Property om_user_favorite As DbSet(Of Model.om_user_favorite)
    Public Property om_user_photo As DbSet(Of Model.om_user_photo)
    Public Property om_company_master As DbSet(Of Model.om_company_master)
    Public Property om_company_user As DbSet(Of Model.om_company_user)
    Public Property om_notes As DbSet(Of Model.om_notes)
    Public Property om_notes_user As DbSet(Of Model.om_notes_user)
    Public Property om_notes_backup As DbSet(Of Model.om_notes_backup)
    Public Property om_offline_message As DbSet(Of Model.om_offline_message)
    Public Property om_user_status As DbSet(Of Model.om_user_status)
    Public Property om_settings As DbSet(Of Model.om_settings)
    Public Property om_chat_room As DbSet(Of Model.om_chat_room)
    Public Property om_chat_room_user As DbSet(Of Model.om_chat_room_user)
    Public Property om_api As DbSet(Of Model.om_api)
    Public Property om_plugins As DbSet(Of Model.om_plugins)
    Public Property om_push_notification As DbSet(Of Model.om_push_notification)
    Public Property om_server_master As DbSet(Of Model.om_server_master)
    Public Property om_ip_range As DbSet(Of Model.om_ip_range)
    Public Property om_ip_range_user As DbSet(Of Model.om_ip_range_user)
    Public Property om_custom_group As DbSet(Of Model.om_custom_group)
    Public Property om_custom_group_user As DbSet(Of Model.om_custom_group_user)
    Public Property om_drive_files As DbSet(Of Model.om_drive_files)
    Public Property om_drive_shared_users As DbSet(Of Model.om_drive_shared_users)
    Public Property om_device_info As DbSet(Of Model.om_device_info)

    ''' <summary>
    ''' Each AddTo… method only marks the entity as Added in this context's change tracker. No SQL
    ''' runs until SaveChanges, and a second Add of the same instance leaves it tracked once.
    ''' </summary>
    Public Sub AddToom_client_settings(om_client_setting As Model.om_client_settings)
        Me.om_client_settings.Add(om_client_setting)
    End Sub

    Public Sub AddToom_group_master(om_group_master As Model.om_group_master)
        Me.om_group_master.Add(om_group_master)
    End Sub

    Public Sub AddToom_user_master(om_user_master As Model.om_user_master)
        Me.om_user_master.Add(om_user_master)
    End Sub

    Public Sub AddToom_group_restriction(om_group_restriction As Model.om_group_restriction)
        Me.om_group_restriction.Add(om_group_restriction)
    End Sub

    Public Sub AddToom_user_favorite(om_user_favorite As Model.om_user_favorite)
        Me.om_user_favorite.Add(om_user_favorite)
    End Sub

    Public Sub AddToom_user_photo(om_user_photo As Model.om_user_photo)
        Me.om_user_photo.Add(om_user_photo)
    End Sub

    Public Sub AddToom_company_master(om_company_master As Model.om_company_master)
        Me.om_company_master.Add(om_company_master)
    End Sub

    Public Sub AddToom_company_user(om_company_user As Model.om_company_user)
        Me.om_company_user.Add(om_company_user)
    End Sub

    Public Sub AddToom_notes(om_notes As Model.om_notes)
        Me.om_notes.Add(om_notes)
    End Sub

    Public Sub AddToom_notes_user(om_notes_user As Model.om_notes_user)
        Me.om_notes_user.Add(om_notes_user)
    End Sub

    Public Sub AddToom_notes_backup(om_notes_backup As Model.om_notes_backup)
        Me.om_notes_backup.Add(om_notes_backup)
    End Sub

    Public Sub AddToom_offline_message(om_offline_message As Model.om_offline_message)
        Me.om_offline_message.Add(om_offline_message)
    End Sub

    Public Sub AddToom_user_status(om_user_status As Model.om_user_status)
        Me.om_user_status.Add(om_user_status)
    End Sub

    Public Sub AddToom_settings(om_settings As Model.om_settings)
        Me.om_settings.Add(om_settings)
    End Sub

    Public Sub AddToom_chat_room(om_chat_room As Model.om_chat_room)
        Me.om_chat_room.Add(om_chat_room)
    End Sub

    Public Sub AddToom_chat_room_user(om_chat_room_user As Model.om_chat_room_user)
        Me.om_chat_room_user.Add(om_chat_room_user)
    End Sub

    Public Sub AddToom_api(om_api As Model.om_api)
        Me.om_api.Add(om_api)
    End Sub

    Public Sub AddToom_plugins(om_plugins As Model.om_plugins)
        Me.om_plugins.Add(om_plugins)
    End Sub

    Public Sub AddToom_push_notification(om_push_notification As Model.om_push_notification)
        Me.om_push_notification.Add(om_push_notification)
    End Sub

    Public Sub AddToom_server_master(om_server_master As Model.om_server_master)
        Me.om_server_master.Add(om_server_master)
    End Sub

    Public Sub AddToom_ip_range(om_ip_range As Model.om_ip_range)
        Me.om_ip_range.Add(om_ip_range)
    End Sub

    Public Sub AddToom_ip_range_user(om_ip_range_user As Model.om_ip_range_user)
        Me.om_ip_range_user.Add(om_ip_range_user)
    End Sub

    Public Sub AddToom_custom_group(om_custom_group As Model.om_custom_group)
        Me.om_custom_group.Add(om_custom_group)
    End Sub

    Public Sub AddToom_custom_group_user(om_custom_group_user As Model.om_custom_group_user)
        Me.om_custom_group_user.Add(om_custom_group_user)
    End Sub

    Public Sub AddToom_drive_files(om_drive_files As Model.om_drive_files)
        Me.om_drive_files.Add(om_drive_files)
    End Sub

    Public Sub AddToom_drive_shared_users(om_drive_shared_users As Model.om_drive_shared_users)
        Me.om_drive_shared_users.Add(om_drive_shared_users)
    End Sub

    Public Sub AddToom_device_info(om_device_info As Model.om_device_info)
        Me.om_device_info.Add(om_device_info)
    End Sub

    ''' <summary>
    ''' Runs the text straight away through Database.ExecuteSqlCommand. This happens outside change
    ''' tracking, so pending Adds are not saved first, and already loaded entities are not
    ''' refreshed. The affected-row count it returns is dropped.
    ''' </summary>
    Public Sub ExecuteSqlCommand(sql As String)
        Database.ExecuteSqlCommand(sql)
    End Sub

    ''' <summary>
    ''' Set after the first Dispose(Boolean) call so that later calls skip MyBase.Dispose.
    ''' </summary>
    Private disposedValue As Boolean

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' On a repeat call this check fails and the base dispose is not run again. The flag below
        ' is still set either way.
        If Not Me.disposedValue Then
            If disposing Then
            End If
            MyBase.Dispose(disposing)
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Overloads gives this class its own public Dispose bound to IDisposable.Dispose, so a Using
    ''' block ends here rather than in DbContext's version.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Any exception from the base dispose or SuppressFinalize is passed to DebugLog.Write and
        ' not rethrown. A failed dispose therefore does not break out of the caller's Using block,
        ' but it also goes unreported to that caller.
        Try
            Dispose(True)
            GC.SuppressFinalize(Me)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

End Class
End Namespace
