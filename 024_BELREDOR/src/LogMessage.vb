''' <summary>
''' Plain data record for one chat or mail message, made only of public fields with defaults and no
''' behaviour. Callers fill in the fields they need and read the rest as defaults.
''' </summary>
Public Class LogMessage
    ''' <summary>
    ''' CompanyID and UserID start at zero.
    ''' </summary>
    Public CompanyID As Integer
    Public UserID As Long
    Public FromID As String = String.Empty
    Public ToId As String = String.Empty
    Public FromName As String = String.Empty
    Public ToName As String = String.Empty
    Public Message As String = String.Empty
    Public MessageID As String = String.Empty
    ''' <summary>
    ''' Many flags are Nullable(Of Boolean) initialised to False, so they can also hold Nothing.
    ''' IsUnread, IsGroupChat and IsCustomMessage are plain Booleans and cannot.
    ''' </summary>
    Public IsFile As Boolean? = False
    Public IsOffline As Boolean? = False
    Public IsToOffline As Boolean? = False
    Public IsUnread As Boolean = False
    Public IsGroupChat As Boolean = False
    Public GroupChatKey As String = String.Empty
    Public IsCustomMessage As Boolean = False
    Public MailType As String = String.Empty
    Public MailSubject As String = String.Empty
    Public FilesAttached As String = String.Empty
    Public PluginID As String = String.Empty
    Public FromServerKey As String = String.Empty
    Public IsEdit As Boolean? = False
    Public IsDelete As Boolean? = False
    Public IsSecure As Boolean? = False
    Public AutoClose As String = String.Empty
    Public ToUsers As String = String.Empty
    Public IsApiNotify As Boolean? = False
    Public ApiColor As String = String.Empty
    Public IsApiAlert As Boolean? = False
    Public IsDelivered As Boolean? = False
    Public IsGroupChatSubject As Boolean? = False
    ''' <summary>
    ''' MailToUsers, MailCCUsers, MailToNames and MailCCNames have no initializer, so they start as
    ''' Nothing rather than an empty string. Check for Nothing before calling string methods on
    ''' them.
    ''' </summary>
    Public MailToUsers As String
    Public MailCCUsers As String
    Public IsRightsideNotify As Boolean? = False
    Public IsVoiceCall As Boolean? = False
    Public IsPluginFile As Boolean? = False
    Public ReplyMessageID As String = String.Empty
    Public IsAcknowledgementMessage As Boolean? = False
    Public ApiTitle As String = String.Empty
    Public AtNotificationUser As String = String.Empty
    Public IsAtNotification As Boolean? = False
    Public FileDescription As String = String.Empty
    Public IsHtml As Boolean? = False
    Public MailToNames As String
    Public MailCCNames As String
    Public RemoteServerID As String = String.Empty
    Public IsReactedMessage As Boolean? = False
    Public TableName As String = String.Empty
    Public IsVotedMessage As Boolean? = False
End Class
