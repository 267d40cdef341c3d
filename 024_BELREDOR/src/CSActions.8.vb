' Handles status-history and device-list requests for users, relays elements to the manager
' client, and builds authentication-code mails and login alert notifications. StatusHistoryRequest
' merges status records from the shared store (modCommon.gLS) with records read by
' GetStatusHistoryFromFiles from daily CSV files. If nothing is found, it keeps stepping the date
' window backward, then replies to the sender with a caret- and pipe-delimited body. The
' login-attempt and new-device senders both build their text in SendAlertNotificationToUser, which
' formats device details and sends a system notification tagged with the mail plugin's id. Global
' switches read from modCommon (gIsEnabledIPRange, gNewDeviceNotification, gCOMPANYID) decide
' filtering and whether alerts go out.
Imports System.IO
Imports System.Data
Imports System.Text
Imports System.Web
Imports System.Linq
Imports System.Xml.Linq
Imports System.Net.Mail
Imports System.Collections.Generic
Imports System.Globalization
Imports System.ComponentModel
Imports System.Net.IPNetwork
Imports System.Runtime.CompilerServices
Imports BELREDOR
Imports OM.IPFinder
Imports BELREDOR.ValvaTec
Imports BELREDOR.OMLS
Imports OM.Packet
Imports BELREDOR.Plugin
Imports BELREDOR.CALTANIA
Imports BELREDOR.CALTANIA.DTO
Imports Newtonsoft.Json
Imports LINQtoCSV
Imports System.Net.Http
Imports OM.FileReader
Imports BELREDOR.PluginService
Imports BELREDOR.PluginService.Customer
Imports OM.IOSPushNotification
Imports CSecurity
Imports Google.Apis.Auth

