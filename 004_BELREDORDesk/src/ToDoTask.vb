Imports BELREDOR.Common.Func

''' <summary> 延遲任務 </summary>
Friend NotInheritable Class ToDoTask

	''' <summary>
	''' Nothing until Init runs, so every call except Dispose expects Init to have been called
	''' first; Add then fails silently.
	''' </summary>
	Private Shared _taskList As List(Of TaskInfo)
	Private Shared ReadOnly _lock As New Object()


	''' <summary> 初始化 </summary>
	Public Shared Sub Init()
		' Calling Init again drops all pending tasks and starts with an empty list.
		If (_taskList IsNot Nothing) Then
			_taskList.Clear()
			_taskList = Nothing
		End If

		_taskList = New List(Of TaskInfo)()
	End Sub

	''' <summary> 新增任務 </summary>
	''' <param name="key">任務關鍵字</param>
	''' <param name="arg1">參數 1</param>
	''' <param name="arg2">參數 2</param>
	''' <param name="arg3">參數 3</param>
	Public Shared Sub Add(key As String, arg1 As String, Optional arg2 As String = "", Optional arg3 As Object = Nothing)
		' Duplicate keys are kept; GetTask and Remove(key) act only on the first task queued
		' with that key.
		Try
			SyncLock _lock
				_taskList.Add(New TaskInfo() With { _
					.Key = key, _
					.Arg1 = arg1, _
					.Arg2 = arg2, _
					.Arg3 = arg3 _
				})
			End SyncLock
		Catch ex As Exception
		End Try
	End Sub

	''' <summary> 移除任務 </summary>
	''' <param name="key">任務關鍵字</param>
	Public Shared Sub Remove(key As String)
		Try
			SyncLock _lock
				Dim tInfo As TaskInfo = GetTask(key)

				If (tInfo IsNot Nothing) Then
					_taskList.Remove(tInfo)
				End If
			End SyncLock
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	''' <summary> 移除任務 </summary>
	''' <param name="tInfo">任務資訊</param>
	Public Shared Sub Remove(tInfo As TaskInfo)
		Try
			SyncLock _lock
				_taskList.Remove(tInfo)
			End SyncLock
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	''' <summary> 檢查任務是否存在 </summary>
	''' <param name="key">任務關鍵字</param>
	Public Shared Function CheckTaskExists(key As String) As Boolean
		SyncLock _lock
			Return (From t As TaskInfo In _taskList Where t.Key = key).Count() > 0
		End SyncLock
	End Function

	''' <summary> 取得任務 </summary>
	''' <param name="key">任務關鍵字</param>
	Public Shared Function GetTask(key As String) As TaskInfo
		Dim result As TaskInfo = Nothing

		Try
			' Returns Nothing when no task has the key, and also when any exception occurs.
			SyncLock _lock
				If (CheckTaskExists(key)) Then
					result = (From t As TaskInfo In _taskList Where t.Key = key).FirstOrDefault()
				End If
			End SyncLock
		Catch ex As Exception
		End Try

		Return result
	End Function

	''' <summary> 取得任務列表 </summary>
	Private Shared Function GetTasks() As TaskInfo()
		Dim result(_taskList.Count - 1) As TaskInfo
		_taskList.CopyTo(result)
		Return result
	End Function

	''' <summary> 取得任務數量 </summary>
	Public Shared Function GetTasksCount() As Integer
		Dim result As Integer

		SyncLock _lock
			result = _taskList.Count
		End SyncLock

		Return result
	End Function

	''' <summary> 釋放資源 </summary>
	Public Shared Sub Dispose()
		' Keeps the list instance, so tasks can still be added after Dispose.
		If (_taskList IsNot Nothing) Then
			_taskList.Clear()
		End If
	End Sub
	
End Class
