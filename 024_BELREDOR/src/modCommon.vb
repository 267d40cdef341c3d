Imports System.Drawing
Imports BELREDOR.ValvaTec
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet
Imports BELREDOR.Packet.Util
Imports BELREDOR.CALTANIA
Imports BELREDOR.OMLS
Imports BELREDOR.Plugin
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports System.Text
Imports BELREDOR.PluginService
Imports System.Web.Script.Serialization
Imports System.Net
Imports System.IO
Imports System.CodeDom

Module modCommon
    ''' <summary>
    ''' Local server key. ServerKey falls back to it when a key's server part is missing or blank,
    ''' and IsRemoteUser compares every key's server part against it.
    ''' </summary>
    Public gASKEY As String
    Public gCOMPANYNAME As String
    Public gCOMPANYID As Long
    Public gCSCONNECTED As Boolean = False
    Public gSSL As Boolean = False
    Public gCertificateName As String = String.Empty
    Public gCertificatePassw As String = String.Empty
    Public gTAG As String

    Public gOFFLINEPATH As String
    Public gPROFILEPATH As String
    Public gCLIENTUPDATEPATH As String
    Public gTEMPPATH As String
    Public gPLUGINPATH As String
    Public gPLUGINPHYSICALPATH As String
    Public gCOMMON_APPLICATION_DATA As String

    Public gDRIVEPATH As String

    Public gCSCon As CSConnection
    Public gSSCon As SSConnection
    ''' <summary>
    ''' ChatLog and SendToLogServer send through this connection. It must be assigned before
    ''' ChatLog(companyID, msg) runs, because that overload does not check for Nothing.
    ''' </summary>
    Public gLSCon As LSConnection
    Public gOboCon As OboClient

    Private mutexFile As System.Threading.Mutex
    Public gLS As BELREDOR.CALTANIA.LSDb
    Public gLOCALIPADDRESS As String

    Friend Const GROUPFILE As String = "groupfile."
    Public gIsTrailVersion As Boolean
    Public gIsExpired As Boolean
    Public gIsPartialVersion As Boolean
    Public gLicenseRemainingDays As Long
    Public gTEMPUSERCOUNT As Long
    Public gOutputPlugins As BELREDOR.Plugin.PluginList
    Public gCustomPushNotificationInterval As Short
    Public gIsEnabledIPRange As Boolean
    Public gIsTerminalClient As Boolean
    Public gIsSSLVoip As Boolean
    Public gIsSSLWebApi As Boolean
    Public gIsWebEnabled As Boolean
    Public gPushNotification As Boolean
    Public gPushNotificationExpireMinutes As Short
    Public gClientLatestVersion As String
    Public gIsSaveFileLog As Boolean
    Public gRemoteLogout As Boolean
    Public gTwoWayAuthentication As String
    Public gFileSizeLimit As Long
    Public gHASLEAVE As Boolean
    Public gNextWorkingDay As DateTime
    Public gEditDeleteMinutes As Short
    Public gIsMaxUsers As Boolean
    Public gNewDeviceNotification As Boolean
    Public gDailyChatLog As Boolean
    Public gEnabledWorkflow As Boolean
    Public gIStoreLog As IStoreLog


    ''' <summary>
    ''' Both services get built-in implementations as soon as the module is initialised, so callers
    ''' can use them before any other implementation is assigned.
    ''' </summary>
    Public gOnlineUser As IOnlineUser = New CollectionOnlineUser()
    Public gICalendar As ITask = New BuiltInTask()
    ''' <summary>
    ''' Values start at 1, so zero or an unset value matches no member.
    ''' </summary>
    Public Enum ManualRefreshEnum As Integer
        FullRosterPresence = 1
        PrsenceOnly = 2
        LogRequestOnly = 3
    End Enum


    ''' <summary>
    ''' Turns a LogMessage into a chat stanza addressed from FromID to ToId. Optional flags become
    ''' short attributes, and the overload below stamps the company id and sends the stanza to the
    ''' log server.
    ''' </summary>
    Public Sub ChatLog(ByVal log As LogMessage)
        Try
            Dim msg = New BELREDOR.Packet.protocol.client.Message()
            msg.Type = BELREDOR.Packet.protocol.client.MessageType.chat
            msg.From = CreateJID(log.FromID)
            msg.To = CreateJID(log.ToId)

            msg.Body = log.Message
            ' An id of "0" is treated like no id at all, so the message keeps whatever Id it was
            ' created with.
            If Not String.IsNullOrEmpty(log.MessageID) AndAlso Not log.MessageID.Equals("0") Then
                msg.Id = log.MessageID
            End If

            If log.IsFile Then msg.SetAttribute("fi", 1)
            ' The dest list is attached only to file messages. A ToUsers value on a plain chat log
            ' is dropped.
            If log.IsFile AndAlso Not String.IsNullOrEmpty(log.ToUsers) Then msg.SetAttribute("dest", log.ToUsers)
            If log.IsOffline Then msg.SetAttribute("ur", 1)
            If log.IsToOffline Then msg.SetAttribute("tooffline", 1)
            If Not String.IsNullOrEmpty(log.FileDescription) Then msg.SetAttribute("fdescription", log.FileDescription)


            msg.Namespace = String.Empty
            If msg.FirstChild IsNot Nothing Then
                msg.FirstChild.Namespace = String.Empty
            End If
            If Not String.IsNullOrEmpty(log.RemoteServerID) Then
                msg.SetAttribute("rsid", log.RemoteServerID)
            End If


            If Not String.IsNullOrEmpty(log.ReplyMessageID) Then
                msg.SetAttribute("rid", log.ReplyMessageID)
            End If

            ' Any exception in the overload below is caught here and logged under "ChatLog",
            ' including one caused by an unassigned gLSCon.
            ChatLog(log.CompanyID, msg)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("ChatLog", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Has no Try block, so send failures propagate to the caller. Adds cid as the last attribute
    ''' before the message goes out.
    ''' </summary>
    Public Sub ChatLog(ByVal companyID As Integer, ByVal msg As BELREDOR.Packet.protocol.client.Message)
        msg.SetAttribute("cid", companyID)
        gLSCon.Send(msg)
    End Sub
    ''' <summary>
    ''' Send failures are discarded without logging, unlike ChatLog(LogMessage), which writes them
    ''' to the log file.
    ''' </summary>
    Public Sub SendToLogServer(ByVal msg As BELREDOR.Packet.protocol.client.Message)
        Try
            gLSCon.Send(msg)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Wraps ChatLog(LogMessage), which already catches and logs its own exceptions.
    ''' </summary>
    Public Sub ThreadChatLog(ByVal log As LogMessage)
        Try

            ChatLog(log)
        Catch ex As Exception

            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Commas become spaces and embedded quotes are doubled before wrapping. For example, a,"b"
    ''' becomes "a ""b""" (a, space, then the escaped quotes, all inside outer quotes).
    ''' </summary>
    Private Function ToCSV(ByVal data As String) As String
        data = Replace(data, ",", " ")
        Return """" & Replace(data, """", """""") & """"
    End Function


    ''' <summary>
    ''' Deletes recursively, including all contents. A missing path does nothing, and errors such as
    ''' locked files are ignored.
    ''' </summary>
    Public Sub DeleteDir(ByVal path As String)
        Try
            If Directory.Exists(path) Then Directory.Delete(path, True)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when the file is absent, and errors while deleting are ignored.
    ''' </summary>
    Public Sub DeleteFile(ByVal path As String)
        Try
            If File.Exists(path) Then File.Delete(path)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' CreateDirectory also creates missing parent folders. Unlike the delete helpers, exceptions
    ''' here reach the caller.
    ''' </summary>
    Public Sub CreateDir(ByVal path As String)
        If Not System.IO.Directory.Exists(path) Then
            System.IO.Directory.CreateDirectory(path)
        End If
    End Sub

    ''' <summary>
    ''' Null or empty paths give False without touching the file system. An exception is logged, and
    ''' the function then returns the Boolean default, False.
    ''' </summary>
    Public Function IsDirExists(ByVal path As String) As Boolean
        Try
            If String.IsNullOrEmpty(path) Then Return False
            Return IO.Directory.Exists(path)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Function

    Public Sub AppendLog(ByVal ex As Exception)
        AppendLog("", ex)
    End Sub
    ''' <summary>
    ''' The logged line is "title: " followed by the message, the full inner exception text and the
    ''' stack trace, joined by CRLF. With the one-argument overload the title is empty, so the line
    ''' starts with ": ".
    ''' </summary>
    Public Sub AppendLog(ByVal title As String, ByVal ex As Exception)
        Try
            If ex Is Nothing Then Return
            Dim str As New StringBuilder
            str.Append(ex.Message)
            If ex.InnerException IsNot Nothing Then
                str.Append(vbCrLf).Append(ex.InnerException.ToString)
            End If

            If ex.StackTrace IsNot Nothing Then
                str.Append(vbCrLf).Append(ex.StackTrace)
            End If


            BELREDOR.ValvaTec.Func.AppendFile(String.Format("{0}: {1}", title, str.ToString))
        Catch ex1 As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Probes write access by really creating a file rather than reading permissions. With
    ''' throwIfFails the original exception is rethrown with its stack intact.
    ''' </summary>
    Function IsDirectoryWritable(ByVal dirPath As String, Optional ByVal throwIfFails As Boolean = False) As Boolean
        Try
            ' The random file name avoids clashing with existing files. DeleteOnClose removes the
            ' probe when the Using block ends, and a buffer size of 1 keeps the handle minimal.
            Using fs = File.Create(Path.Combine(dirPath, Path.GetRandomFileName()), 1, FileOptions.DeleteOnClose)
            End Using
            Return True
        Catch
            If throwIfFails Then
                Throw
            Else
                Return False
            End If
        End Try
    End Function
    ''' <summary>
    ''' Stamps routing attributes onto an existing element and returns that same instance rather
    ''' than a copy.
    ''' </summary>
    Public Function XmppPack(ByVal mType As Commands.MESSAGE_TYPE, ByVal dest As String, ByVal e As BELREDOR.Packet.protocol.Element) As BELREDOR.Packet.protocol.Element
        e.SetAttribute("mt", mType)
        ' An empty dest or "0" means no destination, so the dest attribute is left out entirely.
        If Not (String.IsNullOrEmpty(dest) OrElse dest.Equals("0")) Then
            e.SetAttribute("dest", dest)
        End If
        Return e
    End Function
    Public Function XmppPack(ByVal mType As Commands.MESSAGE_TYPE, ByVal dest As String, ByVal cmd As Commands.CAD, ByVal e As BELREDOR.Packet.protocol.Element) As BELREDOR.Packet.protocol.Element
        e.SetAttribute("mt", mType)
        If Not (String.IsNullOrEmpty(dest) OrElse dest.Equals("0")) Then
            e.SetAttribute("dest", dest)
        End If
        e.SetAttribute("cmd", cmd)
        Return e
    End Function
    Public Function XmppPack(ByVal mType As Commands.MESSAGE_TYPE, ByVal e As BELREDOR.Packet.protocol.Element) As BELREDOR.Packet.protocol.Element
        Return XmppPack(mType, "", e)
    End Function

    Public Function XmppPack(ByVal mType As Commands.MESSAGE_TYPE, ByVal cmd As Commands.CAD, ByVal e As BELREDOR.Packet.protocol.Element) As BELREDOR.Packet.protocol.Element
        Return XmppPack(mType, "", cmd, e)
    End Function

    ''' <summary>
    ''' Passing "" as content makes overload resolution pick the full String-content overload below,
    ''' which creates a new Message.
    ''' </summary>
    Public Function XmppPack(ByVal mType As Commands.MESSAGE_TYPE, ByVal cmd As Commands.CAD) As BELREDOR.Packet.protocol.Element
        Return XmppPack(mType, "", cmd, "")
    End Function
    Public Function XmppPack(ByVal mType As Commands.MESSAGE_TYPE, ByVal dest As String, ByVal cmd As Commands.CAD) As BELREDOR.Packet.protocol.Element
        Return XmppPack(mType, dest, cmd, "")
    End Function
    Public Function XmppPack(ByVal mType As Commands.MESSAGE_TYPE, ByVal cmd As Commands.CAD, ByVal content As String) As BELREDOR.Packet.protocol.Element
        Return XmppPack(mType, "", cmd, content)
    End Function
    ''' <summary>
    ''' The literal 0 converts to Commands.CAD, so messages built here still carry cmd="0".
    ''' </summary>
    Public Function XmppPack(ByVal mType As Commands.MESSAGE_TYPE, ByVal dest As String, ByVal content As String) As BELREDOR.Packet.protocol.Element
        Return XmppPack(mType, dest, 0, content)
    End Function
    ''' <summary>
    ''' Builds a new normal-type Message. The mt and cmd attributes are always set, while dest, arg1
    ''' to arg3 and the body appear only when non-empty (dest also not "0").
    ''' </summary>
    Public Function XmppPack(ByVal mType As Commands.MESSAGE_TYPE, ByVal dest As String, ByVal cmd As Commands.CAD, ByVal content As String, Optional ByVal arg1 As String = "", Optional ByVal arg2 As String = "", Optional ByVal arg3 As String = "") As BELREDOR.Packet.protocol.Element
        Dim msg = New BELREDOR.Packet.protocol.client.Message()
        msg.Type = BELREDOR.Packet.protocol.client.MessageType.normal
        msg.SetAttribute("mt", mType)
        If Not (String.IsNullOrEmpty(dest) OrElse dest.Equals("0")) Then
            msg.SetAttribute("dest", dest)
        End If
        msg.SetAttribute("cmd", cmd)
        If Not String.IsNullOrEmpty(arg1) Then
            msg.SetAttribute("arg1", arg1)
        End If
        If Not String.IsNullOrEmpty(arg2) Then
            msg.SetAttribute("arg2", arg2)
        End If
        If Not String.IsNullOrEmpty(arg3) Then
            msg.SetAttribute("arg3", arg3)
        End If
        If Not String.IsNullOrEmpty(content) Then
            msg.Body = content
        End If
        Return msg
    End Function
    ''' <summary>
    ''' A resource is appended after "/". A key that already contains "@" is used as is, so "42@srv"
    ''' with resource "pc" gives 42@srv/pc.
    ''' </summary>
    Public Function CreateJID(ByVal uKey As String, ByVal resource As String) As BELREDOR.Packet.Jid
        If Not String.IsNullOrEmpty(resource) Then resource = "/" & resource
        Dim user As Jid
        If uKey.Contains("@") Then
            user = New Jid(uKey & resource)
        Else
            ' Without "@", the text passed to Jid has a single-space server part. ServerKey treats
            ' a blank server part as gASKEY.
            user = New Jid(String.Format("{0}@{1}{2}", uKey, " ", resource))
        End If
        Return user
    End Function
    Public Function CreateJID(ByVal uKey As Jid, ByVal resource As String) As BELREDOR.Packet.Jid
        Return CreateJID(uKey.ToString, resource)
    End Function
    ''' <summary>
    ''' Joins id and server as "uID@serverId" before adding the resource, for example ("42", "srv",
    ''' "pc") gives 42@srv/pc.
    ''' </summary>
    Public Function CreateJID(ByVal uID As String, ByVal serverId As String, ByVal resource As String) As BELREDOR.Packet.Jid
        Return CreateJID(String.Format("{0}@{1}", uID, serverId), resource)
    End Function

    ''' <summary>
    ''' Extension form, so a key string can call .CreateJID() directly. It uses no resource.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function CreateJID(ByVal uKey As String) As BELREDOR.Packet.Jid
        Return CreateJID(uKey, "")
    End Function
    ''' <summary>
    ''' Builds the "userid@serverKey" form that UserID and ServerKey take apart again, for example
    ''' (srv, 42) gives "42@srv".
    ''' </summary>
    Public Function FormatUserKey(ByVal serverKey As String, ByVal userid As Long) As String
        Return String.Format("{0}@{1}", userid, serverKey)
    End Function
    ''' <summary>
    ''' Returns Nothing instead of throwing when the text cannot be parsed, so callers must check
    ''' the result.
    ''' </summary>
    Function DeSerializeElement(ByVal message As String) As BELREDOR.Packet.protocol.Element
        Try
            Return BELREDOR.Packet.util.ElementSerializer.DeSerializeElement(Of BELREDOR.Packet.protocol.Element)(message)
        Catch ex As Exception

            Return Nothing
        End Try
    End Function
    Public Function UTCFormatDate(ByVal dt As DateTime) As String
        Return BELREDOR.Packet.util.Time.ISO_8601Date(dt)
    End Function
    ''' <summary>
    ''' Formats the value as given without converting it to UTC first.
    ''' </summary>
    Public Function UTCFormatDate2(ByVal dt As DateTime) As String
        Return dt.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' The T and Z in the pattern are copied as literal text. No conversion happens, so the result
    ''' is only correct when dt is already UTC.
    ''' </summary>
    Public Function UTCFormatDate3(ByVal dt As DateTime) As String
        Return dt.ToString("yyyy-MM-ddTHH:mm:ss.fffZ", CultureInfo.InvariantCulture)
    End Function
    Public Function UTCFormatDate4(ByVal dt As DateTime) As String
        Return dt.ToString("yyyy/MM/dd HH:mm", CultureInfo.InvariantCulture)
    End Function
    Public Function UTCFormatDate(ByVal dt As String) As DateTime
        Return BELREDOR.Packet.util.Time.ISO_8601Date(dt)
    End Function
    ''' <summary>
    ''' Null or empty input gives the year-1900 sentinel used throughout this module. Otherwise the
    ''' parsed value is treated as local and converted to UTC.
    ''' </summary>
    Public Function ConvertUniversalTime(ByVal dt As String) As DateTime
        If String.IsNullOrEmpty(dt) Then Return New Date(1900, 1, 1)
        Return ConvertDateString(dt).ToUniversalTime
    End Function
    ''' <summary>
    ''' Takes the part before the first "@" and parses it as a number. "42@srv/pc" gives 42, while
    ''' "T5@srv" or any non-numeric id gives 0. A Nothing string throws.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function UserID(ByVal data As String) As Long
        Dim restult As Long
        Long.TryParse(data.Split("@")(0), restult)
        Return restult
    End Function
    Public Function UserID(ByVal data As Jid) As Long
        If data Is Nothing Then Return 0
        Return UserID(data.ToString)
    End Function
    Public Function SUserID(ByVal data As String) As String
        Dim uid = data.Split("@")(0)
        If String.IsNullOrEmpty(uid) Then
            uid = "0"
        End If
        Return uid
    End Function

    Public Function UserIDs(ByVal data As String) As String
        Return data.Split("@")(0)
    End Function
    ''' <summary>
    ''' Null or whitespace input gives gASKEY. Otherwise the resource after "/" is dropped and the
    ''' text after the first "@" is returned: "42@srv/pc" gives "srv" and "a@b@c" gives "b". Input
    ''' with no "@" gives an empty string.
    ''' </summary>
    Public Function ServerKey(ByVal data As String) As String

        Try
            If String.IsNullOrWhiteSpace(data) Then Return gASKEY
            Dim result As String = String.Empty
            Dim temp = data.Split("/")(0).Split(New Char() {"@"c}, 3)
            If temp.Length > 1 Then
                result = temp(1)
                ' A blank server part, as produced by CreateJID for keys without "@", is mapped
                ' back to the local server key.
                If String.IsNullOrEmpty(result.Trim) Then
                    result = gASKEY
                End If
            End If
            Return result
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("ServerKey-" & data, ex)
        End Try
        Return gASKEY
    End Function
    ''' <summary>
    ''' Text before the first underscore, so "srv_room" gives "srv". Null or empty input gives an
    ''' empty string.
    ''' </summary>
    Function GroupServerKey(ByVal data As String) As String
        If String.IsNullOrEmpty(data) Then Return String.Empty
        Return data.Split("_")(0)

    End Function
    ''' <summary>
    ''' Text after the first underscore, so "srv_room" gives "room". With no underscore the result
    ''' is empty, and a Nothing argument throws.
    ''' </summary>
    Public Function ChatRoomKey(ByVal data As String) As String

        Dim temp = data.Split("_")
        Dim result As String = String.Empty
        If temp.Length > 1 Then
            result = temp(1)
        End If
        Return result
    End Function
    Function ServerIP(ByVal ip As String) As String
        Dim temp = ip.Split(":")
        Dim result As String = temp(0)
        If temp.Length > 2 Then
            If ip.Contains("]") Then
                result = String.Join(":", temp, 0, temp.Length - 1)
            Else
                result = ip
            End If

        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the port for "host:5222" or "[::1]:5222", both giving "5222". A bare host or an
    ''' unbracketed IPv6 address gives an empty string.
    ''' </summary>
    Function ServerPort(ByVal ip As String) As String
        Dim result As String = String.Empty
        Dim temp = ip.Split(":")
        If temp.Length = 2 Then
            result = temp(1)
        ElseIf temp.Length > 2 Then
            If ip.Contains("]") Then
                result = temp(temp.Length - 1)
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' A user id starting with "T" marks a plugin user. This also covers the "TH" ids that
    ''' IsRSThirdUser checks.
    ''' </summary>
    Public Function IsPluginUser(ByVal data As String) As Boolean
        If data Is Nothing Then Return False
        Dim uid = data.Split("@")(0)
        Return uid.StartsWith("T")
    End Function
    ''' <summary>
    ''' The key's server part comes from ServerKey, so null or whitespace keys map to gASKEY and
    ''' count as local.
    ''' </summary>
    Public Function IsRemoteUser(ByVal key As String) As Boolean
        Return Not gASKEY.Equals(ServerKey(key))
    End Function
    Public Function IsRSThirdUser(ByVal key As String) As Boolean
        Return key.StartsWith("TH")
    End Function
    ''' <summary>
    ''' Replace removes each "TH" in the whole JID text, for example TH12@srv gives 12@srv.
    ''' </summary>
    Public Function ToParentRSUserJID(ByVal key As Jid) As Jid
        Return New Jid(key.ToString.Replace("TH", ""))
    End Function
    ''' <summary>
    ''' The "s" pattern gives a sortable yyyy-MM-ddTHH:mm:ss form with no offset.
    ''' </summary>
    Function ToStandardDateString(ByVal dt As Date) As String
        Return dt.ToString("s")
    End Function
    ''' <summary>
    ''' Parses with ConvertDateString and converts the result to local time. Empty input or a
    ''' failure returns the year-1900 sentinel.
    ''' </summary>
    Function FromStandardDateString(ByVal sDate As String) As Date
        Try
            If Not String.IsNullOrEmpty(sDate) Then
                Return ConvertDateString(sDate).ToLocalTime
            End If
        Catch ex As Exception
        End Try
        Return New Date(1900, 1, 1)
    End Function


    ''' <summary>
    ''' Only checks that the first non-whitespace character is "[" or "{". The text is not parsed,
    ''' and a Nothing argument throws.
    ''' </summary>
    Public Function IsJson(ByVal jsonData As String) As Boolean
        If jsonData.Trim.IndexOfAny(New Char() {"["c, "{"c}) = 0 Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Extension that drops everything from the first "/" onward. "42@srv/pc" gives "42@srv", and
    ''' null or empty input gives "".
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Function ToBareKey(ByVal s As String) As String
        If String.IsNullOrEmpty(s) Then Return ""
        Return s.Split("/")(0)
    End Function
    ''' <summary>
    ''' Derives the id by encrypting the plugin name with a fixed key through Func.Encrypt.
    ''' </summary>
    Function GetPluginID(ByVal pluginName As String) As String
        Return BELREDOR.ValvaTec.Func.Encrypt(pluginName, "PLUGIN_ENCRYPTION_KEY")
    End Function
    ''' <summary>
    ''' Tries invariant-culture parsing first, then CDate with the current culture. If both fail the
    ''' function ends without a Return and yields the default Date, 1 January of year 1.
    ''' </summary>
    Function ToDateTime(ByVal dt As String) As Date
        Try
            Return Convert.ToDateTime(dt, CultureInfo.InvariantCulture)
        Catch ex As Exception

        End Try
        Try
            Return CDate(dt)
        Catch ex As Exception
        End Try

    End Function
    ''' <summary>
    ''' The source code letter picks a prefix that goes before the id. For example (42, "mt") gives
    ''' "M42", (42, "ot") gives "OT42", and any unknown source gives "T42".
    ''' </summary>
    Function ToMeetingKey(ByVal meetingID As Long, ByVal source As String) As String
        Dim tp As String
        Select Case source
            Case "mt"
                tp = "M"
            Case "le"
                tp = "L"
            Case "ot"
                tp = "OT"
            Case Else
                tp = "T"
        End Select
        Return String.Format("{1}{0}", meetingID, tp)
    End Function

    Public Function CountFileName(ByVal filename As String) As String
        Dim temp As String = filename
        ' Strips a copy counter like "(2)" that sits just before an extension. "report (2).pdf"
        ' matches with filename "report ", which is trimmed and rejoined with ".pdf" to give
        ' "report.pdf". Empty parentheses also match because the digits are optional.
        Dim match = Regex.Match(filename, "(?<filename>.*?)(?<cnt>\(\d*?\))\.\w*", RegexOptions.IgnoreCase)
        If match.Success Then
            temp = match.Groups("filename").Value.Trim & IO.Path.GetExtension(filename)
        End If
        Return temp
    End Function

    ''' <summary>
    ''' Uses JavaScriptSerializer, while ToClassObject uses Newtonsoft.Json. The two libraries may
    ''' format dates and other values differently.
    ''' </summary>
    Function ObjectToJson(Of T)(ByVal lstObj As T) As String
        Return (New JavaScriptSerializer().Serialize(lstObj))
    End Function
    Function JsonToObject(Of T)(ByVal json As String) As T
        Dim objJavaScriptSerializer As New JavaScriptSerializer
        Return objJavaScriptSerializer.Deserialize(Of T)(json)
    End Function
    ''' <summary>
    ''' Serializes with the runtime type of rp, so derived classes serialize their own members. Any
    ''' failure returns an empty string.
    ''' </summary>
    Public Function ToXMLString(Of T)(ByVal rp As T) As String
        Dim xmlString As String = String.Empty

        Try
            Dim namespaces As New System.Xml.Serialization.XmlSerializerNamespaces()
            ' An empty prefix-to-namespace mapping keeps the serializer from adding the default
            ' xsi and xsd declarations to the root element.
            namespaces.Add("", "")
            Dim serializer As System.Xml.Serialization.XmlSerializer = _
                                       New System.Xml.Serialization.XmlSerializer(rp.GetType())
            Using stream As New MemoryStream()
                Using writer As New Xml.XmlTextWriter(stream, UTF8Encoding.UTF8)
                    serializer.Serialize(writer, rp, namespaces)
                    ' GetBuffer returns the whole internal buffer, which can contain a leading
                    ' byte-order mark and unused trailing bytes. The two Substring calls trim to
                    ' the first "<" and the last ">".
                    xmlString = System.Text.UTF8Encoding.UTF8.GetString(stream.GetBuffer)
                    xmlString = xmlString.Substring(xmlString.IndexOf(Convert.ToChar(60)))
                    xmlString = xmlString.Substring(0, xmlString.LastIndexOf(Convert.ToChar(62)) + 1)
                End Using
            End Using
        Catch ex As System.Exception
        End Try

        Return xmlString

    End Function
    ''' <summary>
    ''' Extension using Newtonsoft.Json. Invalid JSON returns Nothing, which is the default value
    ''' for value types, instead of throwing.
    ''' </summary>
    <Runtime.CompilerServices.Extension> Function ToClassObject(Of T)(ByVal s As String) As T
        Try
            Return JsonConvert.DeserializeObject(Of T)(s)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Serializer failures are swallowed and give an empty string.
    ''' </summary>
    Function ToObjectToString(ByVal obj As Object) As String
        Try
            Dim P As JavaScriptSerializer = New JavaScriptSerializer()
            Return P.Serialize(obj)

        Catch ex As Exception
        End Try
        Return String.Empty
    End Function


    ''' <summary>
    ''' Doubles each backslash so a Windows path can be embedded in escaped string text.
    ''' </summary>
    Function ConvertToHtmlPath(ByVal subFolder As String) As String
        Return subFolder.Replace("\", "\\")
    End Function
    ''' <summary>
    ''' Turns "||" into "|^|" so an empty field between pipes is not lost. ConvertToDeviceDetails
    ''' reverses this.
    ''' </summary>
    Function ConvertFromDeviceDetails(ByVal details As String) As String
        Return details.Replace("||", "|^|")
    End Function
    Function ConvertToDeviceDetails(ByVal details As String) As String
        Return details.Replace("|^|", "||")
    End Function
    Function TTrim(ByVal val As String) As String
        Try
            If val Is Nothing Then Return String.Empty
            Return val.Trim
        Catch ex As Exception
        End Try
        Return val
    End Function
    ''' <summary>
    ''' Tries invariant-culture parsing first. A failed TryParse leaves year 1, which fails the year
    ''' check below and falls back to CDate with the current culture. If CDate throws, the error is
    ''' logged and the default DateTime is returned.
    ''' </summary>
    Function ConvertDateString(ByVal sdt As String) As DateTime
        Try
            Dim dtResult As DateTime
            DateTime.TryParse(sdt, CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtResult)
            ' A genuine date in 1900 or earlier is also re-parsed by CDate, even when TryParse
            ' succeeded.
            If dtResult.Year <= 1900 Then
                dtResult = CDate(sdt)
            End If
            Return dtResult
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Function

    Function ReplaceUniversalFormat(ByVal sdt As String) As String

        Try
            If sdt Is Nothing Then Return String.Empty
            ' For text like "...T10:00:00.000Z", TryParse yields a local time. ToUniversalTime
            ' converts it back, so the output keeps the original UTC clock time in "yyyy-MM-dd
            ' HH:mm:ss" form. Other strings are returned unchanged.
            If Not String.IsNullOrEmpty(sdt) AndAlso sdt.Contains(".000Z") Then
                Return UTCFormatDate2(ConvertDateString(sdt).ToUniversalTime)
            End If
            Return sdt

        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try

    End Function
    Sub ConvertDateStringAndAssign(ByVal sdt As String, ByRef dt As DateTime)

        Try
            ' When parsing fails, TryParse still overwrites dt with DateTime.MinValue, so the
            ' caller's earlier value is not kept.
            DateTime.TryParse(sdt, CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Convert Date with Time String to Current DateTime
    ''' </summary>
    ''' <param name="sdt">yyyy-MM-dd HH:m:s format string</param>
    ''' <param name="dt">Assigned converted value</param>
    Sub ConvertDateTimeStringAndAssign(ByVal sdt As String, ByRef dt As DateTime)
        Try
            ' Accepts any invariant-culture format, not only the one in the summary. A failed
            ' parse sets dt to DateTime.MinValue.
            DateTime.TryParse(sdt, CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    Function ToDateHeaderFormat(ByVal dt As Date) As String
        ' Gives the abbreviated month alone in the current year, otherwise the month followed by
        ' ", " and the year.
        Return dt.ToString("MMM") & IIf(dt.Year <> Now.Year, ", " & dt.Year, "")
    End Function
    Function ToFullDateTimeFormat(ByVal dt As Date) As String
        ' Counts calendar days between the date parts only. 0 shows just the time and 1 adds
        ' "Yesterday". Older or future dates (a negative count) show "MMM dd," with the year in
        ' front when it is not the current year.
        Dim d = DateDiff(DateInterval.Day, dt.Date, Now.Date)
        Select Case d
            Case 0
                Return dt.ToShortTimeString
            Case 1
                Return String.Format("Yesterday {0}", dt.ToShortTimeString)
            Case Else
                Return String.Format("{0} {1}", IIf(dt.Year <> Now.Year, dt.Year & " ", "") & dt.ToString("MMM dd,"), dt.ToShortTimeString)
        End Select
    End Function


    Function ToClientUniversalTime(ByVal dt As Date, ByVal clientTimeZone As String, Optional ByVal negativeTimeZone As Boolean = True) As Date
        If Not String.IsNullOrEmpty(clientTimeZone) Then
            Dim zone As String = clientTimeZone
            Dim resultDate As Date = New Date(1900, 1, 1)
            OutputCalendar.DbCommon.ConvertToZoneDate(zone, dt, resultDate, True, negativeTimeZone)
        Else
            ' With no client zone, dt is treated as local time and converted to UTC.
            dt = dt.ToUniversalTime

        End If
        Return dt
    End Function

#Region "IPv4 IPv6"

    Public Function GetIPV4Address(ByVal ipv6 As System.Net.IPAddress) As String
        Try
            Return ipv6.MapToIPv4.ToString()
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Resolves the host through DNS and keeps only IPv4 results. If the hostname text contains one
    ''' of those addresses, as with a literal IP, that address wins. Otherwise the first IPv4
    ''' address is used. Failures give an empty string.
    ''' </summary>
    Public Function GetIPV4Address(ByVal hostname As String) As String
        Dim myIP As String = System.String.Empty
        Try
            Dim ip() As System.Net.IPAddress = Dns.GetHostEntry(hostname).AddressList
            Dim strIPAddress As System.Net.IPAddress
            For Each strIPAddress In ip
                If strIPAddress.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                    If String.IsNullOrEmpty(myIP) Then myIP = strIPAddress.ToString
                    If hostname.Contains(strIPAddress.ToString) Then
                        myIP = strIPAddress.ToString()
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
        Return myIP
    End Function

#End Region


#Region "TLS"

    ''' <summary>
    ''' Retrieve TLS V1.0 / 1.1 / 1.2 and later version
    ''' </summary>
    Public Function GetTLSProtocols() As System.Security.Authentication.SslProtocols
        Dim sslProtocol As System.Security.Authentication.SslProtocols
        Try

            ' The TLS option is a comma-separated list of codes. Each code ORs one protocol into
            ' the result, for example "1, 2" gives Tls11 Or Tls12. Unknown codes are ignored, so a
            ' list with none recognised returns 0 (SslProtocols.None).
            Dim tlsTypes = ConfigOpt.GetOption("TLS", "")
            Dim tmp As System.Security.Authentication.SslProtocols
            ' Looks up Tls13 by name because the enum may not define it on the runtime in use. If
            ' it is missing, tmp stays 0 and the checks below add nothing.
            System.Enum.TryParse("Tls13", tmp)
            If Not String.IsNullOrEmpty(tlsTypes) Then
                Dim arrTLS = tlsTypes.Split(",")
                For Each tlsType In arrTLS
                    Select Case tlsType.Trim
                        Case "0"

                            sslProtocol = sslProtocol Or System.Security.Authentication.SslProtocols.Tls
                        Case "1"
                            sslProtocol = sslProtocol Or System.Security.Authentication.SslProtocols.Tls11
                        Case "2"
                            sslProtocol = sslProtocol Or System.Security.Authentication.SslProtocols.Tls12
                        Case "3"
                            If tmp Then
                                sslProtocol = sslProtocol Or tmp
                            End If

                    End Select
                Next

            Else
                ' With no TLS option set, the default is TLS 1.0 through 1.2, plus 1.3 when the
                ' runtime offers it.
                sslProtocol =
                System.Security.Authentication.SslProtocols.Tls Or
                System.Security.Authentication.SslProtocols.Tls11 Or
                System.Security.Authentication.SslProtocols.Tls12
                If tmp Then
                    sslProtocol = sslProtocol Or tmp
                End If
            End If
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
        Return sslProtocol
    End Function

    ''' <summary>
    ''' Changes process-wide ServicePointManager defaults, so it affects every later HttpWebRequest
    ''' or WebClient connection in the process. The validation callback replaces any callback set
    ''' earlier.
    ''' </summary>
    Public Sub SetSecurityProtocol()
        Try
            Net.ServicePointManager.Expect100Continue = True

            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls Or Net.SecurityProtocolType.Tls11 Or _
            Net.SecurityProtocolType.Tls12        ''' TLS 1.x 

            ' Accept only certificates without policy errors
            Net.ServicePointManager.ServerCertificateValidationCallback =
            Function(ByVal senderX As Object,
                    ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate,
                    ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain,
                    ByVal sslPolicyErrors As Net.Security.SslPolicyErrors) sslPolicyErrors = Net.Security.SslPolicyErrors.None
        Catch ex As System.Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub


#End Region

End Module
