''' <summary>
''' A lower value means a higher priority: High is 0 and Low is 2.
''' </summary>
Public Class TaskPriority
    Public Const High As Short = 0
    Public Const Normal As Short = 1
    Public Const Low As Short = 2
End Class
