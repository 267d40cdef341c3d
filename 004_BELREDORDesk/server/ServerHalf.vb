Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json

' What the Desk's server half (DeskChatModule, Actions, AnonymousOperator, the collections, ModCommon.2.vb) uses but
' no file holds, written from those callers. The chat server speaks JSON objects with no separator (AnonymousOperator
' splits them), so ToJsonByte here is ModCommon.2's, without the agent side's ";EOL;".

''' <summary>One agent signed in to the chat server (AnonymousOperator makes it on AUTH_SUCCESS).</summary>
Public Class [Operator]
    Public Property AccessToken As String
    Public Property DisplayName As String
    Public Property UserID As String
    Public Property ServerUserID As Long
    Public Property Username As String
    Public Property Password As String
    ''' <summary>The last appear-offline state sent (Actions.SendAppearAsOffline); Nothing before the first.</summary>
    Public Property PreviousStatus As Boolean?
    Public Property IsMessageUpdated As Boolean
    Public Property RemainingData As String
    Private _connection As OMConnection

    Public Sub setConnection(connection As OMConnection)
        _connection = connection
        AddHandler connection.Received, AddressOf OnReceived
    End Sub

    ''' <summary>What the chat server sends once the agent is signed in (the socket's Received; before, AnonymousOperator
    ''' reads it): JSON objects with no separator, cut as AnonymousOperator cuts them, each handed to Actions. RemainingData
    ''' holds an unfinished one until the next read.</summary>
    Private Sub OnReceived(sender As OMConnection, b As Byte())
        Dim messages() As String = Text.RegularExpressions.Regex.Split(RemainingData & Func.BytesToString(b), "(}$)|(}[^""\],])")
        Dim pending As String = Nothing
        For i = 0 To messages.Length - 2
            If messages(i) = "}" Then Continue For
            If messages(i) = "}{" Then pending = "{" : Continue For
            Try
                Actions.ProcessMessage(Me, ToClassObject(Of Object)(pending & messages(i) & "}"))
            Catch ex As Exception
                TraceLog.Write(String.Format("{0} => {1}", messages(i), ex.Message))
            End Try
            pending = Nothing
        Next
        RemainingData = pending & messages(messages.Length - 1)
    End Sub

    Public Sub Send(b As Byte())
        _connection?.Send(b)
    End Sub

    Public Sub CloseConnection()
        _connection?.CloseConnection()
    End Sub
End Class

''' <summary>The signed-in agents by server user ID.</summary>
Public Class OperatorCollection
    Private Shared _users As New SafeDictionary(Of Long, [Operator])

    Public Shared Sub Init()
        _users = New SafeDictionary(Of Long, [Operator])()
    End Sub

    Public Shared Sub Add(serverUserID As Long, user As [Operator])
        _users.Remove(serverUserID)
        _users.Add(serverUserID, user)
    End Sub

    Public Shared Sub Remove(serverUserID As Long)
        _users.Remove(serverUserID)
    End Sub

    Public Shared Function GetUser(serverUserID As Long) As [Operator]
        Return If(_users.ContainsKey(serverUserID), _users.Item(serverUserID), Nothing)
    End Function

    ''' <summary>By the chat server's operator ID (Operator.UserID).</summary>
    Public Shared Function GetUserByOperatorID(operatorID As String) As [Operator]
        Return _users.Copy().FirstOrDefault(Function(o) o.UserID = operatorID)
    End Function
End Class

''' <summary>A dictionary whose calls are serialised; Copy gives a snapshot of the values.</summary>
Public Class SafeDictionary(Of TKey, TValue)
    Private ReadOnly _items As New Dictionary(Of TKey, TValue)

    Public Sub Add(key As TKey, value As TValue)
        SyncLock _items : _items.Add(key, value) : End SyncLock
    End Sub

    Public Sub Remove(key As TKey)
        SyncLock _items : _items.Remove(key) : End SyncLock
    End Sub

    Public Sub Clear()
        SyncLock _items : _items.Clear() : End SyncLock
    End Sub

    Public Function ContainsKey(key As TKey) As Boolean
        SyncLock _items : Return _items.ContainsKey(key) : End SyncLock
    End Function

    Public Function Item(key As TKey) As TValue
        SyncLock _items : Return _items(key) : End SyncLock
    End Function

    Public Function Count() As Integer
        SyncLock _items : Return _items.Count : End SyncLock
    End Function

    Public Function Copy() As TValue()
        SyncLock _items : Return _items.Values.ToArray() : End SyncLock
    End Function
End Class

''' <summary>What an agent sends the chat server (Actions, AnonymousOperator.OperatorSignout).</summary>
Public Class DeskResponseToServer
    Public Property from As String
    Public Property type As String
    Public Property accesstoken As String
    Public Property chatsession_id As String
    Public Property msg As String
    Public Property to_operator_id As String
    Public Property chatwindow_type As String
    Public Property is_om_client As String
End Class

Public Class DeskStatusResponseToServer
    Inherits DeskResponseToServer
    Public Property status As String
    Public Property force As String
End Class

Public Class DeskAddUserResponseToServer
    Inherits DeskResponseToServer
    Public Property name As String
    Public Property from_operator_id As String
    Public Property to_operator_name As String
    Public Property is_operator_group_chat As String
End Class

Public Class DeskFileResponseToServer
    Inherits DeskResponseToServer
    Public Property isFile As String
End Class

Public Class DeskOperatorChatResponseToServer
    Inherits DeskResponseToServer
    Public Property operatornames As String
    Public Property user_id As String
End Class

''' <summary>A message of a visitor's chat before an agent joined (the chat server's "previousmsg").</summary>
Public Class DeskPreviousMessageResponse
    Public Property _id As String
    Public Property type As String
    Public Property oid As String
    Public Property msg As String
    Public Property time As String
    Public Property name As String
End Class

Namespace Json
''' <summary>x.ToJsonByte as AnonymousOperator calls it (its own namespace, so ModCommon.ToJsonByte(x) stays unambiguous).</summary>
Public Module ServerJson
    <Extension>
    Public Function ToJsonByte(obj As DeskResponseToServer) As Byte()
        Return ModCommon.ToJsonByte(obj)
    End Function

    <Extension>
    Public Function ToJsonByte(obj As LoginDetails) As Byte()
        Return ModCommon.ToJsonByte(obj)
    End Function
End Module
End Namespace
