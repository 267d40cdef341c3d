#Region "Imports"
Imports OM.Packet
Imports System.IO
Imports BELREDOR.Plugin
Imports System.Net.Sockets
#End Region

''' <summary>
''' Holds at most one file socket and re-raises its events as IFileRouter events.
''' </summary>
Public Class NonSSLFileRouter
	Implements IFileRouter

#Region "Public Event"
	Public Event Connected As IFileRouter.ConnectedEventHandler Implements IFileRouter.Connected
	Public Event Disconnected As IFileRouter.DisconnectedEventHandler Implements IFileRouter.Disconnected
	Public Event ErrorConnection As IFileRouter.ErrorConnectionEventHandler Implements IFileRouter.ErrorConnection
	Public Event Received As IFileRouter.ReceivedEventHandler Implements IFileRouter.Received
	Public Event Sent As IFileRouter.SentEventHandler Implements IFileRouter.Sent
#End Region

	Public XMPPCON As XMPPClient

#Region "Constructor"

	Public Sub New(ByVal xConnection As XMPPClient)
		Me.XMPPCON = xConnection

	End Sub

#End Region

#Region "Member Variables"
	Private _proxySocks5Socket As FileSocket
#End Region

#Region "Methods"
	Public Sub InitializeSocket() Implements IFileRouter.InitializeSocket
	End Sub

	''' <summary>
	''' Clearing the field makes HasConnection return False and lets a later connect or
	''' SetConnection take over.
	''' </summary>
	Public Sub CloseConnection() Implements IFileRouter.CloseConnection
		If _proxySocks5Socket IsNot Nothing Then
			_proxySocks5Socket.CloseConnection()
			RemoveHandlers()
			_proxySocks5Socket = Nothing
		End If
	End Sub

	''' <summary>
	''' Any existing socket is closed first so its handlers stop forwarding. Sent is not wired on
	''' this path.
	''' </summary>
	Public Sub ConnectToServerByReceiver(ByVal server As String, ByVal port As Integer, ByVal hash As String) Implements IFileRouter.ConnectToServerByReceiver

		Try
			If _proxySocks5Socket IsNot Nothing Then
				CloseConnection()
			End If

			_proxySocks5Socket = New FileSocket

			AddHandler _proxySocks5Socket.Connected, AddressOf RaiseEvent_Connected

			'Streaming media, instead of sending whole file to router first
			AddHandler _proxySocks5Socket.Received, AddressOf RaiseEvent_Received
			AddHandler _proxySocks5Socket.Disconnected, AddressOf RaiseEvent_Disconnected
			AddHandler _proxySocks5Socket.ErrorConnection, AddressOf RaiseEvent_ErrorConnection

			_proxySocks5Socket.Connect(server, port, hash, False)

		Catch ex As Exception
			BELREDOR.Plugin.DebugLog.Write(ex)
		End Try
	End Sub

	''' <summary>
	''' The server and port arguments are not used. This path connects to StreamHost, or ServerIP
	''' when that is empty, on StreamPort. Only Sent, Connected and Disconnected are wired.
	''' </summary>
	Public Sub ConnectToServerBySender(ByVal server As String, ByVal port As Integer, ByVal hash As String) Implements IFileRouter.ConnectToServerBySender
		Try
			' Create New File Socket
			_proxySocks5Socket = New FileSocket


			AddHandler _proxySocks5Socket.Sent, AddressOf RaiseEvent_Sent
			AddHandler _proxySocks5Socket.Connected, AddressOf RaiseEvent_Connected

			AddHandler _proxySocks5Socket.Disconnected, AddressOf RaiseEvent_Disconnected

			Dim serverlocal As String = Me.XMPPCON.StreamHost

			If (String.IsNullOrEmpty(serverlocal)) Then
				serverlocal = Me.XMPPCON.ServerIP
			End If

			_proxySocks5Socket.Connect(serverlocal, CInt(Me.XMPPCON.StreamPort), hash, False)
		Catch ex As Exception
			BELREDOR.Plugin.DebugLog.Write(ex)
		End Try
	End Sub

	''' <summary>
	''' A socket must already be set by a connect method or SetConnection.
	''' </summary>
	Public Sub Send(ByVal m As Message) Implements IFileRouter.Send
		_proxySocks5Socket.Send(m)
	End Sub

	''' <summary>
	''' The first connection wins. A later one is marked unauthenticated and not adopted. Connected
	''' is not wired here.
	''' </summary>
	Public Sub SetConnection(ByVal c As OMConnection) Implements IFileRouter.SetConnection
		Try
			If _proxySocks5Socket IsNot Nothing Then
				c.Authenticated = False
				Return
			End If

			_proxySocks5Socket = c

			AddHandler _proxySocks5Socket.Received, AddressOf RaiseEvent_Received


			AddHandler _proxySocks5Socket.Disconnected, AddressOf RaiseEvent_Disconnected
			AddHandler _proxySocks5Socket.ErrorConnection, AddressOf RaiseEvent_ErrorConnection

			AddHandler _proxySocks5Socket.Sent, AddressOf RaiseEvent_Sent

		Catch ex As Exception
			BELREDOR.Plugin.DebugLog.Write(ex)
		End Try
	End Sub

	Protected Sub RaiseEvent_Connected(ByVal s As OMConnection)
		RaiseEvent Connected(s)
	End Sub

	Protected Sub RaiseEvent_Received(ByVal s As OMConnection, ByVal b() As Byte)
		RaiseEvent Received(s, b)
	End Sub

	Protected Sub RaiseEvent_Sent(ByVal s As OMConnection, ByVal length As Integer)
		RaiseEvent Sent(s, length)
	End Sub

	Protected Sub RaiseEvent_ReceivedActSent(ByVal s As OMConnection, ByVal b() As Byte)
		RaiseEvent Sent(s, 0)
	End Sub

	Protected Sub RaiseEvent_ErrorConnection(ByVal s As Object, ByVal e As EventArgs)
		RaiseEvent ErrorConnection(s, e)
	End Sub

	Protected Sub RaiseEvent_Disconnected(ByVal s As Object, ByVal e As EventArgs)
		RaiseEvent Disconnected(s, e)
	End Sub

	Public Function HasConnection() As Boolean Implements IFileRouter.HasConnection
		Return (_proxySocks5Socket IsNot Nothing)
	End Function

	''' <summary>
	''' As CloseConnection: the socket is closed, its handlers detached and the field cleared.
	''' </summary>
	Public Sub Dispose() Implements IFileRouter.Dispose
		CloseConnection()
	End Sub

	''' <summary>
	''' Removing a handler that was never added does nothing, so all five can be detached whichever
	''' path wired them.
	''' </summary>
	Private Sub RemoveHandlers()
		Try
			If _proxySocks5Socket Is Nothing Then Return

			RemoveHandler _proxySocks5Socket.Connected, AddressOf RaiseEvent_Connected

			'Streaming media, instead of sending whole file to router first
			RemoveHandler _proxySocks5Socket.Received, AddressOf RaiseEvent_Received
			RemoveHandler _proxySocks5Socket.Disconnected, AddressOf RaiseEvent_Disconnected
			RemoveHandler _proxySocks5Socket.ErrorConnection, AddressOf RaiseEvent_ErrorConnection

			RemoveHandler _proxySocks5Socket.Sent, AddressOf RaiseEvent_Sent

		Catch ex As Exception
			BELREDOR.Plugin.DebugLog.Write(ex)
		End Try
	End Sub

#End Region

End Class
