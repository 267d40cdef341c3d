' Rebuilds whole messages from a stream of text chunks that can split or join messages at any
' point. AddMessage puts each chunk in a locked queue and starts draining only if the queue was
' empty beforehand. ReadFromQueue and ParseMessage then call each other in turn: each chunk is
' appended to a buffer and split on MSG_SEP. Every complete segment is deserialized and raised
' through PMessage, and the trailing partial segment is kept for the next chunk. The queue is
' guarded by _lock, but _remainingData is not.
Imports Newtonsoft.Json
Imports BELREDOR.Common
Imports OM.Packet
Imports System.Threading
Imports System.Windows.Forms
Public Class JsonParser
    Private _remainingData As String = String.Empty
    Private _openBracesCount As Int16 = 0
    Private _closeBracesCount As Int16 = 0
    Private _writeQueue As Queue(Of String) = New Queue(Of String)
    Private Const OPEN_BRACES As String = "{"
    Private Const CLOSE_BRACES As String = "}"
    Public Event PMessage(response As Object)
    Private ReadOnly _lock As New Object
    Public Sub AddMessage(ByVal msg As String)
        Try
            ' The count is read before the add, so only a caller that found the queue empty starts
            ' the drain; other callers just enqueue and leave the chunk to the drain already
            ' running.
            Dim c As Integer = WriteQueueCount()
            WriteQueueAdd(msg)

            If c = 0 Then
                ReadFromQueue()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub ParseMessage(ByVal msg As String)
        Try
            _remainingData &= msg
            ' Example: a buffer holding A, MSG_SEP, B, MSG_SEP, C splits into three parts; A and B
            ' are raised and C stays buffered. If the chunk ends with MSG_SEP, the last part is
            ' empty and nothing stays buffered.
            Dim data() As String = Split(_remainingData, MSG_SEP)
            Dim dataLen As Int16 = data.Length
            Dim index As Int16 = 0
            For index = 0 To dataLen - 2
                RaiseEvent PMessage(ToClassObject(Of Object)(data(index)))
                ' The buffer has already been split, so clearing it here leaves room for only the
                ' trailing fragment added below.
                _remainingData = String.Empty
            Next
            ' With no separator, dataLen is 1 and the whole buffer, including this chunk, waits
            ' for more data.
            If dataLen > 1 Then
                If Not String.IsNullOrEmpty(data(dataLen - 1)) Then
                    _remainingData &= data(dataLen - 1)
                End If
            End If
            ' Each parsed chunk pulls the next one, so one AddMessage call can handle several
            ' queued chunks in a chain of nested calls.
            ReadFromQueue()
        Catch ex As Exception
            ' A failed parse discards the buffered partial data, so the next message starts clean.
            _remainingData = String.Empty
            LogData(ex)
        End Try
    End Sub
#Region "Writing Thread"
    Private Sub WriteQueueAdd(ByVal msg As String)
        SyncLock _lock
            Try
                _writeQueue.Enqueue(msg)
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub
    Private Function WriteQueuePull() As String
        Dim res As String = String.Empty
        SyncLock _lock
            Try
                ' Returns an empty string when the queue is empty, and ReadFromQueue takes that as
                ' the end of the drain.
                If _writeQueue IsNot Nothing AndAlso _writeQueue.Count > 0 Then
                    res = _writeQueue.Dequeue
                End If
            Catch ex As Exception
                LogData("*** Error in WriteQueuePull: ", ex)
            End Try
        End SyncLock
        Return res
    End Function
    Private Function WriteQueueCount() As Integer
        SyncLock _lock
            Try
                Return _writeQueue.Count
            Catch ex As Exception
            End Try
        End SyncLock
        ' This line is reached only when reading Count throws.
        Return 0
    End Function
    Private Sub ReadFromQueue()
        Try
            Dim data As String = WriteQueuePull()
            If Not String.IsNullOrEmpty(data) Then
                ParseMessage(data)
            End If
        Catch ex As Exception
            LogData("*** Error in SendFromQueue: ", ex)
        End Try
    End Sub
#End Region
    Public Sub Dispose()
        Try
            If _writeQueue Is Nothing Then Exit Sub
            ' Clears chunks still waiting in the queue; the partial message held in _remainingData
            ' is left as it is.
            _writeQueue.Clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
