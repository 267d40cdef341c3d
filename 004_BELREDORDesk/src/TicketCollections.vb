' Keeps the tickets loaded in the client in one shared list and offers lookups by ID, status and
' code. AddTicket drops any stored ticket with the same ID before adding, so tickets added through
' it stay unique by ID. Lookups are linear scans over the list. SetIsNewTicket sets the new-ticket
' flags that AvailableNewTickets and AvailableMyNewTickets read. Several lookups log exceptions
' and return a default value.
Imports BELREDOR.Common

Public Class TicketCollections

#Region "Ticket Variable"

    Private Shared _tickets As New List(Of ServerTicket)

#End Region

#Region "Tickets Functions"

    Public Shared Function CheckTicketExists(ByVal key As String) As Boolean
        Try
            Return _tickets.Where(Function(o) o.ID = key).Count > 0
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Function

    Public Shared Sub RemoveTicket(ByVal key As String)
        Try
            If CheckTicketExists(key) Then
                ' Removes the first ticket whose ID matches, found again through GetTicket.
                _tickets.Remove(GetTicket(key))
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub AddTicket(ByVal ticket As ServerTicket)
        Try
            If ticket Is Nothing Then Return
            If CheckTicketExists(ticket.ID) Then
                RemoveTicket(ticket.ID)
            End If
            _tickets.Add(ticket)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Function GetTicket(ByVal key As String) As ServerTicket
        Try
            Return _tickets.Where(Function(o) o.ID = key).FirstOrDefault
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The function return the  tickets from application
    ''' </summary>
    Public Shared Function GetTickets() As List(Of ServerTicket)
        ' Returns the live shared list, not a copy, so changes made by callers change the store
        ' itself.
        Return _tickets
    End Function

    Public Shared Function GetTicketsCount() As Integer
        Return _tickets.Count
    End Function

    Public Shared Function GetTickets(ByVal status As String) As List(Of ServerTicket)
        Return _tickets.Where(Function(t) t.Status = status).ToList()
    End Function

    Public Shared Function GetTickets(ByVal aStatus As String()) As List(Of ServerTicket)
        Return _tickets.Where(Function(t) aStatus.Contains(t.Status)).ToList()
    End Function

    Public Shared Sub ClearTickets()
        _tickets.Clear()
    End Sub

    Public Shared Function CurrentTicket() As ServerTicket
        ' DCLIENT.UserID is used as the ticket key here.
        Return GetTicket(DCLIENT.UserID)
    End Function

    Public Shared Sub SetIsNewTicket(ByVal ticketID As String, ByVal val As Boolean)
        Try
            Dim t As ServerTicket = GetTicket(ticketID)
            If t Is Nothing Then Exit Sub
            t.IsNewTicket = val
            ' Setting false clears both flags. Setting true sets IsMyNewTicket only when
            ' DeskActions.IsMyNewTicket agrees; otherwise its previous value stays.
            If val = False Then
                t.IsMyNewTicket = False
            Else
                If DeskActions.IsMyNewTicket(t.Assignee, t.Content) Then
                    t.IsMyNewTicket = True
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Shared Function AvailableNewTickets() As Boolean
        ' A ticket counts when it is new and either has status "O" or the client is a contact
        ' user, in which case any status counts.
        Return _tickets.Where(Function(t) (t.Status = "O" OrElse DCLIENT.IsContactUser) AndAlso t.IsNewTicket).Count > 0
    End Function

    Public Shared Function AvailableMyNewTickets() As Boolean
        Return _tickets.Where(Function(t) (t.Status = "O" OrElse DCLIENT.IsContactUser) AndAlso t.IsMyNewTicket).Count > 0
    End Function

    Public Shared Function GetTicketIdByCode(ByVal code) As String
        Try
            Dim tk As ServerTicket
            ' code is untyped, and the first ticket with a matching TicketCode wins. When none
            ' matches, the function falls through and returns Nothing.
            tk = _tickets.Where(Function(t) t.TicketCode = code).FirstOrDefault
            If tk IsNot Nothing Then
                Return tk.ID
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

#End Region


End Class
