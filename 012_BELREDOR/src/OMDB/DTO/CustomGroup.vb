' Defines the data objects for user-defined contact groups and their members, plus a custom status
' with its reply message, all as plain properties with no logic.
Imports BELREDOR.OMDB.Model

Namespace OMDB.DTO
Public Class CustomGroup

#Region "getter setter"
    Public Property CustomGroupID As Long
    Public Property ServerCustomGroupID As Long
    Public Property SortOrder As Long
    Public Property CustomGroupName As String = String.Empty
    Public Property IsDefault As Boolean
    ''' <summary>
    ''' Not initialised, so it stays Nothing until a caller assigns a list.
    ''' </summary>
    Public Property CustomGroupUsers As List(Of CustomGroupUser)

    ''' <summary>
    ''' Friend, so only this assembly sees the model rows kept beside the public CustomGroupUsers
    ''' list.
    ''' </summary>
    Friend Property ICustomGroupUsers As IEnumerable(Of om_custom_group_user_new)
#End Region


End Class

Public Class CustomGroupUser

#Region "getter setter"
    Public Property CustomGroupID As Long
    Public Property CustomGroupUserID As Long
    Public Property ServerUserID As Long
    Public Property GroupName As String = String.Empty
    Public Property ChatroomKey As String = String.Empty
    Public Property IsActive As Boolean
#End Region


End Class

Public Class CustomStatus
    Public Property CusStatusId As Long
    Public Property Status As String
    Public Property ReplyMessage As String
    Public Property ChatWindow As String
End Class
End Namespace
