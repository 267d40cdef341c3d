''' <summary>
''' Keeps one shared registry of PushUser entries keyed by a Long user ID, each holding a list of
''' PushOS registrations. Init must run before any other member, because the dictionary stays
''' Nothing until then. Adding a PushOS creates the user when it is missing and replaces any
''' registration with the same RegisterKey. Removing a registration also drops the user once its
''' list is empty.
''' </summary>
Public Class PushUserCollection
	Private Shared _pushUser As BELREDOR.ValvaTec.SafeDictionary(Of Long, PushUser)
	Public Shared Sub Init()
		_pushUser = New BELREDOR.ValvaTec.SafeDictionary(Of Long, PushUser)()
	End Sub
	Public Shared Function Add(key As Long, pUser As PushUser) As Boolean
		' Removing first makes a repeated key replace the stored user.
		If CheckPushUserExists(key) Then
			Remove(key)
		End If
		_pushUser.Add(key, pUser)
		Return True
	End Function
	Public Shared Function Add(key As Long, pOS As PushOS) As Boolean
		Dim pu = GetPushUser(key)
		If pu IsNot Nothing Then
			' Keeps at most one PushOS per RegisterKey for each user on this path.
			Dim pk = GetPushKey(pu, pOS.RegisterKey)
			If pk IsNot Nothing Then
				pu.OSList.Remove(pk)
			End If
		Else
			pu = New PushUser() With {
				.UserID = key
			}
			_pushUser.Add(key, pu)
		End If

		pu.OSList.Add(pOS)
		Return True
	End Function
	Public Shared Sub Remove(key As Long)
		_pushUser.Remove(key)
	End Sub
	Public Shared Sub Remove(key As Long, registerKey As String)
		Dim pu = GetPushUser(key)
		If pu IsNot Nothing Then
			Dim pk = GetPushKey(pu, registerKey)
			If pk IsNot Nothing Then
				pu.OSList.Remove(pk)
			End If

			' The user is dropped when its list is empty, even if no registration matched
			' registerKey.
			If pu.OSList.Count = 0 Then
				_pushUser.Remove(key)
			End If
		End If
	End Sub
	Private Shared Function GetPushKey(pUser As PushUser, registerKey As String) As PushOS
		If pUser IsNot Nothing Then
			Return pUser.OSList.Where(Function(o) o.RegisterKey = registerKey).FirstOrDefault()
		Else
			Return Nothing
		End If
	End Function
	Public Shared Function CheckPushUserExists(key As Long) As Boolean
		Return _pushUser.ContainsKey(key)
	End Function
	Public Shared Function GetPushUser(key As Long) As PushUser
		Dim pu As PushUser = Nothing

		' Any exception from the lookup, such as one for a missing key, is ignored, and the method
		' returns Nothing.
		Try
			pu = _pushUser.Item(key)
		Catch ex As Exception

		End Try


		If pu IsNot Nothing Then
			Return pu
		End If

		Return Nothing
	End Function

	Public Shared Function GetPushUsers() As PushUser()
		Return _pushUser.Copy()
	End Function
	Public Shared Function GetPushUserCount() As Integer
		Return _pushUser.Count
	End Function
	Public Shared Sub Dispose()
		_pushUser.Clear()
	End Sub
End Class

Public Class PushUser
	Public UserID As Long
	Public OSList As List(Of PushOS)
	Public Sub New()
		OSList = New List(Of PushOS)()
	End Sub
End Class

Public Class PushOS
	Public RegisterKey As String
	Public OperatingSystem As String
	Public RegisterkeyUpdateddate As Nullable(Of Date)
	Public MessageCount As Int16
End Class
