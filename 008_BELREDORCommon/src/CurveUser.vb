' Shows one user as a rounded, double-buffered chip holding a display name and an optional close
' label, and sizes itself from those two labels. Clicking the close label, or calling CloseUser,
' raises RemoveUser. When IsShowRole is true, SetRole stores a role code from ChatRoomUserRole and
' bolds admins and owners. A right-click on the name then opens a menu to promote or demote the
' user, which updates the chip and raises UpdateRole. Both events carry the display name given to
' the constructor, so listeners identify users by that name.
Imports BELREDOR.Common.GraphicsHelper
Imports System.Drawing.Drawing2D

Public Class CurveUser
    Inherits Panel

#Region "Event"

    Public Event RemoveUser(ByVal displayname As String)

    Public Event UpdateRole(ByVal displayname As String, ByVal role As String)

#End Region

#Region "Declare"

    Private _userID As Int32
    ''' <summary>
    ''' Set once in the constructor and sent with every event raised here.
    ''' </summary>
    Private _displayName As String

#End Region

#Region "Property"

    Private _canDelete As Boolean = True

    Public Property CanDelete As Boolean
        Set(ByVal value As Boolean)
            _canDelete = value
            lblClose.Visible = value
            ' The chip's width depends on whether the close label counts, so it is resized here.
            Me.SetSize()
        End Set
        Get
            Return _canDelete
        End Get
    End Property

    Public Property NameBold As Boolean
        Set(ByVal value As Boolean)
            _nameBold = value
            lblDisplayname.Font = New Font(lblDisplayname.Font, IIf(value, FontStyle.Bold, FontStyle.Regular))
            Me.SetSize()
        End Set
        Get
            Return _nameBold
        End Get
    End Property

    Private _nameBold As Boolean
#End Region

#Region "Init"

    Public Sub New(ByVal displayname As String)
        MyBase.New()
        Me.DoubleBuffered = True
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        ' Add any initialization after the InitializeComponent() call.
        _displayName = displayname
        lblDisplayname.Text = displayname
        Me.SetSize()
    End Sub

    Private Sub SetSize()
        ' For example, a name 80 px wide with a 16 px close label gives 80 + 16 + 10 = 106 px, or
        ' 80 + 5 = 85 px when CanDelete is false. The height always matches the name label.
        Me.Size = New Size(lblDisplayname.Width + IIf(_canDelete, lblClose.Width + 10, 5), lblDisplayname.Height)
    End Sub

    Private Sub MailUsers_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        Dim rectIRF As New RectangleF(6, 1, Me.Width, Me.Height)

        Using br2 As Brush = New LinearGradientBrush(Me.ClientRectangle, ColorTranslator.FromHtml("#e5f1fe"), ColorTranslator.FromHtml(" #e5f1fe"), LinearGradientMode.Vertical)

        Using gp3 As New Pen(Color.LightYellow, 1)

            GraphicsHelper.FillRoundedRectangle(e.Graphics, New Rectangle(Me.ClientRectangle.X, Me.ClientRectangle.Y, Me.ClientRectangle.Width, Me.ClientRectangle.Height), br2, 8)
        End Using
        End Using
    End Sub
#End Region

#Region "EVENT"

    Public Sub CloseUser()
        ' Raises the same event as clicking the close label, so a host can remove the chip without
        ' a click.
        RaiseEvent RemoveUser(_displayName)
    End Sub

    Private Sub RaiseUpdateRole(ByVal role As String)
        RaiseEvent UpdateRole(_displayName, role)
    End Sub

    Private Sub lblClose_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles lblClose.MouseHover
        Me.lblClose.Cursor = Cursors.Hand
        Me.lblClose.Image = My.Resources.closegc1
    End Sub

    Private Sub lblClose_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles lblClose.MouseLeave
        Me.lblClose.Cursor = Cursors.Default
        Me.lblClose.Image = My.Resources.closegc
    End Sub

    Private Sub lblClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblClose.Click
        RaiseEvent RemoveUser(_displayName)
    End Sub

    Private Sub lblDisplayname_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblDisplayname.MouseDown
        Try
            ' _role stays Nothing until SetRole runs, and Nothing matches no Case below, so no
            ' menu opens before a role is set.
            If Not IsShowRole Then Exit Sub

            If e.Button = Windows.Forms.MouseButtons.Right Then

                ' Owners get the same menu as admins, so an owner can be demoted to Member from
                ' here.
                Select Case _role
                    Case ChatRoomUserRole.Admin, ChatRoomUserRole.Owner
                        mnuAdmin.Visible = False
                        mnuremoveadmin.Visible = True
                        mnuSetAdmin.Show(lblDisplayname, e.X, e.Y)
                    Case ChatRoomUserRole.Member
                        mnuAdmin.Visible = True
                        mnuremoveadmin.Visible = False
                        mnuSetAdmin.Show(lblDisplayname, e.X, e.Y)
                End Select

            End If

        Catch ex As Exception
            ' Errors are logged and swallowed, so a failed right-click simply shows no menu.
            Func.LogData(ex)
        End Try
    End Sub

    Private _role As String
    Public IsShowRole As Boolean
    Public UserKey As String

    Public Sub SetRole(role As String)
        Try
            ' SetRole does nothing unless IsShowRole is already true, so set IsShowRole first.
            If Not IsShowRole Then Exit Sub

            If String.IsNullOrEmpty(role) Then
                role = ChatRoomUserRole.Member
            End If
            _role = role
            ' Any code other than Admin or Owner, including unknown ones, shows the name in
            ' regular weight.
            Select Case _role
                Case ChatRoomUserRole.Admin, ChatRoomUserRole.Owner
                    Me.NameBold = True
                Case Else
                    Me.NameBold = False
            End Select

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuAdmin_Click(sender As Object, e As System.EventArgs) Handles mnuAdmin.Click
        ' The local role changes before listeners hear of it, so the chip is already updated when
        ' UpdateRole arrives.
        SetRole(ChatRoomUserRole.Admin)
        RaiseUpdateRole(ChatRoomUserRole.Admin)
    End Sub
    Private Sub mnuremoveadmin_Click(sender As Object, e As System.EventArgs) Handles mnuremoveadmin.Click
        SetRole(ChatRoomUserRole.Member)
        RaiseUpdateRole(ChatRoomUserRole.Member)
    End Sub

    Public Sub SetBackColor()
        Me.BackColor = Template.BACKGROUND_COLOR
    End Sub

    Public Sub SetFontSize(ByVal fontSize As Single)
        ' Forces Regular style, which drops any bold set through NameBold, while _nameBold stays
        ' unchanged.
        lblDisplayname.Font = New Font(lblDisplayname.Font.FontFamily, fontSize, FontStyle.Regular)
        Me.SetSize()
    End Sub

#End Region


End Class
''' <summary>
''' One-letter codes compared as plain strings by SetRole and the right-click menu.
''' </summary>
Public Class ChatRoomUserRole
    Public Const Owner As String = "O"
    Public Const Admin As String = "A"
    Public Const Member As String = "M"
End Class
