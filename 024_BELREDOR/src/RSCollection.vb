Imports BELREDOR.OMLS

Public Class RSCollection
    Private Shared _remoteServers As BELREDOR.ValvaTec.SafeDictionary(Of String, RemoteServer)

    Public Shared Sub Init()
        RSCollection._remoteServers = New BELREDOR.ValvaTec.SafeDictionary(Of String, RemoteServer)()
    End Sub
    ''' <summary>
    ''' Them RS client vao collection
    ''' </summary>
    ''' <param name="rServer">RS client muon them vao collection</param>
    ''' <param name="key">key cua RS client</param>
    ''' <remarks></remarks>
    Public Shared Sub Add(ByVal rServer As RemoteServer, ByVal key As String)
        If String.IsNullOrEmpty(key) Then
            key = KeySeries.NextKeyCode.ToLower()
        End If
        rServer.Key = key
        If CheckRemoteServerExists(key) Then
            Try
                Dim cuser As RemoteServer = RSCollection.GetRemoteServer(key)
                If cuser IsNot Nothing Then
                    cuser.CloseConnection()
                    RSCollection.Remove(key)
                End If

            Catch ex As Exception

            End Try

        End If
        _remoteServers.Add(rServer.Key, rServer)
    End Sub
    ''' <summary>
    ''' Xoa RS client khoi List
    ''' </summary>
    ''' <param name="key">key cua RS client</param>
    ''' <remarks></remarks>
    Public Shared Sub Remove(ByVal key As String)
        _remoteServers?.Remove(key) ' none where no listener started it (the server manager, 029)
    End Sub
    ''' <summary>
    ''' Check RS Client co trong List hay ko
    ''' </summary>
    ''' <param name="key">key cua RS Client can kiem tra</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CheckRemoteServerExists(ByVal key As String) As Boolean
        Return _remoteServers.ContainsKey(key)
    End Function
    ''' <summary>
    ''' Lay RS Client trong List theo key
    ''' </summary>
    ''' <param name="key">key cua RS client</param>
    ''' <returns>tra ve RS client</returns>
    ''' <remarks></remarks>
    Public Shared Function GetRemoteServer(ByVal key As String) As RemoteServer
        Dim rs As RemoteServer = Nothing
        Try
            If CheckRemoteServerExists(key) Then rs = _remoteServers.Item(key)
        Catch ex As Exception
        End Try
        Return rs
    End Function

    ''' <summary>
    ''' Lay RS Client trong List theo RemoteServerID
    ''' </summary>
    ''' <param name="id">RemoteServerID cua RS client</param>
    ''' <returns>tra ve RS client</returns>
    ''' <remarks></remarks>
    Public Shared Function GetRemoteServerByID(ByVal id As Long) As RemoteServer
        Try
            For Each rs As RemoteServer In RSCollection.GetRemoteServers()
                If rs.RemoteServerID = id Then Return rs
            Next
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Lay danh sach RS client
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetRemoteServers() As RemoteServer()
        Return _remoteServers.Copy().ToArray
    End Function
    ''' <summary>
    ''' Lay so luong RS Client
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetRemoteServerCount() As Integer
        Return _remoteServers.Count()
    End Function
    Public Shared Sub Dispose()
        For Each rs In _remoteServers.Copy()
            Try
                rs.CloseConnection()
            Catch
            End Try
        Next
        _remoteServers.Clear()
    End Sub
End Class
