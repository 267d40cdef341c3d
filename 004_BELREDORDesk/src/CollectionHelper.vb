' Wraps the host's shared desk collection, reached through
' DeskModule.PLUGIN_HOST.DeskCollection(). Ticket details are kept there by key, and one pending
' new ticket is kept under NEW_DESK_KEY. The check methods guard removal and lookup, and
' GetDeskKeys leaves the new-ticket entry out of its listing. Every member catches its exceptions
' and passes them to LogData, so a failing function returns its default value, False or Nothing,
' instead of throwing.
Imports BELREDOR.Common

Public Class CollectionHelper

    Public Shared Function CheckDeskExists(key As String) As Boolean
        Try
            ' A null or empty key counts as absent, so DeleteDesk and GetDesk do nothing for it.
            If String.IsNullOrEmpty(key) Then
                Return False
            End If
            Return DeskModule.PLUGIN_HOST.DeskCollection().ContainsKey(key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Sub DeleteDesk(key As String)
        Try
            If CheckDeskExists(key) Then
                DeskModule.PLUGIN_HOST.DeskCollection().Remove(key)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub AddDesk(key As String, tDetail As TicketDetail)
        Try
            ' No existence check runs before Add, so whatever Add throws for a repeated key is
            ' logged and swallowed.
            DeskModule.PLUGIN_HOST.DeskCollection().Add(key, tDetail)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Function GetDesk(key As String) As TicketDetail
        Try
            If CheckDeskExists(key) Then
                ' Asking for NEW_DESK_KEY here finds a NewTicket, so the cast fails, is logged,
                ' and Nothing is returned.
                Return DirectCast(DeskModule.PLUGIN_HOST.DeskCollection()(key), TicketDetail)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function GetDeskKeys() As ICollection
        Try
            ' An upper bound of Count - 1 gives exactly Count slots: with three keys, S holds
            ' indices 0 to 2, and an empty collection gives a zero-length array.
            Dim S(DeskModule.PLUGIN_HOST.DeskCollection().Count - 1) As String
            DeskModule.PLUGIN_HOST.DeskCollection().Keys.CopyTo(S, 0)
            Return (From k As String In S Where k <> NEW_DESK_KEY).ToArray
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


    Public Shared Function CheckNewDeskExists() As Boolean
        Try
            Return DeskModule.PLUGIN_HOST.DeskCollection().ContainsKey(NEW_DESK_KEY)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Sub DeleteNewDesk()
        Try
            If CheckNewDeskExists() Then
                DeskModule.PLUGIN_HOST.DeskCollection().Remove(NEW_DESK_KEY)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub AddNewDesk(nDetail As NewTicket)
        Try
            DeskModule.PLUGIN_HOST.DeskCollection().Add(NEW_DESK_KEY, nDetail)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Function GetNewDesk() As NewTicket
        Try
            If CheckNewDeskExists() Then
                Return DirectCast(DeskModule.PLUGIN_HOST.DeskCollection()(NEW_DESK_KEY), NewTicket)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Sub ClearAll()
        Try
            ' This also removes the pending new ticket, since it lives in the same collection.
            DeskModule.PLUGIN_HOST.DeskCollection().Clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


End Class
