Namespace My.Resources

    ''' <summary>The project's images (blank placeholders, see Resources.resx).</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("BELREDOR.RD.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property OM_icon() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("OM_icon"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property _End() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("End"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property arrow_n1() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("arrow_n1"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property call3() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("call3"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property cursor_blue() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("cursor_blue"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property cursoroff_blue() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("cursoroff_blue"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property end_video_call_22() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("end_video_call_22"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property mic_off_22() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("mic_off_22"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property mic_on_22() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("mic_on_22"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property micoff() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("micoff"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property micoffc_blue() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("micoffc_blue"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property miconc_blue() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("miconc_blue"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property voice_chat1_blue() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("voice_chat1_blue"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property voice_chat_o() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("voice_chat_o"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property voice_chat_stop() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("voice_chat_stop"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property voicechat_play() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("voicechat_play"), System.Drawing.Bitmap)
            End Get
        End Property

    End Module
End Namespace
