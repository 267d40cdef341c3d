''' <summary>
''' Holds data about a file and its sender, message, encryption key and hash as public fields, with
''' no logic or checks.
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
End Class
