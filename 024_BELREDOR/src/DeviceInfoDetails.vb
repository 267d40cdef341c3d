''' <summary>
''' Holds one device's session details as public fields; the string fields start empty, so an unset
''' string field reads as empty rather than Nothing.
''' </summary>
Public Class DeviceInfoDetails
    Public Device As String = String.Empty
    Public UserName As String = String.Empty
    Public HostName As String = String.Empty
    Public OS As String = String.Empty
    Public Processor As String = String.Empty
    Public Version As String = String.Empty
    Public IP As String = String.Empty
    Public LastLoggedIn As String = String.Empty
    Public IsKeepMeSignedIn As Boolean
    Public IsActiveNow As Boolean
    Public DeviceInfoID As Long

End Class

Friend Class CCMeta
    Public Property version As String
    Public Property url As String
End Class
