Imports BELREDOR.Plugin

''' <summary>
''' Shared list of operators waiting to reconnect. Init must run first, and the reconnect timer runs
''' only while the list holds entries.
''' </summary>
Public Class ReconnectOperatorCollection
    Protected Shared _users As SafeDictionary(Of String, ReconnectOperator)
    Private Shared ReadOnly _lock As New Object()
    Public Shared Sub Init()
        _users = New SafeDictionary(Of String, ReconnectOperator)()
    End Sub

    Public Shared Sub Add(ByVal key As String, ByVal DeskUser As ReconnectOperator)
        Try
            ' An existing entry under the same key is replaced.
            If _users.ContainsKey(key) Then
                _users.Remove(key)
            End If
            SyncLock (_lock)
                TraceLog.Write(String.Format("ReconnectOperatorCollection-Add: {0}", DeskUser.UserName))
                _users.Add(key, DeskUser)
                ' A count of 1 means this is the first entry, so the timer starts. Later adds
                ' reset its intervals.
                If _users.Count = 1 Then
                    DeskConnectionTimer.StartTimer()
                Else
                    DeskConnectionTimer.ResetIntervalValues()
                End If
            End SyncLock
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub Remove(ByVal key As String)
        Try
            SyncLock (_lock)
                If CheckUserExists(key) Then
                    TraceLog.Write(String.Format("ReconnectOperatorCollection-Remove: {0}", GetUser(key).UserName))
                End If
                _users.Remove(key)
                ' Removing the last entry stops the timer. ClearAll and Dispose do not call
                ' StopTimer.
                If _users.Count() = 0 Then
                    DeskConnectionTimer.StopTimer()
                End If
            End SyncLock
        Catch
        End Try
    End Sub

    Public Shared Function CheckUserExists(ByVal key As String) As Boolean
        Return _users.ContainsKey(key)
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing key.
    ''' </summary>
    Public Shared Function GetUser(ByVal key As String) As ReconnectOperator
        Dim user As ReconnectOperator = Nothing
        Try
            user = _users.Item(key)
        Catch
        End Try
        Return user
    End Function

    Public Shared Function GetUsers() As ReconnectOperator()
        Return _users.Copy()
    End Function


    Public Shared Function GetUsersCount() As Integer
        Return _users.Count
    End Function

    Public Shared Sub ClearAll()
        If (_users IsNot Nothing) Then
            _users.Clear()
        End If
    End Sub
    Public Shared Sub Dispose()
        _users.Clear()
    End Sub
End Class
