' Web API answers of the chat-room log, the Wall and the workflow delete (written from
' ChatRoomsController, WallController and WorkflowActions). Field names are the JSON names.

Public Class WebApiLogResponse
    Inherits WebApiResponse
    Public Property logs As String
End Class

''' <summary>The Wall's users, with the caller's id and rights.</summary>
Public Class WebApiWallListResponse
    Inherits WebApiResponse
    Public Property users As Object()
    Public Property entity_id As Long
    Public Property user_id As Long
    Public Property is_admin As Boolean
    Public Property user_roles As Object
End Class

''' <summary>The Wall token's user.</summary>
Public Class WebApiWallValidateResponse
    Inherits WebApiResponse
    Public Property user_id As Long
    Public Property first_name As String
    Public Property email As String
    Public Property entity_id As Long
    Public Property user_role As String
    Public Property auth_token As String
    Public Property expiry_date As String
End Class

Public Class WebApiWorkflowDeleteResponse
    Inherits WebApiResponse
    Public Property workflow_id As Long
End Class
