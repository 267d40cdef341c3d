' Holds process-wide collections: the failed-transfer list used by FailedFileActions and the
' hashtable of offline-file record lists.
Imports OM.Packet

Public Class Util
    Public Shared FileForms As New Hashtable
    Public Shared FailedFileCollections As New List(Of FailedFileDetails)
    Public Shared OfflineFileCollections As New Hashtable
End Class

Public Class FailedFileDetails
    Public FileName As String
    Public MessageID As String
    Public FromJID As Jid
    Public Folder As String
    Public Type As String
    Public IsSentRequest As Boolean
End Class
