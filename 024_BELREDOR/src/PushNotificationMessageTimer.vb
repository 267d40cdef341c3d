Imports System.Timers
Imports BELREDOR.plugin
Imports BELREDOR.valvatec.commands
Imports BELREDOR.OMSockets

''' <summary>
''' Tao Timer de chay cac iq quet PushNotification
''' </summary>
''' <remarks></remarks>
Public Class PushNotificationMessageTimer
    Public Shared Event MessageTimerElapsedEvent()
    Private Shared _users As BELREDOR.ValvaTec.SafeDictionary(Of String, Long) = New BELREDOR.ValvaTec.SafeDictionary(Of String, Long)
    Private Shared _messageTimer As Timer = Nothing
    Private Shared ReadOnly _timerLock As New Object()
    ''' <summary>
    ''' Bat Timer
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub StartMessageTimer()
        Try
            SyncLock _timerLock
                If _messageTimer IsNot Nothing Then Exit Sub
                _messageTimer = New Timer()
                _messageTimer.Enabled = True
                _messageTimer.Interval = 1000
                AddHandler _messageTimer.Elapsed, AddressOf MessageTimerElapsed
            End SyncLock
        Catch ex As Exception
            AppendLog("PushNotificationConnection-StartTimer", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Tat Timer
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub StopMessageTimer()
        Try
            SyncLock _timerLock
                If _messageTimer Is Nothing Then Exit Sub
                _messageTimer.Stop()
                _messageTimer.Enabled = False
                _messageTimer = Nothing
            End SyncLock
        Catch ex As Exception
            modCommon.AppendLog("PushNotificationConnection-StopTimer", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Du lieu khi Timer ring
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub MessageTimerElapsed()
        Try
            RaiseEvent MessageTimerElapsedEvent()
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Them User vao danh sach cho quet Notification
    ''' </summary>
    ''' <param name="mobileKey">chuoi xac dinh thiet bi Mobile dang nhap, Ex: OS + @D@ + Device + @D@ + Token</param>
    ''' <param name="userID">user id cua user can quet Notification</param>
    ''' <remarks></remarks>
    Public Shared Sub AddUser(ByVal mobileKey As String, ByVal userID As Long)
        Try
            SyncLock _timerLock
                If Not CheckUser(mobileKey) Then
                    _users.Add(mobileKey, userID)
                End If

                StartMessageTimer()
            End SyncLock
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Loai User khoi danh sach cho quet Notification
    ''' </summary>
    ''' <param name="mobileKey">chuoi xac dinh thiet bi Mobile dang nhap, Ex: OS + @D@ + Device + @D@ + Token</param>
    ''' <param name="userID">user id cua user can quet Notification</param>
    ''' <remarks></remarks>
    Public Shared Sub RemoveUser(ByVal mobileKey As String, ByVal userID As Long)
        Try
            SyncLock _timerLock
                If CheckUser(mobileKey) Then _users.Remove(mobileKey)

                If GetUsersCount() = 0 Then
                    StopMessageTimer()
                End If
            End SyncLock
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub
    ''' <summary>
    ''' So luong User trong list
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetUsersCount() As Integer
        Return _users.Count
    End Function
    ''' <summary>
    ''' Kiem tra User co trong List hay ko
    ''' </summary>
    ''' <param name="mobileKey">chuoi xac dinh thiet bi Mobile dang nhap, Ex: OS + @D@ + Device + @D@ + Token</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CheckUser(ByVal mobileKey As String) As Boolean
        Try
            Return _users.ContainsKey(mobileKey)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Function
    ''' <summary>
    ''' Xoa het User trong list
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub ClearUsers()
        Try
            SyncLock _timerLock
                _users.Clear()
                StopMessageTimer()
            End SyncLock
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub
End Class
