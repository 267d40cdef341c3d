Namespace BELREDOR.Plugin
''' <summary>Borderless window with its own title bar (icon, title, minimise, maximise, close): the base of Details
''' and of the plug-ins' popups.</summary>
Public Class frmBorder
    Inherits Form

    Public WithEvents pnlTitlebar As Panel
    Public WithEvents lblOMicon As Label
    Public WithEvents lblTitle As TitleLabel
    Public WithEvents lblMin As Label
    Public WithEvents lblMax As Label
    Public WithEvents lblClose As Label

    Public Sub New()
        pnlTitlebar = New Panel With {.Dock = DockStyle.Top, .Height = 25}
        lblOMicon = New Label With {.Dock = DockStyle.Left, .Width = 26}
        lblTitle = New TitleLabel With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .ContainerForm = Me}
        lblMin = New Label With {.Dock = DockStyle.Right, .Width = 25, .Text = "_", .TextAlign = ContentAlignment.MiddleCenter}
        lblMax = New Label With {.Dock = DockStyle.Right, .Width = 25, .Text = "□", .TextAlign = ContentAlignment.MiddleCenter, .Tag = "Normal"}
        lblClose = New Label With {.Dock = DockStyle.Right, .Width = 25, .Text = "×", .TextAlign = ContentAlignment.MiddleCenter}
        pnlTitlebar.Controls.AddRange(New Control() {lblTitle, lblOMicon, lblMin, lblMax, lblClose})
        Controls.Add(pnlTitlebar)
        FormBorderStyle = FormBorderStyle.None
    End Sub

    Private Sub lblClose_Click(sender As Object, e As EventArgs) Handles lblClose.Click
        Close()
    End Sub

    Private Sub lblMin_Click(sender As Object, e As EventArgs) Handles lblMin.Click
        WindowState = FormWindowState.Minimized
    End Sub

    Private Sub lblMax_Click(sender As Object, e As EventArgs) Handles lblMax.Click
        ' Tag "Max" marks a maximised window (Details.SetMeActive restores to it).
        If lblMax.Tag = "Max" Then
            WindowState = FormWindowState.Normal
            lblMax.Tag = "Normal"
        Else
            WindowState = FormWindowState.Maximized
            lblMax.Tag = "Max"
        End If
    End Sub

    Public Sub SetBGColor(isDark As Boolean, activeColor As Color, inactiveColor As Color, Optional border As String = "")
        Dim back As Color = If(Form.ActiveForm Is Me, activeColor, inactiveColor)
        Dim fore As Color = If(isDark, Color.White, Color.Black)
        pnlTitlebar.BackColor = back
        For Each c As Control In pnlTitlebar.Controls
            c.ForeColor = fore
        Next
        If Not String.IsNullOrEmpty(border) Then BackColor = ColorTranslator.FromHtml(border)
    End Sub

    ''' <summary>Shows or hides the title bar, with this title (for a window shown inside another).</summary>
    Public Sub ShowBorder(isShow As Boolean, title As String)
        pnlTitlebar.Visible = isShow
        lblTitle.Text = title
    End Sub

    Public Sub HideMinMaxButton()
        lblMin.Visible = False
        lblMax.Visible = False
    End Sub

    Public Sub SetWindowPosition(x As Integer, y As Integer)
        StartPosition = FormStartPosition.Manual
        Location = New Point(x, y)
    End Sub
End Class

''' <summary>Title label that drags its borderless ContainerForm.</summary>
Public Class TitleLabel
    Inherits Label

    Public Property ContainerForm As Form
    Private _grip As Point

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        _grip = e.Location
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        If e.Button = MouseButtons.Left AndAlso ContainerForm IsNot Nothing Then
            ContainerForm.Location = New Point(ContainerForm.Left + e.X - _grip.X, ContainerForm.Top + e.Y - _grip.Y)
        End If
        MyBase.OnMouseMove(e)
    End Sub
End Class
End Namespace
