Imports BELREDOR.ValvaTec
Imports BELREDOR.OMSockets
Imports BELREDOR.OMUser
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports System.Collections.Generic

''' <summary>
''' Holds stanzas that arrive for a key until they can be handled, then replays them through the
''' normal handlers. Add queues an element in a shared dictionary of TaskInfo queues, optionally
''' sending one vCard filter request when the key's task is first created. DoTask(key) later drains
''' that queue in arrival order and removes the key, and DoAllTask drains every task at once. Init
''' must run before Add or any lookup, because the dictionary is Nothing until then and again after
''' Dispose. Queue changes and the check-then-add of keys happen under _syncRoot.
''' </summary>
Friend NotInheritable Class ToDoTask
    ''' <summary>
    ''' Maps a task key to its pending element queue; Nothing before Init and after Dispose, when
    ''' lookups throw.
    ''' </summary>
    Private Shared _taskList As SafeDictionary(Of String, TaskInfo)
    Private Shared ReadOnly _syncRoot As New Object

    ''' <summary>
    ''' Replaces any existing dictionary with a new empty one, discarding all pending elements.
    ''' </summary>
    Public Shared Sub Init()
        If _taskList IsNot Nothing Then
            _taskList.Clear()
            _taskList = Nothing
        End If
        _taskList = New SafeDictionary(Of String, TaskInfo)
    End Sub

    ''' <summary>
    ''' The vCard request goes out only when this call creates the task and needVcardInfo is True,
    ''' so a key gets at most one request per task lifetime.
    ''' </summary>
    Public Shared Sub Add(ByVal key As String, ByVal ele As Element, Optional ByVal c As XmppConnection = Nothing, Optional ByVal fromJID As Jid = Nothing, Optional ByVal needVcardInfo As Boolean = False)
        Try
            Dim t As TaskInfo = Nothing
            Dim newTask As Boolean
            ' An element already carrying the stodotask marker is ignored, so the same element
            ' object is queued at most once.
            If ele.HasAttribute("stodotask") Then
                Exit Sub
            End If
            ' The existence check, enqueue and insert share one lock, so concurrent Adds for one
            ' key end up in a single TaskInfo.
            SyncLock _syncRoot
                If CheckTaskExists(key) Then
                    t = GetTask(key)
                End If
                If t Is Nothing Then
                    t = New TaskInfo
                    newTask = True
                End If
                ele.SetAttribute("stodotask", "1")
                t.ElementQueue.Enqueue(ele)
                If newTask Then
                    _taskList.Add(key, t)
                End If
            End SyncLock
            ' The request is sent after the lock is released; if c is Nothing the send fails
            ' inside RequestFilterVCard and is only logged there.
            If newTask AndAlso needVcardInfo Then
                RequestFilterVCard(c, fromJID)
            End If
        Catch ex As Exception
            AppendLog("ToDoTask-Add", ex)
        End Try
    End Sub

    Public Shared Sub Remove(ByVal key As String)
        Try
            If _taskList Is Nothing Then
                Exit Sub
            End If
            _taskList.Remove(key)
        Catch ex As Exception
            AppendLog("ToDoTask-Remove", ex)
        End Try
    End Sub

    Public Shared Function CheckTaskExists(ByVal key As String) As Boolean
        Return _taskList.ContainsKey(key)
    End Function

    ''' <summary>
    ''' Returns Nothing when the key is absent, because the lookup exception is swallowed.
    ''' </summary>
    Public Shared Function GetTask(ByVal key As String) As TaskInfo
        Dim t As TaskInfo = Nothing
        Try
            t = _taskList(key)
        Catch ex As Exception

        End Try
        Return t
    End Function

    ''' <summary>
    ''' Returns a snapshot array, so callers can iterate while other threads add or remove keys.
    ''' </summary>
    Public Shared Function GetTasks() As TaskInfo()
        Return _taskList.Copy
    End Function

    Public Shared Function GetTasksCount() As Integer
        Return _taskList.Count
    End Function

    ''' <summary>
    ''' Drains the queue in FIFO order, handling each element outside the lock so handlers can call
    ''' Add without blocking.
    ''' </summary>
    Public Shared Sub DoTask(ByVal key As String)
        Try
            If BELREDOR.ValvaTec.Constants.gTrace Then
                TraceLog.Write("ToDoTask-DoTask: " & key)
            End If

            Dim t As TaskInfo = GetTask(key)
            If t IsNot Nothing Then
                t.IsProcess = True
                While True
                    Dim ele As Element
                    SyncLock _syncRoot
                        ' The key is removed under the same lock that Add uses, so a later Add
                        ' either lands before removal and is processed here, or creates a fresh
                        ' task.
                        If t.ElementQueue.Count = 0 Then
                            Remove(key)
                            Exit While
                        End If
                        ele = t.ElementQueue.Dequeue
                    End SyncLock
                    If BELREDOR.ValvaTec.Constants.gTrace Then
                        TraceLog.Write("ToDoTask-DoTask2: " & key & "," & t.ElementQueue.Count)
                    End If
                    DoTask(t, ele)
                End While
            End If
        Catch ex As Exception
            AppendLog("ToDoTask-DoTask", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replays one stored element on the connection whose session id was saved in its sid
    ''' attribute.
    ''' </summary>
    Public Shared Sub DoTask(ByVal tInfo As TaskInfo, ByVal ele As Element)
        Try
            Dim sid As String = ele.GetAttribute("sid")
            If BELREDOR.ValvaTec.Constants.gTrace Then
                TraceLog.Write("ToDoTask-DoTask2: " & ele.ToString)
            End If
            ' The sid is stripped so the internal session id is not passed on to the handler.
            ele.RemoveAttribute("sid")
            Dim c As XmppConnection
            ' Matching is on the exact runtime type, so subclasses other than those listed fall
            ' through and are ignored.
            Select Case ele.GetType
                Case GetType(client.IQ), GetType(advanced.SIIq)
                    Dim u As MultiUser = LSUserCollection.GetUser(DirectCast(ele, client.IQ).From.Bare)
                    If u Is Nothing Then
                        Exit Sub
                    End If
                    c = u.GetConnection(sid)
                    ' An IQ with an SI child is rewrapped as SIIq for SIHandler; one with a query
                    ' goes to IQHandler; any other IQ is dropped.
                    If ele.SelectSingleElement(Of advanced.SI) IsNot Nothing Then
                        Dim ele2 As New advanced.SIIq(DirectCast(ele, client.IQ))
                        SIHandler.ProcessElement(u, c, ele2)
                    ElseIf DirectCast(ele, client.IQ).Query IsNot Nothing Then
                        IQHandler.ProcessElement(u, c, DirectCast(ele, client.IQ))
                    End If
                Case GetType(client.Message)
                    Dim ele2 As client.Message = ele
                    Dim u As MUser = LSUserCollection.GetUser(ele2.From.Bare)
                    ' Elements whose sender is no longer a known user are dropped silently.
                    If u Is Nothing Then
                        Exit Sub
                    End If
                    c = u.GetConnection(sid)
                    MessageHandler.ProcessElement(u, c, ele2)
                Case GetType(client.Presence)
                    Dim ele2 As client.Presence = ele
                    Dim u As MUser = LSUserCollection.GetUser(ele2.From.Bare)
                    If u Is Nothing Then
                        Exit Sub
                    End If
                    c = u.GetConnection(sid)
                    PresenceAvailableHandler.ProcessElement(u, c, ele2)
            End Select
        Catch ex As Exception
            AppendLog("ToDoTask-DoTask2", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Takes one element; on an empty queue Dequeue throws and the error is only logged.
    ''' </summary>
    Private Shared Sub DoTask(ByVal tInfo As TaskInfo)
        Try
            Dim ele As Element
            SyncLock _syncRoot
                ele = tInfo.ElementQueue.Dequeue
            End SyncLock
            DoTask(tInfo, ele)
        Catch ex As Exception
            AppendLog("ToDoTask-DoTask2", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Processes every task from a snapshot, then clears the whole dictionary.
    ''' </summary>
    Public Shared Sub DoAllTask()
        Try
            If _taskList.Count = 0 Then
                Exit Sub
            End If
            Dim tInfos() As TaskInfo = GetTasks()
            For Each t As TaskInfo In tInfos
                While t.ElementQueue.Count > 0
                    DoTask(t)
                End While
            Next
            _taskList.Clear()
        Catch ex As Exception
            AppendLog("ToDoTask-DoAllTask", ex)
        End Try
    End Sub

    ''' <summary>
    ''' After this, lookups throw until Init is called again.
    ''' </summary>
    Public Shared Sub Dispose()
        Try
            If _taskList IsNot Nothing Then
                _taskList.Clear()
            End If
            _taskList = Nothing
        Catch ex As Exception
            AppendLog("ToDoTask-Dispose", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Asks the target JID for a filtered vCard limited to phone, email, user, host, host IP and
    ''' photo fields.
    ''' </summary>
    Private Shared Sub RequestFilterVCard(ByVal c As XmppConnection, ByVal key As Jid)
        Try
            Dim ele As New iq.VcardIq
            ele.Type = client.IqType.get
            ele.To = key
            ' The clientinfo and thirduser attributes are sent as 0 and 1 with the request.
            ele.SetAttribute("clientinfo", 0)
            Dim filter As New Element With { _
                         .TagName = "filter"}
            filter.Namespace = "vcard-temp-filter"
            Dim child As New Element With { _
                        .TagName = "MOBILE_PHONE"}
            filter.AddChild(child)
            child = New Element With { _
                        .TagName = "EMAIL"}
            filter.AddChild(child)
            child = New Element With { _
                        .TagName = "USERNAME"}
            filter.AddChild(child)
            child = New Element With { _
                        .TagName = "HOSTNAME"}
            filter.AddChild(child)
            child = New Element With { _
                        .TagName = "HOSTIP"}
            filter.AddChild(child)
            child = New Element With { _
                        .TagName = "PHOTO"}
            filter.AddChild(child)
            child = New Element With { _
                        .TagName = "PHOTOKEY"}
            filter.AddChild(child)

            ele.Vcard.AddChild(filter)
            ele.SetAttribute("thirduser", 1)
            c.Send(ele)
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub
End Class

Friend NotInheritable Class TaskInfo
    ''' <summary>
    ''' Pending elements in arrival order; DoTask dequeues them only while holding _syncRoot.
    ''' </summary>
    Public ElementQueue As New Queue(Of Element)
    Public Arg1 As String
    Public IsProcess As Boolean
End Class
