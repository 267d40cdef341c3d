' Connects the notes feature to the plugin host and the message stream. The host-facing Init
' stores the host and plugin ID, picks a socket or API sync server by server version and
' subscribes to UpdateNotes; the path-taking Init opens the notes repository and creates the temp
' folder, and the shared fields they fill are read by later handlers. Incoming packets reach
' OnReceived, which routes messages by their cmd attribute in ProcessMessage and IQs in ProcessIQ,
' where a notes file transfer gets a completion handler that imports the file and deletes it.
' Close and SignOff undo subscriptions and sticky windows.
Imports System.Text
Imports System.Globalization
Imports System.Net
Imports OM.Packet.protocol
Imports BELREDOR.Common
Imports BELREDOR.Common.Modcommon
Imports System.IO
Imports BELREDOR.OMDB
Imports BELREDOR.Plugin
Imports BELREDOR.User

Public Class NotesModule
    Implements IModule

    ''' <summary>
    ''' Set by the path-taking Init and passed to the sync and notes-step calls in ProcessMessage.
    ''' </summary>
    Public Shared OM_DB_PATH As String = String.Empty
    Public Shared OM_TEMP_PATH As String = String.Empty
    Public Shared PLUGIN_HOST As IPluginHost
    Public Shared OMDB As BELREDOR.OMDB.OMRepository
    ''' <summary>
    ''' Set to True when a sync command arrives, just before the background sync starts.
    ''' </summary>
    Public Shared IsSyncNotes As Boolean
    Public Shared CHAT_TOP As String
    Public Shared CHAT_LEFT As String

    Sub Close() Implements IModule.Close
        RemoveHandlers()
    End Sub

    Sub Init(ByVal pluginHost As IPluginHost, ByVal pluginID As String, Optional ByVal arg1 As String = "", Optional ByVal arg2 As String = "") Implements IModule.Init
        Try
            PLUGIN_HOST = pluginHost
            PLUGIN_ID = pluginID
            ' Disables the Expect: 100-continue handshake for HttpWebRequest traffic process-wide,
            ' not only for this plugin.
            ServicePointManager.Expect100Continue = False
            ' Servers above the version checked here get the socket-based sync implementation,
            ' older ones the API-based one; both are then used through ISYNC_SERVER.
            If (pluginHost.IsAbove1_9_17Server()) Then
                ISYNC_SERVER = New SocketSyncServer()
            Else
                ISYNC_SERVER = New ApiSyncServer()
            End If
            AM_NEW_USER = PLUGIN_HOST.IsAmNewUser()
            AddHandlers()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Shared Function GetUniqueAlphaNumericID() As String
        Dim sUniqueID As String
        Try
            Dim Chars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
            Dim Stringsize As Int16 = Chars.Length
            ' Static keeps one Random for all calls, so quick successive calls do not reseed from
            ' the same clock value and repeat.
            Static Random As New Random
            Dim newRandom As New System.Text.StringBuilder
            For I As Int32 = 1 To 6
                Dim pos As Integer = Random.Next(0, Stringsize)
                newRandom.Append(Chars.Substring(pos, 1))
            Next
            ' Six random characters from the 36-symbol set plus local time as HHmmss give a
            ' 12-character ID such as K3P9ZQ143205; within one second, uniqueness rests on the
            ' random part.
            newRandom.Append(Now.ToString("HHmmss", System.Globalization.CultureInfo.InvariantCulture))
            sUniqueID = newRandom.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
        Return sUniqueID
    End Function

    Sub Init(ByVal appDataPath As String, ByVal omDBPath As String, ByVal omLogDBPath As String, ByVal emojipath As String, ByVal savechatlog As Boolean, ByVal savelogclient As Boolean, ByVal tempAppdataPath As String, ByVal isEnableLogAndFileStorage As Boolean) Implements IModule.Init
        Try
            OM_DB_PATH = omDBPath
            OMDB = New BELREDOR.OMDB.OMRepository(OM_DB_PATH)
            OM_TEMP_PATH = Path.Combine(appDataPath, "Temp")
            CreateDir(OM_TEMP_PATH)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Sub OnReceived(ByVal e As Packet.protocol.Element) Implements IModule.OnReceived
        Try
            Dim elementType As Type = e.GetType()
            ' Exact type comparison: a subclass of Message or IQ matches neither branch and is
            ' ignored.
            If (elementType Is GetType(BELREDOR.Packet.protocol.client.Message)) Then
                Dim msg As BELREDOR.Packet.protocol.client.Message = (TryCast(e, BELREDOR.Packet.protocol.client.Message))
                ProcessMessage(msg)
            ElseIf (elementType Is GetType(BELREDOR.Packet.protocol.client.IQ)) Then
                Dim iq As BELREDOR.Packet.protocol.client.IQ = (TryCast(e, BELREDOR.Packet.protocol.client.IQ))
                ProcessIQ(iq)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ProcessMessage(ByVal msg As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim cmd As Integer
            ' TryParse leaves cmd at 0 when the attribute is missing or not numeric.
            Integer.TryParse(msg.GetAttribute("cmd"), cmd)
            Select Case cmd
                Case 75 'sync notes
                    PLUGIN_HOST.GetListForm()

                    Dim RSID As Long = -1
                    If (msg.HasAttribute("rsid")) Then
                        ' Without the attribute RSID stays -1, but a present, unparseable value
                        ' becomes 0, because TryParse writes 0 on failure.
                        Long.TryParse(msg.GetAttribute("rsid"), RSID)
                    End If

                    IsSyncNotes = True
                    'Start notes module sync in background thread
                    ISYNC_SERVER.ThreadSynchronizeNotesWithServer(PLUGIN_HOST, PLUGIN_ID, OM_DB_PATH, RSID)
                Case NotesActions.CAD.SyncNormalNotes 'notes step
                    NotesActions.ProcessNotesSteps(PLUGIN_ID, OM_DB_PATH, msg)
                Case NotesActions.CAD.SyncSharedNotes 'shared notes step
                    NotesActions.ProcessSharedNotesSteps(PLUGIN_ID, OM_DB_PATH, msg)
                Case NotesActions.CAD.NotesHitory 'notes server history steps
                    NotesActions.ResponseNotesHistory(msg)
                Case 141 'sync remote shared notes
                    Dim nSharedID As Long
                    Dim arrSharedIDs As String() = Split(msg.Body, ",")
                    For index As Integer = 0 To arrSharedIDs.Length - 1
                        Long.TryParse(arrSharedIDs(index), nSharedID)
                        ' An empty or non-numeric entry parses as 0 and is skipped, so
                        ' "12,,7" syncs 12 and 7.
                        If (nSharedID = 0) Then
                            Continue For
                        End If
                        NotesActions.SyncRemoteServerSharedNotes(PLUGIN_ID, OM_DB_PATH, nSharedID)
                    Next
                Case ValvaTec.Commands.CAD.SetStarNotes
                    Actions.ProcessStarNotes(msg)
                Case Else
                    ' Unmatched commands act only when the message carries opennotes, opening the
                    ' note whose ID is the message ID.
                    If (msg.HasAttribute("opennotes")) Then
                        Actions.OpenNote(msg.Id, False)
                    End If
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Sub ProcessIQ(ByVal iq As BELREDOR.Packet.protocol.client.IQ)
        Try
            ' Only IQs flagged as notes-as-file matter here; every other IQ is ignored.
            If (Not iq.HasAttribute("notesasfile")) Then
                Return
            End If
            'Add file completed handler
            Dim hash As String = iq.GetAttribute("hash")
            ' The transfer is found by the hash attribute; if no transfer is registered under that
            ' hash yet, no handler is attached and nothing is imported for it.
            If (BELREDOR.File.Util.FileForms.ContainsKey(hash)) Then
                Dim fTransfer As BELREDOR.File.FileTransfer = BELREDOR.File.Util.FileForms.Item(hash)
                AddFileHandlers(fTransfer)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Sub SignOff() Implements IModule.SignOff
        Try
            StickyHelper.CloseStickyForms()
            NotesActions.DisposeSharedNotesValues()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Sub SignIn() Implements IModule.SignIn

    End Sub

    Sub Disconnect() Implements IModule.Disconnect

    End Sub

    Sub Enabled(ByVal appDataPath As String, Optional ByVal arg1 As String = "", Optional ByVal arg2 As String = "") Implements IModule.Enabled

    End Sub

    Sub Disabled() Implements IModule.Disabled

    End Sub

    Sub DelayExecute() Implements IModule.DelayExecute
        Try
            StickyHelper.ShowSticky(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Sub MoreDelayExecute() Implements IModule.MoreDelayExecute

    End Sub

    Sub LongDelayExecute() Implements IModule.LongDelayExecute

    End Sub

    ''' <summary>
    ''' With no return statement VB returns Nothing for the tab info; the two functions below behave
    ''' the same way.
    ''' </summary>
    Function GetTabInfo(ByVal key As String, Optional ByVal includeUsers As Boolean = False) As BELREDOR.Plugin.PluginTabInfo Implements IModule.GetTabInfo

    End Function

    Function GetNotificationCount(ByVal key As String, ByVal arg As String, ByRef css As String) As Object Implements IModule.GetNotificationCount

    End Function

    Function GetOtherInfo() As BELREDOR.Plugin.PluginOtherInfo Implements IModule.GetOtherInfo

    End Function

    Private Sub AddHandlers()
        Try
            ' Removing first keeps a repeated Init from subscribing OnUpdateNotes twice;
            ' RemoveHandler on a delegate that is not subscribed does nothing.
            RemoveHandlers()
            AddHandler BELREDOR.Plugin.EventHandlers.UpdateNotes, AddressOf OnUpdateNotes
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RemoveHandlers()
        Try
            RemoveHandler BELREDOR.Plugin.EventHandlers.UpdateNotes, AddressOf OnUpdateNotes
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnUpdateNotes(ByVal type As String, ByVal isNew As Boolean, ByVal key As String, ByVal title As String, ByVal description As String, ByVal txtformat As String, ByVal lastModifiedBy As Long?)
        Try
            ' Only notes with an empty type raise an alert; a Nothing type counts as empty.
            type = If(type, String.Empty)
            If (type <> "") Then
                Return
            End If
            ' Alerts only for new notes last changed by someone else; if lastModifiedBy is Nothing
            ' the nullable comparison yields Nothing, which If treats as False, so Value is not
            ' read.
            If (isNew AndAlso lastModifiedBy <> BELREDOR.User.UserServices.GetCurrentUserID) Then
                PLUGIN_HOST.ShowNewNotesAlert(key, title, lastModifiedBy.Value)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AddFileHandlers(ByVal fTransfer As BELREDOR.File.FileTransfer)
        Try
            ' Each notes IQ adds a handler, so OnFileCompleted removes it again when the transfer
            ' finishes.
            AddHandler fTransfer.FileCompleted, AddressOf OnFileCompleted
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RemoveFileHandlers(ByVal fTransfer As BELREDOR.File.FileTransfer)
        Try
            If (fTransfer Is Nothing) Then
                Return
            End If
            RemoveHandler fTransfer.FileCompleted, AddressOf OnFileCompleted
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnFileCompleted(ByVal fTransfer As File.FileTransfer)
        Try
            ' Detaching first means a transfer triggers the import once even if it raises
            ' FileCompleted again.
            RemoveFileHandlers(fTransfer)
            Dim sfullPath As String = fTransfer.GetFullPath(#1/1/1900#)
            Actions.ProcessNotesFile(sfullPath)
            ' The downloaded file is deleted only after ProcessNotesFile returns; if it throws,
            ' the catch logs and the file stays in place.
            System.IO.File.Delete(sfullPath)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
