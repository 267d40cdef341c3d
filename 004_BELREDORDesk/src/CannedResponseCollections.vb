''' <summary>
''' Keeps one shared in-memory list of canned responses, looked up by scanning for a matching ID.
''' AddCannedResponse removes any entry with the same ID before adding, so an ID added this way
''' replaces the earlier one instead of duplicating it. A lookup for an absent ID returns Nothing.
''' The existence check and the lookup log any exception and then fall through to False or Nothing.
''' GetCannedResponses returns the live shared list, so a caller that changes it changes the store.
''' The title-sorted method builds a new list.
''' </summary>
Public Class CannedResponseCollections
    Private Shared _cannedResponses As New List(Of CannedResponse)

    Public Shared Sub AddCannedResponse([operator] As CannedResponse)
        Try
            If (CheckCannedResponseExists([operator].ID) = True) Then RemoveCannedResponse([operator].ID)
            _cannedResponses.Add([operator])
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RemoveCannedResponse(key As String)
        Try
            If CheckCannedResponseExists(key) = True Then _cannedResponses.Remove(GetCannedResponse(key))
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Function CheckCannedResponseExists(key As String) As Boolean
        Try
            Return (From o As CannedResponse In _cannedResponses Where o.ID = key).Count > 0
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function

    Public Shared Function GetCannedResponse(key As String) As CannedResponse
        Try
            Return (From o As CannedResponse In _cannedResponses Where o.ID = key).FirstOrDefault
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function

    Public Shared Function GetCannedResponses() As List(Of CannedResponse)
        Return _cannedResponses
    End Function

    Public Shared Function GetCannedResponseCount() As Int16
        Return _cannedResponses.Count
    End Function

    Public Shared Function GetCannedResponsesSortByTitle() As List(Of CannedResponse)
        Return (From o As CannedResponse In _cannedResponses Order By o.Title).ToList()
    End Function

    Public Shared Sub ClearCannedResponses()
        _cannedResponses.Clear()
    End Sub
End Class
