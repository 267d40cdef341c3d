' Holds one stored file's metadata as plain auto-properties with no logic.
Namespace OMDB.Model
Public Class om_drive_files

    Public Property file_id As Long
    Public Property user_id As Long
    Public Property room_key As String
    Public Property file_key As String
    Public Property file_name As String
    Public Property file_path As String
    ''' <summary>
    ''' This is a non-nullable DateTime, so an unassigned value reads as DateTime.MinValue, not
    ''' Nothing; last_access_date behaves the same way.
    ''' </summary>
    Public Property modified_date As DateTime
    Public Property file_size As Long
    Public Property version_key As String
    Public Property created_by As Long
    Public Property last_access_date As DateTime
    Public Property role As String
    Public Property remote_server_id As Nullable(Of Long)
    Public Property created_by_name As String

End Class
End Namespace
