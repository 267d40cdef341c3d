Imports System.Windows.Forms

 
Public Class TextAndImageColumn
    Inherits DataGridViewTextBoxColumn

    Private _imageValue As Image
    Private _imageSize As Size

#Region "Constructor"
    Public Sub New()
        ' New rows build their cells from this template, so this column uses the default cell
        ' style.
        Me.CellTemplate = New TextAndImageCell
    End Sub

    Public Sub New(ByVal type As TextAndImageType)
        Select Case type
            ' Each list type has its own cell class; any value not listed falls through to the
            ' default cell.
            Case TextAndImageType.Mail
                Me.CellTemplate = New MailTextAndImageCell
            Case TextAndImageType.Notes
                Me.CellTemplate = New NotesTextAndImageCell
            Case TextAndImageType.Reminder
                Me.CellTemplate = New ReminderTextAndImageCell
            Case TextAndImageType.Desk
                Me.CellTemplate = New DeskTextAndImageCell
            Case TextAndImageType.Plain, TextAndImageType.Text
                Me.CellTemplate = New PlainTextAndImageCell
            Case TextAndImageType.Groups
                Me.CellTemplate = New GroupsTextAndImageCell
            Case Else
                Me.CellTemplate = New TextAndImageCell
        End Select
    End Sub

#End Region

#Region "Overridden Methods"

    Public Overrides Function Clone() As Object

        ' Clone copies all fields (using MemberwiseClone); the image field and its size
        ' are copied over to the clone explicitly
        Dim DataGridViewCellClone As TextAndImageColumn = TryCast(MyBase.Clone(), TextAndImageColumn)
        ' The clone shares the same image object by reference; the image is not duplicated.
        DataGridViewCellClone._imageValue = Me._imageValue
        DataGridViewCellClone._imageSize = Me._imageSize
        Return DataGridViewCellClone

    End Function

#End Region

#Region "Properties"

    Public Property Image() As Image
        Get
            Return Me._imageValue
        End Get

        Set(value As Image)
            Me._imageValue = value
            ' The value must not be Nothing, because its size is read here to set the padding.
            Me._imageSize = value.Size
            ' When setting an image on the column, we must update DefaultCellStyle.Padding of the 
            ' column in order to accomodate cells with that image.  DefaultCellStyle.Padding.Left 
            ' determines the image's offset from the left edge of a cell and 
            ' DefaultCellStyle.Padding.Right determines the edge of the cell's current editing 
            ' control.  We set its left side so that it is just enough pixels from the left 
            ' to accomodate the image.
            Dim padding As Padding = Me.DefaultCellStyle.Padding
            ' Left padding equals the image width. For example, a 16x16 icon puts the text 16
            ' pixels in; top, right and bottom stay unchanged.
            Me.DefaultCellStyle.Padding = New Padding(Me.ImageSize.Width,
                padding.Top, padding.Right, padding.Bottom)
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing when the template is not a TextAndImageCell.
    ''' </summary>
    Private ReadOnly Property TextAndImageCellTemplate() As TextAndImageCell
        Get
            Return TryCast(Me.CellTemplate, TextAndImageCell)
        End Get
    End Property

    ''' <summary>
    ''' Stays Size.Empty until Image is set.
    ''' </summary>
    Friend ReadOnly Property ImageSize() As Size
        Get
            Return Me._imageSize
        End Get
    End Property

#End Region

End Class
