' Base for a user bound to one OMConnection. setConnection forwards that connection's Received,
' Disconnected and ErrorConnection events to the abstract OnReceived and onDisconnected handlers,
' so errors are handled like disconnects. It also holds active FileRouter transfers keyed by
' FileKey, and each is closed and removed when it raises Closed. IDisposable.Dispose runs
' FinalizeDispose, then the guarded Dispose(Boolean), which calls the overridable Dispose() to
' clear authentication, detach handlers and close all transfers. Derived classes supply sending
' and raise Received and Disconnected through the protected helpers.
Imports BELREDOR.ValvaTec.Common
Imports BELREDOR.OMSockets
Imports BELREDOR.ValvaTec
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol

Namespace OMUser
    Public MustInherit Class User
        Implements IDisposable
        Private mC_Id As Int32
        Private mUser_Id As Long
        Private _received As Byte()
        Private _pooling As Boolean
        ''' <summary>
        ''' Created lazily by AddFileSendQueue and set to Nothing by Dispose(). RemoveFileSendQueue
        ''' and GetFileRouter catch the resulting exception and act as if the key were absent.
        ''' </summary>
        Protected mFiles As SafeDictionary(Of String, FileRouter)
        Protected _userConnection As OMConnection
        Private _key As String
        Public Property IsTempUser As Boolean
        Public Property C_Id As Int32
            Get
                Return mC_Id
            End Get
            Set(value As Int32)
                mC_Id = value
            End Set
        End Property
        Public Property User_Id As Long
            Get
                Return mUser_Id
            End Get
            Set(value As Long)
                mUser_Id = value
            End Set
        End Property
        ''' <summary>
        ''' Replaces the reference without detaching the old connection. When switching connections,
        ''' call RemoveConnection first, or the previous connection's events still reach this user.
        ''' </summary>
        Public Sub setConnection(c As OMConnection)
            _userConnection = c
            AddHandler _userConnection.Received, AddressOf OnReceived
            AddHandler _userConnection.Disconnected, AddressOf onDisconnected
            AddHandler _userConnection.ErrorConnection, AddressOf onDisconnected
        End Sub
        ''' <summary>
        ''' Requires a connection to have been set. It detaches the three handlers but keeps the
        ''' reference, so isConnected and ExtendTimeOut still use that connection.
        ''' </summary>
        Public Sub RemoveConnection()
            RemoveHandler _userConnection.Received, AddressOf OnReceived
            RemoveHandler _userConnection.Disconnected, AddressOf onDisconnected
            RemoveHandler _userConnection.ErrorConnection, AddressOf onDisconnected
        End Sub
        ''' <summary>
        ''' A transfer with the same FileKey is closed and removed first, and the Finally still
        ''' removes it if closing throws. The new router is then subscribed, so its Closed event
        ''' removes it by key.
        ''' </summary>
        Public Sub AddFileSendQueue(fr As FileRouter)
            Try
                If (Me.mFiles Is Nothing) Then Me.mFiles = New SafeDictionary(Of String, FileRouter)()
                If (mFiles.ContainsKey(fr.FileKey)) Then
                    Try
                        Dim rFr As FileRouter = mFiles(fr.FileKey)
                        If (rFr IsNot Nothing) Then
                            rFr.CloseTransfer(False)
                        End If
                    Catch ex As Exception
                    Finally
                        mFiles.Remove(fr.FileKey)
                    End Try
                End If
                AddHandler fr.Closed, AddressOf RemoveFileSendQueue
                mFiles.Add(fr.FileKey, fr)
            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Closes the router before removing it, even when called from that router's own Closed
        ''' event. An unknown key or a missing dictionary leaves everything unchanged.
        ''' </summary>
        Public Sub RemoveFileSendQueue(ByVal fileKey As String)
            Try
                If (mFiles.ContainsKey(fileKey)) Then
                    Dim fls As FileRouter = mFiles(fileKey)
                    If (fls IsNot Nothing) Then
                        fls.CloseTransfer(False)
                        fls = Nothing
                    End If
                    mFiles.Remove(fileKey)
                End If
            Catch ex As Exception
            End Try
        End Sub
        Public Function GetFileRouter(fileKey As String) As FileRouter
            Try
                If (mFiles.ContainsKey(fileKey)) Then
                    Return mFiles.Item(fileKey)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Closes transfers from the array returned by Copy, so closing cannot disturb the
        ''' enumeration. If one close throws, the remaining ones are skipped, but the Finally still
        ''' empties the dictionary.
        ''' </summary>
        Public Sub ClearFileSendQueue()
            If (mFiles Is Nothing) Then Exit Sub
            Try
                Dim l As FileRouter() = mFiles.Copy()
                For Each fls As FileRouter In l
                    fls.CloseTransfer(False)
                    fls = Nothing
                Next
            Catch ex As Exception
            Finally
                Try
                    mFiles.Clear()
                Catch ex As Exception

                End Try
            End Try
        End Sub
        ''' <summary>
        ''' Returns False, the default, when no connection is set or the call throws.
        ''' </summary>
        Public Function ExtendTimeOut(Optional SendFreetoLs As Boolean = False) As Boolean
            Try
                Return _userConnection.ExtendTimeOut(SendFreetoLs)
            Catch ex As Exception
            End Try
        End Function
#Region "Manage Connections"
        Public Property Key As String
            Get
                Return _key
            End Get
            Set(value As String)
                _key = value
            End Set
        End Property

        ''' <summary>
        ''' False when no connection is set, and also when the check throws, because the getter then
        ''' ends without a Return.
        ''' </summary>
        Public Overridable ReadOnly Property isConnected As Boolean
            Get
                Try
                    If _userConnection IsNot Nothing Then
                        Return _userConnection.isConnected()
                    Else
                        Return False
                    End If
                Catch ex As Exception

                End Try
            End Get
        End Property

        Public Property Pooling As Boolean
            Get
                Return _pooling
            End Get
            Set(value As Boolean)
                _pooling = value
            End Set
        End Property
        ''' <summary>
        ''' Dispose() runs before the reference is cleared because it needs the connection to clear
        ''' Authenticated and detach handlers. Only the parameterless Dispose runs here, so
        ''' disposedValue stays unset.
        ''' </summary>
        Public Overridable Sub CloseConnection()
            Try
                If _userConnection IsNot Nothing Then
                    _userConnection.CloseConnection()
                End If
                Dispose()
                _userConnection = Nothing
            Catch ex As Exception
            End Try
        End Sub
