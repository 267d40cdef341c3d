#Region "Imports"
Imports OM.Packet
Imports BELREDOR.Plugin

#End Region

''' <summary>
''' Shared map from message ID to the user with a pending file. Every member catches and logs
''' exceptions, so failures return defaults: False, Nothing or 0.
''' </summary>
Public Class ThirdUserFileCollection

#Region "Member Variables"
	Private Shared _messageFileDict As New SafeDictionary(Of String, UserFileInfo)
	Private Shared _removeExpireFilesTime As DateTime
#End Region

#Region "Methods"
	Public Shared Sub Add(ByVal messageID As String, ByVal userJid As Jid)
		Try
			' Re-adding an ID replaces the entry, which restarts its CreatedTime.
			If CheckUserFileExists(messageID) Then
				Remove(messageID)
			End If
			Dim userFile As New UserFileInfo
			userFile.MessageID = messageID
			userFile.UserJid = userJid
			userFile.CreatedTime = Now
			_messageFileDict.Add(messageID, userFile)
		Catch ex As Exception
			BELREDOR.Plugin.DebugLog.Write(ex)
		End Try
	End Sub

	Public Shared Sub Remove(ByVal messageID As String)
		Try
			_messageFileDict.Remove(messageID)
		Catch ex As Exception
			BELREDOR.Plugin.DebugLog.Write(ex)
		End Try
	End Sub
	Public Shared Function CheckUserFileExists(ByVal messageID As String) As Boolean
		Try
			Return (_messageFileDict.ContainsKey(messageID))
		Catch ex As Exception
			BELREDOR.Plugin.DebugLog.Write(ex)
		End Try
	End Function

	''' <summary>
	''' Returns Nothing when the message ID is not present.
	''' </summary>
	Public Shared Function GetUserJid(ByVal messageID As String) As Jid
		Dim userFile As UserFileInfo = Nothing
		Try

			If CheckUserFileExists(messageID) Then
				userFile = _messageFileDict.Item(messageID)
				Return (userFile.UserJid)
			End If
		Catch ex As Exception
			BELREDOR.Plugin.DebugLog.Write(ex)
		End Try

	End Function

	Public Shared Function GetUserFiles() As UserFileInfo()
		Try
			Return (_messageFileDict.Copy)
		Catch ex As Exception
			BELREDOR.Plugin.DebugLog.Write(ex)
		End Try
	End Function
	Public Shared Function GetUserFileCounts() As Integer
		Try
			Return (_messageFileDict.Count)
		Catch ex As Exception
			BELREDOR.Plugin.DebugLog.Write(ex)
		End Try
	End Function

	''' <summary>
	''' The first call always sweeps because an unset DateTime has year 1. Later calls sweep only
	''' once 10 minute boundaries have passed since the last sweep. DateDiff counts boundaries
	''' crossed, so an entry created at 10:00:59 is removed at 10:11:00 (11 &gt; 10).
	''' </summary>
	Public Shared Sub RemoveExpireFiles()
		Try
			'If multiple users are connected; do not process all user's file just one file will Remove expired files list
			If _removeExpireFilesTime.Year > 1900 AndAlso DateDiff(DateInterval.Minute, _removeExpireFilesTime, Now) < 10 Then Exit Sub

			Dim userFiles As UserFileInfo() = ThirdUserFileCollection.GetUserFiles()

			If userFiles.Count > 0 Then
				For Each userFile As UserFileInfo In userFiles
					' if user file is more than 10 minutes remove from list
					If DateDiff(DateInterval.Minute, userFile.CreatedTime, Now) > 10 Then
						ThirdUserFileCollection.Remove(userFile.MessageID)
					End If
				Next
			End If

			' An exception skips this line, so the next call sweeps again.
			_removeExpireFilesTime = Now
		Catch ex As Exception
			BELREDOR.Plugin.DebugLog.Write(ex)
		End Try
	End Sub

	Public Shared Function ClearAll() As Integer
		Try
			_messageFileDict.Clear()

		Catch ex As Exception
			BELREDOR.Plugin.DebugLog.Write(ex)
		End Try
	End Function
#End Region

End Class

Public Class UserFileInfo
	Public MessageID As String
	Public UserJid As Jid
	Public CreatedTime As DateTime
End Class
