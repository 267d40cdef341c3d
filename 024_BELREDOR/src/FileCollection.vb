' Keeps a process-wide registry of active file routers keyed by string, plus a field-only record
' describing one file transfer. Init must run before Add, Remove, CheckFileExists or GetFile,
' because _files stays Nothing until then; only GetFiles and GetFileCount check for that.
' CloseInactiveFiles and Dispose loop over the array returned by Copy rather than the dictionary
' itself.
Imports System.Data.SqlClient
Imports System.Diagnostics.Contracts
Imports System.Data.Common

''' <summary>
''' Holds no logic, only public fields, so every member stays Nothing, False or zero until a caller
''' sets it.
''' </summary>
Public Class OfflineFileSIInfo

	Public FromJid As BELREDOR.Packet.Jid
	Public ToJid As BELREDOR.Packet.Jid
	Public Filename, FromDisplayName, FullPath, MessageID, SIID, CustomFolder As String
	Public FileLength As Long
	Public SilentMode As Boolean
	Public ClientUpdate As Boolean
	Public OfflineEvent As Boolean
	Public ChatRoom As Boolean
	Public CompanyID As Integer
	Public CreatedTime As String
	Public SessionID As String
	Public EscapeSessionID As String
	Public OrginalHash As String
	Public IsRetryFile As Boolean
	Public IsLogFile As Boolean
	Public IsServerFirst As Boolean
	Public ChatroomKey As String
	Public PluginID As String
	Public Mail As String
	Public IsDownloadFile As Boolean
	Public IsOfflineFile As Boolean
	Public IsForwardMessage As Boolean
	Public IsDownloadLog As Boolean
	Public IsDownloadOfflineFile As Boolean
	Public FileDescription As String
	Public IsDownloadProfile As Boolean
	Public IsDownloadRoomProfile As Boolean
	Public IsDownloadCalendarFile As Boolean
	Public IsDownloadNotesAsFile As Boolean
	Public IsDownloadEventsAsFile As Boolean
	Public IsRemoteServerFile As Boolean
	Public IsDeleteFileAfterSent As Boolean
	Public ParentKey As String
	Public FileID As String
	Public IsViewCentralLog As Boolean
	Public IsReportLog As Boolean
	Public ReminaingFilesCount As Int16
	Public SourceFrom As String
	Public IsDriveFile As Boolean
	Public DriveVersionKey As String
	Public DriveFromKey As String
	Public DriveCreatedBy As Int64
	Public DriveCreatedByName As String
	Public DriveCreatedByUserName As String
	Public IsDriveTrashFile As Boolean
	Public IsDriveVersionFile As Boolean
	Public IsRSSingleChat As Boolean
	Public RemoteServerUsers As String
	Public RemoteServerID As Long
	Public IsCalendarFile As Boolean
	Public ReplyMessageID As String

End Class
Public Class FileCollection
	''' <summary>
	''' Shared by the whole process.
	''' </summary>
	Shared _files As BELREDOR.ValvaTec.SafeDictionary(Of String, ExFileRouter)
	''' <summary>
	''' Kept beside the dictionary so HasFiles can answer without touching it; Add sets it and
	''' Remove recomputes it.
	''' </summary>
	Shared _hasFile As Boolean
	Public Shared ReadOnly Property HasFiles As Boolean
		Get
			Return _hasFile
		End Get
	End Property

	Shared Sub Init()
		_files = New BELREDOR.ValvaTec.SafeDictionary(Of String, ExFileRouter)
	End Sub
	''' <summary>
	''' Any exception from the dictionary is swallowed and _hasFile is left as it was, so the caller
	''' gets no sign of a failed add.
	''' </summary>
	Shared Sub Add(ByVal key As String, ByVal fRouter As ExFileRouter)
		Try
			_files.Add(key, fRouter)
			_hasFile = True
		Catch ex As Exception

		End Try
	End Sub
	Shared Sub Remove(ByVal key As String)
		Try
			_files.Remove(key)
			' Recomputed from the count, so removing one of three entries still leaves HasFiles
			' True.
			_hasFile = (_files.Count > 0)
		Catch ex As Exception
		End Try
	End Sub
	Shared Function CheckFileExists(ByVal key As String) As Boolean
		Return _files.ContainsKey(key)
	End Function
	Shared Function GetFile(ByVal key As String) As ExFileRouter
		Dim res As ExFileRouter = Nothing
		Try
			' Checks first so that a missing key returns Nothing.
			If CheckFileExists(key) Then
				res = _files(key)
			End If
		Catch ex As Exception

		End Try
		Return res
	End Function

	Shared Function GetFiles() As ExFileRouter()
		If _files Is Nothing Then Return Nothing
		Return _files.Copy()
	End Function
	Shared Function GetFileCount() As Integer
		If _files Is Nothing Then Return 0
		Return _files.Count()
	End Function
	Public Shared Sub CloseInactiveFiles()
		Try
			Dim allFiles() As ExFileRouter = GetFiles()
			If allFiles Is Nothing OrElse allFiles.Count = 0 Then Return
			For Each filerouter As ExFileRouter In allFiles
				' The year test skips routers whose CreatedTime was never set, since the DateTime
				' default has year 1. DateDiff counts minute boundaries crossed, so a router
				' created at 10:00:50 first passes when the count reaches 6, at 10:06:00.
				If filerouter.CreatedTime.Year > 1900 AndAlso DateDiff(DateInterval.Minute, filerouter.CreatedTime, Now) > 5 Then
					filerouter.ElapsedActiveTimer()
				End If
			Next
		Catch ex As Exception
			BELREDOR.ValvaTec.Func.AppendFile(ex)
		End Try
	End Sub


	''' <summary>
	''' A failure on one router is swallowed, so the remaining routers are still asked to close.
	''' </summary>
	Shared Sub Dispose()
		Dim allFiles() As ExFileRouter = _files.Copy()
		For Each ft In allFiles
			Try
				ft.FleRouter.CloseTransfer(True)
				ft = Nothing
			Catch ex As Exception

			End Try

		Next
	End Sub
End Class
