Imports BELREDOR.Plugin

''' <summary>
''' Keys are stored and looked up in ToBareKey form. Init must run before any other call.
''' </summary>
Public Class VisitorCollection
    Protected Shared _users As SafeDictionary(Of String, Visitor)

    Public Shared Sub Init()
        _users = New SafeDictionary(Of String, Visitor)()
    End Sub

    Public Shared Sub Add(ByVal key As String, ByVal DeskUser As Visitor)
        key = ToBareKey(key)
        ' For a duplicate key, the first Visitor is kept and the new one is dropped.
        If Not _users.ContainsKey(key) Then
            _users.Add(key, DeskUser)
        End If
    End Sub

    Public Shared Sub Remove(ByVal key As String)
        Try
            _users.Remove(ToBareKey(key))
        Catch

        End Try
    End Sub

    Public Shared Function CheckUserExists(ByVal key As String) As Boolean
        Return _users.ContainsKey(ToBareKey(key))
    End Function

    ''' <summary>
    ''' Returns Nothing when the key is absent.
    ''' </summary>
    Public Shared Function GetUser(ByVal key As String) As Visitor
        Dim user As Visitor = Nothing
        Try
            user = _users.Item(ToBareKey(key))
        Catch

        End Try
        Return user
    End Function

    ''' <summary>
    ''' Linear scan that returns the first match not flagged IsDeleted, or Nothing.
    ''' </summary>
    Public Shared Function GetUserByChatSessionID(ByVal chatSessionID As String) As Visitor
        Dim user As Visitor = Nothing
        Try
            user = (From u In _users.Copy()
                  Where (u.ChatSettionId = chatSessionID) And u.IsDeleted = False).FirstOrDefault()
        Catch

        End Try
        Return user
    End Function
    Public Shared Function GetUserWithoutConditionByChatSessionID(ByVal chatSessionID As String) As Visitor
        Dim user As Visitor = Nothing
        Try
            user = (From u In _users.Copy()
                  Where (u.ChatSettionId = chatSessionID)).FirstOrDefault()
        Catch

        End Try
        Return user
    End Function
    ''' <summary>
    ''' Returns the bare form of GroupChatKey, or "" when no visitor that is not deleted has this
    ''' session.
    ''' </summary>
    Public Shared Function GetUserGroupChatKey(ByVal chatSessionID As String) As String
        Dim user As Visitor = GetUserByChatSessionID(chatSessionID)
        If user IsNot Nothing Then
            Return ToBareKey(user.GroupChatKey)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Same lookup as above, with the key returned as stored.
    ''' </summary>
    Public Shared Function GetUserFullGroupChatKey(ByVal chatSessionID As String) As String
        Dim user As Visitor = GetUserByChatSessionID(chatSessionID)
        If user IsNot Nothing Then
            Return user.GroupChatKey
        Else
            Return ""
        End If
    End Function
    Public Shared Function GetUsers() As Visitor()
        Return _users.Copy()
    End Function

    Public Shared Function GetUsersCount() As Integer
        Return _users.Count
    End Function

    ''' <summary>
    ''' Unlike Dispose, this tolerates Init not having run.
    ''' </summary>
    Public Shared Sub ClearAll()
        If (_users IsNot Nothing) Then
            _users.Clear()
        End If
    End Sub
    Public Shared Sub Dispose()
        _users.Clear()
    End Sub
End Class
