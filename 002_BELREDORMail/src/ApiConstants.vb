''' <summary>
''' Holds five string keys: NOTIFY, COLOR and OTR are compile-time constants, while ALERT and
''' APITITLE are shared fields that stay assignable at runtime.
''' </summary>
Friend NotInheritable Class ApiConstants
    Public Const NOTIFY As String = "notify"
    Public Const COLOR As String = "color"
    Public Const OTR As String = "otr"
    Public Shared ALERT As String = "alert"
    Public Shared APITITLE As String = "apititle"
End Class
