Namespace My
    ''' <summary>The plug-in's images (My/Resources.resx).</summary>
    Friend Module Resources
        Private ReadOnly _resources As New Global.System.Resources.ResourceManager("Resources", GetType(Resources).Assembly)

        Friend ReadOnly Property video_conference_36 As Bitmap
            Get
                Return CType(_resources.GetObject("video_conference_36"), Bitmap)
            End Get
        End Property
    End Module
End Namespace
