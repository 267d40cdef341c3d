' Defines a grid text cell that carries a set of row-state values (flags, identifiers, message
' text, dates) together with an optional image. The Image property resolves which image applies:
' the cell's own image first, then the image of its owning TextAndImageColumn. Setting an image
' widens the cell's left padding to the image width so the text starts after it. Clone must copy
' every value, because the grid builds its cells by cloning a template, so Clone and the property
' list must change together.
Imports System.Drawing.Image
Imports System.Windows.Forms
Imports OM.Packet

Public Class TextAndImageCell
    Inherits System.Windows.Forms.DataGridViewTextBoxCell
    ''' <summary>
    ''' The row-state properties have no logic of their own. Their initializers are the values a
    ''' fresh cell starts with, and each property must also appear in Clone's With block.
    ''' </summary>
    Public Property mrow As Boolean = False
    Public Property dblclickrow As Boolean = False
    Public Property mouseoverrow As Boolean = False
    Public Property mouserightclickrow As Boolean = False
    Public Property User() As Boolean
    Public Property GroupName() As String = String.Empty
    Public Property CustomChatGroupName() As String = String.Empty
    Public Property status() As BELREDOR.User.UserStatus
    Public Property LeaveChatroom() As Boolean
    Public Property role() As String
    Public Property chatroomUserscount() As String
    Public Property ModelName() As String = String.Empty
    Public Property chatroomid() As String
    Public Property message() As String
    Public Property messageId() As String
    Public Property UserId() As Integer = 0
    Public Property sortorder() As Integer = 0
    Public Property Key() As BELREDOR.Packet.Jid
    Public Property Expand() As Boolean = True
    Public Property Recentcount() As Boolean = False
    Public Property incoming() As Boolean = False
    Public Property NewMessage() As Boolean = False
    Public Property IsAcknowledgement() As Boolean = False
    Public Property IsTyping() As Boolean = False
    Public Property IsDraft() As Boolean = False
    Public Property LastMessage() As String = String.Empty
    Public Property TypingMessage() As String = String.Empty
    Public Property DraftMessage() As String = String.Empty
    Public Property ckey() As String
    Public Property CustomGroupId() As String = String.Empty
    Public Property FromName() As String = String.Empty
    Public Property IsUnread As Boolean = True
    Public Property IsDelivered As Boolean = False
    Public Property IsServerDelivered As Boolean = False
    Public Property IsEdit As Boolean = False
    Public Property IsTerminalClient As Boolean = False
    Public Property DeviceImage As Image = Nothing
    Public Property IsCustomgroup As Boolean = False
    Public Property IsUsersSearch As Boolean = False
    Public Property MessageUpdatedDate As Date = #1/1/1900#
    Public Property IsDefaultGroup As Boolean = False
    Public Property IsMessage As Boolean = False
    Public Property MsgDate As System.DateTime
    Public Property MsgDateOnly As String
    Public Property Mailsent As String
    Public Property Rank As Long

    Public Overrides Function Clone() As Object
        ' The image, its size and the properties above are copied here.
        Dim DataGridViewCellClone As TextAndImageCell = TryCast(MyBase.Clone(), TextAndImageCell)
        ' MyBase.Clone brings over only base DataGridViewCell state, so any property left out
        ' below would reappear on the copy at its initializer default. The image fields are
        ' assigned directly rather than through Image, so the setter's padding calculation is not
        ' run again.
        DataGridViewCellClone._imageValue = Me._imageValue
        DataGridViewCellClone._imageSize = Me._imageSize
        With DataGridViewCellClone
            .mrow = Me.mrow : .dblclickrow = Me.dblclickrow : .mouseoverrow = Me.mouseoverrow
            .mouserightclickrow = Me.mouserightclickrow : .User = Me.User : .GroupName = Me.GroupName
            .CustomChatGroupName = Me.CustomChatGroupName : .status = Me.status : .LeaveChatroom = Me.LeaveChatroom
            .role = Me.role : .chatroomUserscount = Me.chatroomUserscount : .ModelName = Me.ModelName
            .chatroomid = Me.chatroomid : .message = Me.message : .messageId = Me.messageId
            .UserId = Me.UserId : .sortorder = Me.sortorder : .Key = Me.Key : .Expand = Me.Expand
            .Recentcount = Me.Recentcount : .incoming = Me.incoming : .NewMessage = Me.NewMessage
            .IsAcknowledgement = Me.IsAcknowledgement : .IsTyping = Me.IsTyping : .IsDraft = Me.IsDraft
            .LastMessage = Me.LastMessage : .TypingMessage = Me.TypingMessage : .DraftMessage = Me.DraftMessage
            .ckey = Me.ckey : .CustomGroupId = Me.CustomGroupId : .FromName = Me.FromName
            .IsUnread = Me.IsUnread : .IsDelivered = Me.IsDelivered : .IsServerDelivered = Me.IsServerDelivered
            ' DeviceImage, like _imageValue, is an Image object assigned by reference. The
            ' original and the clone therefore share one instance, and disposing it through either
            ' one affects both.
            .IsEdit = Me.IsEdit : .IsTerminalClient = Me.IsTerminalClient : .DeviceImage = Me.DeviceImage
            .IsCustomgroup = Me.IsCustomgroup : .IsUsersSearch = Me.IsUsersSearch
            .MessageUpdatedDate = Me.MessageUpdatedDate : .IsDefaultGroup = Me.IsDefaultGroup
            .IsMessage = Me.IsMessage : .MsgDate = Me.MsgDate : .MsgDateOnly = Me.MsgDateOnly
            .Mailsent = Me.Mailsent : .Rank = Me.Rank
        End With
        Return DataGridViewCellClone
    End Function

