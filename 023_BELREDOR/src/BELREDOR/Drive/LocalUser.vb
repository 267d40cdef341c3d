Namespace BELREDOR.Drive
''' <summary>
''' Department starts as an empty string, not Nothing.
''' </summary>
Public Class LocalUser
    ''' <summary>
    ''' Tên của người rải
    ''' </summary>
    Public Property Name As String
    ''' <summary>
    ''' ID
    ''' </summary>
    Public Property UserId As Long
    ''' <summary>
    ''' Quyền hạn
    ''' </summary>
    Public Property Rank As Long
    ''' <summary>
    ''' Bộ phận
    ''' </summary>
    Public Property Department As String = ""

End Class
End Namespace
