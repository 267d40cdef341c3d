' Lets script in the hosted leave-admin web page call into the plugin, and pushes results back
' into that page. Script passes plain or delimited strings. Methods parse them and then do one of
' three things: forward to the LeaveManagement instance given to the constructor, save through
' LeaveActions, or return a "||"-joined string. Results reach the page either as return values or
' through webLeave.Document.InvokeScript calls to named page functions. Most members catch and log
' every exception through Func.LogData, so script receives Nothing or sees no change rather than
' an error. The date-range methods share one result layout, so the page can treat ChangeDate,
' DoUpDate and DoDownDate answers alike.
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports BELREDOR
Imports BELREDOR.Leave
Imports BELREDOR.Common
Imports BELREDOR.OMDB
Imports BELREDOR.Leave.Common
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet
Imports BELREDOR.Plugin
Imports BELREDOR.User

''' <summary>
''' ComVisible exposes the public members to the page's script; the permission set demands full
''' trust from callers.
''' </summary>
<PermissionSet(SecurityAction.Demand, Name := "FullTrust"),
 ComVisible(True)>
Public NotInheritable Class LeaveScriptHelper

    ''' <summary>
    ''' Supplies the webLeave browser and the load, report and close operations; stays Nothing when
    ''' the parameterless constructor is used, so every member that touches it then throws and only
    ''' logs.
    ''' </summary>
    Private _leaveManagement As LeaveManagement

    Public Sub New(ByVal lManagement As LeaveManagement)
        Me._LeaveManagement = lManagement
    End Sub
    ''' <summary>
    ''' Leaves _leaveManagement unset; only the members that never use it, such as the date
    ''' formatters and the LeaveActions saves, work on an instance built this way.
    ''' </summary>
    Public Sub New()
    End Sub

#Region "Dates Converter"
    ''' <summary>
    ''' A time of "false" in any letter case selects the date-only format; anything else, including
    ''' Nothing (turned into an empty string first), selects the full date format. If the lookup
    ''' throws, the function returns Nothing.
    ''' </summary>
    Public Function GetSystemDateFormat(ByVal time As String) As String
        Try
            If time Is Nothing Then time = String.Empty
            If time.ToLower() = "false" Then
                Return BELREDOR.Plugin.TaskActions.SystemDateFormatToRome()
            Else
                Return BELREDOR.Plugin.TaskActions.SystemFullDateFormatToRome()
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns Nothing when the format lookup throws, because the Catch falls through without a
    ''' Return.
    ''' </summary>
    Public Function GetSystemTimeFormat() As String
        Try
            Return BELREDOR.Plugin.TaskActions.SystemFullTimeFormatToRome()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function
    Public Function GetCurrentDate() As String
        Return BELREDOR.Plugin.TaskActions.DisplayRomeDateOnlyFormat(Now)
    End Function

    ''' <summary>
    ''' everyYear "1" is passed on as True; any other value is False. A Nothing everyYear throws on
    ''' Equals, so dateTxt stays Nothing and that is returned.
    ''' </summary>
    Public Function GetCurrentDateDisplay(ByVal everyYear As String) As String
        Dim dateTxt As String
        Try
            dateTxt = ConvertDateToDisplay(Now, everyYear.Equals("1"))
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
        Return dateTxt
    End Function

    ''' <summary>
    ''' dt is parsed with the current culture info before formatting; an unparsable dt or a Nothing
    ''' everyYear ends in the Catch and the result is Nothing.
    ''' </summary>
    Public Function GetDateDisplay(ByVal dt As String, ByVal everyYear As String) As String
        Dim dateTxt As String
        Try
            dateTxt = ConvertDateToDisplay(ConvertDateString(GetCultureInfo, dt), everyYear.Equals("1"))
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
        Return dateTxt
    End Function

#End Region

