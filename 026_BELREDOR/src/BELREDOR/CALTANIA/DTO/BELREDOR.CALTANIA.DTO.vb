' Defines plain data-carrying classes for client settings, groups, cluster link servers, cluster
' users, group restrictions and shared users, plus two Entity Framework code-first configurations.
' The data classes hold no logic. The map classes derive from EntityTypeConfiguration and tell
' Entity Framework which property is the key, which columns are required, their maximum lengths
' and the table each entity is stored in. A map only takes effect once an instance is added to a
' model builder's configurations. Nullable properties such as Boolean?, Integer? and Date? let an
' absent value stay Nothing instead of becoming False or zero.
Imports System.Data.Entity.ModelConfiguration

Namespace BELREDOR.CALTANIA.DTO

    Public Class om_client_settings
        Public Property client_setting_id As Integer
        Public Property voice_server_ip As String
        Public Property idle As Boolean?
        Public Property idle_minutes As Integer?
        Public Property change_password As Boolean?
    End Class

    Public Class om_group_master
        Public Property group_id As Integer
        Public Property name As String
        Public Property filter_type As String
        Public Property hideoffline As Boolean?
    End Class

    Public Class om_cluster_linkserver
        Public Property cluster_linkserver_id As Integer
        Public Property linkserver_ip As String
        Public Property unique_identification_name As String ' unique name for a linkserver to decide whether the connected link server is alive
        Public Property unique_id As Integer  'random unique id that sent by a linkserver when the connection is initiated
        Public Property last_connected_time As Date? 'timestamp for the last time when the link server connected to the cluster
        Public Property user_type As String 'current user type on a linkserver
        Public Property status_message As String 'last login or connect status
        Public Property available_new_user As Boolean? ' if the current user status is available for new user
        Public Property login_success As Boolean? 'last login status
        Public Property accept_all_users As Boolean? 'if this linkserver accept all the users (except for the users that accepted by other linkserver) or not
    End Class

    ''' <summary>
    ''' Combines the link-server linkage (linkserver_id, user_id) with copied user profile fields
    ''' and the per-row outcome fields error_message and is_accept, so one instance can carry both a
    ''' user and the result of handling it.
    ''' </summary>
    Public Class om_cluster_user
        Public Property cluster_user_id As Integer
        Public Property linkserver_id As Integer
        Public Property user_id As Integer
        Public Property created_date As Date?
        Public Property name As String
        Public Property display_name As String
        Public Property login_name As String
        Public Property password As String
        Public Property mobile_phone As String
        Public Property gender As String
        Public Property group_id As Integer?
        Public Property group_name As String
        Public Property email As String
        Public Property cluster_user As Boolean?
        Public Property error_message As String
        Public Property is_accept As Boolean?
    End Class

    Public Class om_group_restriction
        Public Property restriction_id As Integer
        Public Property group_id As Integer?
        Public Property restriction_group_id As Integer?
        Public Property temp_id As String
    End Class

    ''' <summary>
    ''' Unlike the other classes, every field here is non-nullable, so a new instance starts with
    ''' is_accepted False and all ids 0 rather than Nothing.
    ''' </summary>
    Public Class om_share_user
        Public Property share_user_id As Integer
        Public Property cluster_linkserver_id As Integer
        Public Property user_id As Integer
        Public Property group_id As Integer
        Public Property is_accepted As Boolean
    End Class

End Namespace

''' <summary>
''' Declared outside the namespace block, so it sits in the project's root namespace; the map below
''' still reaches it by its simple name. Changing its properties changes the columns the map
''' configures.
''' </summary>
Public Class om_user_master

    Public Property user_id As Integer
    Public Property created_date As Date?
    Public Property display_name As String
    Public Property login_name As String
    Public Property password As String
    Public Property role As String
    Public Property local_time_zone As String
    Public Property time_zone_value As Decimal?
    Public Property business_phone As String
    Public Property mobile_phone As String
    Public Property fax As String
    Public Property gender As String
    Public Property notes As String
    Public Property active As Boolean?
    Public Property last_logged_in As DateTime?
    Public Property ml As String
    Public Property group_id As Integer?
    Public Property email As String
    Public Property photo As String
    Public Property is_online As Boolean?
    Public Property is_activedirectoryuser As Boolean?
    Public Property hideoffline As Boolean?
    Public Property cluster_linkserver_id As Integer?
    Public Property cluster_user_id As Integer?
    Public Property cluster_display_name As String
    Public Property cluster_group_name As String
    Public Property cluster_user As Boolean?
End Class

Namespace BELREDOR.CALTANIA.DTO

    ''' <summary>
    ''' Registers om_user_master with Entity Framework: user_id is the key and login_name and
    ''' display_name are required. String columns get length limits, so, for example, a login_name
    ''' of 101 characters fails validation on save.
    ''' </summary>
    Public Class om_user_master_map
        Inherits EntityTypeConfiguration(Of om_user_master)
        Public Sub New()
            MyBase.New()

            ' Primary Key
            Me.HasKey(Function(o) o.user_id)

            ' Properties
            Me.Property(Function(o) o.login_name).IsRequired().HasMaxLength(100)

            Me.Property(Function(o) o.display_name).IsRequired().HasMaxLength(50)

            Me.Property(Function(o) o.password).HasMaxLength(100)

            ' role and gender allow a single character, so they can only hold one-letter codes.
            Me.Property(Function(o) o.role).HasMaxLength(1)

            Me.Property(Function(o) o.local_time_zone).HasMaxLength(30)

            Me.Property(Function(o) o.business_phone).HasMaxLength(20)

            Me.Property(Function(o) o.mobile_phone).HasMaxLength(20)

            Me.Property(Function(o) o.fax).HasMaxLength(20)

            Me.Property(Function(o) o.gender).HasMaxLength(1)

            ' IsMaxLength leaves notes without a fixed limit, unlike every other string column in
            ' this map.
            Me.Property(Function(o) o.notes).IsMaxLength()

            Me.Property(Function(o) o.ml).HasMaxLength(8)

            Me.Property(Function(o) o.email).HasMaxLength(200)

            Me.Property(Function(o) o.photo).HasMaxLength(100)

            ' The cluster fields are configured like ordinary columns, so they are stored in the
            ' same table as the local user data.
            Me.Property(Function(o) o.cluster_display_name).HasMaxLength(50)

            Me.Property(Function(o) o.cluster_group_name).HasMaxLength(100)

            ' Table & Column Mappings
            Me.ToTable("om_user_master")
        End Sub
    End Class

    ''' <summary>
    ''' Maps om_user_status with user_status_id as its key. user_id is marked required and status is
    ''' capped at 25 characters, and the entity goes to the om_user_status table.
    ''' </summary>
    Public Class om_user_status_map
        Inherits EntityTypeConfiguration(Of om_user_status)
        Public Sub New()
            MyBase.New()

            ' Primary Key
            Me.HasKey(Function(o) o.user_status_id)

            ' Properties
            Me.Property(Function(o) o.user_id).IsRequired()

            Me.Property(Function(o) o.status).HasMaxLength(25)

            ' Table & Column Mappings
            Me.ToTable("om_user_status")
        End Sub
    End Class

End Namespace
