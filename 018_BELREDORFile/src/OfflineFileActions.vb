' Keeps offline-file records in Util.OfflineFileCollections, one list of strings per original
' hash. Each record joins eight fields with the "<D<" separator, and the readers split them the
' same way, so field order is the format. Readers and removers look keys up in the hashtable. When
' a key is absent or a call fails, they log the failure and return Nothing, zero or False.
Imports System.Text

Public Class OfflineFileActions
    Public Shared Sub AddOfflineFile(orgHash As String, fileName As String, chatKey As String, fromName As String, createdTime As Date, tempHash As String, messageID As String, fileID As String, parentKey As String)
        Try
            ' The first file for a hash creates its list; later files with the same hash are
            ' appended to it.
            Dim fileCollection As List(Of String) = GetOfflineFile(orgHash)
            If fileCollection Is Nothing Then
                fileCollection = New List(Of String)
                Util.OfflineFileCollections.Add(orgHash, fileCollection)
            End If
            Dim sb As New StringBuilder
            ' Field order is file name, chat key, sender name, creation time, temp hash, message
            ' ID, file ID, parent key.
            sb.Append(fileName).Append("<D<")
            sb.Append(chatKey).Append("<D<")
            sb.Append(fromName).Append("<D<")
            ' The Date is appended through its ToString, so it is written in the current culture's
            ' format.
            sb.Append(createdTime).Append("<D<")
            sb.Append(tempHash).Append("<D<")
            sb.Append(messageID).Append("<D<")
            sb.Append(fileID).Append("<D<")
            sb.Append(parentKey)
            fileCollection.Add(sb.ToString)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RemoveOfflineFile(messageId As String)
        Try
            ' Absent keys are skipped silently.
            If CheckOfflineFileExists(messageId) = False Then Return
            Util.OfflineFileCollections.Remove(messageId)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RemoveOfflineFiles(messageIds As String())
        Try
            ' A Nothing array throws here and the exception is only logged; each ID's own errors
            ' are handled inside RemoveOfflineFile.
            For Each offlineFileId In messageIds
                RemoveOfflineFile(offlineFileId)
            Next
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Function CheckOfflineFileExists(ByVal messageID As String) As Boolean
        Dim result As Boolean
        Try
            result = Util.OfflineFileCollections.ContainsKey(messageID)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

        Return result
    End Function

    Public Shared Function GetOfflineFile(messageID As String) As List(Of String)
        Dim result As List(Of String)
        Try
            ' Returns Nothing when the key is absent.
            If CheckOfflineFileExists(messageID) Then result = CType(Util.OfflineFileCollections.Item(messageID), List(Of String))
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

        Return result
    End Function

    Public Shared Function GetOfflineFirstFilePath(messageID As String) As String
        Dim result As String
        Try
            ' Takes field 0, the file name, of the first record. An empty list throws, the
            ' exception is logged, and the result stays Nothing.
            If CheckOfflineFileExists(messageID) Then result = Split(CStr(Util.OfflineFileCollections.Item(messageID)(0)), "<D<")(0)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

        Return result
    End Function

    Public Shared Function OfflineFilesCount(messageID As String) As Short
        Dim result As Short
        Try
            Dim fileList As List(Of String) = GetOfflineFile(messageID)
            If fileList IsNot Nothing Then
                ' A list longer than 32767 entries overflows Short; the exception is logged and
                ' the result is 0.
                result = CType(fileList.Count, Short)
            Else
                result = 0
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

        Return result
    End Function

    Public Shared Sub ClearAllOfflineFile()
        Try
            Util.OfflineFileCollections.Clear()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
End Class
