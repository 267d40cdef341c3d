''' <summary>
''' Runs the contact-server listener through IListener. Init creates the three shared collections
''' and then starts listening. StartListen accepts connections on every IPv6 address at the
''' configured port and passes incoming data to CSActions.ProcessAnonymousData. It records the
''' result as status text. The listener field is shared, so a second start is ignored while one
''' exists. A failed start calls StopListen, which shuts everything down and logs errors instead of
''' throwing.
''' </summary>
Public Class CSListener
    Implements IListener

    Private Shared _listener As BELREDOR.OMSockets.Listener

    Private _CSStatus As String = String.Empty
    Public Property CSStatus As String
        Get
            Return _CSStatus
        End Get
        Set(value As String)
            _CSStatus = value
        End Set
    End Property

    Public Sub Init() Implements IListener.Init
        ASCollection.Init()
        RSCollection.Init()
        CompanyCollection.Init()

        StartListen()
    End Sub

    Private Sub StartListen() Implements IListener.StartListen
        Try
            If _listener IsNot Nothing Then
                Exit Sub
            End If

            _listener = New BELREDOR.OMSockets.XmppListener
            _listener.StartListen(New System.Net.IPEndPoint(System.Net.IPAddress.IPv6Any, LSConfigure.ListenContactServerPort), Sub(a, data) CSActions.ProcessAnonymousData(a, data), Nothing, False, False, Nothing, System.Security.Authentication.SslProtocols.Default, Nothing, False)

            CSStatus = "Running"
            Console.WriteLine("Contact Server Started!")
        Catch ex As Exception
            CSStatus = "Error:" & ex.Message
            Console.WriteLine("CS Error:" & ex.Message)
            StopListen()
        End Try
    End Sub

    Private Sub StopListen() Implements IListener.StopListen
        Try
            If _listener Is Nothing Then
                Exit Sub
            End If

            _listener.EndListen()
            BELREDOR.OMSockets.AnonymousConnections.Dispose()
            CompanyCollection.Dispose()
            ' Clearing the field lets a later StartListen create a fresh listener.
            _listener = Nothing

            ASCollection.Dispose()
            RSCollection.Dispose()
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("CSListener-StopListen", ex)
        End Try
    End Sub

End Class
