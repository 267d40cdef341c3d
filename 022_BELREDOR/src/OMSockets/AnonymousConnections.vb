' Built from the AnonymousConnections class in 009 ModCommon.vb (the copy left out there).
Imports System.Threading
Imports BELREDOR.ValvaTec

Namespace OMSockets
Public Class AnonymousConnections

    Private Shared _anonymousConnections As SafeDictionary(Of Integer, OMConnection)
    Private Shared _anonymousConnectionId As Integer

    Public Shared Sub Init()
        _anonymousConnectionId = 0
        _anonymousConnections = New SafeDictionary(Of Integer, OMConnection)()
    End Sub

    Public Shared Sub Add(ByVal c As OMConnection)
        Try
            Interlocked.CompareExchange(_anonymousConnectionId, 0, 35000)
            c.AnonymousConnectionId = Interlocked.Increment(_anonymousConnectionId)
            _anonymousConnections.Add(c.AnonymousConnectionId, c)
        Catch ex As Exception
            Func.AppendFile("*** Error in Add AnonymousConnections: " & ex.Message)
        End Try
    End Sub

    Public Shared Function Item(ByVal anonymousConnectionId As Long) As OMConnection
        Return _anonymousConnections(CInt(anonymousConnectionId))
    End Function

    Public Shared Sub Remove(ByVal anonymousConnectionId As Long)
        If anonymousConnectionId <> 0 AndAlso _anonymousConnections.ContainsKey(CInt(anonymousConnectionId)) Then
            _anonymousConnections.Remove(CInt(anonymousConnectionId))
        End If
    End Sub

    Public Shared Function Count() As Integer
        Return _anonymousConnections.Count()
    End Function

    Public Shared Sub Dispose()
        Dim c As OMConnection = Nothing
        For Each c In _anonymousConnections.Copy()
            Try
                If c IsNot Nothing Then
                    c.CloseConnection()
                    c = Nothing
                End If
            Catch
            End Try
        Next
        _anonymousConnections.Clear()
    End Sub

End Class
End Namespace
