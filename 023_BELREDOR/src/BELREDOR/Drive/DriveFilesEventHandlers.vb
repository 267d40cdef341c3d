' Shared events pass incoming messages, IQ packets, modified-file notices and download requests to
' any subscribers. Each Raise method fires its event inside a Try block and logs what a handler
' throws, so the failure never reaches the caller. A handler that throws does stop the handlers
' after it from running for that raise.
Imports OM.Packet
Imports OM.Packet.protocol.client

Namespace BELREDOR.Drive
Public Class DriveFilesEventHandlers

#Region "Message Received Event Handler"

	Public Shared Event MessageReceived(ByVal msg As Message)

	Public Shared Sub RaiseMessageReceived(ByVal msg As Message)
		Try
			RaiseEvent MessageReceived(msg)
		Catch ex As Exception
			Common.Func.LogData(ex)
		End Try
	End Sub

#End Region

#Region "IQ Received Event Handler"

	Public Shared Event IQReceived(ByVal iq As IQ)

	Public Shared Sub RaiseIQReceived(ByVal iq As IQ)
		Try
			RaiseEvent IQReceived(iq)
		Catch ex As Exception
			Common.Func.LogData(ex)
		End Try
	End Sub

#End Region

	Public Shared Event UpdateModifiedFile(ByVal fileKey As String, ByVal fileLength As String)
	''' <summary>
	''' The file length travels as a String, so subscribers get it unparsed.
	''' </summary>
	Public Shared Sub RaiseUpdateModifiedFile(ByVal fileKey As String, ByVal fileLength As String)
		Try
			RaiseEvent UpdateModifiedFile(fileKey, fileLength)
		Catch ex As Exception
			Common.Func.LogData(ex)
		End Try
	End Sub

    Public Shared Event DownloadFileToLocal(ByVal filePath As String)

	Public Shared Sub RaiseDownloadFileToLocal(ByVal filePath As String)
		Try
			RaiseEvent DownloadFileToLocal(filePath)
		Catch ex As Exception
			Common.Func.LogData(ex)
		End Try
	End Sub

End Class
End Namespace
