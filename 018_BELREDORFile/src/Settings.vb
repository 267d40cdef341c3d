' Copies startup values into shared globals used by the rest of the library. The first constructor
' must set OM_DB_PATH and OM_LOG_DB_PATH before DBHelper.Init, which opens the repositories from
' them. It also empties the received-files temp folder on each run. The second constructor sets
' the logging and storage switches.
Imports BELREDOR.Client

Public Class Settings
    Public Sub New(xCon As XMPPClient, fileServerIP As String, fileServerPort As Integer, receivedPath As String, omDBPath As String, omLogDBPath As String, tempPath As String, serverVersion As Version, tempAppdataPath As String)
        Try
            XMPPCON = xCon
            FILE_SERVER_IP = fileServerIP
            FILE_SERVER_PORT = fileServerPort
            RECEIVED_PATH = receivedPath
            OM_DB_PATH = omDBPath
            OM_LOG_DB_PATH = omLogDBPath
            TEMP_APPDATA_PATH = tempAppdataPath
            SERVER_VERSION = serverVersion

            ExceptionIPCollection.Init()
            DBHelper.Init()

            TEMP_PATH = System.IO.Path.Combine(tempPath, "Received Files")
            ' Anything left from a previous run is deleted together with its subfolders.
            If IO.Directory.Exists(TEMP_PATH) Then IO.Directory.Delete(TEMP_PATH, True)
            IO.Directory.CreateDirectory(TEMP_PATH)

            TEMP_DRIVE_PATH = System.IO.Path.Combine(tempPath, "Drive")
            BELREDOR.Common.Func.CreateDir(TEMP_DRIVE_PATH)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub New(saveFileOnServer As Boolean, isChatLogSave As Boolean, isEnableLogAndFileStorage As Boolean, isDonotFileAutoDownload As Boolean)
        SAVE_FILE_ON_SERVER = saveFileOnServer
        CHATLOG_SAVE = isChatLogSave
        ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL = isEnableLogAndFileStorage
        ' With local storage off, month-wise saving is forced off too.
        If ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL = False Then SAVE_MONTHWISE = False

        IS_DONOT_FILE_AUTO_DOWNLOAD = isDonotFileAutoDownload
    End Sub
End Class
