' Stores one setting as a type label with a value and a separate big_value text field.
Namespace OMDB.Model
Public Class om_settings
    Public Property settings_id As Long
    Public Property type As String
    Public Property value As String
    Public Property big_value As String
End Class
End Namespace
