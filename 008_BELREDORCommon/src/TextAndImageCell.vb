' Defines four DataGridView text cells for mail, notes, plain and reminder rows, each carrying
' per-row data as properties alongside the displayed text. The mail, plain and reminder cells hold
' an optional image that falls back to the owning TextAndImageColumn's image. Setting that image
' pushes the cell text right by the image's width through left padding. The notes and reminder
' cells override Paint: the base text box cell draws first, then each draws over it inside a
' graphics container so its clipping ends with the call.
Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D

''' <summary>
''' Has no Paint override, so the base text box drawing is all that shows, and its image affects
''' layout only through the padding its setter applies.
''' </summary>
Public Class MailTextAndImageCell
    Inherits DataGridViewTextBoxCell

    Private _imageValue As Image
    Private _imageSize As Size
    Public Property mrow() As Boolean = False
    Public Property priority As String
    Public Property file As String
    Public Property mdate As String
    Public Property tablename() As String = String.Empty
    Public Property mbold() As String = CStr(False)
    Public Property LastMessage As String = String.Empty
    Public Property ToUsers() As String = String.Empty
    Public Property checked As Boolean
    Public _closerect As Rectangle


    ''' <summary>
    ''' The cell's own image wins when set. Otherwise the column's image is used, but only when the
    ''' owning column is a TextAndImageColumn. With no column, or a column of another type, the
    ''' result can be Nothing.
    ''' </summary>
    Public Property Image() As Image
        Get
            If OwningColumn Is Nothing OrElse OwningTextAndImageColumn Is Nothing Then
                Return _imageValue
            Else
                If _imageValue IsNot Nothing Then
                    Return _imageValue
                Else
                    Return OwningTextAndImageColumn.Image
                End If
            End If
        End Get

        Set(ByVal value As Image)
            _imageValue = value
            ' The value must not be Nothing, since its Size is read here.
            _imageSize = value.Size
            Dim inheritedPadding As Padding = InheritedStyle.Padding
            ' Only the left padding changes, so text starts after the image. For example, a 16x16
            ' image with inherited padding (2,3,4,5) gives padding (16,3,4,5).
            Style.Padding = New Padding(_imageSize.Width, inheritedPadding.Top, inheritedPadding.Right, inheritedPadding.Bottom)
        End Set
    End Property

#Region " Private "
    Private ReadOnly Property OwningTextAndImageColumn() As TextAndImageColumn
        Get
            ' TryCast yields Nothing for any other column type, which sends the Image getter to
            ' the cell's own image.
            Return TryCast(OwningColumn, TextAndImageColumn)
        End Get
    End Property

   
#End Region
End Class
Public Class NotesTextAndImageCell
    Inherits DataGridViewTextBoxCell

    Public Property mrow() As Boolean = False
    Public Property IsSticky() As Boolean = False
    Public Property IsStar() As Boolean = False
    Public Property LastModifiedDate As DateTime
    Public Property NotesTitle() As String = String.Empty
    Public Property NotesUsersCount() As Integer = 0
    Public Property Stickynotes() As Boolean = False
    Public Property RemoteServerID As Long

    ''' <summary>
    ''' The base cell paints text and background first; the image drawn afterwards covers that
    ''' output within the narrowed bounds.
    ''' </summary>
    Protected Overrides Sub Paint(graphics As System.Drawing.Graphics, clipBounds As System.Drawing.Rectangle, cellBounds As System.Drawing.Rectangle, rowIndex As Integer, cellState As System.Windows.Forms.DataGridViewElementStates, value As Object, formattedValue As Object, errorText As String, cellStyle As System.Windows.Forms.DataGridViewCellStyle, advancedBorderStyle As System.Windows.Forms.DataGridViewAdvancedBorderStyle, paintParts As System.Windows.Forms.DataGridViewPaintParts)
        MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)

        ' The container restores the graphics state at EndContainer, so the SetClip below does not
        ' carry over to later cells painted with the same Graphics.
        Dim g As GraphicsContainer = graphics.BeginContainer()

        ' Selection is checked before mrow, so a selected row always gets the selection image even
        ' when mrow is True.
        If Me.DataGridView.Rows(rowIndex).Selected Then
            ' The left 5 pixels stay as the base painting left them. For example, bounds X=0,
            ' Width=200 become X=5, Width=195.
            cellBounds.Width -= 5
            cellBounds.X += 5
            graphics.SetClip(cellBounds)
            ' Using disposes the resource image as soon as it has been drawn.
            Using bmp As Image = If(Template.IS_DARK_THEME, My.Resources.bg3, My.Resources.bg)
                graphics.DrawImage(bmp, cellBounds)
            End Using
        ElseIf Me.mrow Then
            cellBounds.Width -= 5
            cellBounds.X += 5
            graphics.SetClip(cellBounds)
            Using bmp As Image = If(Template.IS_DARK_THEME, My.Resources.bg3_1, My.Resources.bg_mouse)
                graphics.DrawImage(bmp, cellBounds)
            End Using
        End If

        graphics.EndContainer(g)
    End Sub
End Class
''' <summary>
''' Same image fallback and padding rules as the mail cell, with no custom painting.
''' </summary>
Public Class PlainTextAndImageCell
    Inherits DataGridViewTextBoxCell

    Private _imageValue As Image
    Private _imageSize As Size
    Public Property mrow() As Boolean = False
    Public Property Key() As String = String.Empty
    Public Property IsGroup() As Boolean = False
    Public Property IsCustomGroup() As Boolean = False
    Public Property IsChatRoom() As Boolean = False
    Public Property Status As BELREDOR.User.UserStatus

    Public Property Image() As Image
        Get
            If OwningColumn Is Nothing OrElse OwningTextAndImageColumn Is Nothing Then
                Return _imageValue
            Else
                If _imageValue IsNot Nothing Then
                    Return _imageValue
                Else
                    Return OwningTextAndImageColumn.Image
                End If
            End If
        End Get

        Set(ByVal value As Image)
            _imageValue = value
            _imageSize = value.Size
            Dim inheritedPadding As Padding = InheritedStyle.Padding
            Style.Padding = New Padding(_imageSize.Width, inheritedPadding.Top, inheritedPadding.Right, inheritedPadding.Bottom)
        End Set
    End Property

