Namespace BELREDOR.CALTANIA.Model
''' <summary>
''' Holds one user record as plain auto-properties with no logic, so nothing is validated, derived
''' or kept consistent between fields. user_id is a non-nullable Long and reads zero until set. The
''' dates, the Boolean flags, time_zone_value and the group, network and remote server and user ids
''' are Nullable, so an unknown value stays Nothing rather than zero or False. Three collection
''' properties link a user to photo, company-user and push-notification records. None of them is
''' initialized here, so each reads Nothing until something assigns it. They are declared
''' Overridable, so a derived class can replace how they are read and written.
''' </summary>
Public Class om_user_master
    Public Property user_id As Long
    Public Property user_key As String
    Public Property created_date As Nullable(Of DateTime)
    Public Property display_name As String
    Public Property login_name As String
    Public Property password As String
    Public Property role As String
    Public Property local_time_zone As String
    Public Property time_zone_value As Nullable(Of Decimal)
    Public Property business_phone As String
    Public Property mobile_phone As String
    Public Property fax As String
    Public Property gender As String
    Public Property notes As String
    Public Property active As Nullable(Of Boolean)
    Public Property last_logged_in As Nullable(Of DateTime)
    Public Property ml As String
    Public Property group_id As Nullable(Of Long)
    Public Property email As String
    Public Property photo As String
    Public Property is_online As Nullable(Of Boolean)
    Public Property is_activedirectoryuser As Nullable(Of Boolean)
    Public Property hideoffline As Nullable(Of Boolean)
    Public Property personal_message As String
    Public Property status As String
    Public Property resource As String
    Public Property system_user_name As String
    Public Property host_name As String
    Public Property host_ip As String
    Public Property client_key As String
    Public Property register_key As String
    Public Property operating_system As String
    Public Property registerkey_updateddate As Nullable(Of DateTime)
    Public Property updated_date As Nullable(Of DateTime)
    Public Property host_ip6 As String
    Public Property password_code As String
    Public Property password_code_created_date As Nullable(Of DateTime)
    Public Property network_id As Nullable(Of Long)
    Public Property custom_departments As String
    Public Property central_log_all_users As Nullable(Of Boolean)
    Public Property remote_server_id As Nullable(Of Long)
    Public Property remote_user_id As Nullable(Of Long)
    Public Property ad_domain_name As String

    Public Overridable Property UserPhoto As ICollection(Of om_user_photo)
    Public Overridable Property CompanyUser As ICollection(Of om_company_user)

    Public Overridable Property PushNotifications As ICollection(Of om_push_notification)
End Class
End Namespace
