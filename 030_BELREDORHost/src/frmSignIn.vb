''' <summary>Asks where and as whom to sign in, signs in through the host and shows 017's error when it fails.</summary>
Public Class frmSignIn
    Inherits Form

    Private ReadOnly _host As PluginHost
    Private ReadOnly txtServer As New TextBox With {.Text = My.Settings.ServerAddress}
    Private ReadOnly txtPort As New TextBox With {.Text = CStr(My.Settings.ServerPort)}
    Private ReadOnly txtUser As New TextBox With {.Text = My.Settings.UserName}
    Private ReadOnly txtPassword As New TextBox With {.UseSystemPasswordChar = True}
    Private ReadOnly lblError As New Label With {.ForeColor = Color.DarkRed, .AutoSize = True, .MaximumSize = New Size(300, 0)}
    Private WithEvents btnSignIn As New Button With {.Text = "Sign in", .AutoSize = True}

    Public Sub New(host As PluginHost)
        _host = host
        Text = "Sign in"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        Dim grid As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Padding = New Padding(10)}
        For Each row In {("Server", txtServer), ("Port", txtPort), ("User name", txtUser), ("Password", txtPassword)}
            grid.Controls.Add(New Label With {.Text = row.Item1, .AutoSize = True, .Anchor = AnchorStyles.Left})
            row.Item2.Width = 200
            grid.Controls.Add(row.Item2)
        Next
        grid.Controls.Add(btnSignIn)
        grid.Controls.Add(lblError)
        Controls.Add(grid)
        AcceptButton = btnSignIn
    End Sub

    Private Sub btnSignIn_Click(sender As Object, e As EventArgs) Handles btnSignIn.Click
        lblError.Text = String.Empty
        btnSignIn.Enabled = False
        UseWaitCursor = True
        Dim err = _host.SignIn(txtServer.Text.Trim(), CInt(Val(txtPort.Text)), txtUser.Text.Trim(), txtPassword.Text)
        UseWaitCursor = False
        btnSignIn.Enabled = True
        If err IsNot Nothing Then
            lblError.Text = err
            Return
        End If
        My.Settings.ServerAddress = txtServer.Text.Trim()
        My.Settings.ServerPort = CInt(Val(txtPort.Text))
        My.Settings.UserName = txtUser.Text.Trim()
        My.Settings.Save()
        DialogResult = DialogResult.OK
    End Sub
End Class
