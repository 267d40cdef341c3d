' Holds one record of client settings as plain auto-implemented properties with no behaviour: a
' Long key, a server address string, nullable Long values and many nullable Boolean switches.
' Nothing here validates or links values, so no pairing such as idle with idle_minutes is
' enforced.
Namespace BELREDOR.CALTANIA.Model
Public Class om_client_settings
    Public Property client_setting_id() As Long
    Public Property voice_server_ip() As String
    ''' <summary>
    ''' Each Boolean? switch has three states: True, False, or Nothing when never set.
    ''' </summary>
    Public Property idle As Boolean?
    Public Property idle_minutes() As Long?
    Public Property change_password() As Boolean?
    Public Property change_phone As Boolean?
    Public Property company_id() As Long?
    Public Property remote_desktop As Boolean?
    Public Property voice_chat As Boolean?
    Public Property video_chat As Boolean?
    Public Property confidentical_message As Boolean?
    Public Property display_mobile_status_online As Boolean?
    Public Property change_profile_picture As Boolean?
    Public Property disable_signout As Boolean?
    Public Property buzz_message As Boolean?
    Public Property prev_gc_message As Boolean?
    Public Property server_less_communication As Boolean?
    Public Property acknowledgement_message As Boolean?
    Public Property disallow_paste As Boolean?
    Public Property create_chatroom As Boolean?
    Public Property edit_delete_message As Boolean?
    Public Property hide_user_profile As Boolean?
    Public Property display_all_users_tab As Boolean?
    Public Property chat_window_background As Boolean?
    Public Property disable_exit As Boolean?
    Public Property create_groupchat As Boolean?
    Public Property record_voice As Boolean?
    Public Property log_and_file_storage_in_local As Boolean?
    Public Property donot_file_auto_download As Boolean?
    ''' <summary>
    ''' Nullable minute count with no range check, so zero or negative values are stored as given.
    ''' </summary>
    Public Property edit_delete_minutes As Long?
    Public Property disable_personalmessage As Boolean?

End Class
End Namespace
