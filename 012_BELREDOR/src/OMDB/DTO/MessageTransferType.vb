' Defines short string codes as constants, each value distinct from the others, plus one action
' code. Because they are Const, the values are copied into callers at compile time, so changing
' one requires rebuilding those callers.
Namespace OMDB.DTO
Public Class MessageTransferType
    Public Const Send As String = "S"
    Public Const Receive As String = "R"
    Public Const Acknowledgement As String = "A"
    Public Const GroupChatAcknowledgement As String = "GA"
    Public Const Star As String = "SR"
    Public Const UpdatePlugin As String = "UP"
    Public Const UpdateClient As String = "UC"
    Public Const MailRead As String = "MR"
    Public Const GroupChatRemoveUser As String = "GR"
    Public Const Reacted As String = "RE"
End Class
Public Class MessageActionType
    Public Const Voted As String = "VOTED"
End Class
End Namespace