#Region "Properties"
    ''' <summary>
    ''' A cell outside a TextAndImageColumn only ever returns its own image. Otherwise the cell's
    ''' own image wins and the column's image is the fallback, which may itself be Nothing.
    ''' </summary>
    Public Property Image() As Image
        Get
            ' If the user hasn't set an image on this cell specifically, we'll 
            ' return the image on the column, which might be null if it hasn't been set.
            If Me.OwningColumn Is Nothing OrElse Me.OwningTextAndImageColumn Is Nothing Then
                Return Me._imageValue

            ElseIf Me._imageValue IsNot Nothing Then
                Return Me._imageValue
            Else
                Return Me.OwningTextAndImageColumn.Image
            End If
        End Get
        Set(value As Image)
            ' We must set the cell's DefaultCellStyle.Padding so that the cell respects the 
            ' image's width.  Setting DefaultCellStyle.Padding will automatically update 
            ' InheritedStyle.Padding.  We use the value of InheritedStyle.Padding as the basis of 
            ' the new left padding.
            Me._imageValue = value
            ' The size is cached here so that Clone can carry it along with the image.
            Me._imageSize = value.Size
            Dim inheritedPadding As Padding = Me.InheritedStyle.Padding
            ' Only the left side is replaced, and the inherited left value is dropped rather than
            ' added to. For example, a 16-pixel-wide image with inherited padding (2,3,4,5) gives
            ' Style.Padding (16,3,4,5). Because this is written to the cell's own Style, it
            ' overrides the column's DefaultCellStyle padding for this cell alone.
            Me.Style.Padding = New Padding(Me._imageSize.Width, inheritedPadding.Top, inheritedPadding.Right, inheritedPadding.Bottom)
        End Set
    End Property
#End Region

#Region "Drawing Methods"

    ''' <summary>
    ''' TryCast yields Nothing when the owning column is absent or is not a TextAndImageColumn. That
    ''' steers the Image getter to the cell's own value.
    ''' </summary>
    Private ReadOnly Property OwningTextAndImageColumn As TextAndImageColumn
        Get
            Return TryCast(Me.OwningColumn, TextAndImageColumn)
        End Get
    End Property

    Private _imageValue As Image
    Private _imageSize As Size
#End Region


End Class
