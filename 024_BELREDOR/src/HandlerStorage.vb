' Keeps one shared map from a packet type to the ProcessElement that handles it. Registering
' replaces any earlier entry, and lookups return Nothing when the type is absent.
Imports BELREDOR.ValvaTec

Public Class HandlerStorage
    Protected Shared _handlers As New SafeDictionary(Of Type, ProcessElement)
    Public Shared Sub Register(t As Type, p As ProcessElement)
        ' Removing first means a second registration for the same type replaces the first.
        If _handlers.ContainsKey(t) Then
            _handlers.Remove(t)
        End If
        _handlers.Add(t, p)
    End Sub

    Public Shared Sub Unregister(t As Type)
        _handlers.Remove(t)
    End Sub

    Public Shared Function GetInvokers(key As Type) As ProcessElement
        Dim ret As ProcessElement = Nothing
        ' Any lookup error is swallowed, leaving ret as Nothing.
        Try
            If _handlers.ContainsKey(key) Then
                ret = _handlers(key)
            End If
        Catch ex As Exception

        End Try
        Return ret
    End Function
End Class
