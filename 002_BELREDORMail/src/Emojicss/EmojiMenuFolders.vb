''' <summary>
''' What 029's EmojiMenu.vb takes from its surroundings: the folder the category images are copied to
''' (the mail module sets it to its Temp folder) and the five category images; its error log is 019's Func.
''' </summary>
Public Module EmojiMenuFolders
    Public TEMP_PATH As String = IO.Path.GetTempPath()
End Module

Namespace My
    Friend Module Resources
        Private ReadOnly _resources As New Global.System.Resources.ResourceManager("ServerManager.Resources", GetType(EmojiMenuFolders).Assembly)
        Friend ReadOnly Property cat0 As Bitmap
            Get
                Return CType(_resources.GetObject("cat0"), Bitmap)
            End Get
        End Property
        Friend ReadOnly Property cat1 As Bitmap
            Get
                Return CType(_resources.GetObject("cat1"), Bitmap)
            End Get
        End Property
        Friend ReadOnly Property cat2 As Bitmap
            Get
                Return CType(_resources.GetObject("cat2"), Bitmap)
            End Get
        End Property
        Friend ReadOnly Property cat3 As Bitmap
            Get
                Return CType(_resources.GetObject("cat3"), Bitmap)
            End Get
        End Property
        Friend ReadOnly Property cat4 As Bitmap
            Get
                Return CType(_resources.GetObject("cat4"), Bitmap)
            End Get
        End Property
    End Module
End Namespace
