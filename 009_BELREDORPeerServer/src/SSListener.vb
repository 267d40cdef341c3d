' Starts and stops the peer server's file-transfer listener. Init prepares FileCollection and
' starts a FileListener on all IPv6 addresses at the peer file server port, passing incoming data
' to SSActions.ProcessAnonymousData. SSStatus reports "Running" or the error text. StopListen ends
' the listener and disposes FileCollection, and start-up failures call it too.
Imports System.Net
Imports BELREDOR.Common

Class SSListener
    Private _listener As Listener
    Private _SSStatus As String = String.Empty

    Public Property SSStatus() As String
        Get
            Return _SSStatus
        End Get
        Set(ByVal value As String)
            _SSStatus = value
        End Set
    End Property


    Public Sub Init()
        FileCollection.Init()
        StartListen()
    End Sub

    Private Sub StartListen()
        Try
            ' A second start while a listener exists is ignored.
            If Not _listener Is Nothing Then Return
            _listener = New FileListener()
            _listener.StartListen(New IPEndPoint(IPAddress.IPv6Any, Constants.PEER_FILE_SERVER_PORT), AddressOf SSActions.ProcessAnonymousData)
            SSStatus = "Running"
            Console.WriteLine("Switching Server Started!")
        Catch ex As Exception

            SSStatus = "Error:" & ex.Message
            Console.WriteLine("SS Error:" & ex.Message)
            StopListen()
        End Try
    End Sub

    Public Sub StopListen()
        Try
            If _listener Is Nothing Then Return
            _listener.EndListen()
            FileCollection.Dispose()
            ' Clearing the field lets a later Init start a fresh listener.
            _listener = Nothing
        Catch ex As Exception
            Func.LogData("SSListener-StopListen", ex)
        End Try
    End Sub
End Class
