' Shows a small alert popup at the lower right of the primary screen that slides open, waits, then
' shrinks and closes itself. Two timers drive it: tmrOpenClose animates in whichever direction
' _open says, and tmrAlert, started once opening ends, clears _open so the same animation timer
' runs the close. Each alert registers in the shared ModCommon.ALERTFORMS under its handle string,
' which decides its stacking slot, and removes itself once shrunk. Clicking the link opens the
' mail list and shows the inbox row matching the stored file value.
Imports BELREDOR.Plugin

Public Class frmAlert

    Public AlertIndex As Long
    Private _mfile As String
    Private _open As Boolean = True
    Private _pluginHost As IPluginHost

    Public Sub New(pluginHost As IPluginHost, msg As String, Duration As Integer, nfile As String)
        MyBase.New()
        InitializeComponent()
        _pluginHost = pluginHost
        _mfile = nfile
        Dim r As Rectangle = SystemInformation.WorkingArea
        ' Windows 7 has a larger taskbar
        Dim wRight As Integer = r.Left + r.Width - Width
        Dim wBottom As Integer = r.Top + r.Height - Height

        ' Change thr start location so it will appear in the right location
        ' if there is a taskbar in the left or top of the screen
        wRight = Screen.PrimaryScreen.WorkingArea.Width - Width
        wBottom = Screen.PrimaryScreen.WorkingArea.Height - Height
        LinkLabel1.Text = msg
        Me.tmrAlert.Interval = 6000
        ModCommon.ALERTFORMS.Add(Me.Handle.ToString(), Me)
        Me.Width = 176
        Me.Height = 38
        Me.Left = wRight
        If ModCommon.ALERTFORMS.Count <= 1 Then
            ModCommon.ALERTCOUNT = 2
            AlertIndex = 2
        Else
            ModCommon.ALERTCOUNT = ModCommon.ALERTFORMS.Count + 1
            AlertIndex = ModCommon.ALERTCOUNT
        End If
        ' The first alert takes index 2 and later ones take the registered count plus one; index 2
        ' gives Top = wBottom - 60 + 80 = wBottom + 20, and index 4 gives wBottom - 100.
        Me.Top = CInt(wBottom - (60 * (AlertIndex - 1)) + 80)
        Me.tmrOpenClose.Enabled = True
        Me.Show()
    End Sub

    Private Sub tmrAlert_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrAlert.Tick
        ' Disabled here so the display delay fires only once before closing starts.
        tmrAlert.Enabled = False
        _open = False
        tmrOpenClose.Enabled = True
    End Sub

    Private Sub tmrOpenClose_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrOpenClose.Tick
        ' Opening grows 3 pixels per tick while moving up by the same amount; from 38 it passes
        ' 41, 44 up to 59, then stops at 62.
        If _open AndAlso Me.Height < 60 Then
            Me.Height += 3
            Me.Top -= 3
        ElseIf Not _open Then
            Me.Height -= 2
            Me.Top += 2
            ' Closing shrinks 2 pixels per tick, so from 62 it reaches 48 after seven ticks and is
            ' then removed.
            If Me.Height < 50 Then
                ' The key must be the same handle string used when registering, and is removed
                ' before Close and Dispose.
                ModCommon.ALERTFORMS.Remove(Me.Handle.ToString())
                Me.Close()
                Me.Dispose(True)
            End If
        Else
            ' Fully open: stop animating and start the 6-second display delay.
            tmrOpenClose.Enabled = False
            tmrAlert.Enabled = True
        End If
    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        _pluginHost.OpenListForm(GetType(frmMail).FullName)
        Dim flist As frmMail = TryCast(_pluginHost.GetListForm, frmMail)
        If flist IsNot Nothing Then
            For Each r As DataGridViewRow In flist.dgvMailInbox.Rows
                ' The first column's cell mdate is compared with the stored file value; the first
                ' match is opened, the host window flashes, and the search stops.
                If CType(flist.dgvMailInbox.Item(0, r.Index()), BELREDOR.Common.MailTextAndImageCell).mdate = _mfile Then
                    flist.ClickMailToView(r.Index, flist.dgvMailInbox, False, False, False, False, False)
                    _pluginHost.FlashWindowHandle()
                    Return
                End If

            Next
        End If
    End Sub
    Private Sub frmAlert_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Load runs when the constructor calls Show, so this translated text replaces the message
        ' passed in.
        LinkLabel1.Text = ChangeLanguageForText("You Have a Message")
    End Sub

End Class
