' The images of 023 (the first commit has no resources module for them); each is a blank placeholder (Resources/blank.png).
Namespace BELREDOR.Drive.My.Resources
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager
        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("BELREDOR.Drive.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property add2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("add2", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property add2_blue() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("add2_blue", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property allusers_38() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("allusers_38", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property arrow_back() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("arrow_back", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property arrow_r_active_12() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("arrow_r_active_12", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property c_gc() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("c_gc", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property clear() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("clear", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property closegc1() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("closegc1", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property closes() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("closes", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property dot_v_b() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dot_v_b", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property dot_vertical() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dot_vertical", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property drive() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("drive", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property drive_sel() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("drive_sel", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property drive_unsel() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("drive_unsel", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property drive_unsel_light() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("drive_unsel_light", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property folder_26() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("folder_26", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property inbox_arrow() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("inbox_arrow", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property refresh_n() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("refresh_n", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property refresh_nblue() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("refresh_nblue", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property search2_1() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("search2_1", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property search2_blue() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("search2_blue", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property shared_file() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("shared_file", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property trash_n() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("trash_n", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property trash_nblue() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("trash_nblue", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property useronline1() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("useronline1", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property OM_icon() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("OM_icon", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
