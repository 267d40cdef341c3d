' The Web API's request and response bodies (written from the controllers and APIActions that
' fill them). Field names are the JSON names the callers use.

Public Class WebApiResponse
    Private _success As Boolean?
    ''' <summary>As the controllers read it: True until a message is set, unless set itself.</summary>
    Public Property success As Boolean
        Get
            Return If(_success, String.IsNullOrEmpty(message))
        End Get
        Set(value As Boolean)
            _success = value
        End Set
    End Property
    Public Property message As String
    Public Property [error] As String
End Class

''' <summary>The plain success answer.</summary>
Public Class WebApiSuccessResponse
    Inherits WebApiResponse
    Public Sub New()
        success = True
        message = "Success"
    End Sub
End Class

Public Class WebApiSuccessChangeResponse
    Inherits WebApiResponse
End Class

''' <summary>Answer to a save or delete: the id (and key) of the record.</summary>
Public Class WebApiSaveReposnse
    Inherits WebApiResponse
    Public Property id As Long
    Public Property key As String
End Class

Public Class WebApiSingleListResponse
    Inherits WebApiResponse
    Public Property row As Object
    Public Property logs As String
End Class

Public Class WebApiListResponse
    Inherits WebApiResponse
    Public Property rows As Object
    Public Property logs As String
End Class

''' <summary>One page of rows and the count of all rows.</summary>
Public Class PagingResult
    Public Property total As Long
    Public Property rows As Object
End Class

Public Class WebApiChatRoom
    Public Property ChatRoomID As Long
    Public Property CompanyID As Long
    Public Property RoomName As String
    Public Property RoomKey As String
    Public Property UserIDs As String
    Public Property LeaveRoom As Boolean
    Public Property AdminOnlyChat As Boolean
End Class

Public Class WebApiGroup
    Public Property GroupID As Long
    Public Property CompanyID As Long
    Public Property GroupName As String
    Public Property FilterType As String
    Public Property BlockFile As Boolean
    Public Property DesktopSharing As Boolean
    Public Property VoiceChat As Boolean
    Public Property VideoChat As Boolean
    Public Property HideOffline As Boolean
    ''' <summary>Group ids, as text.</summary>
    Public Property RestrictionGroups As String()
    Public Property HiddenGroups As String()
End Class

Public Class WebApiUser
    Public Property UserID As Long
    Public Property CompanyID As Long
    Public Property DisplayName As String
    Public Property LoginName As String
    Public Property Email As String
    Public Property MobilePhone As String
    Public Property Title As String
    Public Property Role As String
    Public Property GroupId As Long
    Public Property CustomDepartments As String
    Public Property IsManagerForAll As Boolean
    Public Property IsPasswordEdit As Boolean
    Public Property Password As String
End Class

''' <summary>The attribute names of a notification message the API sends.</summary>
Public Class WebAPIConstant
    Public Const NOTIFY As String = "notify"
    Public Const ALERT As String = "alert"
    Public Const OTR As String = "otr"
    Public Const TITLE As String = "title"
    Public Const COLOR As String = "color"
End Class
