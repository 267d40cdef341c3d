Imports System.ServiceProcess

Namespace BELREDOR.Plugin
''' <summary>
''' A plain holder with public fields and no logic; unset strings stay Nothing, numbers 0 and flags
''' False. CreatedTime is kept as text.
''' </summary>
Public Class OfflineFileInfo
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
    Public FileDescription As String
    Public ReplyMessageID As String
End Class

''' <summary>
''' StartDate, FinishDate and Percentage are kept as strings, so any parsing or range checking falls
''' to the code that reads them.
''' </summary>
Public Class TaskInfo
    Public TaskID As Long
    Public ProjectID As Long
    Public CreatedBy As Long
    Public TaskName As String
    Public StatusID As Short
    Public AssigneeID As Long
    Public OldStatusName As String
    Public NewStatusName As String
    Public StatusSystemDefined As String
    Public Priority As Short
    Public Percentage As String
    Public Description As String
    Public StartDate As String
    Public FinishDate As String
    Public GroupChatKey As String
    Public AttachmentFiles As String
    Public OldAssigneeID As Long
    Public Source As String
    Public TempFile As String
    Public DuplicateGroupChatKey As String
    Public NotifyMessage As String
End Class

''' <summary>
''' Two strings with no validation; both may be Nothing.
''' </summary>
Public Class RemoteServerDetails
    Public IdentificationName As String
    Public AccessKey As String
End Class
End Namespace
