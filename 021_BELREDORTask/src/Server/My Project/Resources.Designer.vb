' The plug-in's image resources (My Project\Resources.resx), as the files use them through My.Resources.
Namespace My.Resources
    Friend Module Resources
        Private ReadOnly _manager As New Global.System.Resources.ResourceManager("BELREDOR.Task.Resources", GetType(Resources).Assembly)

        Friend ReadOnly Property task_n_36 As Global.System.Drawing.Bitmap
            Get
                Return CType(_manager.GetObject("task_n_36"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