#End Region
        Public Property ReceivedBuffer As Byte()
            Get
                Return _received
            End Get
            Set(value As Byte())
                _received = value
            End Set
        End Property
        ''' <summary>
        ''' Lets derived classes raise Received while shielding them from exceptions thrown by
        ''' subscribers.
        ''' </summary>
        Protected Sub RaiseEvent_Received(s As User, b As Byte())
            Try
                RaiseEvent Received(s, b)
            Catch ex As Exception

            End Try
        End Sub

        Protected Sub RaiseEvent_Disconnected(s As User, e As EventArgs)
            Try
                RaiseEvent Disconnected(s, e)
            Catch ex As Exception

            End Try
        End Sub
        Public Event Received(u As User, b As Byte())
        Public Event Disconnected(u As User, e As EventArgs)
        Protected MustOverride Sub OnReceived(s As OMConnection, b As Byte())
        Protected MustOverride Sub onDisconnected(s As OMConnection, e As EventArgs)
        Public MustOverride Sub Send(ByVal b As Byte())
        Public MustOverride Sub Send(ByVal el As Element)
        ''' <summary>
        ''' Has no guard, so it may run more than once, for example from CloseConnection and later
        ''' from Dispose(True). A repeat call of ClearFileSendQueue returns at once because mFiles
        ''' is already Nothing.
        ''' </summary>
        Public Overridable Sub Dispose()
            Try
                If _userConnection IsNot Nothing Then
                    _userConnection.Authenticated = False
                    RemoveHandler _userConnection.Received, AddressOf OnReceived
                    RemoveHandler _userConnection.Disconnected, AddressOf onDisconnected
                    RemoveHandler _userConnection.ErrorConnection, AddressOf onDisconnected
                End If
                ClearFileSendQueue()
                mFiles = Nothing
            Catch ex As Exception
            End Try
        End Sub
        Private disposedValue As Boolean


        ''' <summary>
        ''' disposedValue makes this body run once. On the managed path it calls Dispose(), logs,
        ''' and resets the identity fields; the flag is set even when disposing is False.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            Try
                If Not Me.disposedValue Then
                    If disposing Then
                        Dispose()
                        If (ValvaTec.Constants.TRACE_LOG) Then ValvaTec.Func.AppendFile("OMUser-Dispose: " & Me.User_Id)
                        _userConnection = Nothing
                        Me.C_Id = 0
                        Me.User_Id = 0
                        Me.Key = String.Empty
                    End If
                    Me.disposedValue = True
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Runs Dispose(True), then suppresses finalization so no finalizer repeats the cleanup.
        ''' </summary>
        Public Sub FinalizeDispose()
            Try
                Dispose(True)
                System.GC.SuppressFinalize(Me)
            Catch e As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Kept private so the public name Dispose stays the parameterless overridable method.
        ''' Callers through IDisposable reach Dispose(True) by way of FinalizeDispose.
        ''' </summary>
        Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
            FinalizeDispose()
        End Sub

    End Class

End Namespace
