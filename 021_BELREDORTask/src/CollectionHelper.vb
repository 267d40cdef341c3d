Imports System.Collections.Generic
Imports BELREDOR.Common

Public Class CollectionHelper
	''' <summary>
	''' Null or empty keys return False without touching the registry; an exception also yields
	''' False, the function's default value.
	''' </summary>
	Public Shared Function CheckTaskExists(ByVal key As String) As Boolean
		Try
			If String.IsNullOrEmpty(key) Then
				Return False
			End If

			Return PLUGIN_HOST.TaskCollection().ContainsKey(key)
		Catch ex As Exception
			BELREDOR.Common.Func.LogData(ex)
		End Try
	End Function
	
	Public Shared Sub DeleteTask(ByVal key As String)
		Try
			If CheckTaskExists(key) Then
				PLUGIN_HOST.TaskCollection().Remove(key)
			End If
		Catch ex As Exception
			BELREDOR.Common.Func.LogData(ex)
		End Try
	End Sub
	
	Public Shared Sub AddTask(ByVal key As String, ByVal tDetail As TaskDetail)
		Try
			PLUGIN_HOST.TaskCollection().Add(key, tDetail)
		Catch ex As Exception
			BELREDOR.Common.Func.LogData(ex)
		End Try
	End Sub	
	
	''' <summary>
	''' Returns Nothing when the key is null, empty or absent, or the lookup fails.
	''' </summary>
	Public Shared Function GetTask(ByVal key As String) As TaskDetail
		Try
			If CheckTaskExists(key) Then
				Return DirectCast(PLUGIN_HOST.TaskCollection()(key), TaskDetail)
			End If
		Catch ex As Exception
			BELREDOR.Common.Func.LogData(ex)
		End Try
	End Function
	
	''' <summary>
	''' Returns Nothing on error; an empty registry gives a zero-length array, as the upper
	''' bound is Count - 1 = -1.
	''' </summary>
	Public Shared Function GetTaskKeys() As System.Collections.ICollection
		Try
			Dim arr(PLUGIN_HOST.TaskCollection().Count - 1) As String
			PLUGIN_HOST.TaskCollection().Keys.CopyTo(arr, 0)
			GetTaskKeys = arr.ToArray()
		Catch ex As Exception
			BELREDOR.Common.Func.LogData(ex)
		End Try
	End Function
	
	Public Shared Sub ClearAll()
		Try
			PLUGIN_HOST.TaskCollection().Clear()
		Catch ex As Exception
			BELREDOR.Common.Func.LogData(ex)
		End Try
	End Sub
End Class
