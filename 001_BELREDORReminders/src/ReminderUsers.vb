''' <summary>
''' A recipient chip in frmAddReminder's "to" row: the user's name and a close mark. Closing it
''' (the mark, or Backspace in the text box through CloseUser) raises RemoveUser with the name.
''' </summary>
Public Class ReminderUsers
    Inherits UserControl

    Public Event RemoveUser(username As String)

    Public ReadOnly uname As String
    Private ReadOnly lblName As New Label With {.AutoSize = True, .Dock = DockStyle.Left, .Padding = New Padding(4, 3, 2, 0)}
    Private ReadOnly lblClose As New Label With {.AutoSize = True, .Dock = DockStyle.Right, .Text = "x", .Cursor = Cursors.Hand, .Padding = New Padding(2, 3, 4, 0)}

    Public Sub New(username As String)
        uname = username
        lblName.Text = username
        Height = 22
        Margin = New Padding(2)
        BackColor = Color.Gainsboro
        Controls.Add(lblName)
        Controls.Add(lblClose)
        Width = TextRenderer.MeasureText(username, lblName.Font).Width + 30
        AddHandler lblClose.Click, Sub() CloseUser()
    End Sub

    Public Sub CloseUser()
        RaiseEvent RemoveUser(uname)
    End Sub
End Class
