Imports System

''' <summary>
''' Each value must differ from every other, or two commands could not be told apart.
''' </summary>
Public Class ClientProcessType
    ''' <summary>Send packet to update me completely</summary>
    Public Const UpdateClient As String = "UPDATECLIENT"

    ''' <summary>Send packet to update me the client setting</summary>
    Public Const ClientSettings As String = "CLIENTSETTINGS"

    ''' <summary>Send packet to update me with all chatroom updates</summary>
    Public Const ChatRoomUpdate As String = "CHATROOMUPDATE"

    Public Const ChatRoomDelete As String = "CHATROOMDELETE"

    ''' <summary>Send updated info about a user</summary>
    Public Const UpdateUser As String = "UPDATEUSER"

    Public Const DeleteUser As String = "DELETEUSER"

    ''' <summary>Send a group update packet</summary>
    Public Const UpdateGroup As String = "UPDATEGROUP"

    ''' <summary>Server Status Updates</summary>
    Public Const ServerStatus As String = "SERVERSTATUS"

    ''' <summary>Request User Information</summary>
    Public Const UserInformation As String = "USERINFO"

    ''' <summary>Send an update to sync the notes</summary>
    Public Const SyncNotes As String = "SYNCNOTES"

    Public Const ReconnectPlugin As String = "RECONNECTPLUGIN"

    Public Const ClientScreenshot As String = "CLIENTSCREENSHOT"

    Public Const UpdatePlugin As String = "UPDATEPLUGIN"

    Public Const SMTPSettings As String = "SMTPSETTINGS"

    Public Const Networks As String = "NETWORKS"

    Public Const RestartWebApi As String = "RESTARTWEBAPI"

    ''' <summary>
    ''' RESTARTWEBAPI is a prefix of this value, so only an exact comparison keeps the two apart.
    ''' </summary>
    Public Const RestartWebApiOnly As String = "RESTARTWEBAPIONLY"

    ''' <summary>
    ''' The value is shorter than the constant name, so search for UPDATEAD when tracing it.
    ''' </summary>
    Public Const UpdateActiveDirectory As String = "UPDATEAD"

    Public Const UpdateArchive As String = "UPDATEARCHIVE"

    Public Const ReconnectRemoteServer As String = "RECONNECTREMOTESERVER"

    Public Const SendRemoteServerDetails As String = "SENDREMOTESERVERDETAILS"

    Public Const RefreshRemoteServerDetails As String = "REFRESHREMOTESERVERDETAILS"
    Public Const RefreshNotificationRemoteServer As String = "REFRESHNOTIFICATIONREMOTESERVER"
    Public Const DeleteRemoteServer As String = "DELETEREMOTESERVER"
End Class
