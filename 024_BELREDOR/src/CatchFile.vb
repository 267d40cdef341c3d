' Keeps a per-company file cache of client settings under the roaming application data folder. It
' turns each cached line into two results: a caret-separated string for the client and a filled
' settings DTO. Init must run first: it wipes and recreates the cache root, so after each process
' start the settings are rebuilt from gLS on the first request. ReadClientSettings reads the
' company's cached line, or builds one through LoadClientSettings and writes it when the file is
' missing or empty. GetCompanyDir creates the company folder on demand, and ReadFile and WriteFile
' share one lock.
Imports BELREDOR
Imports BELREDOR.ValvaTec

Public Class CatchFile

    ''' <summary>
    ''' Root of the cache. It stays Nothing until Init runs, so every path helper depends on Init
    ''' having been called first.
    ''' </summary>
    Private Shared APP_PATH As String
    ''' <summary>
    ''' One lock is shared by all companies' files, so a read for one company waits on a write for
    ''' another.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()

    ''' <summary>
    ''' Each member's value is the index of its field in the caret-separated settings line, so the
    ''' order must match the append order in LoadClientSettings exactly. A full line holds 29
    ''' fields, index 0 through 28. Idle occupies index 0, but LoadClientSettings leaves it empty
    ''' because the line starts with a caret.
    ''' </summary>
    Private Enum ClientSettingsEnum
        Idle
        IdleMinutes
        ChangePassword
        ChangePhone
        RemoteDesktop
        VoiceChat
        VideoChat
        ConfidenticalMessage
        DisplayMobileStatusOnline
        ChangeProfilePicture
        DisableSignout
        BuzzMessage
        PreviousGroupChatMessage
        ServerLessCommunication
        AcknowledgementMessage
        CopyPasteMessage
        CreateChatRoom
        EditDeleteMessage
        HideUserProfile
        DisplayAllUsersTab
        ChatWindowBackground
        RecordVoice
        LogAndFileStorageInLocal
        DisableExit
        DonotFileAutoDownload
        EditDeleteMinutes
        DisablePersonalMessage
        CreateGroupChat
        EnableWorkflow
    End Enum

    Public Shared Sub Init()
        Try
            ' Each start wipes the whole cache, so no settings line survives from an earlier run.
            APP_PATH = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Output Messenger Tools")
            If IO.Directory.Exists(APP_PATH) Then
                Try
                    ' A failed delete, such as a locked file, is ignored. CreateDirectory then
                    ' finds the folder present and leaves its existing contents in place.
                    IO.Directory.Delete(APP_PATH, True)
                Catch ex As Exception
                End Try
            End If

            CreateDirectory(APP_PATH)
        Catch ex As Exception
            Func.AppendFile("CatchFile-Init: ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The String parameter accepts the Long and Integer callers through implicit conversion, and
    ''' CLng turns it back into a number for the folder name. The result is the company folder plus
    ''' the file name clientsettings.
    ''' </summary>
    Private Shared Function GetClientSettingPath(companyID As String) As String
        Return IO.Path.Combine(GetCompanyDir(CLng(companyID)), "clientsettings")
    End Function

    ''' <summary>
    ''' Returns the first 11 fields (Idle through DisableSignout) as a caret-separated line, with
    ''' remote desktop, voice and video chat switched off where the user lacks them. Fields 11 to 28
    ''' are written into dtoClientSettings. Returns an empty string if anything throws, including a
    ''' line with fewer than 15 fields.
    ''' </summary>
    Public Shared Function ReadClientSettings(companyID As Long, user As BELREDOR.CALTANIA.DTO.User, ByRef dtoClientSettings As BELREDOR.CALTANIA.DTO.ClientSettings) As String
        Dim filePath As String = GetClientSettingPath(companyID)
        Dim defaultData = String.Empty
        Try
            If Not IO.File.Exists(filePath) Then
                defaultData = LoadClientSettings(CInt(companyID))
                WriteFile(filePath, defaultData)
            Else
                defaultData = ReadFile(filePath)
                ' ReadFile returns Nothing on an IO failure, so an unreadable file is treated like
                ' an empty one and is regenerated and overwritten.
                If String.IsNullOrEmpty(defaultData) Then
                    defaultData = LoadClientSettings(CInt(companyID))
                    WriteFile(filePath, defaultData)
                End If
            End If

            Dim length As Short = 0
            ' Example: a line of ^5^1^0^... splits into an empty element 0, then 5 at index 1, and
            ' so on. The leading caret is what shifts every field up by one.
            Dim data As String() = Split(defaultData, "^")
            length = data.Length
            ' Indexes 11 to 14 are read without a length check, so a line shorter than 15 fields
            ' throws here and the method returns an empty string. CInt runs on the raw text, so a
            ' non-numeric field also throws.
            dtoClientSettings.BuzzMessage = Func.CBoolean(CInt(data(ClientSettingsEnum.BuzzMessage)))
            dtoClientSettings.PreviousGroupChatMessage = Func.CBoolean(CInt(data(ClientSettingsEnum.PreviousGroupChatMessage)))
            dtoClientSettings.ServerLessCommunication = Func.CBoolean(CInt(data(ClientSettingsEnum.ServerLessCommunication)))
            dtoClientSettings.AcknowledgementMessage = Func.CBoolean(CInt(data(ClientSettingsEnum.AcknowledgementMessage)))

            ' These are defaults for fields that shorter lines may lack; each is overwritten below
            ' only when the line is long enough to contain it. HideUserProfile and
            ' DisplayAllUsersTab get no value here and keep whatever the caller's DTO held.
            dtoClientSettings.DisallowPaste = False
            dtoClientSettings.CreateChatRoom = True
            dtoClientSettings.CreateGroupchat = True
            dtoClientSettings.EditDeleteMessage = True
            dtoClientSettings.ChatWindowBackground = True
            dtoClientSettings.RecordVoice = True
            dtoClientSettings.LogAndFileStorageInLocal = True
            dtoClientSettings.DisableExit = False
            dtoClientSettings.DonotFileAutoDownload = False
            dtoClientSettings.EditDeleteMinutes = 0
            dtoClientSettings.DisablePersonalMessage = False
            dtoClientSettings.EnableWorkflow = True

            ' Each nested test of length > index means that index exists. Example: a 17-field line
            ' (indexes 0 to 16) passes the tests for 15 and 16, so DisallowPaste and
            ' CreateChatRoom are read. EditDeleteMessage at 17 and everything after it keep the
            ' defaults above.
            If length > ClientSettingsEnum.CopyPasteMessage Then
                dtoClientSettings.DisallowPaste = Func.CBoolean(CInt(data(ClientSettingsEnum.CopyPasteMessage)))
                If length > ClientSettingsEnum.CreateChatRoom Then
                    dtoClientSettings.CreateChatRoom = Func.CBoolean(CInt(data(ClientSettingsEnum.CreateChatRoom)))
                    If length > ClientSettingsEnum.EditDeleteMessage Then
                        dtoClientSettings.EditDeleteMessage = Func.CBoolean(CInt(data(ClientSettingsEnum.EditDeleteMessage)))
                        If length > ClientSettingsEnum.HideUserProfile Then
                            dtoClientSettings.HideUserProfile = Func.CBoolean(CInt(data(ClientSettingsEnum.HideUserProfile)))
                            If length > ClientSettingsEnum.DisplayAllUsersTab Then
                                dtoClientSettings.DisplayAllUsersTab = Func.CBoolean(CInt(data(ClientSettingsEnum.DisplayAllUsersTab)))
                                If length > ClientSettingsEnum.ChatWindowBackground Then
                                    dtoClientSettings.ChatWindowBackground = Func.CBoolean(CInt(data(ClientSettingsEnum.ChatWindowBackground)))
                                    If length > ClientSettingsEnum.RecordVoice Then
                                        dtoClientSettings.RecordVoice = Func.CBoolean(CInt(data(ClientSettingsEnum.RecordVoice)))
                                        If length > ClientSettingsEnum.LogAndFileStorageInLocal Then
                                            dtoClientSettings.LogAndFileStorageInLocal = Func.CBoolean(CInt(data(ClientSettingsEnum.LogAndFileStorageInLocal)))
                                            If length > ClientSettingsEnum.DisableExit Then
                                                dtoClientSettings.DisableExit = Func.CBoolean(CInt(data(ClientSettingsEnum.DisableExit)))
                                                If length > ClientSettingsEnum.DonotFileAutoDownload Then
                                                    dtoClientSettings.DonotFileAutoDownload = Func.CBoolean(CInt(data(ClientSettingsEnum.DonotFileAutoDownload)))
                                                    If length > ClientSettingsEnum.EditDeleteMinutes Then
                                                        ' TryParse writes 0 into the DTO when the text is
                                                        ' not a valid Short, and the check after this block
                                                        ' then turns that 0 into 3.
                                                        Short.TryParse(data(ClientSettingsEnum.EditDeleteMinutes), dtoClientSettings.EditDeleteMinutes)
                                                        If length > ClientSettingsEnum.DisablePersonalMessage Then
                                                            Short.TryParse(data(ClientSettingsEnum.DisablePersonalMessage), dtoClientSettings.DisablePersonalMessage)
                                                            If length > ClientSettingsEnum.CreateGroupChat Then
                                                                dtoClientSettings.CreateGroupchat = Func.CBoolean(CInt(data(ClientSettingsEnum.CreateGroupChat)))
                                                                If length > ClientSettingsEnum.EnableWorkflow Then
                                                                    dtoClientSettings.EnableWorkflow = Func.CBoolean(CInt(data(ClientSettingsEnum.EnableWorkflow)))
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' Zero means unset here: a missing field, a failed parse and a stored 0 all end as 3
            ' minutes.
            If dtoClientSettings.EditDeleteMinutes = 0 Then
                dtoClientSettings.EditDeleteMinutes = 3
            End If


            ' Rebuilds only indexes 0 to 10 for the caller. Idle is copied as is, so the output
            ' keeps the leading empty field.
            Dim data4 = New Text.StringBuilder()
            With data4
                .Append(data(ClientSettingsEnum.Idle)).Append("^")
                .Append(data(ClientSettingsEnum.IdleMinutes)).Append("^")
                .Append(data(ClientSettingsEnum.ChangePassword)).Append("^")
                .Append(data(ClientSettingsEnum.ChangePhone)).Append("^")

                ' Masking can only lower a feature. A company value of 1 becomes 0 when the user
                ' lacks the feature, while a company value of 0 stays 0 whatever the user has. The
                ' String element receives 0 through implicit conversion and is appended as "0".
                If Func.CBoolean(CInt(data(ClientSettingsEnum.RemoteDesktop))) Then
                    If Not user.RemoteDesktop Then
                        data(ClientSettingsEnum.RemoteDesktop) = 0
                    End If
                End If
                If Func.CBoolean(CInt(data(ClientSettingsEnum.VoiceChat))) Then
                    If Not user.VoiceChat Then
                        data(ClientSettingsEnum.VoiceChat) = 0
                    End If
                End If
                If Func.CBoolean(CInt(data(ClientSettingsEnum.VideoChat))) Then
                    If Not user.VideoChat Then
                        data(ClientSettingsEnum.VideoChat) = 0
                    End If
                End If

                .Append(data(ClientSettingsEnum.RemoteDesktop)).Append("^")
                .Append(data(ClientSettingsEnum.VoiceChat)).Append("^")
                .Append(data(ClientSettingsEnum.VideoChat)).Append("^")
                .Append(data(ClientSettingsEnum.ConfidenticalMessage)).Append("^")
                .Append(data(ClientSettingsEnum.DisplayMobileStatusOnline)).Append("^")
                .Append(data(ClientSettingsEnum.ChangeProfilePicture)).Append("^")
                ' There is no trailing caret after the last field, so the output splits into
                ' exactly 11 elements.
                .Append(data(ClientSettingsEnum.DisableSignout))
            End With

            Return data4.ToString()
        Catch ex As Exception
            Func.AppendFile("ReadClientSettings", ex)
        End Try
        ' On any failure an empty string is returned, so no unchecked fields reach the caller.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds a full 29-field line from gLS for one company, putting a fixed default in place of
    ''' every null field. If gLS or formatting throws, it returns an empty string. The caller then
    ''' writes that empty file and fails to parse it, and the next read regenerates it.
    ''' </summary>
    Private Shared Function LoadClientSettings(companyID As Integer) As String
        Dim data = String.Empty
        Try
            Dim clientSettings = gLS.GetClientSettings(companyID)
            Dim sb = New Text.StringBuilder()
            With sb
                If clientSettings.Idle Then
                    ' The leading caret leaves index 0 empty. IdleMinutes goes into index 1 only
                    ' when idle is enabled, so an empty index 1 means idle is off.
                    .Append("^").Append(clientSettings.IdleMinutes)
                Else
                    .Append("^")
                End If
                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.ChangePassword))
                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.ChangePhone))

                ' For every field that ReadClientSettings also defaults when absent, the value
                ' used here is the same, so a null value and a missing field give the same result.
                If clientSettings.RemoteDesktop Is Nothing Then
                    clientSettings.RemoteDesktop = True
                End If
                If clientSettings.VoiceChat Is Nothing Then
                    clientSettings.VoiceChat = True
                End If
                If clientSettings.VideoChat Is Nothing Then
                    clientSettings.VideoChat = True
                End If

                If clientSettings.ConfidenticalMessage Is Nothing Then
                    clientSettings.ConfidenticalMessage = True
                End If
                If clientSettings.DisplayMobileStatusOnline Is Nothing Then
                    clientSettings.DisplayMobileStatusOnline = False
                End If
                If clientSettings.ChangeProfilePicture Is Nothing Then
                    clientSettings.ChangeProfilePicture = True
                End If
                If clientSettings.DisableSignout Is Nothing Then
                    clientSettings.DisableSignout = False
                End If

                If clientSettings.BuzzMessage Is Nothing Then
                    clientSettings.BuzzMessage = True
                End If
                If clientSettings.PreviousGroupChatMessage Is Nothing Then
                    clientSettings.PreviousGroupChatMessage = False
                End If
                If clientSettings.ServerLessCommunication Is Nothing Then
                    clientSettings.ServerLessCommunication = False
                End If
                If clientSettings.AcknowledgementMessage Is Nothing Then
                    clientSettings.AcknowledgementMessage = True
                End If
                If clientSettings.DisallowPaste Is Nothing Then
                    clientSettings.DisallowPaste = False
                End If
                If clientSettings.CreateChatRoom Is Nothing Then
                    clientSettings.CreateChatRoom = True
                End If
                If clientSettings.CreateGroupchat Is Nothing Then
                    clientSettings.CreateGroupchat = True
                End If

                If clientSettings.EditDeleteMessage Is Nothing Then
                    clientSettings.EditDeleteMessage = True
                End If

                If clientSettings.HideUserProfile Is Nothing Then
                    clientSettings.HideUserProfile = False
                End If
                If clientSettings.DisplayAllUsersTab Is Nothing Then
                    clientSettings.DisplayAllUsersTab = True
                End If

                If clientSettings.ChatWindowBackground Is Nothing Then
                    clientSettings.ChatWindowBackground = True
                End If

                If clientSettings.RecordVoice Is Nothing Then
                    clientSettings.RecordVoice = True
                End If

                If clientSettings.LogAndFileStorageInLocal Is Nothing Then
                    clientSettings.LogAndFileStorageInLocal = True
                End If

                If clientSettings.DisableExit Is Nothing Then
                    clientSettings.DisableExit = False
                End If

                If clientSettings.DonotFileAutoDownload Is Nothing Then
                    clientSettings.DonotFileAutoDownload = False
                End If

                ' A 0 is stored rather than a minute count; ReadClientSettings turns 0 into 3 when
                ' it reads the line back.
                If clientSettings.EditDeleteMinutes Is Nothing Then
                    clientSettings.EditDeleteMinutes = 0
                End If

                If clientSettings.DisablePersonalMessage Is Nothing Then
                    clientSettings.DisablePersonalMessage = False
                End If

                If clientSettings.EnableWorkflow Is Nothing Then
                    clientSettings.EnableWorkflow = True
                End If

                ' The append order must follow ClientSettingsEnum, because the reader finds fields
                ' only by index.
                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.RemoteDesktop))
                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.VoiceChat))
                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.VideoChat))

                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.ConfidenticalMessage))
                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.DisplayMobileStatusOnline))
                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.ChangeProfilePicture))
                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.DisableSignout))

                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.BuzzMessage))
                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.PreviousGroupChatMessage))
                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.ServerLessCommunication))
                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.AcknowledgementMessage))
                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.DisallowPaste))
                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.CreateChatRoom))
                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.EditDeleteMessage))

                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.HideUserProfile))
                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.DisplayAllUsersTab))
                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.ChatWindowBackground))
                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.RecordVoice))
                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.LogAndFileStorageInLocal))
                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.DisableExit))
                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.DonotFileAutoDownload))
                ' This is the only field written as its raw number rather than through Func.CBit.
                .AppendFormat("{0}{1}", "^", clientSettings.EditDeleteMinutes)
                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.DisablePersonalMessage))
                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.CreateGroupchat))
                .AppendFormat("{0}{1}", "^", Func.CBit(clientSettings.EnableWorkflow))
            End With
            data = sb.ToString
        Catch ex As Exception
            Func.AppendFile("LoadClientSettings->" & ex.Message)
        End Try

        Return data
    End Function

    ''' <summary>
    ''' Removing the cached line makes the next ReadClientSettings for this company rebuild it from
    ''' gLS; a missing file is not an error.
    ''' </summary>
    Public Shared Sub DeleteClientSettings(companyID As Long)
        DeleteFile(GetClientSettingPath(companyID))
    End Sub

    ''' <summary>
    ''' Creates the company folder on every call, so callers can write into the returned path
    ''' without checking it. The Long becomes the folder name through implicit string conversion;
    ''' for example, 42 gives a subfolder named 42.
    ''' </summary>
    Private Shared Function GetCompanyDir(companyID As Long) As String
        Dim filePath = IO.Path.Combine(APP_PATH, companyID)
        CreateDirectory(filePath)
        Return filePath
    End Function

    ''' <summary>
    ''' Failures are logged, not thrown. A later write into the missing folder then fails and is
    ''' logged by WriteFile.
    ''' </summary>
    Private Shared Sub CreateDirectory(path As String)
        Try
            If Not IO.Directory.Exists(path) Then
                IO.Directory.CreateDirectory(path)
            End If
        Catch ex As Exception
            Func.AppendFile("CatchFile-CreateDirectory", ex)
        End Try
    End Sub

    Private Shared Sub WriteFile(path As String, content As String)
        Try
            ' Writes and reads are serialised on the same lock.
            SyncLock _lock
                IO.File.WriteAllText(path, content)
            End SyncLock
        Catch ex As Exception
            Func.AppendFile("CatchFile-WriteFile", ex)
        End Try
    End Sub

    ''' <summary>
    ''' On failure the function ends without a Return and yields Nothing, which ReadClientSettings
    ''' treats as empty.
    ''' </summary>
    Private Shared Function ReadFile(path As String) As String
        Try
            SyncLock _lock
                Return IO.File.ReadAllText(path)
            End SyncLock
        Catch ex As Exception
            Func.AppendFile("CatchFile-ReadFile", ex)
        End Try
    End Function

    Private Shared Sub DeleteFile(path As String)
        Try
            If Not IO.File.Exists(path) Then
                Return
            End If
            IO.File.Delete(path)
        Catch ex As Exception
            Func.AppendFile("CatchFile-DeleteFile", ex)
        End Try
    End Sub
End Class
