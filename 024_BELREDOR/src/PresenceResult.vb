''' <summary>
''' Carries availability and personal status text alongside sender fields, all as strings.
''' </summary>
Public Class PresenceResult
    Public Type As String
    Public From As String
    Public JKey As String
    Public UserStatus As String
    Public PersonalStatus As String
End Class