#Region " Private "
    Private ReadOnly Property OwningTextAndImageColumn() As TextAndImageColumn
        Get
            Return TryCast(OwningColumn, TextAndImageColumn)
        End Get
    End Property



#End Region
End Class
Public Class ReminderTextAndImageCell
    Inherits DataGridViewTextBoxCell

    Private _imageValue As Image
    Private _imageSize As Size
    Public Property mrow() As Boolean = False
    Public Property notification As Boolean
    Public Property dvalue As String
    Public Property priority As String
    Public Property ReminderID As Long
    Public Property ModuleType As String
    Public Property HavePermission As Boolean
    Public Property IsSelfApproval As Boolean
    Public Property RemoteServerID As Long
    ''' <summary>
    ''' Starts at -1 until a type is assigned.
    ''' </summary>
    Private _reminderType As Short = -1
    Public Property ReminderType As Short
        Get
            Return _reminderType
        End Get
        Set(value As Short)
            _reminderType = value
            ' Assigning 7 sets IsMeeting, but assigning any other value later leaves it unchanged,
            ' so IsMeeting can stay True.
            If value = 7 Then
                IsMeeting = True
            End If
        End Set
    End Property
    Public Property IsMeeting As Boolean
    Public Property IsLeaveApproved() As Boolean = False
    Public Property Image() As Image
        Get
            If OwningColumn Is Nothing OrElse OwningTextAndImageColumn Is Nothing Then
                Return _imageValue
            Else
                If _imageValue IsNot Nothing Then
                    Return _imageValue
                Else
                    Return OwningTextAndImageColumn.Image
                End If
            End If
        End Get

        Set(ByVal value As Image)
            _imageValue = value
            _imageSize = value.Size
            Dim inheritedPadding As Padding = InheritedStyle.Padding
            Style.Padding = New Padding(_imageSize.Width, inheritedPadding.Top, inheritedPadding.Right, inheritedPadding.Bottom)
        End Set
    End Property

    Protected Overrides Sub Paint(ByVal graphics As System.Drawing.Graphics, ByVal clipBounds As System.Drawing.Rectangle, ByVal cellBounds As System.Drawing.Rectangle, ByVal rowIndex As Integer, ByVal cellState As System.Windows.Forms.DataGridViewElementStates, ByVal value As Object, ByVal formattedValue As Object, ByVal errorText As String, ByVal cellStyle As System.Windows.Forms.DataGridViewCellStyle, ByVal advancedBorderStyle As System.Windows.Forms.DataGridViewAdvancedBorderStyle, ByVal paintParts As System.Windows.Forms.DataGridViewPaintParts)
        MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)
        Dim g As GraphicsContainer = graphics.BeginContainer()

        ' Offsets the image 1 pixel right and 4 down from the cell corner. A cell at (10,20) draws
        ' at (11,24).
        cellBounds.X += 1
        cellBounds.Y += 4
        graphics.SetClip(cellBounds)
        ' The image is always scaled to 16x16, whatever its own size. It comes from the Image
        ' getter, so it may be the column's image.
        graphics.DrawImage(Image, cellBounds.Location.X, cellBounds.Location.Y, 16, 16)

        graphics.EndContainer(g)
    End Sub

#Region " Private "
    ''' <summary>
    ''' As in the other cells, a column of another type makes the Image getter use only the cell's
    ''' own image.
    ''' </summary>
    Private ReadOnly Property OwningTextAndImageColumn() As TextAndImageColumn
        Get
            Return TryCast(OwningColumn, TextAndImageColumn)
        End Get
    End Property

#End Region
End Class
