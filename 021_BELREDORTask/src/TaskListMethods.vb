Partial Public Class TaskList
    Inherits BELREDOR.Plugin.List

End Class
