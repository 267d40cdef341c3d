' Plain data holders for drive file records, with no logic of their own. DriveFiles carries a
' stored file's identity, location, versioning and creator names. ExportDriveFiles drops FileID,
' FilePath, FolderLevel and Versions, and adds a shared-user count and the modifier's names.
' ExportDriveSharedUsersCount pairs a file ID with a count.
Namespace BELREDOR.CALTANIA.DTO
Public Class DriveFiles
    Public Property FileID As Long
    Public Property UserID As Long
    Public Property RoomKey As String
    Public Property FileKey As String
    Public Property FileName As String
    Public Property FilePath As String
    Public Property ModifiedBy As Long
    Public Property ModifiedDate As Date
    Public Property SubFolder As String
    Public Property FolderLevel As Long
    Public Property Versions As String
    Public Property CreatedBy As Long
    ''' <summary>
    ''' IsSharedAll and FileSize are nullable, so Nothing here means "unknown", which is kept apart
    ''' from False or zero.
    ''' </summary>
    Public Property IsSharedAll As Nullable(Of Boolean)
    Public Property FileSize As Nullable(Of Long)
    Public Property VersionKey As String
    Public Property Role As String
    Public Property CreatedByName As String
    Public Property CreatedByUserName As String
End Class
Public Class ExportDriveFiles
    Public Property UserID As Long
    Public Property RoomKey As String
    Public Property FileKey As String
    Public Property FileName As String
    Public Property ModifiedBy As Long
    ''' <summary>
    ''' An unset Date property keeps the default Date value rather than Nothing, so check for that
    ''' default before treating it as real.
    ''' </summary>
    Public Property ModifiedDate As Date
    Public Property SubFolder As String
    Public Property CreatedBy As Long
    Public Property FileSize As Nullable(Of Long)
    Public Property IsSharedAll As Nullable(Of Boolean)
    Public Property VersionKey As String
    Public Property SharedUserCount As Integer
    Public Property Role As String
    Public Property CreatedName As String
    Public Property CreatedUserName As String
    Public Property ModifiedName As String
    Public Property ModifiedUserName As String
End Class
''' <summary>
''' Holds one integer Count per FileID, and nothing else.
''' </summary>
Public Class ExportDriveSharedUsersCount
    Public Property FileID As Long
    Public Property Count As Integer
End Class
End Namespace
