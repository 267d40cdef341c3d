' Plain data holders with public fields and no behaviour, describing a file kept for a recipient
' who was offline. OfflineFileInfo carries the sender identity, delivery flags, encryption key and
' file name. OfflineFileSIInfo is the fuller record, with sender and receiver Jid values, length,
' path, company and session ids, and request-type flags.
Imports BELREDOR.Common

Class OfflineFileInfo
    Public FromKey As String
    Public FromResource As String
    Public FromDisplayname As String
    Public IsSilentMode As Boolean
    Public CustomFolder As String
    Public MessageID As String
    Public SIID As String
    Public IsChatRoom As Boolean
    Public EncKey As String
    Public Filename As String
    Public CreatedTime As String
    Public OrginalHash As String
    Public IsRetryFile As Boolean

End Class

Class OfflineFileSIInfo
    Public FromJid As Packet.Jid
    Public ToJid As Packet.Jid
    Public Filename As String
    Public FileLength As Long
    Public FromDisplayName As String
    Public FullPath As String
    Public MessageID As String
    Public SIID As String
    Public CustomFolder As String
    Public SilentMode As Boolean
    Public ClientUpdate As Boolean
    Public OfflineEvent As Boolean
    Public ChatRoom As Boolean
    Public CompanyID As Integer
    Public CreatedTime As String
    Public SessionID As String
    Public OrginalHash As String
    Public IsRetryFile As Boolean
    Public IsLogFile As Boolean
    Public ChatroomKey As String
    Public PluginID As String
    Public Mail As String
    Public IsDownloadFile As Boolean

End Class
