' Entity holding a server IP address and its last update time.
Namespace BELREDOR.CALTANIA.Model

    Public Class om_server_master
        Public Property server_id As Long
        Public Property server_ip As String
        Public Property updated_date As DateTime
    End Class

End Namespace
