''' <summary>
''' Links one user's remote-server and local-server IDs and names. A new instance starts with
''' UserOnline at -1. LocalDisplayName returns its own stored value, and falls back to DisplayName
''' when that value is null or empty.
''' </summary>
Public Class RemoteUser

    Public Sub New()
        UserOnline = -1
    End Sub

    Public Property RemoteServerUserID As Long
    Public Property LocalServerUserID As Long
    Public Property DisplayName As String

    Private _localDisplayName As String
    Public Property LocalDisplayName() As String
        Get
            If String.IsNullOrEmpty(_localDisplayName) = False Then
                Return _localDisplayName
            End If
            Return DisplayName
        End Get
        Set(value As String)
            _localDisplayName = value
        End Set
    End Property
    Public Property LoginName As String
    Public Property JKey As BELREDOR.Packet.Jid
    Public Property UserOnline As Short
End Class
