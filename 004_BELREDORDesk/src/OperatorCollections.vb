' Keeps a process-wide, in-memory list of desk operators keyed by ID, shared through Shared
' members. AddOperator checks for and removes any entry with the same ID before appending, so
' adding through it leaves one entry per ID. Lookups scan the list with LINQ and return Nothing
' when no ID matches. CurrentOperator ties the list to the connected client by looking up the
' client's user ID.
#Region "IMPORTS"

Imports OM.Packet
Imports BELREDOR.Common

#End Region

Public Class OperatorCollections

#Region "PRIVATE DATA"

    Shared _operators As New List(Of DeskOperator)

#End Region

#Region "PUBLIC METHODS"

    ''' <summary>
    ''' Returns True when any entry has the ID. On an exception it logs and returns Nothing, which a
    ''' Boolean turns into False.
    ''' </summary>
    Public Shared Function CheckOperatorExists(ByVal key As String) As Boolean
        Dim qExits As Boolean
        Try
            qExits = (From o In _operators
                      Where o.ID = key
                      Select o).Count > 0
            Return qExits
        Catch ex As Exception
            LogData(ex)
            Return Nothing
        End Try
    End Function

    Public Shared Sub RemoveOperator(ByVal key As String)
        Try
            If CheckOperatorExists(key) = True Then
                _operators.Remove(GetOperator(key))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces an entry with the same ID rather than adding a duplicate. The new object goes to
    ''' the end of the list, so list order follows the most recent add.
    ''' </summary>
    Public Shared Sub AddOperator(ByVal [operator] As DeskOperator)
        Try
            If CheckOperatorExists([operator].ID) Then
                RemoveOperator([operator].ID)
            End If
            _operators.Add([operator])
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Function GetOperator(ByVal key As String) As DeskOperator
        Try
            Return (From o In _operators
                    Where o.ID = key
                    Select o).FirstOrDefault
        Catch ex As Exception
            LogData(ex)
            Return Nothing
        End Try
    End Function

    Public Shared Function GetOperatorName(ByVal key As String) As String
        Try
            Return (From o In _operators
                    Where o.ID = key
                    Select o.UserName).FirstOrDefault
        Catch ex As Exception
            LogData(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the shared list itself, so changes made by the caller change the store.
    ''' </summary>
    Public Shared Function GetOperators() As List(Of DeskOperator)
        Return _operators
    End Function

    Public Shared Function GetOperatorsSortByName() As List(Of DeskOperator)
        Return _operators.OrderBy(Function(o) o.UserName).ToList
    End Function

    ''' <summary>
    ''' Matches on a case-insensitive prefix and returns the first matching name in list order, or
    ''' Nothing. With an empty prefix every name matches, so the first operator's name comes back.
    ''' </summary>
    Public Shared Function GetOperatorNameOnly(ByVal name As String) As String

        Return (From o In _operators
                Where o.UserName.StartsWith(name, StringComparison.OrdinalIgnoreCase)
                Select o.UserName).FirstOrDefault
    End Function

    Public Shared Sub ClearOperators()
        _operators.Clear()
    End Sub

    Public Shared Function CurrentOperator() As DeskOperator
        Return GetOperator(DCLIENT.UserID)
    End Function

#End Region

End Class
