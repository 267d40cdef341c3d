' Tracks open ticket desks waiting to be auto-closed and closes each one once a per-minute counter
' reaches a configured number of minutes. All state is shared. Init must run first: the enabled
' flag defaults to False, so AddTicket and RemoveTicket do nothing until Init turns it on.
' AddTicket starts a Windows Forms timer when the list gains its first entry, and RemoveTicket
' stops and drops the timer when the list empties. On each one-minute tick every entry's counter
' is raised; entries at or past the limit get their desk form closed if the notification check
' allows it, and are removed either way.
Imports System.Windows.Forms

Public Class AutoCloseTickets
    Private Shared _tickets As New List(Of AutoCloseTicketDetail)
    Private Shared _autoCloseTimer As Timer
    ''' <summary>
    ''' The limit each entry's Interval is compared against, counted in timer ticks, which are
    ''' minutes.
    ''' </summary>
    Private Shared _autoCloseMinutes As Int16
    Private Shared _isEnabledAutoClose As Boolean

#Region "Methods"

    Public Shared Sub Init(enabledAutoClose As Boolean, closeMinutes As Int16)
        Try
            _isEnabledAutoClose = enabledAutoClose
            _autoCloseMinutes = closeMinutes
            ' Disabling empties the list directly rather than through RemoveTicket, so the timer
            ' has to be removed here as well.
            If _isEnabledAutoClose = False Then
                ClearAll()
                RemoveTimer()
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub AddTicket(key As String)
        Try
            If _isEnabledAutoClose = False Then Exit Sub
            ' Removing first keeps each key in the list at most once, and re-adding a key restarts
            ' its count at zero.
            RemoveTicket(key)
            ' Only keys that currently have a desk form are tracked.
            If CollectionHelper.GetDesk(key) Is Nothing Then Exit Sub
            Dim ticket As New AutoCloseTicketDetail() With {.Key = key}
            _tickets.Add(ticket)
            ' A count of 1 means this is the first entry, so the timer starts only when it is
            ' needed.
            If TicketCount() = 1 Then AddTimer()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RemoveTicket(key As String)
        Try
            If _isEnabledAutoClose = False Then Exit Sub
            Dim ticket As AutoCloseTicketDetail = GetTicket(key)
            If ticket Is Nothing Then Exit Sub
            _tickets.Remove(ticket)
            ' When the last entry leaves, the timer is disabled and released.
            If TicketCount() = 0 Then RemoveTimer()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Function CheckTicketExists(key As String) As Boolean
        Try
            ' If an exception is logged, the function ends without a Return, so it yields False.
            Return (From t As AutoCloseTicketDetail In _tickets Where t.Key = key).Count() > 0
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function

    Public Shared Sub ClearAll()
        Try
            If _tickets IsNot Nothing Then _tickets.Clear()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Get"

    Public Shared Function GetTicket(key As String) As AutoCloseTicketDetail
        Return (From t As AutoCloseTicketDetail In _tickets Where t.Key = key).FirstOrDefault
    End Function

    ''' <summary>
    ''' Returns a copy, so a caller can loop over it while entries are removed from the list.
    ''' </summary>
    Public Shared Function GetTickets() As AutoCloseTicketDetail()
        Return _tickets.ToArray
    End Function

    Public Shared Function TicketCount() As Int16
        Return _tickets.Count
    End Function

#End Region

#Region "Private Methods"
    Private Shared Sub AddTimer()
        Try
            If _autoCloseTimer Is Nothing Then
                _autoCloseTimer = New Timer()
                ' 60000 ms is one minute, so each entry's Interval counts whole minutes.
                _autoCloseTimer.Interval = 60000
                AddHandler _autoCloseTimer.Tick, AddressOf AutoCloseTimeElaspsed
            End If
            _autoCloseTimer.Enabled = True
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub RemoveTimer()
        Try
            If _autoCloseTimer Is Nothing Then Exit Sub
            _autoCloseTimer.Enabled = False
            ' Dropping the reference means the next AddTimer builds a new timer and attaches the
            ' Tick handler to it.
            _autoCloseTimer = Nothing
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub AutoCloseTimeElaspsed()
        Try
            ' Works on a snapshot because RemoveTicket changes the list during the loop.
            Dim tickets As AutoCloseTicketDetail() = GetTickets()
            For Each item As AutoCloseTicketDetail In tickets
                item.Interval += 1
                ' Example: with _autoCloseMinutes = 5, an entry added just after a tick reaches 5
                ' on the fifth tick, so it closes about five minutes later.
                If item.Interval >= _autoCloseMinutes Then
                    If ModCommon.DCLIENT.TicketNotification.IsValidForAutoClose(item.Key) Then
                        Dim desk As TicketDetail = CollectionHelper.GetDesk(item.Key)
                        If desk IsNot Nothing Then
                            desk.CloseForm()
                        End If
                    End If
                    ' The entry is removed even when the check refuses or the desk is gone, so it
                    ' is not checked again on later ticks.
                    RemoveTicket(item.Key)
                End If
            Next
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

End Class

''' <summary>
''' One tracked desk: Key is the desk key passed to CollectionHelper.GetDesk, and Interval is the
''' number of ticks counted since the key was added.
''' </summary>
Public Class AutoCloseTicketDetail
    Public Key As String
    Public Interval As Int16
End Class
