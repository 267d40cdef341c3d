''' <summary>
''' Displays the result of ChangeOpacity(OrgImage, 0.7) while the pointer is away and OrgImage
''' itself while hovered. Setting OrgImage, and each mouse leave, rebuild that derived image and
''' show it, and MouseHover swaps OrgImage in. Only the previously derived image is disposed, and
''' not when it is the new one or OrgImage, so the caller's image is never disposed here.
''' </summary>
Public Class PictureBoxEx
    Inherits PictureBox

    Private _orgImage As Image
    Private _opacityImage As Image
    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)>
    Public Property OrgImage() As Image
        Get
            Return _orgImage
        End Get
        Set(ByVal value As Image)
            _orgImage = value
            SetOpacityImage()
        End Set
    End Property

    Private Sub PictureBox_MouseHover(sender As Object, e As EventArgs) Handles Me.MouseHover
        Image = OrgImage
    End Sub

    Private Sub PictureBox_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
        SetOpacityImage()
    End Sub

    Private Sub SetOpacityImage()

        Dim oldOpacityImage As Image = _opacityImage
        _opacityImage = ChangeOpacity(OrgImage, 0.7F)
        Image = _opacityImage
        If oldOpacityImage IsNot Nothing AndAlso oldOpacityImage IsNot _opacityImage AndAlso oldOpacityImage IsNot _orgImage Then
            oldOpacityImage.Dispose()
        End If
    End Sub
End Class
