Imports System.Configuration.Install
Imports System.Drawing.Imaging
Imports Xunit

Public Class LeafPartsTests

    <Fact>
    Public Sub ResizeImage_WritesThumbnailFile()
        Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim src = Path.Combine(dir, "src.png"), dest = Path.Combine(dir, "thumb.png")
        Using bmp As New Bitmap(400, 200)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.Red)
            End Using
            bmp.Save(src, ImageFormat.Png)
        End Using
        Dim r As New SX_ResizeImage.SX_ResizeImage With {.LogPath = Path.Combine(dir, "log.txt")}
        Assert.Equal("", r.Resize_Image(src, dest, 100, 100))
        Using thumb = Image.FromFile(dest)
            Assert.Equal(100, thumb.Width)
            Assert.Equal(50, thumb.Height)
            Assert.True(thumb.RawFormat.Equals(ImageFormat.Png))
        End Using
    End Sub

    <Fact>
    Public Sub ValvaTec_CompressRoundTripThroughZlib()
        Dim text = String.Join(" ", Enumerable.Repeat("<message to='a@b'><body>hello world</body></message>", 20))
        Dim packed = BELREDOR.ValvaTec.Func.Compress(text)
        Assert.True(packed.Length < Encoding.UTF8.GetByteCount(text))
        Assert.Equal(text, Encoding.UTF8.GetString(BELREDOR.ValvaTec.Func.Decompress(packed)))
    End Sub

    ''' <summary>A message that packs below the 23-byte mark, and one above 32767 bytes, come back whole.</summary>
    <Fact>
    Public Sub ValvaTec_CompressRoundTrip_ShortPackedAndLargeMessages()
        For Each message In {New String("a"c, 40), String.Join(" ", Enumerable.Repeat("<message to='a@b'><body>hello</body></message>", 800))}
            Assert.Equal(message, Encoding.UTF8.GetString(BELREDOR.ValvaTec.Func.Decompress(BELREDOR.ValvaTec.Func.Compress(message))))
        Next
    End Sub

    <Fact>
    Public Sub CustomParameters_FromInstallerArgumentsAndFileName()
        Dim p As New BELREDOR.CustomParams.CustomParameters(Installer("/tmp/setup.msi", "chat.local", "1"))
        Assert.Equal("chat.local", p.LinkServer)
        Assert.Equal("1", p.DarkMode)
        Assert.Null(p.SpellChecker)
        Dim named As New BELREDOR.CustomParams.CustomParameters(Installer("/tmp/setup server=chat.example.msi", "other", Nothing))
        Assert.Equal("chat.example", named.LinkServer)
    End Sub

    ' The arguments an installer passes, as InstallContext holds them after parsing its command line.
    Private Shared Function Installer(path As String, server As String, darkMode As String) As InstallContext
        Dim ctx As New InstallContext()
        ctx.Parameters("InstallerPath") = path
        ctx.Parameters("SERVER") = server
        If darkMode IsNot Nothing Then ctx.Parameters("DARK_MODE") = darkMode
        Return ctx
    End Function
End Class
