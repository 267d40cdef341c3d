' The plug-in's images (My Project\Resources.resx: blank placeholders), as the files use them through My.Resources.
Namespace My.Resources
    Friend Module Resources
        Friend ReadOnly Property ResourceManager As New Global.System.Resources.ResourceManager("BELREDOR.Task.Resources", GetType(Resources).Assembly)

        Friend ReadOnly Property add2 As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("add2"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property add2_blue As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("add2_blue"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property add_22 As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("add_22"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property arrow_b As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("arrow_b"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property arrow_back3 As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("arrow_back3"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property arrow_back3_blue As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("arrow_back3_blue"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property arrow_g As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("arrow_g"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property chat_notification As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("chat_notification"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property clock_16 As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("clock_16"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property closegc1 As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("closegc1"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property closegc2 As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("closegc2"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property closes As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("closes"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property closes_red As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("closes_red"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property dot_v_b As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dot_v_b"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property dot_vertical As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dot_vertical"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property dots3 As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dots3"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property down2 As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("down2"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property down2_blue As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("down2_blue"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property help_18 As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("help_18"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property high_priority As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("high_priority"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property historyy As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("historyy"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property inbox_arrow As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("inbox_arrow"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property low_priority As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("low_priority"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property meeting_16 As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("meeting_16"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property ot_16_g As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ot_16_g"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property ot_16_w As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ot_16_w"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property ot_20_g As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ot_20_g"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property ot_25_g As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ot_25_g"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property ot_room_16_g As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ot_room_16_g"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property ot_room_16_w As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ot_room_16_w"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property priority As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("priority"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property refresh As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("refresh"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property refresh_blue As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("refresh_blue"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property reminder_sel As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("reminder_sel"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property reminder_unsel As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("reminder_unsel"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property search2_1 As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("search2_1"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property search2_blue As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("search2_blue"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property tab_n_task As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("tab_n_task"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property task_blue As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("task_blue"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property task_board As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("task_board"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property task_board_w As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("task_board_w"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property task_grey As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("task_grey"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property task_n1_unsel As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("task_n1_unsel"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property task_new2_2_ As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("task_new2_2_"), Global.System.Drawing.Icon)
            End Get
        End Property
        Friend ReadOnly Property task_w As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("task_w"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property tasks_sel As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("tasks_sel"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property tasks_unsel As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("tasks_unsel"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property tasks_unsel_light As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("tasks_unsel_light"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property up2 As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("up2"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property up2_blue As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("up2_blue"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property workflow As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("workflow"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property workflow_blue As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("workflow_blue"), Global.System.Drawing.Bitmap)
            End Get
        End Property
        Friend ReadOnly Property workflow_grey As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("workflow_grey"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
