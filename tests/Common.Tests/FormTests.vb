Imports System.Threading
Imports BELREDOR.Common
Imports Xunit

Public Class FormTests

    ''' <summary> A screen made of the shared controls shows and repaints under Xvfb without an exception. </summary>
    <Fact>
    Public Sub FormOfCommonControls_ShowsWithoutException()
        Dim errors As New List(Of Exception)
        Dim handler As ThreadExceptionEventHandler = Sub(s, e) errors.Add(e.Exception)
        AddHandler Application.ThreadException, handler
        Try
            Using f As New Form With {.Size = New Size(420, 520)}
                Dim panel As New SlimScrollPanel With {.Dock = DockStyle.Fill, .AutoScroll = True}
                Dim search As New FlatTextBox With {.Dock = DockStyle.Top, .WaterMarkText = "Search"}
                Dim combo As New Roundedcombobox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}
                combo.CBox.Items.AddRange({"Low", "High"})
                combo.CBox.SelectedIndex = 1
                Dim font As New FlatDropDown With {.Dock = DockStyle.Top, .HideBottomBorder = True}
                Dim login As New StyleTextBox With {.Dock = DockStyle.Top, .WaterMarkText = "User Name"}
                Dim due As New CustomDateTimePicker With {.Dock = DockStyle.Top, .Enabled = False, .BackDisabledColor = Color.Black}
                Dim status As New StatusLabel With {.Dock = DockStyle.Top, .Text = "Online"}
                Dim arrow As New CustomArrowComboBox With {.Dock = DockStyle.Top}
                panel.Controls.AddRange(New Control() {New RoundedPanel With {.Dock = DockStyle.Top, .Height = 900}, arrow, status, due, login, font, combo, search})
                f.Controls.Add(panel)
                f.Show()
                For i = 1 To 20
                    Application.DoEvents()
                Next
                login.SetThemeColor()
                f.Refresh()
                Application.DoEvents()

                Assert.True(search.Visible AndAlso combo.Visible AndAlso due.Visible)
                Assert.Equal("Search", search.TBox.Text)
                Assert.Equal("High", combo.CBox.Text)
                f.Close()
            End Using
        Finally
            RemoveHandler Application.ThreadException, handler
        End Try
        Assert.Empty(errors)
    End Sub

    ''' <summary> Undo after an undo and new typing goes back to the text before the typing. </summary>
    <Fact>
    Public Sub UndoTextBox_UndoAfterRetypingRestoresTheStateBeforeIt()
        Using tb As New UndoTextBox()
            tb.CreateControl()
            tb.Text = "a"
            tb.Text = "ab"
            tb.Text = "abc"
            tb.Undo()
            Assert.Equal("ab", tb.Text)
            tb.Text = "abd"
            tb.Undo()
            Assert.Equal("ab", tb.Text)
        End Using
    End Sub

End Class
