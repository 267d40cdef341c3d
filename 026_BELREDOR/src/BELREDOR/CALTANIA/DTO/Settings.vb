' A per-company setting stored as type/value pairs, in both a regular and a "Big" variant.
Namespace BELREDOR.CALTANIA.DTO
Public Class Settings
    ''' <summary>
    ''' Sets all four strings to empty, so they are never Nothing after construction.
    ''' </summary>
    Public Sub New()
        Me.Type = String.Empty
        Me.Value = String.Empty
        Me.BigType = String.Empty
        Me.BigValue = String.Empty
    End Sub
    Public Property SettingId As Long
    Public Property CompanyID As Long
    Public Property Type As String
    Public Property Value As String
    Public Property BigType As String
    Public Property BigValue As String
End Class
End Namespace
