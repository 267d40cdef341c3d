Imports ICSharpCode.SharpZipLib.Zip
Imports BELREDOR
Imports BELREDOR.Packet
Imports BELREDOR.OMUser
Imports BELREDOR.ValvaTec

Public Class UploadOfflineFiles

    ' This will be called when offlinefiles table records becomes 0 and Sync of mobile user is done
    ' old offline file (before LS 5.5v) will be deleted directly
    ' So make sure to clean the directory after it runs once 
    ' old offline files (before LS 5.5v) have to download and remove from device directly by SDK

    Public Shared Sub RequestDownloadOfflineFile(companyID As Long, cUser As User, uJid As Jid, offlinePath As String, sessionId As String)
        Try
            Dim zipResult As String = MakeZipFile(offlinePath, sessionId)

            If Not IO.File.Exists(zipResult) Then
                Return
            End If

            Using ff = IO.File.OpenRead(zipResult)
                Dim si As OfflineFileSIInfo = New OfflineFileSIInfo With {
                    .CompanyID = CInt(companyID),
                    .FromJid = uJid,
                    .ToJid = uJid,
                    .SilentMode = True,
                    .Filename = IO.Path.GetFileName(zipResult),
                    .FullPath = zipResult,
                    .OfflineEvent = False,
                    .FileLength = ff.Length,
                    .IsDownloadOfflineFile = True,
                    .CustomFolder = "Temp\DownloadFiles",
                    .SessionID = sessionId
                }

                SSActions.SendSiIq(cUser, si, Nothing)
            End Using

        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Public Shared Function MakeZipFile(sourcePath As String, sessionId As String) As String
        Dim result As String = String.Empty
        Try
            CreateDir(gTempPath)
            result = IO.Path.Combine(gTempPath, $"{sessionId}_{Now.ToString("HHmmss")}.zip")
            Dim fz As New FastZip
            ' The tag tells fastzip the sub folder exists
            fz.CreateZip(result, sourcePath, True, String.Empty, String.Empty)
        Catch ex As Exception
            AppendFile(ex)
            result = String.Empty
        End Try
        Return result
    End Function

End Class
