' BELREDOR.Packet.ItemInfo.StatusType as 028 names it (AddRemoteServer, RSUserArgs); 022 has no ItemInfo.
Namespace Global.BELREDOR.Packet
    Public Class ItemInfo
        Public Enum StatusType
            None = 0
        End Enum
    End Class
End Namespace
