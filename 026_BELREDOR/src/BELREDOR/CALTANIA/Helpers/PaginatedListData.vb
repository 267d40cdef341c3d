' Holds a page number, a total and a rows object as public fields.
Namespace BELREDOR.CALTANIA.Helpers
    Public Class PaginatedListData
        Public page As Integer
        Public total As Integer
        Public rows As Object
    End Class
End Namespace
