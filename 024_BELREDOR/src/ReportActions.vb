Imports System.ComponentModel
Imports System.IO
Imports System.Security.Policy
Imports System.Text.RegularExpressions
Imports DDay.iCal
Imports LINQtoCSV
Imports BELREDOR.FileReader
Imports BELREDOR.ValvaTec
Imports BELREDOR.CALTANIA
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.OMSockets
Imports BELREDOR.OMUser
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client

Public Class ReportActions

    ''' <summary>
    ''' Each handler catches its own exceptions and overwrites m.Body only when it succeeds. The
    ''' reply is therefore sent for every mode, including unknown ones, early permission exits and
    ''' failures, and in those cases it still carries the request body unchanged.
    ''' </summary>
    Public Shared Sub Process(ByVal u As MUser, ByVal c As BELREDOR.OMSockets.XmppConnection, ByVal m As BELREDOR.Packet.protocol.client.Message)
        Try

            Dim reportMode As String = m.GetAttribute("mode")

            Select Case reportMode

                Case "GROUPS_ROOMS"

                    GetGroupsAndRooms(u, m)

                Case "CHATSUMMARY"

                    LoadChatLogReport(u, m)

                Case "ROOMUSERSCHATSUMMARY"

                    LoadChatroomUsersLogReport(u, m)

                Case "USERWISECHATSUMMARY"

                    LoadUserWiseLogReport(Nothing, u, m)

                Case "USERDATECHATSUMMARY"

                    LoadUserDateLogReport(u, m)

                Case "DAILYREPORT"

                    LoadDailyReport(u, m, Nothing, False)

            End Select
            ' Swap runs before Send so that the request message itself, now holding the handler's
            ' body, goes back over the same connection.
            m.Swap()
            c.Send(m)

        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the department (group) names that the caller may report on, sorted by name. Callers
    ''' whose role is not "A" or "M", and unknown users, get no list, so the request body is echoed
    ''' back.
    ''' </summary>
    Private Shared Sub GetGroupsAndRooms(ByVal u As MUser, ByVal m As BELREDOR.Packet.protocol.client.Message)
        Try

            Dim currentU As DTO.User = gLS.GetUser(u.User_Id)
            If currentU Is Nothing OrElse (currentU.Role <> "A" AndAlso currentU.Role <> "M") Then
                Exit Sub
            End If

            Dim reportObj As New ReportGroupsRooms

            Dim isNoRoom = m.HasAttribute("noroom")

            Dim groups = gLS.GetGroups(gCOMPANYID)

            Dim departments As DTO.Group() = groups.OrderBy(Function(g) g.GroupName).ToArray()


            ' The comparison with True is lifted, so an unset IsManagerForAll skips this filter
            ' just as True does. Only an explicit False limits the list, either to the
            ' ";"-separated group IDs in CustomDepartments or to the caller's own group name.
            ' GetDepartmentUsers repeats this same rule.
            If currentU.IsManagerForAll <> True Then
                If Not String.IsNullOrEmpty(currentU.CustomDepartments) Then
                    Dim cDs As String() = Split(currentU.CustomDepartments, ";")
                    departments = departments.Where(Function(user) cDs.Contains(user.GroupID)).ToArray()
                Else
                    departments = departments.Where(Function(user) user.GroupName = currentU.GroupName).ToArray()
                End If
            End If

            ' Only names are returned. Other handlers receive a department by its name, which is
            ' matched against User.GroupName.
            reportObj.Departments = departments.Select(Function(d) d.GroupName).ToArray()

            m.Body = WebAPIHelper.SerializeObjectToString(reportObj)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the chat summary for one month. The summary's Type chooses the folder keys to count:
    ''' room keys for "C"/"MC", user IDs of a department for "D". Type "U" is handed off to the
    ''' user-wise report. The keys and the cached rooms or users are then passed to
    ''' LoadChatLogReportFromFiles, which does the counting and paging.
    ''' </summary>
    Private Shared Sub LoadChatLogReport(ByVal u As MUser, ByVal m As BELREDOR.Packet.protocol.client.Message)

        Try
            Dim summaryDetails As ChatSummaryDetails = ToClassObject(Of ChatSummaryDetails)(m.Body)
            Dim CacheChatRooms As BELREDOR.CALTANIA.DTO.ChatRoom()
            Dim CacheUsers As DTO.User()

            Dim cU As DTO.User = gLS.GetUser(u.User_Id)
            Dim chatsKeys As String() = New String() {}

            Select Case summaryDetails.Type
                Case "C", "MC"
                    ' "MC" and callers who may not see every room get only the rooms they belong
                    ' to. Other callers get every room of the company. Both lists are ordered by
                    ' RoomName, which is the order LoadChatLogReportFromFiles pages in.
                    If Not SeesAllRooms(cU) OrElse summaryDetails.Type = "MC" Then 'both cases same implementation. 
                        CacheChatRooms =
                            (From c In gLS.GetChatRoomsByUserID(u.User_Id) Order By c.RoomName).ToArray()
                    Else
                        CacheChatRooms =
                            (From c In gLS.GetChatRoomList(gCOMPANYID) Order By c.RoomName).ToArray()
                    End If
                    chatsKeys = (From c In CacheChatRooms Select c.RoomKey).ToArray()

                Case "D"
                    ' GetDepartmentUsers fills CacheUsers through ByRef with every company user
                    ' sorted by display name and returns string IDs in that same order. Value is
                    ' taken as the department name.
                    chatsKeys = DirectCast(GetDepartmentUsers(cU, CacheUsers, summaryDetails.Value), String())
                    ' Only the users of the departments an admin or manager looks after (those GetGroupsAndRooms lists).
                    Dim managed As String() = If(cU.Role = "A" OrElse cU.Role = "M", DirectCast(GetDepartmentUsers(cU, Nothing), String()), New String() {})
                    ' The requested department is intersected with the caller's managed users. A
                    ' caller whose role is not "A" or "M" gets an empty list here and so an empty
                    ' report.
                    chatsKeys = chatsKeys.Where(Function(k) managed.Contains(k)).ToArray()

                ' The request is sent on with its mode still "CHATSUMMARY", so
                ' LoadUserWiseLogReport reads the caller's own folder and not the one named by
                ' Value. It writes m.Body itself, hence the early exit.
                Case "U"

                    LoadUserWiseLogReport(summaryDetails, u, m)
                    Exit Sub
            End Select

            ' An empty key list would turn off the key filters in LoadChatLogReportFromFiles. The
            ' key "-1" matches no folder, so the result is an empty report rather than every
            ' folder.
            If chatsKeys.Count() = 0 Then chatsKeys = New String() {-1}

            summaryDetails.ChatLogReports = LoadChatLogReportFromFiles(chatsKeys, summaryDetails, CacheChatRooms,
                                                                           CacheUsers)

            m.Body = WebAPIHelper.SerializeObjectToString(summaryDetails)

        Catch ex As Exception
            Func.AppendFile("LoadChatLogReport", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns one row per folder under the company log folder that holds this month's file and
    ''' whose name is in chatKeys, in a stable order. When IsFullLoad is off, it stops once more
    ''' than TotalVisible rows exist and records the last folder in LastKey. Returns Nothing if the
    ''' company folder is missing or something throws.
    ''' </summary>
    Private Shared Function LoadChatLogReportFromFiles(ByVal chatKeys As String(),
                                                       ByVal summaryDetails As ChatSummaryDetails,
                                                       ByVal chatRooms As BELREDOR.CALTANIA.DTO.ChatRoom(), ByVal users As DTO.User()) _
        As List(Of ChatLogReportDetails)

        Dim sc As Long
        Dim rc As Long
        Dim fc As Long

        Try
            ' An absent or empty "LP" setting leaves logPath empty, so the company folder resolves
            ' relative to the working directory.
            Dim setting As Settings = gLS.GetSettings(gCOMPANYID, "LP")
            Dim logPath As String = String.Empty

            If setting IsNot Nothing AndAlso Not String.IsNullOrEmpty(setting.Value) Then
                logPath = setting.Value
            End If

            Dim fileName As String = String.Format("{0}.csv", summaryDetails.Month)
            Dim companyPath = Path.Combine(logPath, gCOMPANYID)
            ' With no log folder for the company, ChatLogReports ends up Nothing and IsDone is
            ' left as the client sent it.
            If (Not Directory.Exists(companyPath)) Then Return Nothing

            Dim folders = Directory.GetDirectories(companyPath)
            Dim chatCache As String

            Dim reportDetails = New List(Of ChatLogReportDetails)

            Dim isRoom = {"C", "MC"}.Contains(summaryDetails.Type)
            Dim isUser = summaryDetails.Type.Equals("U")
            Dim isdone As Boolean = True


            ' Size sort: every month file anywhere below the company folder is kept if its parent
            ' folder name is a requested key, then ordered by file length, largest first. Keys
            ' without a file drop out here.
            If summaryDetails.IsSortSize Then

                Dim dirInfo As New IO.DirectoryInfo(companyPath)
                Dim fileDetails As FileInfo() = dirInfo.GetFiles(fileName, IO.SearchOption.AllDirectories)

                If chatKeys.Count() > 0 Then
                    fileDetails =
               fileDetails.Where(Function(f) chatKeys.Contains(Path.GetFileName(Path.GetDirectoryName(f.FullName)))).ToArray
                End If

                folders =
         fileDetails.OrderByDescending(Function(f) f.Length).[Select](Function(f) Path.
                                                                    GetDirectoryName(f.FullName)).ToArray

                ' Join keeps the outer (size-ordered folders) order, so chatKeys is reordered to
                ' match the folders. The LastKey lookup below then pages through the same sequence
                ' the loop walks.
                chatKeys = folders.Join(chatKeys, Function(c) Path.GetFileName(c), Function(d) d,
                                        Function(c, d) d).ToArray()

            ElseIf isRoom Then
                ' Room mode keeps only folders named by a known room key and orders them by room
                ' name. This is the same order the caller built chatKeys in, so indexes in
                ' chatKeys line up with the folder sequence.
                folders = chatRooms.Join(folders, Function(c) c.RoomKey, Function(c) Path.GetFileName(c),
                                  Function(c, d) New With {c, d}).OrderBy(Function(a) a.c.RoomName).[Select](Function(c) c.d).ToArray
            Else
                ' Department mode keeps only folders named by a cached user's ID and orders them
                ' by display name, matching the display-name order of the IDs from
                ' GetDepartmentUsers.
                folders = users.Join(folders, Function(u) u.UserID.ToString(), Function(u) Path.GetFileName(u),
                               Function(u, d) New With {u, d}).OrderBy(Function(a) a.u.DisplayName).[Select](Function(u) u.d).ToArray()
            End If

            ' Resumes after the last key of the previous page. For example, keys {a,b,c,d} with
            ' LastKey "b" leave {c,d}. A LastKey not found in the list restarts from the first
            ' key.
            If Not String.IsNullOrEmpty(summaryDetails.LastKey) Then
                Dim lastIndex As Integer = Array.IndexOf(chatKeys, summaryDetails.LastKey)
                If lastIndex >= 0 Then
                    chatKeys = GetValuesAfterIndex(chatKeys, lastIndex)
                End If

                ' When nothing follows LastKey, the "-1" sentinel makes the folder filter below
                ' drop everything, so the page comes back empty.
                If chatKeys.Count = 0 Then

                    chatKeys = New String() {-1}
                End If
            End If

            If chatKeys.Count > 0 Then
                folders = folders.Where(Function(d) chatKeys.Contains(Path.GetFileName(d))).ToArray()
            End If

            Dim dirCount = 0

            For Each f In folders

                dirCount += 1

                Dim allFiles = Directory.GetFiles(f)
                ' A folder without this month's file adds no row and does not move LastKey.
                chatCache = allFiles.FirstOrDefault(Function(a) Path.GetFileName(a) = fileName)
                If (String.IsNullOrEmpty(chatCache)) Then Continue For

                ' The folder name is the room key or user ID, because the file sits directly
                ' inside its key folder.
                Dim roomKey As String = Path.GetFileName(Path.GetDirectoryName(chatCache))
                Dim name As String
                Dim key As Long
                If isRoom Then
                    Dim r = (From a In chatRooms Where a.RoomKey = roomKey Select a.RoomName).FirstOrDefault()

                    Dim fct As String = File.ReadAllText(chatCache)

                    ' For rooms, every newline counts as a sent message, and every ",[File: "
                    ' counts as a file. Received is always 0 because a room log has no
                    ' sent/received side.
                    sc = Regex.Matches(fct, "\n").Count
                    fc = Regex.Matches(fct, ",\[File\:\s").Count

                    reportDetails.Add(New ChatLogReportDetails() _
                                           With _
                                           {
                                               .K = roomKey,
                                               .N = r, .SC = sc, .RC = 0, .FC = fc
                                           })


                ElseIf Not isUser Then
                    ' Folder names that are not numeric, or are 0, leave key at 0 and are skipped,
                    ' as are IDs with no cached user or an empty display name.
                    Long.TryParse(roomKey, key)

                    If (key = 0) Then
                        Continue For
                    End If

                    name = (From a In users Where a.UserID = key Select a.DisplayName).FirstOrDefault

                    If (String.IsNullOrEmpty(name)) Then Continue For

                    ' The ByRef counters are reset inside GetSentReceivedCount, so values from the
                    ' previous folder do not carry over even if reading fails.
                    GetSentReceivedCount(chatCache, sc, rc, fc)
                    chatCache = String.Empty
                    reportDetails.Add(New ChatLogReportDetails() _
                                           With _
                                           {
                                               .K = key, .N = name, .SC = sc, .RC = rc, .FC = fc
                                           }
                                      )

                End If

                ' LastKey always names the last folder that was processed, and the next page
                ' resumes after it.
                summaryDetails.LastKey = roomKey

                ' The page ends once the row count exceeds TotalVisible. With TotalVisible 20, the
                ' 21st row is added and returned, LastKey is its key, and IsDone becomes False.
                ' Without IsFullLoad, reaching the end of the folders sets IsDone True.
                If Not summaryDetails.IsFullLoad AndAlso reportDetails.Count > summaryDetails.TotalVisible Then
                    isdone = False
                    Exit For
                End If
            Next

            summaryDetails.IsDone = isdone
            Return reportDetails
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Counts, per member of one chat room (Value is the room key), the lines of the room's month
    ''' log that carry the member's display name. Members who have no lines are left out. The result
    ''' stays in display-name order unless IsSortSize is set.
    ''' </summary>
    Private Shared Sub LoadChatroomUsersLogReport(ByVal u As MUser, ByVal m As BELREDOR.Packet.protocol.client.Message)
        Dim summaryDetails As ChatSummaryDetails
        Dim usersList As List(Of ChatRoomUser)
        Dim setting As Settings
        Dim logPath As String
        Dim fileName As String

        Dim filePath As String
        Dim fileContent As String
        Dim reportDetails As List(Of ChatLogReportDetails)
        Dim sc As Integer
        Dim fc As Integer
        Dim name As String
        Dim rc As Integer

        Try
            summaryDetails = ToClassObject(Of ChatSummaryDetails)(m.Body)

            ' Members are sorted by display name so the unsorted report comes out alphabetical.
            usersList = gLS.GetChatRoomUserWithDisplayname(summaryDetails.Value).OrderBy(Function(u2) u2.UserDisplayName).ToList()

            ' Only a room the chat summary lists to this user.
            If Not SeesAllRooms(gLS.GetUser(u.User_Id)) AndAlso Not usersList.Any(Function(ru) CStr(ru.UserID) = CStr(u.User_Id)) Then Exit Sub

            setting = gLS.GetSettings(gCOMPANYID, "LP")
            logPath = String.Empty

            If setting IsNot Nothing AndAlso Not String.IsNullOrEmpty(setting.Value) Then
                logPath = setting.Value
            End If

            fileName = String.Format("{0}.csv", summaryDetails.Month)
            filePath = Path.Combine(logPath, gCOMPANYID, summaryDetails.Value, fileName)

            ' Accepts the file only if its full path sits exactly one folder below the company log
            ' folder. A Value or Month containing ".." or separators resolves elsewhere and the
            ' request is ignored.
            If Not IsLogFileInCompanyFolder(Path.Combine(logPath, gCOMPANYID), filePath) Then Exit Sub

            If Not File.Exists(filePath) Then Exit Sub

            fileContent = File.ReadAllText(filePath)

            reportDetails = New List(Of ChatLogReportDetails)

            For Each user As ChatRoomUser In usersList
                name = user.UserDisplayName
                Dim escapedName As String = Regex.Escape(If(name, String.Empty))
                ' A line counts as sent when the escaped display name stands between two commas.
                ' Escaping lets names with regex characters match literally.
                sc = Regex.Matches(fileContent, "," & escapedName & ",").Count
                ' Without RegexOptions.Singleline the ".*" cannot cross a line end, so a file
                ' marker counts only when it is on the same line as the name.
                fc = Regex.Matches(fileContent, "," & escapedName & ",.*\[File\:\s").Count

                ' RC is always 0 for room members.
                If sc = 0 Then Continue For

                rc = 0

                reportDetails.Add(New ChatLogReportDetails() _
                                       With _
                                       {
                                           .N = name, .SC = sc, .RC = rc, .FC = fc, .ID = user.UserID
                                       })
            Next
            ' The sort is by sent count, largest first. Otherwise the list keeps the display-name
            ' order of usersList.
            If summaryDetails.IsSortSize Then
                reportDetails = reportDetails.OrderByDescending(Function(r) r.SC).ToList()
            End If
            summaryDetails.ChatLogReports = reportDetails

            m.Body = WebAPIHelper.SerializeObjectToString(summaryDetails)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Counts the conversations in one user's month log, one row per other user ID found. SC and RC
    ''' are the lines marked S and R for that ID, and FC is the S lines with a file marker. IsDone
    ''' is always set because the whole file is read at once, with no paging.
    ''' </summary>
    Private Shared Sub LoadUserWiseLogReport(ByVal summaryDetails As ChatSummaryDetails, ByVal u As MUser,
                                             ByVal m As BELREDOR.Packet.protocol.client.Message)

        Dim setting As Settings
        Dim logPath As String
        Dim fileName As String
        Dim filePath As String
        Dim fileContent As String
        Dim sc As Integer
        Dim fc As Integer
        Dim rc As Integer
        Dim reportDetails As List(Of ChatLogReportDetails)
        Dim users As DTO.User()
        Dim user As DTO.User
        Try
            ' A summary object is passed in when LoadChatLogReport delegates type "U". Otherwise
            ' the request body is deserialized here.
            If (summaryDetails Is Nothing) Then
                summaryDetails = ToClassObject(Of ChatSummaryDetails)(m.Body)
            End If

            setting = gLS.GetSettings(gCOMPANYID, "LP")
            logPath = String.Empty

            If setting IsNot Nothing AndAlso Not String.IsNullOrEmpty(setting.Value) Then
                logPath = setting.Value
            End If

            fileName = String.Format("{0}.csv", summaryDetails.Month)
            Dim folderID As String = u.User_Id
            ' Only the "USERWISECHATSUMMARY" mode may name another user's folder in Value, and
            ' only if CanViewUserLogs allows it. Every other caller reads their own folder.
            If (m.GetAttribute("mode") = "USERWISECHATSUMMARY") Then
                folderID = summaryDetails.Value
                If Not CanViewUserLogs(u, folderID) Then Exit Sub
            End If
            filePath = Path.Combine(logPath, gCOMPANYID, folderID, fileName)

            If Not IsLogFileInCompanyFolder(Path.Combine(logPath, gCOMPANYID), filePath) Then Exit Sub


            If Not File.Exists(filePath) Then Exit Sub

            fileContent = File.ReadAllText(filePath)

            reportDetails = New List(Of ChatLogReportDetails)

            ' Lines must start with a yyyy-MM-dd date. Because ".*" is greedy, the captured ID is
            ' the last digits-comma-marker group on the line, and each ID is listed once.
            Dim matchIDs =
                    (From mat As Match In Regex.Matches(fileContent, "^\d{4}-\d{2}-\d{2}.*,(?<id>\d*),[S|R],", RegexOptions.Multiline)
                     Select mat.Groups("id").Value).Distinct().ToArray()

            users = gLS.GetUserList(matchIDs)

            For Each uid As String In matchIDs

                user = (From u2 In users Where u2.UserID = uid).FirstOrDefault()

                If Not user Is Nothing Then

                    ' The IDs are digit runs, so they need no escaping. IDs with no user record
                    ' from GetUserList are skipped.
                    sc = Regex.Matches(fileContent, "," & uid & ",S,").Count
                    fc = Regex.Matches(fileContent, "," & uid & ",S,.*\[File\:\s").Count
                    rc = Regex.Matches(fileContent, "," & uid & ",R,").Count

                    reportDetails.Add(New ChatLogReportDetails() _
                                           With _
                                           {
                                               .K = uid, .N = user.DisplayName, .SC = sc,
                                               .RC = rc, .FC = fc, .ID = uid
                                           })

                End If

            Next

            ' IsSortSize orders rows by sent count, largest first. Otherwise they are ordered by
            ' display name.
            If summaryDetails.IsSortSize Then
                reportDetails = reportDetails.OrderByDescending(Function(r) r.SC).ToList()
            Else
                reportDetails = reportDetails.OrderBy(Function(r) r.N).ToList()
            End If


            summaryDetails.ChatLogReports = reportDetails
            summaryDetails.IsDone = True
            m.Body = WebAPIHelper.SerializeObjectToString(summaryDetails)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Splits one conversation in a month log by day. Type "U" reads the caller's own folder for
    ''' the other party in Value. Any other type reads the folder of user Value, if CanViewUserLogs
    ''' permits, for the other party in ChildValue. Each row has the date as N and that day's sent,
    ''' received and file counts.
    ''' </summary>
    Private Shared Sub LoadUserDateLogReport(ByVal u As MUser, ByVal m As BELREDOR.Packet.protocol.client.Message)
        Dim summaryDetails As ChatSummaryDetails
        Dim setting As Settings
        Dim logPath As String
        Dim fileName As String
        Dim filePath As String
        Dim fileContent As String
        Dim reportDetails As List(Of ChatLogReportDetails)

        Dim userID As String
        Dim distinctDates As List(Of String)
        Dim matchExp As String
        Dim selectedID As String

        Dim matchDKey As String


        Try
            summaryDetails = ToClassObject(Of ChatSummaryDetails)(m.Body)
            setting = gLS.GetSettings(gCOMPANYID, "LP")
            logPath = String.Empty

            If setting IsNot Nothing AndAlso Not String.IsNullOrEmpty(setting.Value) Then
                logPath = setting.Value
            End If

            fileName = String.Format("{0}.csv", summaryDetails.Month)
            matchDKey = String.Empty
            If (summaryDetails.Type = "U") Then
                userID = u.User_Id
                selectedID = summaryDetails.Value
            Else
                userID = summaryDetails.Value
                If Not CanViewUserLogs(u, userID) Then Exit Sub
                selectedID = summaryDetails.ChildValue
            End If


            ' The date is captured only from lines that start with it and mention the selected ID,
            ' so each day appears once after Distinct. An empty selected ID leaves a pattern that
            ' needs an empty field before the marker.
            matchExp = "^(?<dt>\d{4}-\d{2}-\d{2}).*," & Regex.Escape(If(selectedID, String.Empty)) & ",[S|R],"
            matchDKey = String.Format("{0},", Regex.Escape(If(selectedID, String.Empty)))

            filePath = Path.Combine(logPath, gCOMPANYID, userID, fileName)

            If Not IsLogFileInCompanyFolder(Path.Combine(logPath, gCOMPANYID), filePath) Then Exit Sub

            If (Not File.Exists(filePath)) Then Exit Sub

            fileContent = File.ReadAllText(filePath)

            reportDetails = New List(Of ChatLogReportDetails)

            distinctDates =
                (From mat As Match In Regex.Matches(fileContent, matchExp, RegexOptions.Multiline) Select mat.Groups("dt").Value) _
                    .Distinct().ToList()

            Dim total As Integer, filesCount As Integer, rCount As Integer

            For Each d As String In distinctDates
                ' Each count is a separate scan of the whole file for the date followed, on the
                ' same line, by the ID and the S or R marker. Rows keep the order in which the
                ' dates first appear unless IsSortSize is set.
                total = Regex.Matches(fileContent, d & ".*," & matchDKey & "S,").Count
                filesCount = Regex.Matches(fileContent, d & ".*," & matchDKey & "S,.*\[File\:\s").Count
                rCount = Regex.Matches(fileContent, d & ".*," & matchDKey & "R,").Count
                reportDetails.Add(New ChatLogReportDetails() _
                                           With _
                                           {
                                               .N = d, .SC = total, .RC = rCount,
                                               .FC = filesCount
                                           })

            Next
            If summaryDetails.IsSortSize Then
                reportDetails = reportDetails.OrderByDescending(Function(r) r.SC).ToList()
            End If
            summaryDetails.ChatLogReports = reportDetails

            m.Body = WebAPIHelper.SerializeObjectToString(summaryDetails)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Counts a whole log file's sent lines (",S,"), received lines (",R,") and sent lines with a
    ''' file marker. The counters are zeroed before reading, so a file that cannot be read yields
    ''' zeros rather than leftover values.
    ''' </summary>
    Private Shared Sub GetSentReceivedCount(ByVal fileName As String, ByRef sentCount As Long, ByRef receivedCount As Long,
                                            ByRef filesCount As Long)
        Try
            sentCount = 0
            receivedCount = 0
            filesCount = 0
            Dim fileData As String = File.ReadAllText(fileName)
            sentCount = Regex.Matches(fileData, ",S,").Count
            receivedCount = Regex.Matches(fileData, ",R,").Count
            filesCount = Regex.Matches(fileData, ",S,.*\[File\:\s").Count
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' True only when the file's grandparent directory is the company folder, compared without
    ''' regard to case. For example, company C:\logs\7 and file C:\logs\7\abc\X.csv give C:\logs\7,
    ''' so true. A key of ..\8 resolves to C:\logs\8\X.csv, whose grandparent is C:\logs, so false.
    ''' </summary>
    Private Shared Function IsLogFileInCompanyFolder(ByVal companyPath As String, ByVal filePath As String) As Boolean
        Dim companyFullPath As String = Path.GetFullPath(companyPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        ' GetFullPath resolves "." and ".." before the parent folders are taken, so the check
        ' applies to the real location of the file.
        Dim folderPath As String = Path.GetDirectoryName(Path.GetDirectoryName(Path.GetFullPath(filePath)))
        Return String.Equals(folderPath, companyFullPath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Whether the chat summary lists every room to this user, else only his own: an admin or manager
    ''' whose flag for all users is not cleared (unset counts as set, as in GetDepartmentUsers).
    ''' </summary>
    Private Shared Function SeesAllRooms(ByVal cU As DTO.User) As Boolean
        Return cU IsNot Nothing AndAlso (cU.Role = "A" OrElse cU.Role = "M") AndAlso Not cU.IsManagerForAll.Equals(False)
    End Function

    ''' <summary>
    ''' A user may always read their own folder. Other folders need role "A" or "M" and a target ID
    ''' among the users of the departments the caller manages, as worked out by GetDepartmentUsers
    ''' with no department given.
    ''' </summary>
    Private Shared Function CanViewUserLogs(ByVal u As MUser, ByVal targetID As String) As Boolean
        If CStr(u.User_Id) = targetID Then Return True
        Dim cU As DTO.User = gLS.GetUser(u.User_Id)
        If cU Is Nothing OrElse (cU.Role <> "A" AndAlso cU.Role <> "M") Then Return False
        ' GetDepartmentUsers returns Nothing if it fails, which denies access.
        Dim ids As String() = DirectCast(GetDepartmentUsers(cU, Nothing, String.Empty, False), String())
        Return ids IsNot Nothing AndAlso ids.Contains(targetID)
    End Function

    ''' <summary>
    ''' Returns a copy of the elements after index. For {"a","b","c"}, index 0 gives {"b","c"} and
    ''' index 2 (the last) gives an empty array.
    ''' </summary>
    Private Shared Function GetValuesAfterIndex(ByVal chatKeys As String(), ByVal index As Integer) As String()
        Try
            If index >= 0 AndAlso index < chatKeys.Length - 1 Then
                Dim newSize As Integer = chatKeys.Length - index - 1
                Dim newArray(newSize - 1) As String

                System.Array.Copy(chatKeys, index + 1, newArray, 0, newSize)

                Return newArray
            Else
                Return New String() {}
            End If
        Catch ex2 As Exception
            Func.AppendFile(ex2)
        End Try
    End Function

    ''' <summary>
    ''' Builds the per-user, per-day status report between StartDate and EndDate. Newer days come
    ''' from gLS history and older days from the daily StatusHistory files. The scroll limit pages
    ''' the report, and LastEndDate records the next day still to be read from files. When users is
    ''' given it overrides every other way of choosing users.
    ''' </summary>
    Public Shared Sub LoadDailyReport(ByVal u As MUser, ByVal m As BELREDOR.Packet.protocol.client.Message, ByVal Optional users As Long() = Nothing,
                                      Optional ByVal needLoginNameOnly As Boolean = False)
        Dim ucu As DTO.User

        Dim dsd As DailySummaryDetails
        Dim sDate As Date
        Dim eDate As Date
        Dim StatusHistory As List(Of UserStatus)
        Dim userIDs As Long()
        Try

            If u IsNot Nothing Then ucu = gLS.GetUser(u.User_Id)
            Dim folderPath = Path.Combine(Environment.CurrentDirectory, "StatusHistory")

            dsd = ToClassObject(Of DailySummaryDetails)(m.Body)

            userIDs = {}

            Dim clientTimeZone = m.GetAttribute("tz")

            sDate = ToDateTime(dsd.StartDate)
            eDate = ToDateTime(dsd.EndDate)
            Dim sDate2 As Date = sDate
            Dim eDate2 As Date = eDate

            ' Only the copies used for the gLS query are converted to the client time zone. sDate
            ' and eDate stay as sent, because they drive the comparisons and the file walk, whose
            ' files are named by day.
            If Not String.IsNullOrEmpty(clientTimeZone) Then
                OutputCalendar.DbCommon.ConvertToZoneDate(clientTimeZone, sDate2, Nothing, True, True)
                OutputCalendar.DbCommon.ConvertToZoneDate(clientTimeZone, eDate2, Nothing, True, True)
            End If

            gLS.AddUserStatusFromFile()

            dsd.IsMaxUsers = gIsMaxUsers

            ' The user list is chosen by priority: the explicit users argument, then a single
            ' UserID, then the caller's department users as Long IDs. A Department named in the
            ' request replaces the caller's managed departments.
            If users IsNot Nothing Then
                userIDs = users
            ElseIf dsd.UserID > 0 Then
                userIDs = {dsd.UserID}
            ElseIf ucu IsNot Nothing Then
                userIDs = GetDepartmentUsers(ucu, Nothing, dsd.Department, True)
            End If
            ' "-1" matches no user, so an empty selection yields an empty report rather than
            ' everyone.
            If (userIDs.Count = 0) Then userIDs = New Long() {-1}

            ' Scroll requests skip gLS and continue the file walk from the LastEndDate returned by
            ' the previous response.
            If dsd.IsScrollLoad Then

                eDate = ToDateTime(dsd.LastEndDate)
                LoadStatusHistoryFromFiles(m, dsd, StatusHistory, userIDs, sDate, eDate, clientTimeZone, needLoginNameOnly)

            Else
                ' ConvertStatusDateOnly also drops entries whose IsMobile is not False.
                StatusHistory =
                    gLS.GetUserStatusHistory(userIDs, String.Empty, sDate2, eDate2)

                'Adding dateonly field for scroll loadmore
                StatusHistory = ConvertStatusDateOnly(StatusHistory)

                If StatusHistory.Count > 0 Then
                    Dim d = CDate(StatusHistory.Min(Function(s) s.StatusDate)).Date
                    ' If gLS already holds entries on or before the start date, it covers the
                    ' whole range and no files are read.
                    If d <= sDate Then
                        dsd.IsDone = True
                    End If
                    If Not dsd.IsDone Then
                        ' Otherwise the file walk stops the day before gLS's earliest entry. For
                        ' example, a range of day 1 to day 10 with the earliest entry on day 6
                        ' reads files for days 5 back to 1. With no gLS entries, the files cover
                        ' the whole range.
                        If sDate < d AndAlso eDate > d Then
                            eDate = d.AddDays(-1)
                        End If
                    End If
                End If
                ' The client sends this back as LastEndDate on the next scroll request.
                dsd.LastEndDate = ToStringDateTime(eDate)

                ' When the gLS entries alone exceed the scroll limit, the page is reported without
                ' reading files and IsDone stays False.
                If (Not dsd.IsDone AndAlso Not IsReachedScrollLimit(dsd, StatusHistory)) Then
                    LoadStatusHistoryFromFiles(m, dsd, StatusHistory, userIDs, sDate, eDate, clientTimeZone, needLoginNameOnly)
                Else
                    MakeStatusHistoryReport(m, dsd, StatusHistory, clientTimeZone, needLoginNameOnly)

                End If
            End If


        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Walks the daily files from eDate back to sDate, newest first, adding each day's entries for
    ''' the selected users to the history. After each day, LastEndDate names the next unread day.
    ''' Without IsFullLoad it reports and stops as soon as the scroll limit is passed. Otherwise it
    ''' sets IsDone and reports once the walk ends.
    ''' </summary>
    Private Shared Sub LoadStatusHistoryFromFiles(ByVal m As BELREDOR.Packet.protocol.client.Message, ByVal summaryDetails As DailySummaryDetails,
                                                  ByVal statusHistories As List(Of UserStatus),
                                                  ByVal userIDs As Long(), ByVal sDate As Date, ByVal eDate As Date,
                                                  ByVal Optional clientTimeZone As String = "",
                                                  ByVal Optional needLoginNameOnly As Boolean = False)
        Dim fileName As String
        Dim statusWithUsers As List(Of UserStatus)
        Dim users As DTO.User()

        Try

            ' A scroll request arrives with no list, so a new one is made here. It is passed on to
            ' MakeStatusHistoryReport directly because the parameter is ByVal.
            If statusHistories Is Nothing Then
                statusHistories = New List(Of UserStatus)
            End If


            Dim folderPath = Path.Combine(Environment.CurrentDirectory, "StatusHistory")

            Dim currentDate As Date = eDate

            users = gLS.GetUserList(gCOMPANYID)

            While (sDate <= currentDate)


                ' Each day has its own file named yyyyMMdd.csv. Days without a file are skipped,
                ' but they still move LastEndDate.
                fileName = Path.Combine(folderPath, String.Format("{0}.csv", currentDate.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture)))

                If File.Exists(fileName) Then
                    statusWithUsers = ReadStatusHistory(fileName, False, True)

                    If summaryDetails.UserID > 0 Then
                        'Apply filter only one user
                        statusWithUsers = statusWithUsers.Where(Function(s) s.UserID = summaryDetails.UserID).ToList
                    End If

                    If statusWithUsers.Count > 0 Then

                        ' Entries whose user is not a known company user, or not in userIDs, are
                        ' dropped. The rest are rebuilt with display and login names taken from
                        ' the user record.
                        statusWithUsers =
                            statusWithUsers.Join(users, Function(s) s.UserID, Function(u) u.UserID, Function(s, u) New With {
                                                                                                       s,
                                                                                                       u
                                                                                                   }) _
                           .Where(Function(a) userIDs.Contains(
                               a.u.UserID)).[Select] _
                           (Function(a) New UserStatus() _
                                         With
                                         {
                                             .UserID = a.s.UserID,
                                             .StatusDate = a.s.StatusDate,
                                             .DisplayName = a.u.DisplayName,
                                             .LoginName = a.u.LoginName,
                                             .Status = a.s.Status,
                                             .NetworkID = a.s.NetworkID,
                                             .NetworkName = a.s.NetworkName,
                                             .UserStatusId = a.s.UserStatusId,
                                          .DeviceID = a.s.DeviceID,
                                          .IsMobile = a.s.IsMobile
                                         }).ToList()

                        statusWithUsers = ConvertStatusDateOnly(statusWithUsers)
                        statusHistories.AddRange(statusWithUsers)
                    End If
                End If
                ' LastEndDate is set to the day before the one just read, so a later scroll
                ' request starts at the first unread day.
                currentDate = currentDate.AddDays(-1)
                summaryDetails.LastEndDate = ToStringDateTime(currentDate)
                ' The limit is checked after every day, so a page always ends on a whole day.
                If (Not summaryDetails.IsFullLoad AndAlso IsReachedScrollLimit(summaryDetails, statusHistories)) Then
                    MakeStatusHistoryReport(m, summaryDetails, statusHistories, clientTimeZone, needLoginNameOnly)
                    Exit Sub
                End If

            End While


            ' IsDone is reached only when the walk goes past sDate or IsFullLoad is set.
            summaryDetails.IsDone = True

            MakeStatusHistoryReport(m, summaryDetails, statusHistories, clientTimeZone, needLoginNameOnly)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns status entries into one DailyReportDetails per user per client-zone day. DT is the
    ''' earliest entry's time. LT is the earliest Online time. OT is the latest entry's time if that
    ''' entry is not Online. WD adds up minutes spent Online, Busy or Meeting, and BD adds up
    ''' minutes in any other status. All are sent in UTC form and minutes as HH:mm.
    ''' </summary>
    Private Shared Sub MakeStatusHistoryReport(ByVal m As BELREDOR.Packet.protocol.client.Message, ByVal summaryDetails As DailySummaryDetails,
                                               ByVal statusHistories As List(Of UserStatus),
                                               ByVal Optional clientTimeZone As String = "",
                                               ByVal Optional needLoginNameOnly As Boolean = False)
        Dim prevDate As Date
        Dim date1 As Date
        Dim date2 As Date
        Dim dateOnly As Date
        Dim prevUser As String
        Dim history As UserStatus
        Dim loginName As String
        Dim prevClientDate As Date
        Dim duration As Long
        Dim onlineTime As Date
        Dim offlineTime As Date
        Dim weeklyDuration As Long
        Dim breakingTime As Long
        Dim networkTitle As String
        Dim reportDetails As List(Of DailyReportDetails)
        Dim dailyReportRecord As DailyReportDetails
        Try

            ' Entries are sorted newest day first, then by display name, then newest time first,
            ' with UserStatusId as the last tiebreak. Each user-day is therefore walked from its
            ' latest change back to its earliest.
            statusHistories = statusHistories.OrderByDescending(Function(s) s.StatusDateOnly).ThenBy(
                Function(s) s.DisplayName) _
                .ThenByDescending(Function(s) s.StatusDate).ThenByDescending(Function(s) s.UserStatusId).ToList()

            networkTitle = String.Empty
            reportDetails = New List(Of DailyReportDetails)
            Dim statusCount As Integer = statusHistories.Count()

            prevUser = String.Empty
            loginName = String.Empty
            onlineTime = #1/1/1900#
            offlineTime = #1/1/1900#
            weeklyDuration = 0
            breakingTime = 0

            ' Example for one user on one day, newest first: 17:30 (not Online) sets OT. 12:30
            ' Online adds 300 to WD and sets LT. 12:00 (another status) adds 30 to BD. 09:00
            ' Online adds 180 to WD and sets LT to 09:00. The result is WD "08:00", BD "00:30" and
            ' DT 09:00.
            For index As Integer = 0 To statusCount - 1
                history = statusHistories(index)
                ' Seconds are dropped so durations come out in whole minutes, and the day is
                ' judged in the client's time zone.
                date1 = ConvertToWithoutSeconds(history.StatusDate)
                dateOnly = ToClientUniversalTime(date1.ToUniversalTime(), clientTimeZone, False).Date

                If index > 0 Then
                    date2 = ConvertToWithoutSeconds(statusHistories(index - 1).StatusDate)
                End If


                ' A default Date has year 1, so nothing is emitted before the first entry. After
                ' that, a change of client day or of display name closes the previous user-day.
                If (prevClientDate.Year > 1900 AndAlso (prevClientDate <> dateOnly OrElse prevUser <> history.DisplayName)) Then

                    networkTitle = String.Empty
                    If (prevClientDate <> dateOnly) Then
                        networkTitle = dateOnly
                    End If

                    dailyReportRecord = New DailyReportDetails
                    dailyReportRecord.DT = UTCFormatDate3(prevDate.ToUniversalTime)
                    If needLoginNameOnly Then
                        dailyReportRecord.LN = loginName
                    Else
                        dailyReportRecord.UN = prevUser
                    End If

                    ' The 1900 sentinel has a time of 00:00, so a real online or offline time
                    ' exactly at midnight is also left out.
                    If onlineTime.Hour > 0 OrElse onlineTime.Minute > 0 Then

                        dailyReportRecord.LT = UTCFormatDate3(onlineTime.ToUniversalTime)

                    End If


                    If offlineTime.Hour > 0 OrElse offlineTime.Minute > 0 Then
                        dailyReportRecord.OT = UTCFormatDate3(offlineTime.ToUniversalTime)
                    End If


                    If weeklyDuration > 0 Then
                        dailyReportRecord.WD = ToMinuteString(weeklyDuration)
                    End If
                    If breakingTime > 0 Then
                        dailyReportRecord.BD = ToMinuteString(breakingTime)
                    End If


                    reportDetails.Add(dailyReportRecord)
                    ' Clearing prevUser makes the new group's first entry take the path below that
                    ' sets LT or OT, rather than a duration.
                    prevUser = String.Empty

                    'New datails source will start
                    loginName = String.Empty
                    onlineTime = #1/1/1900#
                    offlineTime = #1/1/1900#
                    weeklyDuration = 0
                    breakingTime = 0
                End If

                If Not String.IsNullOrEmpty(prevUser) Then
                    ' The span from this status to the next-newer change (date2) is charged to
                    ' this entry's status. date2 is newer, so DateDiff returns a positive number
                    ' of minutes.
                    If dateOnly = ToClientUniversalTime(date2.ToUniversalTime, clientTimeZone, False).Date Then
                        duration = DateDiff(DateInterval.Minute, date1, date2)

                        Select Case history.Status
                            Case "Online", "Busy", "Meeting"
                                weeklyDuration += duration
                                If history.Status = "Online" Then
                                    onlineTime = date1
                                End If
                            Case Else
                                breakingTime += duration
                        End Select
                        GoTo NextStep
                    End If
                End If

                ' This is the newest entry of a user-day. A non-Online status here becomes OT.
                If (history.Status = "Online") Then
                    onlineTime = date1
                Else
                    offlineTime = date1
                End If

NextStep:
                prevDate = date1
                prevClientDate = dateOnly
                prevUser = history.DisplayName
                loginName = history.LoginName
            Next

            ' The last group has no following entry to trigger the emit above, so it is written
            ' here.
            If Not String.IsNullOrEmpty(prevUser) Then

                dailyReportRecord = New DailyReportDetails
                dailyReportRecord.DT = UTCFormatDate3(prevDate.ToUniversalTime)
                If needLoginNameOnly Then
                    dailyReportRecord.LN = loginName
                Else
                    dailyReportRecord.UN = prevUser
                End If


                If onlineTime.Hour > 0 OrElse onlineTime.Minute > 0 Then

                    dailyReportRecord.LT = UTCFormatDate3(onlineTime.ToUniversalTime)

                End If
                If offlineTime.Hour > 0 OrElse offlineTime.Minute > 0 Then
                    dailyReportRecord.OT = UTCFormatDate3(offlineTime.ToUniversalTime)
                End If

                If weeklyDuration > 0 Then
                    dailyReportRecord.WD = ToMinuteString(weeklyDuration)
                End If
                If breakingTime > 0 Then
                    dailyReportRecord.BD = ToMinuteString(breakingTime)
                End If


                reportDetails.Add(dailyReportRecord)
            End If

            summaryDetails.DailyReports = reportDetails

            m.Body = WebAPIHelper.SerializeObjectToString(summaryDetails)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Parses a status CSV into UserStatus entries. The fields are user ID, date, display name and
    ''' status; network name when needNetwork is set; mobile flag (field 6) and login name (field 7)
    ''' when present. Returns Nothing if the file is missing or reading fails.
    ''' </summary>
    Public Shared Function ReadStatusHistory(ByVal sPath As String, Optional needNetwork As Boolean = False,
                                             Optional needReverse As Boolean = True) As List(Of UserStatus)
        Try
            If Not File.Exists(sPath) Then
                Return Nothing
            End If
            Dim rlr As New ReverseLineReader(sPath)
            Dim configs = New List(Of UserStatus)
            Dim ss As String()
            Dim length As Int16
            Dim status As UserStatus
            Dim ipr As IPRange()
            Dim uname As String
            Dim foundIP As IPRange

            If (needNetwork) Then
                ipr = gLS.GetIPRangeList(gCOMPANYID)
            End If

            For Each sLine As String In rlr
                If Not String.IsNullOrEmpty(sLine) Then
                    ' Split on plain commas, with no handling of quotes. CsvLog.ReadReplaceData is
                    ' applied to each field that is read.
                    ss = sLine.Split(","c)
                    length = ss.Length

                    Try
                        uname = CsvLog.ReadReplaceData(ss(0))
                        ' A header row, whose first field is "ID", is skipped.
                        If uname = "ID" Then
                            Continue For
                        End If

                        status = New UserStatus

                        status.UserID = uname
                        status.StatusDate = ConvertDateString(CsvLog.ReadReplaceData(ss(1)))
                        status.DisplayName = CsvLog.ReadReplaceData(ss(2))
                        status.Status = CsvLog.ReadReplaceData(ss(3))
                        If needNetwork Then
                            status.NetworkName = CsvLog.ReadReplaceData(ss(4))
                            foundIP = (From ip In ipr Where ip.Name = status.NetworkName).FirstOrDefault
                            If foundIP IsNot Nothing Then
                                status.NetworkID = foundIP.NetworkID
                            End If
                        End If

                        ' Older lines may lack the mobile and login fields. A line with too few
                        ' fields or a bad date throws, and the inner Catch drops just that line.
                        If (length > 6) Then
                            status.IsMobile = Func.CBitToBoolean(CsvLog.ReadReplaceData(ss(6)))
                            If (length > 7) Then
                                status.LoginName = CsvLog.ReadReplaceData(ss(7))
                            End If
                        End If


                        configs.Add(status)
                    Catch ex As Exception
                    End Try
                End If
            Next

            ' The list is reversed from the order the reader yields, and UserStatusId is set to
            ' the new position. It is the final sort key in MakeStatusHistoryReport. With a single
            ' entry, UserStatusId is left unset.
            If (needReverse AndAlso configs.Count > 1) Then
                configs.Reverse()
                configs = configs.Select(Function(s, index)
                                             s.UserStatusId = index
                                             Return s
                                         End Function).ToList()
            End If
            Return configs
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Keeps only entries whose IsMobile is False (Nothing and True are dropped), sets
    ''' StatusDateOnly to the server-local date part of StatusDate, and returns the same objects.
    ''' Returns Nothing if an entry has no StatusDate.
    ''' </summary>
    Private Shared Function ConvertStatusDateOnly(ByVal statusHistories As List(Of UserStatus)) As List(Of UserStatus)
        Try
            Return (From s In statusHistories Where If(s.IsMobile Is Nothing, False, Not s.IsMobile)) _
                   .Select(Function(s)
                               s.StatusDateOnly = s.StatusDate.Value.Date
                               Return s
                           End Function).ToList()
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function

    Private Shared Function IsReachedScrollLimit(ByVal summaryDetails As DailySummaryDetails,
                                                 ByVal statusHistories As List(Of UserStatus)) As Boolean
        Try
            Dim scrollLimit As Integer = summaryDetails.ScrollLimit
            ' Counts distinct day-and-user pairs, meaning report rows. With ScrollLimit 10, the
            ' 11th pair returns True. It returns False if counting fails.
            Return (From s In statusHistories Select CStr(s.StatusDateOnly) & "_" & s.UserID).Distinct.Count() >
                   scrollLimit
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function


    ''' <summary>
    ''' Returns the IDs of the company users in the given department name or, if none is given, in
    ''' the departments adminU manages (same rule as GetGroupsAndRooms). The result is Long() when
    ''' needUIDInt is set, otherwise String(). It does not check roles. It returns Nothing on
    ''' failure, and callers cast the result.
    ''' </summary>
    Public Shared Function GetDepartmentUsers(ByVal adminU As DTO.User, ByRef users As DTO.User(), _
                                              Optional ByVal department As String = "", _
                                              Optional ByVal needUIDInt As Boolean = False)
        Try
            Dim departments As String()
            ' The caller's array is replaced with every company user sorted by display name, so
            ' the returned IDs follow display-name order.
            users = gLS.GetUserList(gCOMPANYID).OrderBy(Function(u2) u2.DisplayName).ToArray
            If Not String.IsNullOrEmpty(department) Then
                departments = {department}
            Else

                Dim groups = gLS.GetGroups(gCOMPANYID)
                Dim syncDepDetails As DTO.Group() = groups.OrderBy(Function(g) g.GroupName).ToArray()

                If adminU.IsManagerForAll <> True Then
                    If Not String.IsNullOrEmpty(adminU.CustomDepartments) Then
                        Dim cDs As String() = Split(adminU.CustomDepartments, ";")
                        syncDepDetails = syncDepDetails.Where(Function(user) cDs.Contains(user.GroupID)).ToArray()
                    Else
                        syncDepDetails = syncDepDetails.Where(Function(user) user.GroupName = adminU.GroupName).ToArray()
                    End If
                End If

                departments = syncDepDetails.Select(Function(g) g.GroupName).ToArray()


            End If
            ' Departments are matched by group name, not group ID.
            Dim userIDs As Long() = users.Where(Function(u) departments.Contains(u.GroupName)).Select(Function(u) u.UserID).ToArray()

            If (needUIDInt) Then
                Return userIDs
            Else
                Return userIDs.Select(Function(id) id.ToString).ToArray()
            End If

        Catch ex As Exception
            Func.AppendFile(ex)

        End Try
    End Function

    ''' <summary>
    ''' Truncates to the whole minute, dropping seconds and fractions. A Nothing input throws, is
    ''' swallowed, and returns the default Date (year 1).
    ''' </summary>
    Private Shared Function ConvertToWithoutSeconds(ByVal dt As Date?) As Date
        Try
            With dt.Value
                ConvertToWithoutSeconds = New Date(.Year, .Month, .Day, .Hour, .Minute, 0)
            End With
        Catch ex As Exception
        End Try
    End Function


    Private Shared Function ToHourMinuteString(ByVal dt As Date) As String
        Try
            ToHourMinuteString = dt.ToString("hh:mm tt")
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function

    ''' <summary>
    ''' Formats a total of minutes as hours:minutes with at least two digits each. 485 gives "08:05"
    ''' and 6000 gives "100:00". Totals that overflow Int16 hours throw, are logged, and return
    ''' Nothing.
    ''' </summary>
    Private Shared Function ToMinuteString(ByVal totMinutes) As String
        Try
            Dim h As Int16 = totMinutes \ 60
            Dim m As Int16 = totMinutes Mod 60

            ToMinuteString = $"{ h.ToString("00")}:{ m.ToString("00")}"
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function

    ''' <summary>
    ''' LastEndDate is stored in the invariant yyyy/MM/dd form and read back through ToDateTime on
    ''' the next scroll request.
    ''' </summary>
    Private Shared Function ToStringDateTime(ByVal dt As Date) As String
        Try
            ToStringDateTime = dt.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function


End Class
