' Declares string constants that serve as setting keys, grouped by area: logging and file paths,
' SSL, client and server versions and downloads, sync dates, email, voice, Active Directory,
' archiving and plugins. The class holds no state and no methods, so code only reads the values by
' name. Because these are Const members, the compiler copies each value into the code that uses
' it, and other assemblies keep the old value until they are rebuilt. Every value is distinct, and
' it has to stay that way, because two keys with the same text could not be told apart.
Namespace BELREDOR.CALTANIA.DTO
Public Class SettingsType
    ''' <summary>
    ''' The keys down to EmailSSL are two-character codes, so the stored text does not reveal which
    ''' setting it is. Look up the constant name instead.
    ''' </summary>
    Public Const CentralLogPath As String = "LP"
    Public Const SSLCertificateThumbPrint As String = "ST"
    Public Const UseSSLCertificate As String = "US"
    Public Const SSLError As String = "SE"
    Public Const CentralFilePath As String = "SP"
    Public Const ClientVersion As String = "CV"
    Public Const ClientOnlineVersion As String = "OV"
    Public Const ClientDownloadPath As String = "CP"
    Public Const Client64BitDownloadPath As String = "C2"
    Public Const ClientNotesPath As String = "CN"
    Public Const ServerVersion As String = "SV"
    Public Const ServerDownloadPath As String = "SD"
    Public Const Server64BitDownloadPath As String = "S2"
    Public Const ServerNotesPath As String = "SN"
    Public Const LastUpdatedDate As String = "UD"
    Public Const LastUsersSyncDate As String = "SU"
    Public Const UserUpdatedDate As String = "D1"
    Public Const GroupUpdatedDate As String = "D2"
    Public Const RefreshDate As String = "D3"
    ''' <summary>
    ''' The email keys run E1 to E7 in the order server, user name, password, from name, from
    ''' address, port and SSL.
    ''' </summary>
    Public Const EmailServerName As String = "E1"
    Public Const EmailUserName As String = "E2"
    Public Const EmailPassword As String = "E3"
    Public Const EmailFromName As String = "E4"
    Public Const EmailFromEmail As String = "E5"
    Public Const EmailPort As String = "E6"
    Public Const EmailSSL As String = "E7"
    ''' <summary>
    ''' From here on the values are whole words. Most match their constant names, but not all:
    ''' LogAndFileStorageInLocal stores "LogStorageInLocal", so search for the value, not the name.
    ''' </summary>
    Public Const RecordVoice As String = "RecordVoice"
    Public Const LogAndFileStorageInLocal As String = "LogStorageInLocal"
    Public Const DisabledExit As String = "DisabledExit"
    Public Const VoiceCodecSettings As String = "VoiceCodecSettings"
    Public Const DonotFileAutoDownload As String = "DonotFileAutoDownload"
    Public Const CreateGroupChat As String = "CreateGroupChat"
    Public Const EditDeleteMinutes As String = "EditDeleteMinutes"
    Public Const DisablePersonalMessage As String = "DisablePersonalMessage"
    Public Const EnableWorkflow As String = "EnableWorkflow"
    ''' <summary>
    ''' This value is "APISSLCertificate", which differs from the constant name.
    ''' </summary>
    Public Const ApiSSLCertificateThumbPrint As String = "APISSLCertificate"
    Public Const ApiSSLError As String = "ApiSSLError"
    Public Const ADWithLogin As String = "ADWithLogin"
    Public Const ADUserName As String = "ADUserName"
    Public Const ADPassword As String = "ADPassword"
    Public Const ADDepartment As String = "ADDepartment"
    Public Const ADSSO As String = "ADSSO"
    Public Const ADOU As String = "ADOU"
    Public Const ArchiveLogPath As String = "ArchiveLogPath"
    Public Const ArchiveFileLogPath As String = "ArchiveFileLogPath"
    Public Const ArchiveDays As String = "ArchiveDays"
    Public Const ChatLogSortOrder As String = "ChatLogSortOrder"
    Public Const OutputMail As String = "OutputMail"

    Public Const CCMeta As String = "CCMeta"
    Public Const CCMetaData As String = "CCMetaData"
    ''' <summary>
    ''' This value is "PluginProcessDate", without "Last", while the next key keeps its full name.
    ''' </summary>
    Public Const PluginLastProcessDate As String = "PluginProcessDate"
    Public Const PluginLastUpdatedDate As String = "PluginLastUpdatedDate"

End Class
End Namespace
