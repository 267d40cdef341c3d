Namespace My.Resources

    ' The images the notes forms use, from My Project/Resources.resx (blank placeholders: the first commit has no image files).
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("BELREDOR.Notes.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property
        Friend ReadOnly Property OM_icon() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("OM_icon"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property add2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("add2"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property add2_blue() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("add2_blue"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property arrow_back3() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("arrow_back3"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property arrow_back3_blue() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("arrow_back3_blue"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property c_notes() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("c_notes"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property clear() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("clear"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property close() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("close"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property close_18_dark() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("close_18_dark"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property close_18_light() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("close_18_light"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property close_18_red() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("close_18_red"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property closegc() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("closegc"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property closegc1() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("closegc1"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property delete2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("delete2"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property delete2_blue() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("delete2_blue"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property dot() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dot"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property downarrow2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("downarrow2"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property downarrow2_blue() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("downarrow2_blue"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property font_bold() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("font_bold"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property font_color() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("font_color"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property font_italic() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("font_italic"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property font_underline() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("font_underline"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property load_40() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("load_40"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property load_40_2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("load_40_2"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property lockk() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("lockk"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property notes12() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("notes12"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property notes_3() As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("notes_3"), Global.System.Drawing.Icon)
            End Get
        End Property
        Friend ReadOnly Property notes_sel() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("notes_sel"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property notes_unsel() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("notes_unsel"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property notes_unsel_light() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("notes_unsel_light"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property plus() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("plus"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property search2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("search2"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property search2_blue() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("search2_blue"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property search_icon_2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("search_icon_2"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property share_notes() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("share_notes"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property share_notes1() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("share_notes1"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property stary() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("stary"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property stary_b() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("stary_b"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property stary_g() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("stary_g"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property stickynotes() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("stickynotes"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property text2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("text2"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property unlock() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("unlock"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property uparrow2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("uparrow2"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property uparrow2_blue() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("uparrow2_blue"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property user3() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("user3"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property user3_blue() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("user3_blue"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property useronline1() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("useronline1"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
