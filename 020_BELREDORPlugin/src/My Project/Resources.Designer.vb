' The half-day leave icons LeaveActions uses (My Project\Resources.resx: blank placeholders). In BELREDOR.My, where the
' files' My.Resources binds from inside Namespace BELREDOR.Plugin.
Namespace BELREDOR.My.Resources
    Friend Module Resources
        Friend ReadOnly Property ResourceManager As New Global.System.Resources.ResourceManager("BELREDOR.Plugin.Resources", GetType(Resources).Assembly)

        Friend ReadOnly Property first_half As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("first_half"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property second_half As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("second_half"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
