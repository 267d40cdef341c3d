Partial Class ImageEditor
    Inherits BELREDOR.Common.frmBorder

End Class
