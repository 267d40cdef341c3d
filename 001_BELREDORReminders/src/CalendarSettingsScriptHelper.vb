' COM-visible helper whose methods read and save calendar settings, search departments and manage
' an added calendar, working with values passed in as delimited strings. Each constructor sets
' only one of the two form fields, so methods that use the other field raise a null reference,
' which is logged. Saving runs in one chain: SaveCalendarSettings parses the strings into a
' CalendarSettings object, and SaveCalendarSetting writes it to the local settings store and then
' sends it as a set Message. Almost every method catches and logs its own exceptions, so a failing
' function returns Nothing.
Imports BELREDOR.Common
Imports BELREDOR.Plugin
Imports OM.Packet
Imports OM.Packet.protocol
Imports BELREDOR.User
<Runtime.InteropServices.ComVisible(True)> _
<Security.Permissions.PermissionSetAttribute(Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
Public NotInheritable Class CalendarSettingsScriptHelper
    ''' <summary>
    ''' Set only by the constructor that takes a CalendarSetting form; it stays Nothing in an
    ''' instance built for AddOtherCalendar.
    ''' </summary>
    Dim _calendarSettings As CalendarSetting
    Dim _otherCalendar As AddOtherCalendar
    Public Sub New(calsetting As CalendarSetting)
        _calendarSettings = calsetting
    End Sub
    Public Sub New(otherCalendar As AddOtherCalendar)
        _otherCalendar = otherCalendar
    End Sub
    ''' <summary>
    ''' A null argument is treated as empty. Only a case-insensitive "false" selects the date-only
    ''' format: "False" gives the short form, while "true", "" or any other text gives the full
    ''' form.
    ''' </summary>
    Public Function GetSystemDateFormat(time As String) As String
        Try
            If time Is Nothing Then
                time = String.Empty
            End If
            If time.ToLower() = "false" Then
                Return TaskActions.SystemDateFormatToRome()
            End If
            Return TaskActions.SystemFullDateFormatToRome()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function
    Public Function GetSystemTimeFormat() As String
        Try
            Return TaskActions.SystemFullTimeFormatToRome()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' This method has no handler of its own, so any exception from the formatter reaches the
    ''' caller.
    ''' </summary>
    Public Function GetCurrentDate() As String
        Return TaskActions.DisplayRomeDateOnlyFormat(Now)
    End Function

    ''' <summary>
    ''' Only the exact text "1" counts as every-year. A null argument throws, the error is logged,
    ''' and the result is Nothing.
    ''' </summary>
    Public Function GetCurrentDateDisplay(everyYear As String) As String
        Try
            Return ConvertDateToDisplay(Now, everyYear.Equals("1"))
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function
    Public Function GetDateDisplay(dt As String, everyYear As String) As String
        Try
            ' The text is parsed with the culture from DATE_CONVERTOR, so it must follow that
            ' culture's date layout.
            Dim d As Date = Common.Modcommon.ConvertDateString(DATE_CONVERTOR.GetCultureInfo, dt)
            Return ConvertDateToDisplay(d, everyYear.Equals("1"))
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Month names come from the current culture. For the fifth of March the result is "Mar 05"
    ''' when every-year and "Mar 05, 2024" otherwise, the year being taken from the date.
    ''' </summary>
    Public Function ConvertDateToDisplay(dt As Date, isEveryYear As Boolean) As String
        Try
            If isEveryYear Then
                Return dt.ToString("MMM dd")
            End If
            Return dt.ToString("MMM dd, yyyy")
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' The holidays string holds entries separated by ";", each written as
    ''' "date||name||everyYearFlag". An entry with fewer than three parts, or a date that will not
    ''' parse, throws inside the loop, and nothing at all is saved.
    ''' </summary>
    Public Sub SaveCalendarSettings(startTime As String, nonWorkingDays As String,
                                    holidays As String, viewDepartmentLeaveOnly As String, deleteLeave As String)
        Try
            Dim calendar As New CalendarSettings
            calendar.OfficeStartTime = startTime
            ' Split on an empty string returns one empty element, not an empty array.
            calendar.NonWorkingDays = Split(nonWorkingDays, ",")
            ' If deleteLeave is not a valid Short, TryParse leaves DeleteLeave at 0.
            Short.TryParse(deleteLeave, calendar.DeleteLeave)
            calendar.IsViewDepartmentLeaveOnly = Common.Func.CBitToBoolean(viewDepartmentLeaveOnly)
            If Not String.IsNullOrEmpty(holidays) Then
                Dim arr As String() = Split(holidays, ";")
                Dim item As String()
                Dim h As HolidaysArgs
                Dim dt As Date
                For Each s In arr
                    item = Split(s, "||")
                    h = New HolidaysArgs
                    dt = Common.Modcommon.ConvertDateString(DATE_CONVERTOR.GetCultureInfo, item(0))

                    ' The date is written in the invariant yyyy-MM-dd form. The stored text is
                    ' then culture-independent and sorts in date order as a plain string.
                    h.HolidayDate = dt.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                    h.Name = item(1)
                    h.IsEveryYear = item(2).Equals("1")
                    If h.IsEveryYear Then
                        ' Every-year holidays keep their month and day but take the current year.
                        ' A 29 February entry in a non-leap year makes the Date constructor throw,
                        ' which aborts the save.
                        h.HolidayDate = New Date(Now.Year, dt.Month, dt.Day).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                    End If
                    calendar.Holidays.Add(h)
                Next
                If calendar.Holidays.Count > 0 Then
                    ' This is a string sort, and it matches date order only because of the
                    ' yyyy-MM-dd form above.
                    calendar.Holidays = (From holiday In calendar.Holidays Order By holiday.HolidayDate).ToList()
                End If
            End If
            ' Both the object and its serialized text are passed on: the object updates local
            ' storage and the text becomes the message body.
            SaveCalendarSetting(calendar, ModRemind.ToObjectToString(calendar))
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The local settings are updated before the message is sent. SaveSettings logs its own
    ''' failures, so a failed local write does not stop the send.
    ''' </summary>
    Public Shared Sub SaveCalendarSetting(calendar As BELREDOR.Plugin.CalendarSettings, calendarSettings As String)
        Try
            Dim Iq As New protocol.client.Message
            Iq.Type = protocol.client.MessageType.set
            Iq.Id = Common.Func.GetUniqueAlphaNumericID()
            Iq.From = BELREDOR.User.UserServices.GetCurrentUser.JKey
            Iq.SetAttribute("mt", ModPacket.MessageType.OutMessage)
            Iq.SetAttribute("cmd", Commands.CAD.LEAVE)
            Iq.SetAttribute("pluginid", PLUGIN_ID)
            Iq.SetAttribute("leavemode", "ADDCALENDARSETTINGS")
            Iq.Body = calendarSettings
            SaveSettings(calendar)
            BELREDOR.User.UserServices.SendMessage(Iq)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Updates only a record that already exists. When no "calendar_settings" value is stored,
    ''' nothing is written. Only the Calendar part of the stored LeaveSettings is replaced; its
    ''' other fields are serialized back unchanged.
    ''' </summary>
    Private Shared Sub SaveSettings(calendar As CalendarSettings)
        Try
            Dim settings As New OTSettings
            Dim objectSettings As String = settings.GetSettingValue(OTDB, "calendar_settings")
            If String.IsNullOrEmpty(objectSettings) Then
                Return
            End If
            Dim leaveTypeSetting As LeaveSettings = ModRemind.ToClassObject(Of LeaveSettings)(objectSettings)
            leaveTypeSetting.Calendar = calendar
            settings.AddSetting(OTDB, "calendar_settings", ModRemind.ToObjectToString(leaveTypeSetting))
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Both this method and AddNewHoliDayRow depend on _calendarSettings, so they work only on an
    ''' instance built with a CalendarSetting.
    ''' </summary>
    Public Sub EditCalendar()
        Try
            _calendarSettings.LoadEditCalendarSettings()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub AddNewHoliDayRow()
        Try
            _calendarSettings.AddEmptyHoliDayRow()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Public Function GetCurrentUserName() As String
        Try
            Return EscapeSingleQuotes(BELREDOR.User.UserServices.GetCurrentUser.Name)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Events arrive as "||"-separated text. A trailing "||" is removed first so Split does not
    ''' produce an empty last entry; "a||b||" becomes "a" and "b".
    ''' </summary>
    Public Sub SaveMySettings(url As String, events As String, departments As String, leaveacceptnotify As String, calendartype As String)
        Try
            If events.EndsWith("||") Then
                events = events.Substring(0, events.Length - 2)
            End If
            Dim e As String() = Split(events, "||")
            ' Every occurrence of the server address is removed, so only the part after the host
            ' is saved. ResetUrl adds the current host back.
            url = url.Replace(PHost.GetServerIpPort(), "")
            Dim dep As String() = New String() {}
            ' With no departments the array stays empty. Otherwise the comma-separated values are
            ' kept exactly as given, with no trimming.
            If Not String.IsNullOrEmpty(departments) Then
                Dim arr As String() = departments.Split(","c)
                dep = (From value In arr
                        Select value).ToArray()
            End If
            ReminderActions.SaveMySettings(url, e, dep, Common.Func.CBitToBoolean(leaveacceptnotify), calendartype)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub CopyToClipboard(url As String)
        Try
            Clipboard.SetData(DataFormats.Text, url)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Joins the current server address with the iCal path that ReminderActions returns.
    ''' </summary>
    Public Function ResetUrl() As String
        Try
            Return String.Format("{0}{1}", PHost.GetServerIpPort(), ReminderActions.GetICalUrl())
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' An exclude list of "-1" returns before the result list is cleared, so the list shown on the
    ''' page stays as it is. Otherwise the list is cleared first, and an empty search leaves it
    ''' empty.
    ''' </summary>
    Public Sub SearchFollowerUser(searchVal As String, excludeDepartments As String)
        Try
            If excludeDepartments = "-1" Then
                Return
            End If
            _calendarSettings.webCalendar.Document.InvokeScript("clearfolloweruserlist", New String() {})
            If String.IsNullOrEmpty(searchVal) Then
                Return
            End If
            Dim arrExclude As String() = excludeDepartments.Split(","c)
            Dim excludes As String() = (From value In arrExclude
                        Select value).ToArray()
            searchVal = searchVal.ToLower()
            ' Takes at most 10 groups whose names start with the lowered search text, ignoring
            ' case. Groups are excluded only by exact, case-sensitive name match, and the results
            ' are ordered by name.
            Dim g() As GroupInfo = (From groupinfo In UserServices.GetUserGroupsOnly()
                                Where Not excludes.Contains(groupinfo.Groupname) AndAlso groupinfo.Groupname.ToLower().StartsWith(searchVal)
                                Order By groupinfo.Groupname Select groupinfo).Take(10).ToArray()
            If Not g Is Nothing AndAlso g.Count > 0 Then
                For Each info In g
                    ' The group name is passed to the page as both the label and the value.
                    _calendarSettings.webCalendar.Document.InvokeScript("addfollowersearchusertolist", New String() {info.Groupname, info.Groupname})
                Next
            End If
            If ChangeLanguageForText("all departments").StartsWith(searchVal) Then
                ' The translated "All Departments" entry carries the value -1, the same value that
                ' makes this method return early when it comes back as the exclude list.
                _calendarSettings.webCalendar.Document.InvokeScript("addfollowersearchusertolist", New String() {ChangeLanguageForText("ALL Departments"), CStr(-1)})
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub CloseMe()
        Try
            _calendarSettings.CloseMe()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The key and active flag come from the AddOtherCalendar form. Only the name, URL and colour
    ''' come from the caller.
    ''' </summary>
    Public Sub SaveUserCalendar(name As String, url As String, color As String)
        Try
            ReminderActions.SaveUserCalendar(_otherCalendar.Key, name, url, _otherCalendar.IsActive, color)
            CloseOtherCalendar()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub CloseOtherCalendar()
        Try
            _otherCalendar.CloseMe()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub DeleteOtherCalendar()
        Try
            ' The calendar is deleted and the form closed only when the user answers Yes. Any
            ' other answer leaves both unchanged.
            If MsgBox(ChangeLanguageForText("Are you sure to delete this calendar?"), MsgBoxStyle.Question + MsgBoxStyle.YesNo, PRODUCT_NAME) = MsgBoxResult.Yes Then
                ReminderActions.DeleteUserCalendar(_otherCalendar.Key)
                CloseOtherCalendar()
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub PrintHtml()
        Try
            Console.WriteLine(_calendarSettings.webCalendar.Document.Body.InnerHtml)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Writes straight to the console with no exception handling and no log entry.
    ''' </summary>
    Public Sub DebugPrint(msg As String)
        Console.WriteLine("***" + msg)
    End Sub
End Class
