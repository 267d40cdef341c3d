Imports BELREDOR.Common.Portable.Language
Imports System.Resources
Imports System.Runtime.InteropServices

Imports BELREDOR.DeskClient
Imports BELREDOR.Common.ClientServer
Imports mdl = BELREDOR.Common
Imports omUserCommon = BELREDOR.User.UserCommon
Imports omUser = BELREDOR.User.User.CurrentUser
Imports System.ComponentModel
Imports BELREDOR.Common.Portable.Xml.Serialization
Imports BELREDOR.Common.Packets
''' <summary>
''' Task Queue Class .
''' </summary>
''' <remarks>
''' Field :
''' All Task List Request are send with Container Key ( Request Key ) and Container Packet :
''' Container Object :
''' Key = "REQ_KEY" ( Primary key )
''' Object=Packets_Type
''' 
''' </remarks>
Friend NotInheritable Class ToDoQueueTask
    ''' <summary>
    ''' Holds one entry per key. Add only creates an entry after finding none for that key.
    ''' </summary>
    Dim Shared _taskList As New List(Of TaskQueueInfo)
    Private Shared ReadOnly _lock As New Object
    Public Shared Sub Add(ByVal key As String, ByVal response As Object)

        Try

            Dim tQueueInfo As TaskQueueInfo = Nothing
            Dim newTask As Boolean

            ' The lookup and the insert share one lock, so two Adds with the same key cannot both
            ' create an entry.
            SyncLock _lock
                If CheckTaskExists(key) Then
                    tQueueInfo = GetTask(key)
                End If

                If tQueueInfo Is Nothing Then
                    tQueueInfo = New TaskQueueInfo
                    tQueueInfo.Key = key
                    newTask = True ' new element add to Item List :
                End If

                ' A new entry joins the list already holding its first response.
                tQueueInfo.ElementQueue.Enqueue(response)

                If newTask Then
                    _taskList.Add(tQueueInfo)
                End If

            End SyncLock
        Catch ex As Exception
            mdl.Func.LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Remove Task From Task List.
    ''' Input Source :
    ''' All Items going to be removed from Queue List Finally after Excute task .
    ''' Input destination(s) :
    ''' Called by remoed queue task ehead : <c>DoTask </c>
    ''' </summary>
    ''' <param name="key"></param>
    ''' <remarks></remarks>
    Public Shared Sub Remove(ByVal key As String)
        Try
            ' An unknown key makes GetTask return Nothing, and removing Nothing leaves the list
            ' unchanged.
            If _taskList Is Nothing Then Return

            SyncLock _lock
                _taskList.Remove(GetTask(key))
            End SyncLock
        Catch ex As Exception
            mdl.Func.LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Check Task On Specific Queue :
    ''' </summary>
    ''' <param name="key"></param>
    ''' <returns>Return Boolean : True if queue is on list , False if queue is not on list</returns>
    ''' <remarks></remarks>
    Public Shared Function CheckTaskExists(ByVal key As String) As Boolean
        Dim result As Integer = (From t As TaskQueueInfo In _taskList Where t.Key = key).Count
        Return result > 0
    End Function


    Public Shared Function GetTask(ByVal key As String) As TaskQueueInfo
        Dim tReturn As TaskQueueInfo = Nothing
        Try
            ' Returns Nothing when no entry has this key, otherwise the first match.
            SyncLock _lock
                If CheckTaskExists(key) Then
                    tReturn = (From t As TaskQueueInfo In _taskList Where t.Key = key).FirstOrDefault
                End If
            End SyncLock
        Catch ex As Exception

        End Try

        Return tReturn
    End Function

    Public Shared Function GetTasks() As TaskQueueInfo()
        ' Returns a copy, so callers can loop over it while DoTask removes entries from the list.
        SyncLock _lock
            Return _taskList.ToArray
        End SyncLock
    End Function

    Public Shared Function GetTasksCount() As Integer
        Return _taskList.Count
    End Function
    ''' <summary>
    ''' Do task On ToDo List .
    ''' Call After response receive from deals hanling request that Filled by Queue data source in this class.
    ''' </summary>
    ''' <param name="key">Task Key.</param>
    ''' <remarks></remarks>
    Public Shared Sub DoTask(ByVal key As String)
        Try
            Dim tInfo As TaskQueueInfo = GetTask(key)
            If tInfo Is Nothing Then Return
            tInfo.IsProcess = True

            ' Responses are handled in arrival order. Count is checked again on each pass, so
            ' responses queued during the drain are handled too.
            Do
                Dim response As Object
                ' The entry is dropped under the same lock that finds its queue empty, so a
                ' response Add queues meanwhile is not lost; a later Add for the key starts a new
                ' one. IsProcess is never cleared here.
                SyncLock _lock
                    If tInfo.ElementQueue.Count = 0 Then
                        Remove(key) ' Remove helper after load data finally :
                        Exit Do
                    End If
                    response = tInfo.ElementQueue.Dequeue
                End SyncLock
                ' Each response's errors are caught inside the inner DoTask, so one failing
                ' response does not stop the rest.
                DoTask(tInfo, response)
            Loop
        Catch ex As Exception
            mdl.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' final Hanlder Plugin object get into clinet side that called before .
    ''' </summary>
    ''' <param name="tInfo">Contain Task Key and List tree of task(s).</param>
    ''' <remarks></remarks>
    Private Shared Sub DoTask(ByVal tInfo As TaskQueueInfo, ByVal response As Object)
        Try

            ' Only the PRE_AUTH key goes to DCLIENT. Every other key is routed to TicketRouter.
            If tInfo.Key = ToDoTaskKeywords.PRE_AUTH Then
                DCLIENT.OnMessageReceived(response)
            Else
                TicketRouter.OnMessageReceived(response)
            End If

        Catch ex As Exception
            mdl.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Do ALl Filling Task On Queue List :
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub DoAllTask()
        Try
            If _taskList.Count = 0 Then
                Return
            End If

            ' Works on a snapshot because DoTask removes entries from _taskList.
            Dim arrQueue() As TaskQueueInfo = GetTasks()
            For Each qInfo As TaskQueueInfo In arrQueue
                ' Entries with empty queues are skipped and stay in the list.
                If qInfo.ElementQueue.Count > 0 Then
                    DoTask(qInfo.Key)
                End If
            Next

        Catch ex As Exception
            mdl.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Dispose all Task List Store .
    ''' Clear Alll Data sources .
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub Dispose()
        Try
            ' Queued responses are dropped without being dispatched.
            If _taskList IsNot Nothing Then _taskList.Clear()
        Catch ex As Exception
            mdl.Func.LogData(ex)
        End Try
    End Sub
End Class
''' <summary>
'''Class Lisk Item queue
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class TaskQueueInfo

    Public Key As String
    Public ElementQueue As Queue(Of Object)

    Public IsProcess As Boolean

    Public Sub New()
        ' The queue is created here so Add can enqueue right away.
        ElementQueue = New Queue(Of Object)
    End Sub
End Class
''' <summary>
''' ToDo Task keywords :
''' </summary>
Friend NotInheritable Class ToDoTaskKeywords
    Public Const PRE_AUTH As String = "PRE_AUTH"
End Class
