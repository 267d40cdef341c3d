' Draws a rounded chip for one chat room user, showing the display name and an optional close
' button. The chip does not delete anything itself; it reports removal and role changes to its
' container through events keyed by display name. When IsShowRole is set, a right-click opens a
' menu to grant or remove admin. The chosen role is stored locally, shown as a bold or regular
' name, and then raised. Every change to the font or to the close button recomputes the chip size.
Imports System.Drawing.Drawing2D
Imports System.ComponentModel

Public Class CurveUser
#Region "Declar"
    ''' <summary>
    ''' Both events identify the user by display name only, so the listener must match on that
    ''' string rather than on _userID.
    ''' </summary>
    Public Event RemoveUser(ByVal displayname As String)
    Public Event UpdateRole(ByVal displayname As String, ByVal role As String)
    Dim _userID As Integer
    Dim _displayName As String
    Dim _nameBold As Boolean
    ''' <summary>
    ''' Holds Nothing until SetRole runs with IsShowRole set; until then a right-click matches no
    ''' case and shows no menu.
    ''' </summary>
    Dim _role As String
    ''' <summary>
    ''' Gates both the right-click menu and SetRole, so it must be set before SetRole is called or
    ''' the role is ignored.
    ''' </summary>
    Public IsShowRole As Boolean
    Public UserKey As String
#End Region
#Region "Load"
    Dim _canDelete As Boolean = True
    Public Property CanDelete() As Boolean
        Get
            Return _canDelete
        End Get
        Set(ByVal value As Boolean)
            _canDelete = value
            lblClose.Visible = value
            ' The chip is resized after the close button is shown or hidden.
            SetSize()
        End Set
    End Property
    Public Property NameBold() As Boolean
        Get
            Return _nameBold
        End Get
        Set(ByVal value As Boolean)
            _nameBold = value
            lblDisplayname.Font = New Font(lblDisplayname.Font, IIf(value, FontStyle.Bold, FontStyle.Regular))
            SetSize()
        End Set
    End Property
    ''' <summary>
    ''' The field initializer has already set _canDelete to True, so the first SetSize reserves room
    ''' for the close button.
    ''' </summary>
    Sub New(ByVal displayname As String)
        MyBase.DoubleBuffered = True
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        InitializeComponent()
        _displayName = displayname
        lblDisplayname.Text = displayname
        SetSize()
    End Sub
    ''' <summary>
    ''' Example: a 60 px label with a 16 px close button gives 60+16+10 = 86 px; with deletion off
    ''' it gives 60+5 = 65 px. The height follows the label.
    ''' </summary>
    Private Sub SetSize()
        Me.Size = New Size(lblDisplayname.Width + IIf(_canDelete, lblClose.Width + 10, 5), lblDisplayname.Height)
    End Sub
#End Region
#Region "Paint"
    ''' <summary>
    ''' Fills the whole client area as a rounded rectangle with a corner value of 8; the Using
    ''' blocks dispose the brush and pen on every paint.
    ''' </summary>
    Private Sub MailUsers_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles Me.Paint
        Dim rect As New RectangleF(6, 1, Me.Width, Me.Height)
        Using gradientBrush As Brush = New LinearGradientBrush(Me.ClientRectangle, ColorTranslator.FromHtml("#e5f1fe"), ColorTranslator.FromHtml(" #e5f1fe"), LinearGradientMode.Vertical)


        Using bordercolor As New Pen(Color.LightYellow, 1.0F)

            GraphicsHelper.FillRoundedRectangle(e.Graphics, New Rectangle(ClientRectangle.X, ClientRectangle.Y, ClientRectangle.Width, ClientRectangle.Height), gradientBrush, 8)
        End Using
        End Using

    End Sub
#End Region
#Region "Action"
    Public Sub CloseUser()
        RaiseEvent RemoveUser(_displayName)
    End Sub

    Private Sub RaiseUpdateRole(ByVal role As String)
        RaiseEvent UpdateRole(_displayName, role)
    End Sub

    ''' <summary>
    ''' The hover and leave handlers swap the close image and cursor as a pair, so the button
    ''' returns to its normal look when the pointer leaves.
    ''' </summary>
    Private Sub lblClose_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblClose.MouseHover
        Me.lblClose.Cursor = Cursors.Hand
        lblClose.Image = My.Resources.closegc1

    End Sub
    Private Sub lblClose_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblClose.MouseLeave
        Me.lblClose.Cursor = Cursors.Default
        lblClose.Image = My.Resources.closegc
    End Sub
    Private Sub lblClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblClose.Click

        RaiseEvent RemoveUser(_displayName)
    End Sub

    Private Sub lblDisplayname_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblDisplayname.MouseDown
        Try
            If Not IsShowRole Then Exit Sub
            If e.Button = Windows.Forms.MouseButtons.Right Then
                ' Owners are offered the same "remove admin" entry as admins.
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
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any code other than A or O, including a null or empty role mapped to M, renders the name in
    ''' regular weight.
    ''' </summary>
    Sub SetRole(ByVal role As String)
        Try
            If Not IsShowRole Then Exit Sub
            If String.IsNullOrEmpty(role) Then role = ChatRoomUserRole.Member
            Me._role = role
            Select Case _role
                Case ChatRoomUserRole.Admin, ChatRoomUserRole.Owner
                    NameBold = True
                Case Else
                    NameBold = False
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The role is applied locally before the event is raised, so listeners see the chip already
    ''' updated.
    ''' </summary>
    Private Sub mnuAdmin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAdmin.Click
        SetRole(ChatRoomUserRole.Admin)
        RaiseUpdateRole(ChatRoomUserRole.Admin)
    End Sub

    Private Sub mnuremoveadmin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuremoveadmin.Click
        SetRole(ChatRoomUserRole.Member)
        RaiseUpdateRole(ChatRoomUserRole.Member)
    End Sub
    Sub SetBackColor()
        Me.BackColor = Template.BACKGROUND_COLOR
    End Sub

    ''' <summary>
    ''' The new font is always Regular, so bold set by NameBold is lost until NameBold is assigned
    ''' again.
    ''' </summary>
    Public Sub SetFontSize(fontSize As Single)
        lblDisplayname.Font = New Font(lblDisplayname.Font.FontFamily, fontSize, FontStyle.Regular)
        SetSize()
    End Sub
#End Region

End Class