#Region "Common Events - Invoke from Script"

    ''' <summary>
    ''' leaveTypes holds "id||name||color" entries joined by ";". An entry with fewer than three
    ''' fields, including the empty entry left by a trailing ";", throws at its index, so nothing is
    ''' saved.
    ''' </summary>
    Public Sub SaveLeaveTypes(ByVal leaveTypes As String)
        Try
            Dim leData() = Split(leaveTypes, ";")
            Dim leList As New List(Of LeaveTypeArgs)
            Dim leTypes() As String
            Dim leTempData As LeaveTypeArgs
            For Each le As String In leData
                leTypes = Split(le, "||")
                leTempData = New LeaveTypeArgs
                ' An id that does not parse is written back as 0 rather than stopping the loop.
                Long.TryParse(leTypes(0), leTempData.Id)
                leTempData.Name = leTypes(1)
                leTempData.Color = leTypes(2)
                leList.Add(leTempData)
            Next
            ' Passes both the typed list and its string form to the save.
            LeaveActions.SaveLeaveTypes(leList, ToObjectToString(leList))
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' holidays is "date||name||everyYear" entries joined by ";", with everyYear "1" for a yearly
    ''' holiday. nonWorkingDays is a comma list. Any non-empty holiday entry with fewer than three fields
    ''' throws, and nothing is saved.
    ''' </summary>
    Public Sub SaveCalendarSettings(ByVal startTime As String, ByVal nonWorkingDays As String, ByVal holidays As String)
        Try
            Dim cltSettings As New CalendarSettings
            cltSettings.OfficeStartTime = startTime
            ' Day names or numbers are kept as the raw strings between commas, with no trimming.
            cltSettings.NonWorkingDays() = Split(nonWorkingDays, ",")
            Dim Arr() = Split(holidays, ";")
            For Each ar As String In Arr
                If String.IsNullOrEmpty(ar) Then Continue For
                Dim Arr1() As String = Split(ar, "||")
                Dim hlday As New HolidaysArgs
                Dim dt As Date = ConvertDateString(GetCultureInfo, Arr1(0))
                ' The invariant "yyyy-MM-dd" text makes string order match date order, which the
                ' sort below relies on.
                hlday.HolidayDate = dt.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                hlday.Name = Arr1(1)
                hlday.IsEveryYear = Arr1(2).Equals("1")
                If hlday.IsEveryYear Then
                    ' A yearly holiday keeps its month and day but takes the current year. A 29
                    ' February entry throws here in a non-leap year, and the whole save is
                    ' skipped.
                    hlday.HolidayDate = New DateTime(Now.Year, dt.Month, dt.Day).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                End If
                cltSettings.Holidays.Add(hlday)
            Next
            If cltSettings.Holidays.Count > 0 Then
                ' Sorting the ISO strings puts holidays in calendar order; for example
                ' "2024-01-05" sorts before "2024-11-01".
                cltSettings.Holidays = (From h As HolidaysArgs In cltSettings.Holidays Order By h.HolidayDate).ToList()
            End If
            LeaveActions.SaveCalendarSettings(cltSettings, ToObjectToString(cltSettings))
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Like the other thin forwards below, this only asks the management object to redraw part of
    ''' the page; any failure is logged and script sees nothing.
    ''' </summary>
    Public Sub EditLeaveTypes()
        Try
            _LeaveManagement.LoadEditLeaveTypes()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub EditCalendar()
        Try
            _LeaveManagement.LoadEditCalendarSettings()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub AddNewHoliDayRow()
        Try
            _LeaveManagement.AddEmptyHoliDayRow()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub AddNewLeaveTypeRow()
        Try
            _LeaveManagement.AddEmptyLeaveTypeEditHtml()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub


    Public Sub EditApprover(ByVal approverID As Long)
        Try
            _LeaveManagement.EditApprover(approverID)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Single quotes are escaped so the name can sit inside a quoted script string; Nothing is
    ''' returned on failure.
    ''' </summary>
    Public Function GetCurrentUserName() As String
        Try
            Return EscapeSingleQuotes(GetCurrentUser.Name)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The page list is cleared before any check, so an empty search also empties it. "me" is
    ''' replaced by the current user's name. Matching is a case-insensitive prefix match on the
    ''' name. Results are ordered by name, and at most ten are sent.
    ''' </summary>
    Public Sub SearchApproverUser(ByVal searchVal As String, ByVal excludeUsers As String)
        Try
            _LeaveManagement.webLeave.Document.InvokeScript("clearapproveruserlist", New String() {})
            If String.IsNullOrEmpty(searchVal) Then Exit Sub
            searchVal = searchVal.ToLower
            Dim listUsers As List(Of UserInfo) = GetUserList()
            If searchVal = "me" Then
                searchVal = GetCurrentUser.Name.ToLower
            End If
            Dim arrUser() As UserInfo = (From u As UserInfo In listUsers
                                         Where u.Name.ToLower().StartsWith(searchVal)
                                         Order By u.Name
                                         Select u).Take(10).ToArray

            If arrUser IsNot Nothing AndAlso arrUser.Count > 0 Then
                For Each usr As UserInfo In arrUser
                    ' Each match is sent as escaped name, user id, absolute photo path and an
                    ' empty type marker.
                    _LeaveManagement.webLeave.Document.InvokeScript("addapproversearchusertolist", New String() {EscapeSingleQuotes(usr.Name), usr.UserId, ToAbsolutePath(GetUserPhotoPath(usr, "")), ""})
                Next
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A search for users and groups to add as followers. Here excludeUsers is a comma list where
    ''' users appear as "id||" and groups as "name||D". For example, "12||,Sales||D" excludes user
    ''' 12 and the Sales group. The whole value "-1" stops before the list is even cleared. suffix
    ''' is passed back so the page can tell which of its lists is being filled.
    ''' </summary>
    Public Sub SearchFollowerUser(ByVal searchVal As String, ByVal excludeUsers As String, ByVal suffix As String)
        Try
            If excludeUsers = "-1" Then Exit Sub
            _LeaveManagement.webLeave.Document.InvokeScript("clearfolloweruserlist", New String() {suffix})
            If String.IsNullOrEmpty(searchVal) Then Exit Sub
            searchVal = searchVal.Trim.ToLower
            If String.IsNullOrEmpty(searchVal) Then Exit Sub
            Dim ids() As String = excludeUsers.Split(","c)
            Dim idsAfterFilter() As String = (From id As String In ids).ToArray
            ' A user entry whose part before "|" is not numeric makes CLng throw. The list then
            ' stays cleared and nothing is added.
            Dim excludeIDs() As Long = (From Id As String In idsAfterFilter Where Id.EndsWith("||") Select CLng(Id.Split("|"c)(0))).ToArray()
            Dim excludeGroups() As String = (From Id As String In idsAfterFilter Where Id.EndsWith("||D") Select Id.Split("|"c)(0)).ToArray()
            If searchVal = "me" Then
                searchVal = GetCurrentUser.Name.ToLower
            End If
            Dim listUsers As List(Of UserInfo) = GetUserList()
            ' Matches anywhere in the name, but prefix matches sort first. Searching "an" ranks
            ' "Anna" (0) above "Joan" (1), then orders by name within each rank. At most ten are
            ' taken.
            Dim arrUser() As UserInfo = (From u As UserInfo In listUsers
                                         Where Not excludeIDs.Contains(u.UserId) AndAlso Not String.IsNullOrEmpty(u.Name) AndAlso u.Name.ToLower().Contains(searchVal)
                                         Order By (If(u.Name.ToLower.StartsWith(searchVal), 0, 1)), u.Name).Take(10).ToArray

            If arrUser IsNot Nothing AndAlso arrUser.Count > 0 Then
                For Each usr As UserInfo In arrUser
                    _LeaveManagement.webLeave.Document.InvokeScript("addfollowersearchusertolist", New String() {EscapeSingleQuotes(usr.Name), usr.UserId, ToAbsolutePath(GetUserPhotoPath(usr, "")), "", suffix})
                Next
            End If

            'add group
            Dim arrGroup() As GroupInfo = (From g As GroupInfo In GetUserGroupsOnly()
                              Where Not excludeGroups.Contains(g.Groupname) AndAlso Not String.IsNullOrEmpty(g.Groupname) AndAlso g.Groupname.ToLower().Contains(searchVal)
                              Order By If(g.Groupname.ToLower.StartsWith(searchVal), 0, 1), g.Groupname).Take(10).ToArray
            If arrGroup IsNot Nothing AndAlso arrGroup.Count > 0 Then
                ' Group rows share the user list function but carry the group name as their id, a
                ' folder icon and the "D" marker that the exclude format uses.
                Dim groupPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.folder_18, "folder_18.png")
                For Each g As GroupInfo In arrGroup
                    _LeaveManagement.webLeave.Document.InvokeScript("addfollowersearchusertolist", New String() {g.Groupname, g.Groupname, groupPath, "D", suffix})
                Next
            End If

            ' Add all option
            If "all users".StartsWith(searchVal) AndAlso suffix <> "-notifyuser" Then
                ' Added when the search text is a prefix of "all users", for example "al", and the
                ' list is not the notify list. Its id is -1, the same value AdvancedSearch reads
                ' as every user.
                Dim allUserPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.all_user, "all_user.png")
                _LeaveManagement.webLeave.Document.InvokeScript("addfollowersearchusertolist", New String() {"ALL Users", -1, ToAbsolutePath(allUserPath), "", suffix})
            End If


        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' An unparsable id becomes 0 before the lookup; when no user is found the page is left
    ''' unchanged. Otherwise the steps run in order: clear the report follower list, add this user
    ''' to it, load the report data, then show the report view.
    ''' </summary>
    Public Sub ShowDetailReportByUser(ByVal uID As String)
        Try
            Dim userId As Long
            Long.TryParse(uID, userId)
            Dim user As UserInfo = GetUser(userId)
            If user IsNot Nothing Then
                _LeaveManagement.webLeave.Document.InvokeScript("clearfollowers", New String() {"-report"})

                _LeaveManagement.webLeave.Document.InvokeScript("addfollowertolist", New String() {EscapeSingleQuotes(user.Name), user.UserId, ToAbsolutePath(GetUserPhotoPath(user, "")), "", "-report"})
                _LeaveManagement.ShowDetailReportByUser(uID)
                _LeaveManagement.webLeave.Document.InvokeScript("showdetailreport")
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Script reaches only this overload. The approver id comes from the management object's
    ''' current ApproverID rather than from the page.
    ''' </summary>
    Public Sub SaveApprover(ByVal userID As Long, ByVal users As String, ByVal notifyUsers As String)
        Try
            SaveApprover(_LeaveManagement.ApproverID, userID, users, notifyUsers)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by SaveApprover and DeleteApprover. It wraps the values in LeaveApproverArgs and
    ''' passes both the object and its string form to the save.
    ''' </summary>
    Private Sub SaveApprover(ByVal approverID As Long, ByVal userID As Long, ByVal users As String, ByVal notifyUsers As String)
        Try

            Dim aPrv As New LeaveApproverArgs
            aPrv.ApproverID = approverID
            aPrv.UserID = userID
            aPrv.Users = users
            aPrv.NotifyUsers = notifyUsers
            LeaveActions.SaveApprover(aPrv, ToObjectToString(aPrv))
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub SaveSelfApproval(ByVal isSelfApproval As String)
        Try
            ' The script string is turned into a Boolean by CStrToBoolean before saving.
            LeaveActions.SaveSelfApproval(BELREDOR.Common.Func.CStrToBoolean(isSelfApproval))
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub DeleteApprover(ByVal approverID As Long)
        Try
            ' Deletion is expressed as a save of this approver id with user 0 and empty user and
            ' notify lists.
            SaveApprover(approverID, 0, "", "")
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub UpdateLeaveStatus(ByVal eventID As String, ByVal statusID As String)
        Try
            ' Val reads only the leading number, so "12abc" gives 12 and text with no leading
            ' digits gives 0.
            Dim rs As Long = CLng(Val(eventID))
            Dim sId As Long = CLng(Val(statusID))
            LeaveActions.UpdateLeaveStatus(rs, sId)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub UpdateLeaveStatusAndComments(ByVal eventID As String, ByVal statusID As String, ByVal comments As String, ByVal rsID As String)
        Try
            Dim rsLong As Long
            Long.TryParse(rsID, rsLong)
            ' An rsID that does not parse is sent as 0. Event and status ids go through Val as in
            ' UpdateLeaveStatus.
            BELREDOR.Plugin.LeaveActions.UpdateLeaveStatusAndComments(OTDB, PLUGIN_ID, CPLType.Comment, 134, CLng(Val(eventID)), CLng(Val(statusID)), comments, rsLong)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Report"
    Public Sub LoadLeaveReport(ByVal type As String)
        Try
            ' A start date with a year of 1900 or earlier, including the default DateTime, counts
            ' as no range chosen. The page is told to pick "this month" and run its own advanced
            ' search instead of loading a report.
            If _LeaveManagement.StartDate.Year <= 1900 Then
                _LeaveManagement.webLeave.Document.InvokeScript("changedate", New String() {"TM"})
                _LeaveManagement.webLeave.Document.InvokeScript("advancedsearch")
                Exit Sub
            End If
            ' Only a type whose numeric value is 2 loads the details report; every other value,
            ' including text, loads the summary.
            If Val(type) = 2 Then 'details
                _LeaveManagement.LoadLeaveDetailsReport()
            Else
                _LeaveManagement.LoadLeaveSummaryReport()
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Empty dates leave the DateTime default, and an unparsable duration or status becomes 0.
    ''' followers uses the same "id||" and "name||D" entries as SearchFollowerUser.
    ''' </summary>
    Public Sub AdvancedSearch(ByVal sDate As String, ByVal eDate As String, ByVal leType As String, ByVal duration As String, ByVal leStatus As String, ByVal followers As String)
        Try
            Dim sDt, eDt As DateTime
            Dim durationL As Long
            Dim aryLong As New List(Of Long)
            Dim statusID As Short
            If Not String.IsNullOrEmpty(sDate) Then sDt = ConvertDateString(GetCultureInfo, sDate)
            If Not String.IsNullOrEmpty(eDate) Then eDt = ConvertDateString(GetCultureInfo, eDate)
            Long.TryParse(duration, durationL)
            Short.TryParse(leStatus, statusID)
            ' "-1" as the whole value means every user. Otherwise the listed user ids are
            ' included, plus every user whose group is listed. A user
            ' listed both ways appears twice.
            If followers = "-1" Then
                aryLong.AddRange(GetUserList.Select(Function(u As UserInfo) u.UserId).ToArray)
                ' The current user's id is appended separately from the user list.
                aryLong.Add(UserServices.GetCurrentUserID())
            Else
                Dim ids() As String = followers.Split(","c)
                Dim idsAfterFilter() As String = (From id As String In ids).ToArray
                Dim followerIDs() As Long = (From Id As String In idsAfterFilter Where Id.EndsWith("||") Select CLng(Id.Split("|"c)(0))).ToArray()
                Dim followerGroups() As String = (From Id As String In idsAfterFilter Where Id.EndsWith("||D") Select Id.Split("|"c)(0)).ToArray()


                aryLong.AddRange((From Id As Long In followerIDs).ToArray)
                aryLong.AddRange((From u As UserInfo In GetUserList() Where followerGroups.Contains(u.Groupname) Select u.UserId).ToArray())
            End If
            _LeaveManagement.AdvancedSearch(sDt, eDt, leType, durationL, statusID, aryLong)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub ExportReport()
        Try
            _LeaveManagement.ExportReport()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a Message for the "Meeting" plugin that asks it to open the event in a popup. rsid is
    ''' attached only when rsID parses to a positive number, and originatedleave only when that
    ''' argument is non-empty.
    ''' </summary>
    Public Sub OpenLeave(ByVal eventID As String, ByVal rsID As String, ByVal originatedLeave As String)
        Try
            Dim rs As Long
            Long.TryParse(rsID, rs)
            Dim msg As New Message
            msg.Id = eventID
            msg.SetAttribute("openleave", 1)
            msg.SetAttribute("popupview", 1)
            If rs > 0 Then
                msg.SetAttribute("rsid", rs)
            End If
            If Not String.IsNullOrEmpty(originatedLeave) Then
                msg.SetAttribute("originatedleave", "1")
            End If
            PLUGIN_HOST.SendMessageToMyPlugin("Meeting", msg)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns "start||end||shownStart - shownEnd||caption" for a named range. An unknown dtType
    ''' leaves both dates at the DateTime default and the caption empty. Nothing is returned if
    ''' formatting throws.
    ''' </summary>
    Public Function ChangeDate(ByVal dtType As String) As String
        Dim res As String
        Try
            Dim sDate, eDate As DateTime
            Dim caption As String = String.Empty
            Select Case dtType
                Case "TO" 'Today
                    sDate = DateTime.Now.Date
                    eDate = sDate
                    caption = ChangeLanguageForText("Today")
                Case "TW" 'this week
                    ' The week runs six days on from the culture's first day of the week, so its
                    ' end falls on the day before the next week starts.
                    sDate = StartOfWeek()
                    eDate = sDate.AddDays(6)
                    caption = ChangeLanguageForText("This Week")
                Case "TM" 'this month
                    sDate = New DateTime(DateTime.Now.Year, DateTime.Now.Month, 1)
                    ' Adding a month and taking away a day lands on the month's last day, whether
                    ' the month has 28, 30 or 31 days.
                    eDate = sDate.AddMonths(1).AddDays(-1)
                    caption = ChangeLanguageForText("This Month")
                Case "TQ" 'quarter
                    Dim quarter As Short = (Month(DateTime.Now) - 1) \ 3 * 3 + 1
                    sDate = New DateTime(DateTime.Now.Year, quarter, 1)
                    eDate = sDate.AddMonths(3).AddDays(-1)
                    caption = ChangeLanguageForText("This Quarter")
                Case "YE" 'Yesterday
                    sDate = (DateTime.Now).Date.AddDays(-1)
                    eDate = sDate
                    caption = ChangeLanguageForText("Yesterday")
                Case "LW" 'last week
                    ' Last week is the current week start moved back seven days, with the same
                    ' six-day span.
                    sDate = StartOfWeek().AddDays(-7)
                    eDate = sDate.AddDays(6)
                    caption = ChangeLanguageForText("Last Week")
                Case "LM" ' last month
                    sDate = New DateTime(DateTime.Now.Year, DateTime.Now.Month, 1)
                    ' Stepping back from the first of the current month keeps the day at 1, so the
                    ' end computed next is that earlier month's last day.
                    sDate = sDate.AddMonths(-1)
                    eDate = sDate.AddMonths(1).AddDays(-1)
                    caption = ChangeLanguageForText("Last Month")
                Case "LQ" 'last quarter

                    Dim quarter As Short = (Month(Date.Now()) - 1) \ 3 * 3 + 1
                    sDate = New DateTime(DateTime.Now.Year, quarter, 1)
                    sDate = sDate.AddMonths(-3)
                    eDate = sDate.AddMonths(3).AddDays(-1)
                    caption = ChangeLanguageForText("Last Quarter")
            End Select

            res = String.Format("{0}||{1}||{2} - {3}||{4}", DisplayRomeDateOnlyFormat(sDate), DisplayRomeDateOnlyFormat(eDate), ConvertDateToDisplay(sDate, False), ConvertDateToDisplay(eDate, False), caption)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Formats a custom range for display as "shownStart - shownEnd||caption". Unlike ChangeDate,
    ''' the raw dates are not included. A Nothing date defaults to today.
    ''' </summary>
    Public Function ApplyCustomDate(ByVal sDate As String, ByVal eDate As String)
        Dim res As Object
        Try
            If sDate Is Nothing Then sDate = DisplayRomeDateOnlyFormat(DateTime.Now.Date)
            If eDate Is Nothing Then eDate = DisplayRomeDateOnlyFormat(DateTime.Now.Date)
            Dim s As DateTime = ConvertDateString(GetCultureInfo, sDate)
            Dim e As DateTime = ConvertDateString(GetCultureInfo, eDate)
            res = String.Format("{0} - {1}||{2}", ConvertDateToDisplay(s, False), ConvertDateToDisplay(e, False), ChangeLanguageForText("Custom"))
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
        Return res
    End Function


    'sDate||eDate||caption
    Public Function DoUpDate(ByVal dType As String, ByVal sDate As String, ByVal eDate As String) As Object
        Dim res As Object
        Try
            If sDate Is Nothing Then sDate = DisplayRomeDateOnlyFormat(Now.Date)
            If eDate Is Nothing Then eDate = DisplayRomeDateOnlyFormat(Now.Date)
            Dim s As DateTime = ConvertDateString(GetCultureInfo, sDate)
            Dim e As DateTime = ConvertDateString(GetCultureInfo, eDate)
            Dim caption As String = String.Empty
            ' Counts whole days from start to end, so a one-day range gives 0. Only the "CU" case
            ' uses it.
            Dim diff As Integer = DateDiff(DateInterval.Day, s, e, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            s = e.AddDays(1)
            Select Case dType
                Case "TO"
                    e = s
                Case "TW", "LW"
                    e = s.AddDays(6)
                Case "TM", "LM"
                    ' If the current range ended on a month's last day, this gives the whole next
                    ' month.
                    e = s.AddMonths(1).AddDays(-1)
                Case "TQ", "LQ"
                    e = s.AddMonths(3).AddDays(-1)
                Case "YE"
                    e = s
                Case "CU"
                    e = s.AddDays(diff)
            End Select
            caption = GetDateCaption(dType, s, e)
            res = String.Format("{0}||{1}||{2} - {3}||{4}", DisplayRomeDateOnlyFormat(s), DisplayRomeDateOnlyFormat(e), ConvertDateToDisplay(s, False), ConvertDateToDisplay(e, False), caption)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
        Return res
    End Function

    'sDate||eDate||caption
    Public Function DoDownDate(ByVal dType As String, ByVal sDate As String, ByVal eDate As String) As Object
        Dim res As Object
        Try
            If sDate Is Nothing Then sDate = DisplayRomeDateOnlyFormat(Now.Date)
            If eDate Is Nothing Then eDate = DisplayRomeDateOnlyFormat(Now.Date)
            Dim s As DateTime = ConvertDateString(GetCultureInfo, sDate)
            Dim e As DateTime = ConvertDateString(GetCultureInfo, eDate)
            Dim caption As String = String.Empty
            Dim diff As Integer = DateDiff(DateInterval.Day, s, e, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            e = s.AddDays(-1)
            Select Case dType
                Case "TO"
                    s = e
                Case "TW", "LW"
                    s = e.AddDays(-6)
                Case "TM", "LM"
                    s = s.AddMonths(-1)
                Case "TQ", "LQ"
                    s = s.AddMonths(-3)
                Case "YE"
                    s = e
                Case "CU"
                    s = e.AddDays(diff * -1)
            End Select
            caption = GetDateCaption(dType, s, e)
            res = String.Format("{0}||{1}||{2} - {3}||{4}", DisplayRomeDateOnlyFormat(s), DisplayRomeDateOnlyFormat(e), ConvertDateToDisplay(s, False), ConvertDateToDisplay(e, False), caption)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Names a shifted range by comparing it with the ranges ChangeDate builds for the current and
    ''' previous period. A match gives "This …" or "Last …"; otherwise the generic word for the
    ''' period is used. For single days, 0 days before today gives "Today", 1 gives "Yesterday", and
    ''' any other count, including future days, gives "Day".
    ''' </summary>
    Private Function GetDateCaption(ByVal dType As String, ByVal sDate As DateTime, ByVal eDate As DateTime) As String
        Dim re As String
        Try
            re = String.Empty
            Select Case dType
                Case "TO", "YE"
                    Select Case DateDiff(DateInterval.Day, sDate, DateTime.Now.Date)
                        Case 0
                            re = ChangeLanguageForText("Today")
                        Case 1
                            re = ChangeLanguageForText("Yesterday")
                        Case Else
                            re = ChangeLanguageForText("Day")
                    End Select
                Case "TW", "LW"
                    ' Both bounds must match exactly, so a week that was shifted in "CU" style
                    ' never earns a week caption.
                    Dim fWeek As DateTime = StartOfWeek()
                    Dim lWeek As DateTime = fWeek.AddDays(6)
                    If sDate = fWeek AndAlso eDate = lWeek Then
                        re = ChangeLanguageForText("This Week")
                    Else
                        fWeek = StartOfWeek().AddDays(-7)
                        lWeek = fWeek.AddDays(6)
                        If sDate = fWeek AndAlso eDate = lWeek Then
                            re = ChangeLanguageForText("Last Week")
                        Else
                            re = ChangeLanguageForText("Week")
                        End If
                    End If
                Case "TM", "LM"
                    Dim firstMonth As DateTime = New DateTime(DateTime.Now.Year, DateTime.Now.Month, 1)
                    Dim endMonth As DateTime = firstMonth.AddMonths(1).AddDays(-1)
                    If sDate = firstMonth AndAlso eDate = endMonth Then
                        re = ChangeLanguageForText("This Month")
                    Else
                        firstMonth = firstMonth.AddMonths(-1)
                        endMonth = firstMonth.AddMonths(1).AddDays(-1)
                        If sDate = firstMonth AndAlso eDate = endMonth Then
                            re = ChangeLanguageForText("Last Month")
                        Else
                            re = ChangeLanguageForText("Month")
                        End If
                    End If
                Case "TQ", "LQ"
                    Dim quarter As Short = (Month(Date.Now()) - 1) \ 3 * 3 + 1
                    Dim firstQuarter As DateTime = New DateTime(DateTime.Now.Year, quarter, 1)
                    Dim endQuarter As DateTime = firstQuarter.AddMonths(3).AddDays(-1)

                    If sDate = firstQuarter AndAlso eDate = endQuarter Then
                        re = ChangeLanguageForText("This Quarter")
                    Else
                        quarter = (Month(Date.Now()) - 1) \ 3 * 3 + 1
                        firstQuarter = New DateTime(DateTime.Now.Year, quarter, 1)
                        firstQuarter = firstQuarter.AddMonths(-3)
                        endQuarter = firstQuarter.AddMonths(3).AddDays(-1)
                        If sDate = firstQuarter AndAlso eDate = endQuarter Then
                            re = ChangeLanguageForText("Last Quarter")
                        Else
                            re = ChangeLanguageForText("Quarter")
                        End If
                    End If

                Case "CU"
                    re = ChangeLanguageForText("Custom")
            End Select
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
        Return re
    End Function
    ''' <summary>
    ''' Returns today's date at midnight moved back to the culture's first day of the week. For a
    ''' Wednesday (3) with a Monday (1) first day: (7 + 3 - 1) Mod 7 = 2 days back. For a Sunday (0)
    ''' with a Monday first day: (7 + 0 - 1) Mod 7 = 6. Adding 7 keeps the value non-negative before
    ''' Mod.
    ''' </summary>
    Public Shared Function StartOfWeek() As DateTime
        Dim fDay As DayOfWeek
        Dim cultureInfo As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        fDay = cultureInfo.DateTimeFormat.FirstDayOfWeek
        Dim daysSinceStart As Integer = (7 + (CInt(DateTime.Today.DayOfWeek) - CInt(fDay))) Mod 7
        Return DateTime.Today.AddDays(-daysSinceStart)
    End Function
#End Region

#Region "Plugin Events"
    ''' <summary>
    ''' Lets the page close itself through the management object.
    ''' </summary>
    Public Sub CloseMe()
        Try
            _LeaveManagement.CloseMe()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the current page body HTML to the console.
    ''' </summary>
    Private Sub PrintHtml()
        Try
            Console.WriteLine(_leaveManagement.webLeave.Document.Body.InnerHtml)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Public, so page script can also write "***"-prefixed messages to the console.
    ''' </summary>
    Public Sub DebugPrint(ByVal msg As String)
        Console.WriteLine("***" & msg)
    End Sub

End Class
