Imports System.Drawing.Imaging
Imports System.Reflection
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports BELREDOR.Snip
Imports Xunit

''' <summary>
''' Drives the real ImageEditor (under Xvfb) on a picture the test makes: tool labels are clicked and
''' the picture is dragged on as a user would, then Send writes the edited picture back to its file.
''' </summary>
Public Class SnipTests

    Private ReadOnly white As Color = Color.FromArgb(255, 255, 255)

    ''' <summary>The client program's part: ConvertTextLanguage gives the text back; other calls do nothing.</summary>
    Private Class HostProxy
        Inherits RealProxy
        Public Sub New()
            MyBase.New(GetType(BELREDOR.Plugin.IPluginHost))
        End Sub
        Public Overrides Function Invoke(msg As IMessage) As IMessage
            Dim c = DirectCast(msg, IMethodCallMessage)
            Return New ReturnMessage(If(c.MethodName = "ConvertTextLanguage", c.InArgs(0), Nothing), Nothing, 0, c.LogicalCallContext, c)
        End Function
    End Class

    Public Sub New()
        ImageEditor.PLUGIN_HOST = DirectCast(New HostProxy().GetTransparentProxy(), BELREDOR.Plugin.IPluginHost)
    End Sub

    ''' <summary>A 200x100 white picture whose left half is blue, opened in the editor.</summary>
    Private Function OpenEditor(ByRef file As String) As ImageEditor
        Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        file = Path.Combine(dir, "snip.png")
        Using bmp As New Bitmap(200, 100), g = Graphics.FromImage(bmp)
            g.Clear(white)
            g.FillRectangle(Brushes.Blue, 0, 0, 100, 100)
            bmp.Save(file, ImageFormat.Png)
        End Using
        MiscGraphics.m_CurrentForeColor = Color.Red
        MiscGraphics.m_CurrentFillColor = Color.Transparent
        MiscGraphics.m_CurrentLineWidth = 3
        Dim ed As New ImageEditor()
        ed.LoadImage(dir, file)
        Application.DoEvents()
        Return ed
    End Function

    Private Shared Function Find(ed As Form, name As String) As Control
        Return ed.Controls.Find(name, True)(0)
    End Function

    Private Shared Sub Raise(c As Control, method As String, e As EventArgs)
        GetType(Control).GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {e})
        Application.DoEvents()
    End Sub

    Private Shared Sub Click(ed As Form, label As String)
        Raise(Find(ed, label), "OnClick", EventArgs.Empty)
    End Sub

    Private Shared Sub Drag(ed As Form, x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer)
        Dim pic = Find(ed, "PicImage")
        Raise(pic, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, x1, y1, 0))
        Raise(pic, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, (x1 + x2) \ 2, (y1 + y2) \ 2, 0))
        Raise(pic, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, x2, y2, 0))
        Raise(pic, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, x2, y2, 0))
    End Sub

    ''' <summary>Draws a bubble over (20,20)-(120,80) with the text "WWW", selects it and drags its tail's handle, which
    ''' starts right of the body at (146,86), through the points given.</summary>
    Private Shared Sub DragBubbleTail(ed As Form, ParamArray points As Point())
        Click(ed, "lblBubble")
        Drag(ed, 20, 20, 120, 80)
        Dim pic = DirectCast(Find(ed, "PicImage"), PictureBox)
        pic.Controls.OfType(Of TextBox)().Single().Text = "WWW"
        Click(ed, "lblPointer")
        Raise(pic, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 70, 50, 0))
        Raise(pic, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 70, 50, 0))
        pic.Refresh()
        Raise(pic, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 149, 89, 0))
        For Each p In points
            Raise(pic, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, p.X, p.Y, 0))
        Next
        Dim last = points(points.Length - 1)
        Raise(pic, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, last.X, last.Y, 0))
    End Sub

    ''' <summary>Clicks Send and returns the picture written to the file the SendImage event names.</summary>
    Private Shared Function Send(ed As ImageEditor, file As String) As Bitmap
        Dim sent As String = Nothing
        AddHandler ed.SendImage, Sub(f, key, s) sent = f
        Click(ed, "lblSend")
        Assert.Equal(file, sent)
        Using img = Image.FromFile(sent)
            Return New Bitmap(img)
        End Using
    End Function

    Private Shared Function IsRed(c As Color) As Boolean
        Return c.R > 200 AndAlso c.G < 80 AndAlso c.B < 80
    End Function

    <Fact>
    Public Sub Line_DrawsAcrossThePicture()
        Dim file As String = Nothing
        Dim ed = OpenEditor(file)
        Click(ed, "lblLine")
        Drag(ed, 20, 50, 180, 50)
        Dim bmp = Send(ed, file)
        Assert.True(IsRed(bmp.GetPixel(150, 50)))
        Assert.True(IsRed(bmp.GetPixel(50, 50)))
        Assert.Equal(white, bmp.GetPixel(150, 20))
    End Sub

    <Fact>
    Public Sub Rectangle_DrawsItsOutlineOnly()
        Dim file As String = Nothing
        Dim ed = OpenEditor(file)
        Click(ed, "lblRectangle")
        Drag(ed, 120, 20, 180, 80)
        Dim bmp = Send(ed, file)
        Assert.True(IsRed(bmp.GetPixel(120, 50)))
        Assert.True(IsRed(bmp.GetPixel(150, 80)))
        Assert.Equal(white, bmp.GetPixel(150, 50))
        Assert.Equal(white, bmp.GetPixel(190, 50))
    End Sub

    <Fact>
    Public Sub Text_TypedInTheBoxIsDrawnInItsArea()
        Dim file As String = Nothing
        Dim ed = OpenEditor(file)
        Click(ed, "lblText")
        Drag(ed, 110, 20, 195, 90)
        Dim box = Find(ed, "PicImage").Controls.OfType(Of TextBox)().Single()
        Assert.True(box.Visible)
        box.Text = "WWW"
        Dim bmp = Send(ed, file)
        Dim inked = 0
        For x = 110 To 195
            For y = 20 To 90
                If bmp.GetPixel(x, y) <> white Then inked += 1
            Next
            Assert.Equal(white, bmp.GetPixel(x, 95))
        Next
        Assert.True(inked > 20, "text pixels: " & inked)
    End Sub

    <Fact>
    Public Sub Crop_KeepsTheDraggedRegionOnOk()
        Dim file As String = Nothing
        Dim ed = OpenEditor(file)
        Click(ed, "lblCrop")
        Drag(ed, 50, 20, 150, 80)
        Assert.True(Find(ed, "lblOk").Visible)
        Click(ed, "lblOk")
        Dim bmp = Send(ed, file)
        Assert.Equal(New Size(100, 60), bmp.Size)
        Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(20, 30).ToArgb())
        Assert.Equal(white, bmp.GetPixel(80, 30))
    End Sub

    <Fact>
    Public Sub Crop_PastThePicturesEdge_KeepsOnlyThePicture()
        Dim file As String = Nothing
        Dim ed = OpenEditor(file)
        Click(ed, "lblCrop")
        Drag(ed, 150, 20, 250, 80)
        Click(ed, "lblOk")
        Dim bmp = Send(ed, file)
        Assert.Equal(New Size(50, 60), bmp.Size)
        Assert.Equal(white, bmp.GetPixel(45, 30))
    End Sub

    ''' <summary>A bubble's text is drawn in its text colour (black), not in its red outline; its tail points where its handle is dragged.</summary>
    <Fact>
    Public Sub Bubble_TextInItsTextColour_TailTowardsItsDraggedHandle()
        Dim file As String = Nothing
        Dim ed = OpenEditor(file)
        ' The tail is dragged below the body's centre (70,50).
        DragBubbleTail(ed, New Point(148, 90), New Point(130, 94), New Point(100, 97), New Point(70, 97))
        Dim bmp = Send(ed, file)
        Dim red = 0, dark = 0, tail = 0
        For x = 30 To 110
            For y = 30 To 70
                Dim c = bmp.GetPixel(x, y)
                If IsRed(c) Then red += 1
                If c.R < 90 AndAlso c.G < 90 AndAlso c.B < 90 Then dark += 1
            Next
        Next
        For x = 62 To 78
            For y = 86 To 99
                If bmp.GetPixel(x, y).ToArgb() <> Color.Blue.ToArgb() Then tail += 1
            Next
        Next
        Assert.Equal(0, red)
        Assert.True(dark > 20, "dark text pixels: " & dark)
        Assert.True(tail > 50, "tail pixels below the body: " & tail)
    End Sub

    ''' <summary>A bubble made with a text draws that text.</summary>
    <Fact>
    Public Sub Bubble_MadeWithAText_DrawsIt()
        Dim bubble As New DrawableBubble(Color.Red, Color.White, New PictureBox(), New Panel(), 1, 20, 20, 120, 80, "WWW", textcolor1:=Color.Black)
        Dim dark = 0
        Using bmp As New Bitmap(140, 100), g = Graphics.FromImage(bmp)
            g.Clear(white)
            bubble.Draw(g)
            For x = 30 To 110
                For y = 30 To 70
                    Dim c = bmp.GetPixel(x, y)
                    If c.R < 90 AndAlso c.G < 90 AndAlso c.B < 90 Then dark += 1
                Next
            Next
        End Using
        Assert.True(dark > 20, "dark text pixels: " & dark)
    End Sub

    ''' <summary>A tail dragged up and left of the body keeps its angle within one turn: 225 degrees, not -495.</summary>
    <Fact>
    Public Sub Bubble_TailDraggedAboveItsBody_TakesItsAngleWithinOneTurn()
        Dim file As String = Nothing
        Dim ed = OpenEditor(file)
        ' The tail is dragged round to the body's top-left, 135 degrees before +X.
        DragBubbleTail(ed, New Point(148, 90), New Point(70, 97), New Point(30, 60), New Point(40, 20))
        Dim marks = DirectCast(GetType(ImageEditor).GetField("m_Picture", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(ed), DrawablePicture)
        Assert.Equal(225.0F, marks.Drawables.OfType(Of DrawableBubble)().Single().TailRotation)
    End Sub

    <Fact>
    Public Sub RotateAndGrayScale_ChangeTheWholePicture()
        Dim file As String = Nothing
        Dim ed = OpenEditor(file)
        Click(ed, "lblRotateClockwise")
        Dim bmp = Send(ed, file)
        Assert.Equal(New Size(100, 200), bmp.Size)
        Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(50, 50).ToArgb())
        Assert.Equal(white, bmp.GetPixel(50, 150))

        ed = OpenEditor(file)
        Click(ed, "lblCounterclockwise")
        Click(ed, "lblGrayScale")
        bmp = Send(ed, file)
        Assert.Equal(New Size(100, 200), bmp.Size)
        Dim gray = bmp.GetPixel(50, 150)
        Assert.True(gray.R = gray.G AndAlso gray.G = gray.B AndAlso gray.R < 100, gray.ToString())
        Dim light = bmp.GetPixel(50, 50)
        Assert.True(light.R = light.G AndAlso light.G = light.B AndAlso light.R > 250, light.ToString())
    End Sub

    <Fact>
    Public Sub UndoRemovesTheLastMark_RedoPutsItBack()
        Dim file As String = Nothing
        Dim ed = OpenEditor(file)
        Click(ed, "lblRectangle")
        Drag(ed, 120, 20, 180, 80)
        Click(ed, "lblUndo")
        Assert.Equal(white, Send(ed, file).GetPixel(120, 50))

        ed = OpenEditor(file)
        Click(ed, "lblRectangle")
        Drag(ed, 120, 20, 180, 80)
        Click(ed, "lblUndo")
        Click(ed, "lblRedo")
        Assert.True(IsRed(Send(ed, file).GetPixel(120, 50)))

        ed = OpenEditor(file)
        Click(ed, "lblRotateClockwise")
        Click(ed, "lblUndo")
        Assert.Equal(New Size(200, 100), DirectCast(Find(ed, "PicImage"), PictureBox).Image.Size)
        Click(ed, "lblRedo")
        Assert.Equal(New Size(100, 200), Send(ed, file).Size)
    End Sub

    <Fact>
    Public Sub Text_KeepsItsStyleWhenItsFamilyIsChosen()
        Dim file As String = Nothing
        Dim ed = OpenEditor(file)
        Click(ed, "lblText")
        Drag(ed, 110, 20, 195, 90)
        Click(ed, "lblFontItalic")
        Dim box = Find(ed, "PicImage").Controls.OfType(Of TextBox)().Single()
        Dim family = DirectCast(Find(ed, "cboFontFamily"), BELREDOR.Common.Roundedcombobox).CBox
        family.SelectedItem = family.Items.Cast(Of String)().First(Function(n) n <> box.Font.Name)
        GetType(ComboBox).GetMethod("OnSelectionChangeCommitted", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(family, {EventArgs.Empty})
        MiscGraphics.FONT_ITALIC = False
        Assert.Equal(family.Text, box.Font.Name)
        Assert.True(box.Font.Italic)
    End Sub

    <Fact>
    Public Sub UndoAfterAnErase_BringsTheErasedMarkBack()
        Dim file As String = Nothing
        Dim ed = OpenEditor(file)
        Click(ed, "lblRectangle")
        Drag(ed, 120, 20, 180, 80)
        Click(ed, "lblStar")
        Drag(ed, 10, 10, 90, 90)
        Click(ed, "lblEraser")
        Drag(ed, 120, 50, 120, 50)
        Click(ed, "lblUndo")
        Dim marks = DirectCast(GetType(ImageEditor).GetField("m_Picture", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(ed), DrawablePicture)
        Assert.Equal({GetType(DrawableStar), GetType(DrawableRectangle)}, marks.Drawables.Select(Function(d) d.GetType()))
        Assert.True(IsRed(Send(ed, file).GetPixel(120, 50)))
    End Sub

    <Fact>
    Public Sub Resize_TakesTheSizeOfAFreshlyDraggedRegion_CropLeavesNoGrabHandles()
        Dim file As String = Nothing
        Dim ed = OpenEditor(file)
        Click(ed, "lblCrop")
        Drag(ed, 10, 10, 90, 50)
        Click(ed, "lblResize")
        Assert.Equal(New Size(80, 40), Send(ed, file).Size)

        ed = OpenEditor(file)
        Click(ed, "lblRectangle")
        Drag(ed, 20, 10, 60, 30)
        ' The mark stays selected, as after a click on it with the pointer.
        Dim marks = DirectCast(GetType(ImageEditor).GetField("m_Picture", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(ed), DrawablePicture)
        marks.SelectedDrawable = marks.Drawables.Last()
        Click(ed, "lblCrop")
        Drag(ed, 0, 0, 80, 40)
        Click(ed, "lblOk")
        Dim bmp = Send(ed, file)
        Dim notWhiteOrRed = 0
        For x = 0 To bmp.Width - 1
            For y = 0 To bmp.Height - 1
                Dim c = bmp.GetPixel(x, y)
                If c.ToArgb() <> white.ToArgb() AndAlso Not IsRed(c) AndAlso c.ToArgb() <> Color.Blue.ToArgb() Then notWhiteOrRed += 1
            Next
        Next
        Assert.Equal(0, notWhiteOrRed)
    End Sub

    ''' <summary>While a region is dragged over a red form, GrabScreen shows the frozen screen with the dashed frame on it.</summary>
    <Fact>
    Public Sub GrabScreen_ShowsTheFrameWhileTheRegionIsDragged()
        Using marker As New Form With {.FormBorderStyle = FormBorderStyle.None, .StartPosition = FormStartPosition.Manual,
                                       .Location = New Point(0, 0), .Size = New Size(200, 200), .BackColor = Color.Red, .ShowInTaskbar = False}
            marker.Show()
            Application.DoEvents()
            Threading.Thread.Sleep(300)
            Application.DoEvents()
            Using grab As New GrabScreen(Path.GetTempPath(), "3", "#FF0000", "", "#000000", "Segoe UI", "10", False, False, False)
                grab.Show()
                Application.DoEvents()
                Raise(grab, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 20, 30, 0))
                Raise(grab, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 70, 90, 0))
                Using shown As New Bitmap(grab.BackgroundImage)
                    Assert.True(IsRed(shown.GetPixel(45, 60)))
                    Assert.Contains(Enumerable.Range(30, 60), Function(y) Not IsRed(shown.GetPixel(20, y)))
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>A red form under the pointer; ScreenClipper.Snip and GrabScreen copy a dragged region of it.</summary>
    <Fact>
    Public Sub ScreenCapture_CopiesTheDraggedRegion()
        Using marker As New Form With {.FormBorderStyle = FormBorderStyle.None, .StartPosition = FormStartPosition.Manual,
                                       .Location = New Point(0, 0), .Size = New Size(200, 200), .BackColor = Color.Red, .ShowInTaskbar = False}
            marker.Show()
            Application.DoEvents()
            Threading.Thread.Sleep(300)
            Application.DoEvents()
            Using t As New Timer With {.Interval = 300}
                AddHandler t.Tick, Sub()
                                       Dim clip = Application.OpenForms.OfType(Of ScreenClipper)().FirstOrDefault()
                                       If clip Is Nothing Then Return
                                       t.Stop()
                                       Try
                                           For Each m In {"OnMouseDown", "OnMouseMove", "OnMouseUp"}
                                               GetType(ScreenClipper).GetMethod(m, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(clip, {New MouseEventArgs(MouseButtons.Left, 1, If(m = "OnMouseDown", 20, 70), If(m = "OnMouseDown", 30, 80), 0)})
                                           Next
                                       Catch ex As Exception
                                       Finally
                                           ' The dialog must close, or the test would wait for ever.
                                           If clip.DialogResult = DialogResult.None Then clip.DialogResult = DialogResult.Cancel
                                       End Try
                                   End Sub
                t.Start()
                Dim img = ScreenClipper.Snip(Screen.PrimaryScreen)
                Assert.NotNull(img)
                Assert.Equal(New Size(50, 50), img.Size)
                Assert.True(IsRed(DirectCast(img, Bitmap).GetPixel(25, 25)))
            End Using

            Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(dir)
            Dim grab As New GrabScreen(dir, "3", "#FF0000", "", "#000000", "Segoe UI", "10", False, False, False)
            grab.Show()
            Application.DoEvents()
            Raise(grab, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 20, 30, 0))
            Raise(grab, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 70, 90, 0))
            Raise(grab, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 70, 90, 0))
            Application.DoEvents()
            Assert.True(grab.frmImageEditor.Visible)
            Dim shot = DirectCast(DirectCast(Find(grab.frmImageEditor, "PicImage"), PictureBox).Image, Bitmap)
            Assert.Equal(New Size(50, 60), shot.Size)
            Assert.True(IsRed(shot.GetPixel(25, 30)))
            Assert.Single(Directory.GetFiles(dir, "*.png"))
            grab.frmImageEditor.Close()
        End Using
    End Sub

End Class
