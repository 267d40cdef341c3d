' My.Resources for the images the plug-in names; the first commit has no image files, so each is a blank placeholder.
Namespace My.Resources
    Friend Module Resources
        Private _rm As Global.System.Resources.ResourceManager

        Private Function Img(name As String) As Global.System.Drawing.Bitmap
            If _rm Is Nothing Then _rm = New Global.System.Resources.ResourceManager("BELREDOR.RemoteServer.DB.Resources", GetType(Resources).Assembly)
            Return CType(_rm.GetObject(name), Global.System.Drawing.Bitmap)
        End Function

        Friend ReadOnly Property arrow_back3 As Global.System.Drawing.Bitmap = Img("arrow_back3")
        Friend ReadOnly Property blank_16 As Global.System.Drawing.Bitmap = Img("blank_16")
        Friend ReadOnly Property info_20 As Global.System.Drawing.Bitmap = Img("info_20")
        Friend ReadOnly Property refresh_18 As Global.System.Drawing.Bitmap = Img("refresh_18")
        Friend ReadOnly Property server_36 As Global.System.Drawing.Bitmap = Img("server_36")
        Friend ReadOnly Property tick_16 As Global.System.Drawing.Bitmap = Img("tick_16")
        Friend ReadOnly Property trash_16 As Global.System.Drawing.Bitmap = Img("trash_16")
    End Module
End Namespace
