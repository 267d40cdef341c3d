' Holds one drive file's record: owner, room, keys, name, path, subfolder, creator and editor,
' size, version and sharing data. The nullable flag and counts start at False and 0 rather than
' Nothing.
Namespace BELREDOR.Drive
Public Class DriveFile

    Property UserID As Long
    Property RoomKey As String
    Property FileKey As String
    Property FileName As String
    Property FilePath As String
    Property SubFolder As String
    Property CreatedBy As Long
    Property ModifiedBy As Long
    Property ModifiedDate As DateTime
    Property IsSharedAll As Boolean? = False
    Property FileSize As Long? = 0
    Property VersionKey As String
    Property SharedUserCount As Integer? = 0
    Property Role As String
    Property CreatedName As String
    Property ModifiedName As String

End Class
End Namespace
