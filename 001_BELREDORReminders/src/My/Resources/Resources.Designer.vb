Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("OM.Reminders.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property add() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("add", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property add_22() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("add_22", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property add2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("add2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property add2_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("add2_blue", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property arrow() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property arrow_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_b", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property arrow_back3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_back3", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property arrow_back3_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_back3_blue", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property arrow_down() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_down", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property arrow_down_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_down_b", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property arrow_g() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_g", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property arrow_l_12() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_l_12", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property arrow_r_12() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_r_12", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property arrow_selh() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_selh", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property arrow_up() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_up", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property arrow_up_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_up_b", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property arrow1s() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow1s", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property arrow2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property arrow2s() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow2s", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property attach_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("attach_18", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property attach_sel_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("attach_sel_18", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property block() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("block", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property block_red() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("block_red", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property c_reminder() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("c_reminder", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property calendar() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("calendar", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property calendar_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("calendar_sel", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property calendar_settings() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("calendar_settings", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property calendar_settings1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("calendar_settings1", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property calendar_unsel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("calendar_unsel", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property calendar_unsel_light() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("calendar_unsel_light", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property chat_bubble_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("chat_bubble_b", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property chat_bubble_g() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("chat_bubble_g", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property chat_notification() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("chat_notification", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property clock_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("clock_16", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property close_18_n1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("close_18_n1", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property close_18_n2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("close_18_n2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property close_w() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("close_w", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property closegc() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("closegc", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property closegc2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("closegc2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property closes() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("closes", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property closes_red() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("closes_red", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property copy_22_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("copy_22_b", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property copy_22_g() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("copy_22_g", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property delete() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("delete", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property delete2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("delete2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property delete2_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("delete2_blue", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property details() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("details", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property details_bl() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("details_bl", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property details_gl() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("details_gl", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property details_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("details_sel", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property details_w() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("details_w", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dot_v_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("dot_v_b", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dot_vertical() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("dot_vertical", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dot_vertical_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("dot_vertical_b", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dot_vertical_g() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("dot_vertical_g", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dots3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("dots3", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property down2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("down2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property down2_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("down2_blue", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property downarrow2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("downarrow2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property edit_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("edit_b", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property edit_g() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("edit_g", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property edit1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("edit1", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property edit2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("edit2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property events_bullets2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("events_bullets2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property exclamation_mark() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("exclamation_mark", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property first_half() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("first_half", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property gcc() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gcc", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property hash_10() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("hash_10", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property history_12() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("history_12", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property historyy() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("historyy", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property leave_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("leave_18", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property leave_admin_new() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("leave_admin_new", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property leave_admin_new_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("leave_admin_new_b", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property leave_admin_new_o_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("leave_admin_new_o_b", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property leave_cancel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("leave_cancel", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property leave_management_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("leave_management_18", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property leave_thumbsdown() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("leave_thumbsdown", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property leave_thumbsup() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("leave_thumbsup", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property left_arrow2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("left_arrow2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property list() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("list", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property list_bl() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("list_bl", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property list_gl() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("list_gl", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property list_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("list_sel", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property list_w() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("list_w", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property load_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("load_20", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property load_20_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("load_20_2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property load_40() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("load_40", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property load_40_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("load_40_2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property LogOff() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("LogOff", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property logoff_n() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("logoff_n", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property logoff_n_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("logoff_n_18", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property logoff_n_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("logoff_n_20", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property max1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("max1", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property meeting_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("meeting_24", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property meeting_32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("meeting_32", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property meeting_32_o() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("meeting_32_o", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property meeting_n_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("meeting_n_18", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property meeting_n_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("meeting_n_20", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property meeting_n_unsel_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("meeting_n_unsel_18", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property meeting_n2_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("meeting_n2_18", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property meeting_n2_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("meeting_n2_20", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property mobile() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("mobile", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property more_menu_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("more_menu_16", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property more_menu_b_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("more_menu_b_16", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property n_logoff() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("n_logoff", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property n_reboot() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("n_reboot", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property n_reminder_user() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("n_reminder_user", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property n_shutdown() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("n_shutdown", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property notify_8() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notify_8", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ot_16_w() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ot_16_w", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ot_25_g() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ot_25_g", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property plus_b_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("plus_b_18", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property plus_g_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("plus_g_18", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property plus_icon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("plus_icon", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property plus_icon_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("plus_icon_b", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property reboot_n_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("reboot_n_18", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property reboot_n_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("reboot_n_20", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RebootAlter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("RebootAlter", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RebootAlter2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("RebootAlter2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property refresh_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("refresh_b", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property refresh_g() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("refresh_g", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property reminder() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("reminder", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property reminder_new2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("reminder_new2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property reminder_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("reminder_sel", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property reminder_unsel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("reminder_unsel", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property reminder_w() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("reminder_w", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property reminder1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("reminder1", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property reminder2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("reminder2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property reminder21() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("reminder21", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property reminder3() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("reminder3", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property reminder31() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("reminder31", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property remindme_n_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("remindme_n_18", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property remindme_n_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("remindme_n_20", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property reminduser_n_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("reminduser_n_18", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property reminduser_n_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("reminduser_n_20", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property restore() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("restore", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property right_arrow1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("right_arrow1", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RMDmeAlter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("RMDmeAlter", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RMDmeAlter2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("RMDmeAlter2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RmdUsr() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("RmdUsr", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RmdUsr2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("RmdUsr2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property run_n() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("run_n", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property run_n_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("run_n_18", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property run_n_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("run_n_20", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Runalter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Runalter", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property same_window_b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("same_window_b", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property same_window_g() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("same_window_g", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property save() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("save", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property save2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("save2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property save3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("save3", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property save3_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("save3_blue", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property second_half() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("second_half", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sep_win_16b() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sep_win_16b", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sep_win_16g() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sep_win_16g", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property separate_window_bl() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("separate_window_bl", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property separate_window_gl() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("separate_window_gl", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property separate_window_w() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("separate_window_w", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property settings_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("settings_18", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Shut1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Shut1", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property shutdown_n() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("shutdown_n", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property shutdown_n_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("shutdown_n_18", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property shutdown_n_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("shutdown_n_20", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property small_icons() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("small_icons", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property small_icons_bl() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("small_icons_bl", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property small_icons_gl() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("small_icons_gl", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property small_icons_orange() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("small_icons_orange", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property small_icons_sel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("small_icons_sel", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property small_icons_w() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("small_icons_w", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property small_icons1() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("small_icons1", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property tab_meeting() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tab_meeting", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property tab_meeting_n() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tab_meeting_n", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property tab_n_task() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tab_n_task", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property task() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("task", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property task_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("task_20", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property task_due() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("task_due", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property task_n_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("task_n_18", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property task_n_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("task_n_20", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property task_start() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("task_start", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property taskend_n_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("taskend_n_18", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property taskend_n_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("taskend_n_20", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property taskstart_n_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("taskstart_n_18", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property taskstart_n_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("taskstart_n_20", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property thumbs_down() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("thumbs_down", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property thumbs_down_fill() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("thumbs_down_fill", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property thumbs_up() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("thumbs_up", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property thumbs_up_fill() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("thumbs_up_fill", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property thumbs_up_fill_o() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("thumbs_up_fill_o", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property trash_14() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("trash_14", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property trash_14_red() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("trash_14_red", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property up2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("up2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property up2_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("up2_blue", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property useridle1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("useridle1", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property useridle2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("useridle2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property useridle3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("useridle3", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property useroffline1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("useroffline1", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property useronline1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("useronline1", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property web_n_18() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("web_n_18", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property web_n_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("web_n_20", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property webAlter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("webAlter", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property webAlter2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("webAlter2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property white_arrow() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("white_arrow", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
