' A text-box grid cell for group members that stores a user id, status, role and removal flag next
' to an optional image. Its Image getter and setter work like the desk cell's: it falls back to
' the owning TextAndImageColumn's image, and the left padding is set to the image width. There is
' no Paint override here, so mrow is stored but not drawn by this cell.
Imports System.Drawing.Drawing2D

Public Class GroupsTextAndImageCell
    Inherits DataGridViewTextBoxCell

    Private _imageValue As Image
    Private _imageSize As Size

    Public Property mrow As Boolean = False

    Public Property UserId As Integer = 0
    Public Property status As BELREDOR.User.UserStatus
    ''' <summary>
    ''' Defaults to True, unlike the other Boolean flag here.
    ''' </summary>
    Public Property RemoveGCUser As Boolean = True
    Public Property role As String

    Public Property Image As Image
        Get
            If Me.OwningColumn Is Nothing OrElse Me.OwningTextAndImageColumn Is Nothing Then
                Return Me._imageValue
            ElseIf Me._imageValue IsNot Nothing Then
                Return Me._imageValue
            Else
                Return Me.OwningTextAndImageColumn.Image
            End If
        End Get
        Set(ByVal value As Image)
            Me._imageValue = value
            ' A Nothing value cannot be set, because its Size is read.
            Me._imageSize = value.Size
            Dim r As Padding = Me.InheritedStyle.Padding
            Me.Style.Padding = New System.Windows.Forms.Padding(Me._imageSize.Width, r.Top, r.Right, r.Bottom)
        End Set
    End Property

    Private ReadOnly Property OwningTextAndImageColumn() As TextAndImageColumn
        Get
            Return TryCast(Me.OwningColumn, TextAndImageColumn)
        End Get
    End Property

End Class
