Imports System.Resources

Namespace My.Resources

    ''' <summary> The images of the project's Resources.resx. </summary>
    Friend Module Resources

        Private _resourceManager As ResourceManager

        Friend ReadOnly Property ResourceManager As ResourceManager
            Get
                If _resourceManager Is Nothing Then _resourceManager = New ResourceManager("BELREDOR.Common.Resources", GetType(Resources).Assembly)
                Return _resourceManager
            End Get
        End Property

        Friend ReadOnly Property GC1 As Bitmap
            Get
                Return CType(ResourceManager.GetObject("GC1"), Bitmap)
            End Get
        End Property
        Friend ReadOnly Property OM_icon As Bitmap
            Get
                Return CType(ResourceManager.GetObject("OM_icon"), Bitmap)
            End Get
        End Property
        Friend ReadOnly Property ai_36 As Bitmap
            Get
                Return CType(ResourceManager.GetObject("ai_36"), Bitmap)
            End Get
        End Property
        Friend ReadOnly Property bg As Bitmap
            Get
                Return CType(ResourceManager.GetObject("bg"), Bitmap)
            End Get
        End Property
        Friend ReadOnly Property bg2 As Bitmap
            Get
                Return CType(ResourceManager.GetObject("bg2"), Bitmap)
            End Get
        End Property
        Friend ReadOnly Property bg3 As Bitmap
            Get
                Return CType(ResourceManager.GetObject("bg3"), Bitmap)
            End Get
        End Property
        Friend ReadOnly Property bg3_1 As Bitmap
            Get
                Return CType(ResourceManager.GetObject("bg3_1"), Bitmap)
            End Get
        End Property
        Friend ReadOnly Property bg_mouse As Bitmap
            Get
                Return CType(ResourceManager.GetObject("bg_mouse"), Bitmap)
            End Get
        End Property
        Friend ReadOnly Property bg_mouse2 As Bitmap
            Get
                Return CType(ResourceManager.GetObject("bg_mouse2"), Bitmap)
            End Get
        End Property
        Friend ReadOnly Property c_hash_g As Bitmap
            Get
                Return CType(ResourceManager.GetObject("c_hash_g"), Bitmap)
            End Get
        End Property
        Friend ReadOnly Property closegc As Bitmap
            Get
                Return CType(ResourceManager.GetObject("closegc"), Bitmap)
            End Get
        End Property
        Friend ReadOnly Property closegc1 As Bitmap
            Get
                Return CType(ResourceManager.GetObject("closegc1"), Bitmap)
            End Get
        End Property
        Friend ReadOnly Property double_arrow_18b As Bitmap
            Get
                Return CType(ResourceManager.GetObject("double_arrow_18b"), Bitmap)
            End Get
        End Property
        Friend ReadOnly Property double_arrow_18w As Bitmap
            Get
                Return CType(ResourceManager.GetObject("double_arrow_18w"), Bitmap)
            End Get
        End Property

    End Module

End Namespace
