' Holds one photo record, and the property initializer gives UpdatedDate a fixed value instead of
' Nothing.
Namespace BELREDOR.CALTANIA.DTO
Public Class Photo

	Sub New()
		MyBase.New()

    End Sub

    Public Property PhotoID() As Long
    Public Property UserID() As Long
    Public Property PhotoKey() As String
    Public Property PhotoFormat() As String
    Public Property UpdatedDate() As System.Nullable(Of DateTime) = #01/01/1900#
End Class
End Namespace
