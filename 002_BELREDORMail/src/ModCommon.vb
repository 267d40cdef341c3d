' Holds the plugin's shared state as module-level fields, such as the host reference, paths and
' flags like ISMAILPOPUP that MailSettings reads and writes. Its helpers split strings of the form
' id@server/resource, format dates, pick a text direction and forward form and tray calls to
' PLUGIN_HOST. PLUGIN_HOST must be set before any forwarding call, since only
' ChangeLanguageForText checks it for Nothing.
Imports OM.Packet
Imports BELREDOR.Common
Imports BELREDOR.Plugin
Imports System.Windows.Forms

Module ModCommon
    Public PLUGIN_HOST As Plugin.IPluginHost
    Public ALERTCOUNT As Integer

    Public ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL As Boolean = True
    Public TEXT_SEPARATOR As String = ">D>"
    
    Public IS_WINDOWS_10 As Boolean


    ''' <summary>
    ''' Parses the text before the first @, so 42@srv/res gives 42; non-numeric text gives 0 because
    ''' TryParse leaves result at 0.
    ''' </summary>
    Public Function UserID(ByVal data As String) As Long
        Dim result As Long = 0
        Long.TryParse(data.Split("@")(0), result)
        Return result
    End Function

    ''' <summary>
    ''' Takes the part between the first @ and the next /: 42@srv/res and 42@srv both give srv, and
    ''' text without @ gives an empty string.
    ''' </summary>
    Public Function ServerKey(ByVal data As String) As String
        Dim result As String = String.Empty
        Dim arr() As String = data.Split("@")
        If arr.Length > 1 Then
            result = arr(1).Split("/")(0)
        End If
        Return result
    End Function

    ''' <summary>
    ''' True only for version 5.1 on the NT platform; other platforms, or an exception, fall through
    ''' to the default False.
    ''' </summary>
    Public Function IsWindowsXP() As Boolean
        Try
            Dim os As System.OperatingSystem = System.Environment.OSVersion

            If os.Platform = PlatformID.Win32NT Then
                Return (os.Version.Major = 5 And os.Version.Minor = 1)
            End If

        Catch ex As Exception
            Common.Func.LogData("IsWindowsXP", ex)
        End Try
    End Function

    ''' <summary>
    ''' Without a host the text comes back unchanged; if the host throws, the result is Nothing.
    ''' </summary>
    Public Function ChangeLanguageForText(ByVal str As String) As String
        Try
            If Not (PLUGIN_HOST Is Nothing) Then
                Return PLUGIN_HOST.ConvertTextLanguage(str)
            Else
                Return str
            End If
        Catch ex As Exception
            Common.Func.LogData("ChangeLanguageForText", ex)
        End Try
    End Function

    Public Sub LogMessage(ByVal message As String)
    End Sub

    Public Function UTCFormatDate(ByVal dt As DateTime) As String
        Return Packet.util.Time.ISO_8601Date(dt)
    End Function

    Public Function UTCFormatDate(ByVal dt As String) As DateTime
        Return Packet.util.Time.ISO_8601Date(dt)
    End Function

    Public Function CreateGroupFileKey() As Jid
        Return New Jid(String.Format("{0}_{1}@groupfile.com", ServerKey(User.UserServices.GetCurrentUser().Key), Now.ToString("HHmmss", System.Globalization.CultureInfo.InvariantCulture)))
    End Function

    ''' <summary>
    ''' Empty content falls back to the parameterless Func.IsRTL; otherwise isFullRTL chooses
    ''' Func.IsFullRTL over Func.IsRTL. Any exception yields RightToLeft.No.
    ''' </summary>
    Public Function CheckRTL(ByVal content As String, Optional ByVal isFullRTL As Boolean = False) As RightToLeft
        Dim result As RightToLeft = RightToLeft.No

        Dim t As Boolean
        Try
            If String.IsNullOrEmpty(content) Then
                t = Common.Func.IsRTL
            ElseIf isFullRTL Then
                t = Common.Func.IsFullRTL(content)
            Else
                t = Common.Func.IsRTL(content)
            End If

            If t Then
                result = RightToLeft.Yes
            Else
                result = RightToLeft.No
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return result
    End Function

    Public Function ToStandardDateString(ByVal dt As DateTime) As String
        ' The s pattern gives the sortable yyyy-MM-ddTHH:mm:ss form.
        Return dt.ToString("s", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function ConvertFullDate(ByVal dt As DateTime) As String
        ' Same fields as ToStandardDateString with a space instead of the T; the backslashes keep
        ' - and : literal.
        Return dt.ToString("yyyy\-MM\-dd HH\:mm\:ss", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function TrimKey(ByVal key As String) As String
        ' Replace removes every M_ in the key, not only a leading one.
        If String.IsNullOrEmpty(key) Then Return String.Empty
        Return key.Replace("M_", "")
    End Function

    Public CHATLOG_SAVE As Boolean = True

    Friend NotInheritable Class WebbrowserExpandMethodType
        Public Const CHARACTER As String = "character"
        Public Const WORD As String = "word"
        Public Const SENTENCE As String = "sentence"
        Public Const TEXTEDIT As String = "textedit"
    End Class

    Public ALERTFORMS As New Hashtable

    Public OM_DB_PATH, OM_LOG_DB_PATH, OM_TEMP_PATH, OM_APP_PATH As String
    Public TEMP_APPDATA_PATH As String
    Public CHAT_FONT_COLOR, CHAT_FONT_UNDERLINE, CHAT_FONT_ITALIC, CHAT_FONT_BOLD, CHAT_FONT_NAME As String
    Public CHAT_FONT_SIZE, EMOJIIMGPATH, RECENTEMOJIPATH As String

    Public PLUGIN_ID As String
    Public ISMAILPOPUP As Boolean = False
    Public MAIL_SENT_PATH, MAIL_INBOX_PATH As String

    Public Function GetAnnouncementForm(ByVal key As String) As Details
        Try
            ' Returns Nothing both when the key is absent and when the lookup throws.
            If PLUGIN_HOST.AnnouncementCollection.ContainsKey(key) Then
                Return PLUGIN_HOST.AnnouncementCollection.Item(key)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function
    ' The list form's calls on the host (as Notes' Actions).
    Public Sub SetDetailActiveWindow(ByVal key As String)
        PLUGIN_HOST.SetDetailActiveWindow(key)
    End Sub

    Public Sub ShowDetailScreen(ByVal frm As Details, Optional ByVal isBlink As Boolean = False)
        PLUGIN_HOST.ShowDetailForm(frm, isBlink, False)
    End Sub

    Public Sub EditDetailScreen(ByVal oldKey As String, ByVal frm As Details)
        PLUGIN_HOST.EditDetailScreen(oldKey, frm)
    End Sub

    Public Sub RemoveAlertIcon(ByVal pluginName As String)
        PLUGIN_HOST.RemoveAlertIcon(pluginName, False)
    End Sub

    ' Takes back the tray icon that MailModule sets for a new mail.
    Public Sub RemoveSystemTrayIcon()
        PLUGIN_HOST.SetSystemTrayIcon(Nothing)
    End Sub

    ' Removes a whole ";"-ended entry of a recipient list, matched only after a ";", after "<<" or at its start.
    Public Function RemoveListEntry(ByVal list As String, ByVal entry As String) As String
        ' The added leading ; lets an entry at the start match: list a;b;c; with entry b becomes
        ' ;a;c;, and Mid drops that ; to return a;c;.
        list = Replace(";" & list, ";" & entry & ";", ";")
        list = Replace(list, "<<" & entry & ";", "<<")
        Return Mid(list, 2)
    End Function
End Module
