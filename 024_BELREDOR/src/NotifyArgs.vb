''' <summary>
''' Carries nine settable string values with no validation, defaults or behavior of its own.
''' </summary>
Public Class NotifyArgs
    Public Property from As String
    Public Property message As String
    Public Property room As String
    ''' <summary>
    ''' The brackets are needed because To is a reserved word in Visual Basic.
    ''' </summary>
    Public Property [to] As String
    Public Property color As String
    Public Property otr As String
    Public Property notify As String
    Public Property department As String
    Public Property subject As String
End Class
