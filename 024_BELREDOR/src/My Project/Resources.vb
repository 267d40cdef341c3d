Namespace My.Resources
    ''' <summary>
    ''' The server's resources, read from its embedded "Resources" table. The first commit ships
    ''' none, so each reads Nothing: the annual licence alphabets (Annual) are hidden data, and
    ''' without them the annual key validator refuses every key.
    ''' </summary>
    Friend Module ServerResources
        Private Function GetResource(name As String) As Object
            Dim asm = GetType(ServerResources).Assembly
            If Not asm.GetManifestResourceNames().Contains("Resources.resources") Then Return Nothing
            Return New Global.System.Resources.ResourceManager("Resources", asm).GetObject(name)
        End Function

        Friend ReadOnly Property Annual As String
            Get
                Return CStr(GetResource("Annual"))
            End Get
        End Property

        Friend ReadOnly Property output_messenger_firebase_adminsdk_zvkja_adf80a302 As Byte()
            Get
                Return CType(GetResource("output_messenger_firebase_adminsdk_zvkja_adf80a302"), Byte())
            End Get
        End Property

        ''' <summary>
        ''' The images the chat-log page embeds.
        ''' </summary>
        Friend NotInheritable Class Resources
            Friend Shared ReadOnly Property ann3 As Global.System.Drawing.Bitmap
                Get
                    Return CType(GetResource("ann3"), Global.System.Drawing.Bitmap)
                End Get
            End Property
            Friend Shared ReadOnly Property emaill As Global.System.Drawing.Bitmap
                Get
                    Return CType(GetResource("emaill"), Global.System.Drawing.Bitmap)
                End Get
            End Property
            Friend Shared ReadOnly Property hash_dark_20 As Global.System.Drawing.Bitmap
                Get
                    Return CType(GetResource("hash_dark_20"), Global.System.Drawing.Bitmap)
                End Get
            End Property
            Friend Shared ReadOnly Property GC1 As Global.System.Drawing.Bitmap
                Get
                    Return CType(GetResource("GC1"), Global.System.Drawing.Bitmap)
                End Get
            End Property
        End Class
    End Module
End Namespace
