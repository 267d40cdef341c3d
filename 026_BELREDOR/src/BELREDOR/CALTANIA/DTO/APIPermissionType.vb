' Maps each API operation to a two-letter permission code held in a shared field, so callers can
' compare against these names instead of literal strings. Most codes pair a resource letter (U
' user, G group, C chat room, T task) with an action letter (C create, U update, D delete, G get
' one, L list).
Namespace BELREDOR.CALTANIA.DTO
    Public Class APIPermissionType
        ''' <summary>
        ''' These are Shared fields rather than Const, so an assignment anywhere changes the code
        ''' for the whole process.
        ''' </summary>
        Public Shared CreateUser As String = "UC"
        Public Shared UpdateUser As String = "UU"
        Public Shared DeleteUser As String = "UD"
        Public Shared GetUser As String = "UG"
        Public Shared GetAllUsers As String = "UL"
        Public Shared GetUserStaus As String = "US"
        Public Shared PersonalMessage As String = "UP"
        Public Shared CreateGroup As String = "GC"
        Public Shared UpdateGroup As String = "GU"
        Public Shared DeleteGroup As String = "GD"
        Public Shared GetGroup As String = "GG"
        Public Shared GetAllGroups As String = "GL"
        Public Shared CreateChatRoom As String = "CC"
        Public Shared UpdateChatRoom As String = "CU"
        Public Shared DeleteChatRoom As String = "CD"
        Public Shared GetChatRoom As String = "CG"
        Public Shared GetAllChatRooms As String = "CL"
        Public Shared GetChatRoomLogMessage As String = "CM"
        Public Shared SendNotification As String = "SN"
        Public Shared CreateTask As String = "TC"
        Public Shared UpdateTask As String = "TU"
        Public Shared DeleteTask As String = "TD"
        Public Shared GetTask As String = "TG"
        Public Shared GetAllTasks As String = "TL"
    End Class
End Namespace
