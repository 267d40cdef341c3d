Namespace BELREDOR.CALTANIA
''' <summary>
''' Default values SyncNotes compares with (written from its callers).
''' </summary>
Public Class Constant
    Public Const DEFAULT_VALUE_INT_ZERO As Integer = 0
End Class
End Namespace