Partial Public Class CSActions
    ''' <summary>
    ''' Reads the optional attributes "fd"/"td" (date range), "tz" (time zone) and "nid" (network
    ''' id), and echoes "sid", "nid", "td" and "scroll" back unchanged. The target user is taken
    ''' from the To address, and the reply goes to the original sender.
    ''' </summary>
    Public Shared Function StatusHistoryRequest(ByVal user As ApplicationServer, ByVal m As BELREDOR.Packet.protocol.client.Message) As Boolean
        Try
            Dim _toUserId = modCommon.UserID(m.[To].Bare)
            Dim _networkID As Integer = -1
            Dim _timeZone = m.GetAttribute("tz")
            Dim _fromUserID As Long
            If m.From IsNot Nothing Then
                _fromUserID = CLng(m.From.User)
            End If
            Dim _sDate As Date
            modCommon.ConvertDateTimeStringAndAssign(m.GetAttribute("fd"), _sDate)
            Dim _eDate As Date
            modCommon.ConvertDateTimeStringAndAssign(m.GetAttribute("td"), _eDate)

            If m.HasAttribute("nid") Then
                Integer.TryParse(m.GetAttribute("nid"), _networkID)
            End If

            ' A year of 1 (the Date default) or 1900 counts as "no date given". The start then
            ' defaults to two days before today, so on day 10 the window starts on day 8.
            If _sDate.Year = 1 OrElse _sDate.Year = 1900 Then
                _sDate = DateAdd(DateInterval.Day, -2, Now.Date).Date
            End If

            If _eDate.Year = 1 OrElse _eDate.Year = 1900 Then
                _eDate = Now.Date
            End If

            modCommon.gLS.AddUserStatusFromFile()

            ' The double-underscore copies are converted for the store query. _sDate and _eDate
            ' stay as local calendar days, because the CSV file lookup and the reply's "fd"
            ' attribute use them.
            Dim __sDate As Date = _sDate
            Dim __eDate As Date = _eDate

            ' With a time zone, ConvertToZoneDate adjusts the copies in place. Without one, the
            ' dates are treated as server-local and converted to UTC.
            If Not String.IsNullOrEmpty(_timeZone) Then
                OutputCalendar.DbCommon.ConvertToZoneDate(_timeZone, __sDate, #1/1/1900#, True, True)
                OutputCalendar.DbCommon.ConvertToZoneDate(_timeZone, __eDate, #1/1/1900#, True, True)
            Else
                __sDate = __sDate.ToUniversalTime
                __eDate = __eDate.ToUniversalTime
            End If

            ' Newest records come first, and records with the same StatusDate are ordered by the
            ' higher UserStatusId.
            Dim userStatusList As List(Of UserStatus) = modCommon.gLS.GetUserStatus(_toUserId, __sDate, __eDate) _
                .OrderByDescending(Function(s) s.StatusDate).ThenByDescending(Function(s) s.UserStatusId).ToList()
            Dim sb As New StringBuilder
            If userStatusList.Count > 0 Then
                If modCommon.gIsEnabledIPRange Then
                    ' The network filter applies only when the IP-range feature is on and a
                    ' non-negative "nid" was sent. The default of -1 keeps every network.
                    If _networkID > -1 Then
                        userStatusList = userStatusList.Where(Function(data) data.NetworkID = _networkID).ToList()
                    End If
                End If

                'Convert Utc time to local time to send.
                userStatusList = userStatusList.Select(Function(s)
                                                           ' Changes the store's UserStatus objects in place,
                                                           ' turning UTC timestamps into server-local time
                                                           ' before they are formatted.
                                                           s.StatusDate = s.StatusDate.Value.ToLocalTime
                                                           Return s
                                                       End Function).ToList()
            End If

            If userStatusList Is Nothing Then
                userStatusList = New List(Of UserStatus)
            End If

            ' File records are appended after the store records, so the list is not sorted across
            ' both sources.
            userStatusList.AddRange(CSActions.GetStatusHistoryFromFiles(_toUserId, _sDate, _eDate, _networkID, False))

            If userStatusList.Count > 0 Then
                ' Moves the start date back to the earliest day actually returned. For example, if
                ' the request starts on day 10 and the earliest record is day 9 at 23:00, the
                ' reply's "fd" becomes day 9.
                Dim _minStatusDate As Date = userStatusList.Min(Function(s) s.StatusDate.Value)
                Dim _minStatusDateOnly As Date = _minStatusDate.Date
                If _sDate > _minStatusDateOnly Then
                    _sDate = _minStatusDateOnly
                End If
            End If

            ' Lower bound for the backward search: the loop stops once the window start is more
            ' than 100 days before today.
            Dim _100DaysNow As Date = DateAdd(DateInterval.Day, -100, Now.Date)
            Dim fileExists As Boolean
            ' Runs only while nothing has been found. Each pass covers the four days just before
            ' the current start: a start of day 20 gives the window day 16 to 19. The loop also
            ' stops when no CSV file exists for any day in the window, because fileExists is set
            ' ByRef by GetStatusHistoryFromFiles.
            Do While userStatusList.Count = 0
                fileExists = False
                _eDate = _sDate.AddDays(-1)
                _sDate = _eDate.AddDays(-3)

                Dim fromDate As Date = _sDate
                Dim toDate As Date = _eDate
                If Not String.IsNullOrEmpty(_timeZone) Then
                    OutputCalendar.DbCommon.ConvertToZoneDate(_timeZone, fromDate, #1/1/1900#, True, True)
                    OutputCalendar.DbCommon.ConvertToZoneDate(_timeZone, toDate, #1/1/1900#, True, True)
                Else
                    fromDate = fromDate.ToUniversalTime
                    toDate = toDate.ToUniversalTime
                End If

                ' Applies the same network rule as the first query, written as one predicate. It
                ' ignores "nid" when the IP-range feature is off or no network was given.
                Dim olderStatusList As List(Of UserStatus) = modCommon.gLS.GetUserStatus(_toUserId, fromDate, toDate) _
                .Where(Function(data) Not modCommon.gIsEnabledIPRange OrElse _networkID <= -1 OrElse data.NetworkID = _networkID) _
                .OrderByDescending(Function(s) s.StatusDate).ThenByDescending(Function(s) s.UserStatusId).ToList()
                olderStatusList.ForEach(Sub(s) s.StatusDate = s.StatusDate.Value.ToLocalTime)
                userStatusList.AddRange(olderStatusList)

                userStatusList.AddRange(CSActions.GetStatusHistoryFromFiles(_toUserId, _sDate, _eDate, _networkID, fileExists))

                If Not fileExists OrElse _100DaysNow > _sDate Then
                    Exit Do
                End If
            Loop

            Dim _statusDateTime As Date
            For Each data As UserStatus In userStatusList
                _statusDateTime = data.StatusDate.Value
                ' Each record becomes "yyyy/MM/dd^hh:mm:ss tt^status^UTC-formatted date^networkID"
                ' followed by "|". The time uses a 12-hour clock with invariant AM/PM.
                sb.AppendFormat("{0}^{1}^{2}^{3}^{4}|", _statusDateTime.ToString("yyyy/MM/dd", DateTimeFormatInfo.InvariantInfo), _
                                _statusDateTime.ToString("hh:mm:ss tt", DateTimeFormatInfo.InvariantInfo), _
                                data.Status, UTCFormatDate(_statusDateTime), data.NetworkID)
            Next

            If sb.Length > 0 Then
                ' Drops the trailing "|" so the body has no empty final record.
                sb.Remove(sb.Length - 1, 1)
            End If

            Dim msg As New BELREDOR.Packet.protocol.client.Message
            msg.Type = BELREDOR.Packet.protocol.client.MessageType.normal
            msg.SetAttribute("mt", MESSAGE_TYPE.OUTPUT_ACTIONS)
            msg.SetAttribute("cmd", OUTPUT_ACTION_COMMANDS.STATUS_HISTORY)
            ' The reply swaps the request's addresses so it returns to the requester.
            msg.From = m.To
            msg.To = m.From
            msg.Body = sb.ToString()

            If m.HasAttribute("sid") Then
                msg.SetAttribute("sid", m.GetAttribute("sid"))
            End If

            If m.HasAttribute("nid") Then
                msg.SetAttribute("nid", m.GetAttribute("nid"))
            End If

            If m.HasAttribute("fd") Then
                ' Sends the possibly widened start date rather than the original "fd" string, so
                ' the client learns how far back the data reaches.
                msg.SetAttribute("fd", _sDate.ToString("yyyy/MM/dd", DateTimeFormatInfo.InvariantInfo))
            End If

            If m.HasAttribute("td") Then
                msg.SetAttribute("td", m.GetAttribute("td"))
            End If

            If m.HasAttribute("scroll") Then
                msg.SetAttribute("scroll", m.GetAttribute("scroll"))
            End If

            user.Send(msg)

        Catch ex As Exception
            ' On any exception the error is logged and no reply is sent.
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Function

    ''' <summary>
    ''' Walks backward one day at a time from eDate down to sDate, reading the file
    ''' StatusHistory\yyyyMMdd.csv under the current directory for each day. With sDate on day 8 and
    ''' eDate on day 10, it reads the files for days 10, 9 and 8 in that order. fileExists becomes
    ''' True if any of those files exists, even when it holds no matching rows. A userID of 0 or
    ''' less keeps rows for all users.
    ''' </summary>
    Private Shared Function GetStatusHistoryFromFiles(ByVal userID As Long, ByVal sDate As Date, ByVal eDate As Date, _
                           Optional ByVal networkID As Integer = -1, Optional ByRef fileExists As Boolean = False) As List(Of UserStatus)
        Try
            Dim _userStatusList As New List(Of UserStatus)
            Dim CSVPath As String = IO.Path.Combine(Environment.CurrentDirectory, "StatusHistory")
            fileExists = False

            Do While sDate <= eDate
                Dim fileName As String = IO.Path.Combine(CSVPath, $"{eDate.ToString("yyyyMMdd", DateTimeFormatInfo.InvariantInfo)}.csv")
                If File.Exists(fileName) Then
                    fileExists = True
                    Dim userStatusData As List(Of UserStatus) = ReportActions.ReadStatusHistory(fileName, True, False)

                    If userID > 0 Then
                        userStatusData = userStatusData.Where(Function(data) data.UserID = userID).ToList()
                    End If

                    If userStatusData.Count > 0 Then
                        ' Copies each row into a new UserStatus that holds only the listed fields.
                        userStatusData = userStatusData.Select(Function(s)
                                                                   Dim userStatus As New UserStatus
                                                                   userStatus.UserID = s.UserID
                                                                   userStatus.StatusDate = s.StatusDate
                                                                   userStatus.Status = s.Status
                                                                   userStatus.NetworkID = s.NetworkID
                                                                   userStatus.NetworkName = s.NetworkName
                                                                   userStatus.UserStatusId = s.UserStatusId
                                                                   userStatus.DeviceID = s.DeviceID
                                                                   userStatus.IsMobile = s.IsMobile
                                                                   Return userStatus
                                                               End Function).ToList()

                        Call _userStatusList.AddRange(userStatusData)
                    End If
                End If
                eDate = eDate.AddDays(-1)
            Loop

            ' Uses the same network-filter rule as StatusHistoryRequest, applied once after all
            ' days are collected.
            If modCommon.gIsEnabledIPRange Then
                If networkID > -1 Then
                    _userStatusList = _userStatusList.Where(Function(data) data.NetworkID = networkID).ToList()
                End If
            End If

            Return _userStatusList
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
            ' On failure the result is empty, but fileExists keeps whatever value it had reached.
            Return New List(Of UserStatus)
        End Try
    End Function

    ''' <summary>
    ''' Holds a user object and a user id string together as one value.
    ''' </summary>
    Private Class OfflineMessage
        Public AServer As BELREDOR.OMUser.User
        Public UserID As String
        Public Sub New(u As BELREDOR.OMUser.User, uid As String)
            AServer = u
            UserID = uid
        End Sub
    End Class

    ''' <summary>
    ''' Replies with the target user's stored devices as JSON, marking the devices whose IDs appear
    ''' in the comma-separated "activedevices" attribute. The reply reuses the request message, and
    ''' the body is empty when no devices are stored.
    ''' </summary>
    Private Shared Sub SendDeviceHistory(ByVal aServer As ApplicationServer, ByVal m As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim _userID = modCommon.UserID(m.[To].Bare)
            Dim _devicesJson As String = String.Empty
            Dim _activeDevices = Split(m.GetAttribute("activedevices"), ",")
            ' Removes the client-supplied list so it is not echoed back in the reply.
            m.RemoveAttribute("activedevices")
            Dim deviceInfos = modCommon.gLS.GetDeviceInfos(_userID)
            If deviceInfos IsNot Nothing AndAlso deviceInfos.Count > 0 Then
                Dim deviceInfoClass As DeviceInfoDetails
                Dim lstDeviceInfoDetails As New List(Of DeviceInfoDetails)

                For Each deviceInfo In deviceInfos
                    ' Device info is stored as JSON. When it does not parse into
                    ' DeviceInfoDetails, the raw text is kept in Processor so the device still
                    ' appears.
                    deviceInfoClass = modCommon.ToClassObject(Of DeviceInfoDetails)(deviceInfo.DeviceInfo)
                    If deviceInfoClass Is Nothing Then
                        deviceInfoClass = New DeviceInfoDetails()
                        deviceInfoClass.Processor = deviceInfo.DeviceInfo
                    End If
                    ' A stored access key means the device has a persistent sign-in.
                    deviceInfoClass.IsKeepMeSignedIn = Not String.IsNullOrEmpty(deviceInfo.AccessKey)
                    deviceInfoClass.LastLoggedIn = modCommon.UTCFormatDate(deviceInfo.LastLoginDate)
                    ' Requires an exact string match between the stored DeviceID and an entry of
                    ' the split attribute.
                    deviceInfoClass.IsActiveNow = _activeDevices.Contains(deviceInfo.DeviceID)
                    deviceInfoClass.DeviceInfoID = deviceInfo.DeviceInfoID

                    lstDeviceInfoDetails.Add(deviceInfoClass)
                Next

                If lstDeviceInfoDetails.Count > 0 Then
                    ' Active devices come first, then devices are ordered by LastLoggedIn. That
                    ' field is the formatted date string, so the order is by string comparison.
                    lstDeviceInfoDetails = lstDeviceInfoDetails.OrderByDescending(Function(d) d.IsActiveNow).ThenByDescending(Function(d) d.LastLoggedIn).ToList()
                    _devicesJson = ToObjectToString(lstDeviceInfoDetails)
                End If
            End If

            m.Body = _devicesJson
            ' Swap exchanges From and To so the same message goes back to the requester.
            m.Swap()
            aServer.Send(m)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the milliseconds from date1 to date2, negative when date2 is earlier. The Double
    ''' result is converted to Integer, so gaps longer than about 24.8 days throw OverflowException.
    ''' </summary>
    Private Shared Function FindDateDiff(ByVal date1 As Date, ByVal date2 As Date) As Integer
        Return (date2 - date1).TotalMilliseconds
    End Function

    ''' <summary>
    ''' Looks up the application server registered under "MGR". If there is none, it writes to the
    ''' console and drops the element.
    ''' </summary>
    Public Shared Sub SendToManagerClient(ByVal ele As BELREDOR.Packet.protocol.Element)
        Try
            Dim mgr = ASCollection.GetApplicationServer("MGR")
            If mgr Is Nothing Then
                Console.WriteLine("MGR not exists!")
                Exit Sub
            End If
            mgr.Send(ele)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("SendToManagerClient", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Generates a unique alphanumeric code, mails it to the user and returns it. The caller gets
    ''' an empty string when the user has no email or the code generation or mail fails, which tells
    ''' it no code was delivered.
    ''' </summary>
    Private Shared Function SendAuthenticateCode(ByVal U As BELREDOR.CALTANIA.DTO.User) As String
        Dim authenticateCode As String = String.Empty
        Try
            If Not String.IsNullOrEmpty(U.Email) Then
                authenticateCode = LSActions.GetUniqueAlphaNumericID(True, True)
                Dim senderName As String = "Output Messenger"
                Dim subject As String = "Authentication for your Output Messenger User Account"

                ' The XML literal serves as a multi-line text template, and .Value returns its
                ' text. Placeholder {0} takes the display name and {2} takes the code.
                Dim x = <msg>Dear {0},
Please use the below authentication code to complete the login.

Code : {2}

If you didn't attempt to login, please contact your Administrator.</msg>

                ' v16.0.65 - Modified below line for sending multi factor authentication code mail.
                Dim message As String = String.Format(x.Value, U.DisplayName, senderName, authenticateCode)

                MailHelper.SendMail(modCommon.gLS, U.Email, subject, message)
            End If
        Catch ex As Exception
            authenticateCode = String.Empty
            BELREDOR.ValvaTec.Func.AppendFile(U.Email, ex)
        End Try
        Return authenticateCode
    End Function

    ''' <summary>
    ''' Sends the fixed login-attempt text with no session id and no closing instructions.
    ''' </summary>
    Private Shared Sub SendLoginAttemptNotification(ByVal aServer As ApplicationServer, ByVal userID As Long, ByVal deviceInfo As String, ByVal ip4 As String)
        Try
            SendAlertNotificationToUser(aServer, userID, "Someone is attempting to login to your account from the following device", deviceInfo, ip4, "", "")
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    Private Shared Sub SendNewDeviceLoginNotification(ByVal aServer As ApplicationServer, ByVal userID As Long, ByVal deviceInfo As String, ByVal ip4 As String, ByVal escapeSessionID As String)
        Try
            ' New-device alerts are skipped entirely when the global switch is off.
            If Not modCommon.gNewDeviceNotification Then Exit Sub

            Dim postfix As String = $"If this wasn't you, please change your password and log out of all devices immediately.{vbCrLf}{vbCrLf}To access your device details: Click your name on the Title bar above user list (or Right Click your name in the user list & Click ""View Profile"") and select Devices tab in your profile window."
            ' The session id is passed on so the notification carries it as "esid".
            SendAlertNotificationToUser(aServer, userID, "Your account has been accessed from a new device.", deviceInfo, ip4, escapeSessionID, postfix)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the alert body as the message, a blank line, the device details, the IP address and
    ''' an optional postfix, then sends it as a mail-plugin system notification. count numbers the
    ''' detail items written on the current line: an even count adds "; " before the item and a
    ''' count of 3 starts a new line. With HostName, UserName and OS all set, the body reads "host;
    ''' user", then OS on a new line. With "user@host" the count stays 0, so OS is written bare
    ''' (count 1) and Processor follows after "; " (count 2).
    ''' </summary>
    Private Shared Sub SendAlertNotificationToUser(ByVal aServer As ApplicationServer, ByVal userID As Long, ByVal alertMessage As String, ByVal deviceInfo As String, ByVal ip4 As String, Optional ByVal escapeSessionID As String = "", Optional ByVal postfix As String = "")
        Dim count As Int16
        Try
            Dim companyID = modCommon.gCOMPANYID
            Dim msg As New BELREDOR.Packet.protocol.client.Message()
            Dim str As New StringBuilder()

            With str
                .Append(alertMessage).Append(vbCrLf).Append(vbCrLf)
                If Not String.IsNullOrEmpty(deviceInfo) Then
                    Dim _deviceInfoClass = modCommon.ToClassObject(Of DeviceInfoDetails)(deviceInfo)
                    If _deviceInfoClass IsNot Nothing Then
                        If Not String.IsNullOrEmpty(_deviceInfoClass.Device) Then
                            .Append(_deviceInfoClass.Device).Append(vbCrLf)
                        End If
                        ' When both names exist they form one "user@host" line, and count is not
                        ' advanced.
                        If Not String.IsNullOrEmpty(_deviceInfoClass.UserName) AndAlso Not String.IsNullOrEmpty(_deviceInfoClass.HostName) Then
                            .AppendFormat("{0}@{1}", _deviceInfoClass.UserName, _deviceInfoClass.HostName).Append(vbCrLf)
                        Else
                            If Not String.IsNullOrEmpty(_deviceInfoClass.HostName) Then
                                count += 1
                                .Append(_deviceInfoClass.HostName)
                            End If
                            If Not String.IsNullOrEmpty(_deviceInfoClass.UserName) Then
                                count += 1
                                If count Mod 2 = 0 Then
                                    .Append("; ")
                                End If
                                .Append(_deviceInfoClass.UserName)
                            End If
                        End If
                        If Not String.IsNullOrEmpty(_deviceInfoClass.OS) Then
                            count += 1
                            If count Mod 3 = 0 Then
                                .Append(vbCrLf)
                            End If
                            If count Mod 2 = 0 Then
                                .Append("; ")
                            End If

                            .Append(_deviceInfoClass.OS)
                        End If
                        If Not String.IsNullOrEmpty(_deviceInfoClass.Processor) Then
                            count += 1
                            If count Mod 3 = 0 Then
                                .Append(vbCrLf)
                            End If
                            If count Mod 2 = 0 Then
                                .Append("; ")
                            End If

                            .Append(_deviceInfoClass.Processor)
                        End If
                    Else
                        ' Device info that is not valid JSON is shown as is.
                        .Append(deviceInfo)
                    End If
                End If
                .Append(vbCrLf)
                .Append(ip4)
                If Not String.IsNullOrEmpty(postfix) Then
                    .Append(vbCrLf).Append(vbCrLf).Append(postfix)
                End If
            End With

            With msg
                .Type = BELREDOR.Packet.protocol.client.MessageType.normal
                ' The notification is addressed to the server's own key. The user it concerns goes
                ' in "dest", along with the mail plugin's id and the company id.
                .To = New BELREDOR.Packet.Jid(aServer.Key)
                .SetAttribute("dest", userID)
                .SetAttribute("dname", "Output Messenger")
                .SetAttribute("messageid", LSActions.GetUniqueAlphaNumericID(True, True))
                .SetAttribute("mt", BELREDOR.Packet.protocol.client.MessageType.tag_system_notification)
                .SetAttribute("cmd", BELREDOR.Packet.protocol.SYSTEM_NOTIFICATIONS.PLUGIN_COMMAND)
                .SetAttribute("mail", "A")
                .SetAttribute("pluginid", modCommon.GetPluginID("OM.Mail"))
                .SetAttribute("cid", companyID)
                If Not String.IsNullOrEmpty(escapeSessionID) Then
                    .SetAttribute("esid", escapeSessionID)
                End If
                .Body = str.ToString()
            End With
            ' XmppPack wraps the message under the OTHERS message type before sending.
            aServer.Send(XmppPack(BELREDOR.ValvaTec.Commands.MESSAGE_TYPE.OTHERS, msg))
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the server's current UTC offset as a TimeSpan string, for example "05:30:00" or
    ''' "-05:00:00".
    ''' </summary>
    Private Shared Function GetCurrentOffset() As String
        Try
            Return TimeZone.CurrentTimeZone.GetUtcOffset(Date.Now).ToString()
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Function
End Class
