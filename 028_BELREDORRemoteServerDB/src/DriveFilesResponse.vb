''' <summary>
''' Data shapes for a list of drive files: DriveFilesResponse wraps the list, and each DriveFile
''' carries its room, file key, name, creator, modifier, size, sharing and version details.
''' </summary>
Public Class DriveFilesResponse

    Public DriveFiles As List(Of DriveFile)

End Class

Public Class DriveFile

    Public Property UserID As Long
    Public Property RoomKey As String
    Public Property FileKey As String
    Public Property FileName As String
    Public Property ModifiedBy As Long
    Public Property ModifiedDate As DateTime
    Public Property SubFolder As String
    Public Property CreatedBy As Long
    ''' <summary>
    ''' FileSize and IsSharedAll are nullable, so a missing value stays Nothing rather than zero or
    ''' False.
    ''' </summary>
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
