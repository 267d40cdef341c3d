' Holds a shared, in-memory list of desk products keyed by ID. AddProduct checks for and removes
' any entry with the same ID before appending, so adding through it leaves one entry per ID.
' Lookups return the first match or Nothing. Errors are logged rather than thrown to the caller.
#Region "IMPORTS"

Imports OM.Packet
Imports BELREDOR.Common

#End Region

Public Class ProductCollections

#Region "PRIVATE DATA"

    Shared _products As New List(Of DeskProduct)

#End Region

#Region "PUBLIC METHODS"

    ''' <summary>
    ''' On an exception the function logs and leaves the Try without a Return, so it yields the
    ''' Boolean default, False.
    ''' </summary>
    Public Shared Function CheckProductExists(ByVal key As String) As Boolean
        Dim qExits As Boolean
        Try
            qExits = (From p In _products
                      Where p.ID = key
                      Select p).Count > 0
            Return qExits
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Sub RemoveProduct(ByVal key As String)
        Try
            If CheckProductExists(key) = True Then
                ' GetProduct finds the first entry with this ID, and Remove takes out that same
                ' instance.
                _products.Remove(GetProduct(key))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub AddProduct(ByVal dProduct As DeskProduct)
        Try
            If CheckProductExists(dProduct.ID) Then
                RemoveProduct(dProduct.ID)
            End If
            ' The replacement is appended, so it moves to the end of the list.
            _products.Add(dProduct)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Function GetProduct(ByVal key As String) As DeskProduct
        Try
            Return (From p In _products
                    Where p.ID = key
                    Select p).FirstOrDefault
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    Public Shared Function GetProductName(ByVal key As String) As String
        Try
            Return (From p In _products
                    Where p.ID = key
                    Select p.Name).FirstOrDefault
        Catch ex As Exception
            LogData(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the live shared list, not a copy, so callers see and cause later changes.
    ''' </summary>
    Public Shared Function GetProducts() As List(Of DeskProduct)
        Return _products
    End Function

    Public Shared Sub ClearProducts()
        _products.Clear()
    End Sub

#End Region

End Class
