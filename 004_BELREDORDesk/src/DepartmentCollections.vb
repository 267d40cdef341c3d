' Keeps one shared, in-memory list of DeskDepartment objects, with lookups by ID, by parent ID and
' by the ID taken from DCLIENT.UserID. Every lookup is a LINQ filter over that single list.
' AddDepartment replaces an existing entry by removing the old one and appending the new one, so a
' given ID appears only once when departments are added through it. Most methods log any exception
' and then return the type's default value: False, Nothing or an empty result.
Imports BELREDOR.Common

Public Class DepartmentCollections
    ''' <summary>
    ''' The list is Shared and has no lock, so every caller in the process reads and changes the
    ''' same list.
    ''' </summary>
    Private Shared _departments As New List(Of DeskDepartment)
    Public Shared Function CheckDepartmentExists(ByVal key As String) As Boolean
        Try
            ' When no department matches, the count is 0 and the result is False; after a logged
            ' exception the function also returns False.
            Return (From o In _departments Where o.ID = key).Count > 0
        Catch ex As Exception : LogData(ex) : End Try
    End Function
    Public Shared Function GetSubDepartments(key As String) As List(Of DeskDepartment)
        Try
            ' Parent_Id must match the key exactly as a string; when nothing matches, an empty
            ' list is returned, not Nothing.
            Return (From o In _departments Where o.Parent_Id = key).ToList
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    Public Shared Sub RemoveDepartment(ByVal key As String)
        Try
            If Not CheckDepartmentExists(key) Then Exit Sub
            ' GetDepartment returns the first object with this ID, and Remove takes out that same
            ' reference.
            _departments.Remove(GetDepartment(key))
        Catch ex As Exception : LogData(ex) : End Try
    End Sub
    Public Shared Sub AddDepartment(ByVal Department As DeskDepartment)
        Try
            ' Replacing an entry moves it to the end of the list, so list order shows the order of
            ' the latest additions.
            If CheckDepartmentExists(Department.ID) Then
                RemoveDepartment(Department.ID)
            End If
            _departments.Add(Department)
        Catch ex As Exception : LogData(ex) : End Try
    End Sub
    Public Shared Function GetDepartment(ByVal key As String) As DeskDepartment
        Try
            Return (From o In _departments Where o.ID = key).FirstOrDefault
        Catch ex As Exception : LogData(ex) : End Try
    End Function
    Public Shared Function CheckSubDepartment(key As String) As Boolean
        Try
            Dim dep As DeskDepartment = (From o In _departments Where o.ID = key).FirstOrDefault
            ' A department counts as a sub-department only when its Parent_Id is neither "" nor
            ' "0"; if the key is unknown, dep is Nothing and the result is False.
            If dep IsNot Nothing AndAlso Not dep.Parent_Id.Equals("") AndAlso Not dep.Parent_Id.Equals("0") Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception : LogData(ex) : End Try
    End Function
    Public Shared Function GetDepartmentName(ByVal key As String) As String
        Try
            Dim s As String = (From o In _departments Where o.ID = key Select o.DepartmentName).FirstOrDefault
            ' If the key is unknown or the name is empty, "All" is returned, so callers always get
            ' a label they can show.
            If String.IsNullOrEmpty(s) Then
                s = "All"
            End If
            Return s
        Catch ex As Exception : LogData(ex) : End Try
    End Function
    Public Shared Function GetDepartments() As List(Of DeskDepartment)
        ' This returns the live list, not a copy, so changes the caller makes affect the shared
        ' registry.
        Return _departments
    End Function
    Public Shared Sub ClearDepartment()
        _departments.Clear()
    End Sub
    Public Shared Function CurrentDepartment() As DeskDepartment
        ' Returns Nothing when no department's ID equals DCLIENT.UserID.
        Return GetDepartment(DCLIENT.UserID)
    End Function
End Class
