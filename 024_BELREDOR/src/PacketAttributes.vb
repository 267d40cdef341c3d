''' <summary>
''' Holds a fixed set of short lowercase string keys as public constants, with no state or methods,
''' so other code can use one shared spelling for each key instead of repeating string literals;
''' because each value is a Const, it is fixed at compile time and copied into any code that uses
''' it, so changing a string means recompiling every assembly that refers to it.
''' </summary>
Public Class PacketAttributes
    Public Const STAR As String = "star"
    Public Const DOWNLOADLOG As String = "downloadlog"
    Public Const DOWNLOAD_PROFILE As String = "downloadprofile"
    Public Const DOWNLOAD_ROOM_PROFILE As String = "downloadroomprofile"
    Public Const DOWNLOAD_OFFLINE_FILE As String = "downloadofflinefile"
    Public Const DONOT_FILE_AUTO_DOWNLOAD As String = "nofiledownload"
    Public Const ACTIVE_DEVICE As String = "device"
    Public Const AT_NOTIFICATION As String = "atnotification"
    Public Const DESTINATION_USER As String = "dest"
    Public Const CHAT_ROOM_NAME As String = "croomname"
    Public Const MINIFY As String = "minify"
    Public Const NETWORK_ID As String = "nid"
    Public Const NETWORK_SESSION_ID As String = "nsid"
    Public Const UPDATED_DATE As String = "udate"
    Public Const REFRESH As String = "refresh"
    Public Const REMOTE_LOGOUT As String = "remotelogout"
    Public Const IS_HTML As String = "ishtml"
    Public Const REMOTE_SERVER As String = "remoteserver"
    Public Const SYNC_PERSONAL_MESSAGE As String = "syncpersonalmessage"
    Public Const UPLOAD_ROOM_PROFILE As String = "uploadroomprofile"
    Public Const DEVICE_ID As String = "deviceid"
    Public Const IS_MOBILE_CLIENT As String = "ismob"
    Public Const TERMINAL_CLIENT As String = "tclient"

End Class
