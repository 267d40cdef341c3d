' Shows the image returned by Modcommon.ChangeOpacity for OrgImage at 0.7 while the pointer is
' away, and OrgImage itself while it hovers. Setting OrgImage and leaving the control both call
' SetOpacityImage, which rebuilds and shows that faded image.
Imports System.Drawing
Imports System.Drawing.Bitmap
Imports System.Drawing.Imaging
Imports System.Windows.Forms

Public Class PictureBoxEx
    Inherits PictureBox
    Private _orgImage As Image
    Private _opacityImage As Image

    <System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.All)>
    <System.ComponentModel.CategoryAttribute("Appearance")>
    Public Property OrgImage As Image
        Get
            Return _orgImage
        End Get
        Set(value As Image)
            _orgImage = value
            SetOpacityImage()
        End Set
    End Property

    Private Sub PictureBox_MouseHover(sender As Object, e As EventArgs) Handles Me.MouseHover
        Me.Image = OrgImage
    End Sub
    Private Sub PictureBox_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
        SetOpacityImage()
    End Sub

    Private Sub SetOpacityImage()
        Dim oldOpacityImage As Image = _opacityImage
        _opacityImage = Modcommon.ChangeOpacity(OrgImage, 0.7F)
        Me.Image = _opacityImage
        ' The previous faded image is disposed only when it is neither the new result nor the
        ' original image, since either of those may still be displayed or referenced.
        If oldOpacityImage IsNot Nothing AndAlso oldOpacityImage IsNot _opacityImage AndAlso oldOpacityImage IsNot _orgImage Then
            oldOpacityImage.Dispose()
        End If
    End Sub
End Class
