''' <summary>
''' Assigns each message kind a distinct string code, FORWARD through WORKFLOW numbered "1" to "5";
''' being Const, values are inlined wherever used.
''' </summary>
Public Class ReplyMessageType
    Public Const REPLY As String = ""
    Public Const FORWARD As String = "1"
    Public Const VIDEO_CONFERENCE As String = "2"
    Public Const DRIVE_FILE As String = "3"
    Public Const POLL As String = "4"
    Public Const WORKFLOW As String = "5"
End Class
