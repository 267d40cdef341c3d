' The images the server half's forms use (Desk.vb's logo, the settings dialogs' icons): blank placeholders in
' Resources.resx beside this file, since the first commit holds no image files.
Namespace My.Resources
    Friend Module Resources
        Private ReadOnly _manager As New Global.System.Resources.ResourceManager("BELREDOR.Desk.Server.Resources", GetType(Resources).Assembly)

        Private Function Image(name As String) As Global.System.Drawing.Bitmap
            Return CType(_manager.GetObject(name), Global.System.Drawing.Bitmap)
        End Function

        Friend ReadOnly Property logo As Global.System.Drawing.Bitmap
            Get
                Return Image("logo")
            End Get
        End Property
        Friend ReadOnly Property services_g As Global.System.Drawing.Bitmap
            Get
                Return Image("services_g")
            End Get
        End Property
        Friend ReadOnly Property info_20 As Global.System.Drawing.Bitmap
            Get
                Return Image("info_20")
            End Get
        End Property
        Friend ReadOnly Property tick_16 As Global.System.Drawing.Bitmap
            Get
                Return Image("tick_16")
            End Get
        End Property
        Friend ReadOnly Property blank_16 As Global.System.Drawing.Bitmap
            Get
                Return Image("blank_16")
            End Get
        End Property
        Friend ReadOnly Property delete_16 As Global.System.Drawing.Bitmap
            Get
                Return Image("delete_16")
            End Get
        End Property
    End Module
End Namespace
