' Builds plugin event messages for leave administration and sends them through UserServices, each
' tagged with the plugin ID and a leavemode attribute that names the action. The save methods
' first merge their change into the locally stored calendar_settings JSON through
' SaveLeaveSettings, and only then send the message. Every public method catches and logs its own
' exceptions, so callers get no error signal. PLUGIN_ID is set in LeaveModule.Init, and OTDB is
' handed to the connection opener there and cleared on SignOff, so those calls must come before
' any action here.
Imports BELREDOR.Common
Imports OM.Packet.protocol
Imports OM.Packet
Imports BELREDOR.Plugin
Imports BELREDOR.User
Imports System.Collections.Generic
Imports Newtonsoft.Json

Public Class LeaveActions
    ''' <summary>
    ''' Reads both settings in one query and sends a SETTINGS request that carries the stored sync
    ''' date as an attribute.
    ''' </summary>
    Public Shared Sub RequestLeaveSettings()
        Try
            Dim settings As List(Of OTSettingArgs)
            Dim settingStore As New OTSettings
            settings = settingStore.GetSettingValues(OTDB, {"leave_sync_date", "calendar_settings"})
            Dim syncDate As String = settings.Where(Function(s) s.Type = "leave_sync_date").Select(Function(s) s.Value).FirstOrDefault()
            Dim calendarSetting As String = settings.Where(Function(s) s.Type = "calendar_settings").Select(Function(s) s.Value).FirstOrDefault()

            ' Without stored calendar settings the sync date is dropped: a stored leave_sync_date
            ' paired with an empty calendar_settings still goes out as an empty syncdate.
            If String.IsNullOrEmpty(calendarSetting) Then
                syncDate = String.Empty
            End If

            Dim msg As New client.Message() With {.Type = client.MessageType.Event}
            msg.Id = BELREDOR.Common.Func.GetUniqueAlphaNumericID()
            msg.From = BELREDOR.User.UserServices.GetCurrentUser().JKey
            msg.SetAttribute("mt", Common.eWindowComponent.Plugin)
            msg.SetAttribute("cmd", client.CommandType.Plugin)
            msg.SetAttribute("pluginid", PLUGIN_ID)
            msg.SetAttribute("leavemode", "SETTINGS")
            msg.SetAttribute("syncdate", syncDate)
            BELREDOR.User.UserServices.SendMessage(msg)

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The serialized text becomes the message body, while the typed list updates the local
    ''' settings copy; nothing here checks that the two agree.
    ''' </summary>
    Public Shared Sub SaveLeaveTypes(ByVal leaveTypeList As List(Of LeaveTypeArgs), ByVal leaveTypes As String)

        Try

            Dim msg As New client.Message() With {.Type = client.MessageType.Event}
            msg.Id = BELREDOR.Common.Func.GetUniqueAlphaNumericID()
            msg.From = BELREDOR.User.UserServices.GetCurrentUser().JKey
            msg.SetAttribute("mt", Common.eWindowComponent.Plugin)
            msg.SetAttribute("cmd", client.CommandType.Plugin)
            msg.SetAttribute("pluginid", PLUGIN_ID)
            msg.SetAttribute("leavemode", "ADDLEAVETYPES")
            msg.Body = leaveTypes

            ' SaveLeaveSettings catches its own exceptions, so the message below is still sent
            ' when the local save fails or is skipped.
            SaveLeaveSettings(leaveTypeList)

            BELREDOR.User.UserServices.SendMessage(msg)

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Follows the same pattern as SaveLeaveTypes with leavemode ADDCALENDARSETTINGS; only the
    ''' Calendar part of the local settings is replaced.
    ''' </summary>
    Public Shared Sub SaveCalendarSettings(ByVal calendar As CalendarSettings, ByVal calendarSettings As String)
        Try
            Dim msg As New client.Message() With {.Type = client.MessageType.Event}
            msg.Id = BELREDOR.Common.Func.GetUniqueAlphaNumericID()
            msg.From = BELREDOR.User.UserServices.GetCurrentUser().JKey
            msg.SetAttribute("mt", Common.eWindowComponent.Plugin)
            msg.SetAttribute("cmd", client.CommandType.Plugin)
            msg.SetAttribute("pluginid", PLUGIN_ID)
            msg.SetAttribute("leavemode", "ADDCALENDARSETTINGS")
            msg.Body = calendarSettings

            SaveLeaveSettings(calendar:=calendar)

            BELREDOR.User.UserServices.SendMessage(msg)

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends ADDAPPROVER with the serialized approver and merges the typed approver into the local
    ''' list, either updating a match by ApproverID or appending it.
    ''' </summary>
    Public Shared Sub SaveApprover(ByVal approverArg As LeaveApproverArgs, ByVal approver As String)
        Try
            Dim msg As New client.Message() With {.Type = client.MessageType.Event}
            msg.Id = BELREDOR.Common.Func.GetUniqueAlphaNumericID()
            msg.From = BELREDOR.User.UserServices.GetCurrentUser().JKey
            msg.SetAttribute("mt", Common.eWindowComponent.Plugin)
            msg.SetAttribute("cmd", client.CommandType.Plugin)
            msg.SetAttribute("pluginid", PLUGIN_ID)
            msg.SetAttribute("leavemode", "ADDAPPROVER")
            msg.Body = approver

            SaveLeaveSettings(approverArg:=approverArg)

            BELREDOR.User.UserServices.SendMessage(msg)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub SaveSelfApproval(ByVal isSelfApproval As Boolean)
        Try
            Dim msg As New client.Message() With {.Type = client.MessageType.Event}
            msg.Id = BELREDOR.Common.Func.GetUniqueAlphaNumericID()
            msg.From = BELREDOR.User.UserServices.GetCurrentUser().JKey
            msg.SetAttribute("mt", Common.eWindowComponent.Plugin)
            msg.SetAttribute("cmd", client.CommandType.Plugin)
            msg.SetAttribute("pluginid", PLUGIN_ID)
            msg.SetAttribute("leavemode", "UPDATESELFAPPROVAL")
            ' CStr turns the Boolean into the text True or False for the body.
            msg.Body = CStr(isSelfApproval)

            SaveLeaveSettings(isSelfApproval:=isSelfApproval)
            BELREDOR.User.UserServices.SendMessage(msg)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the calendar_settings JSON, deserializes it into LeaveSettings, overwrites only the
    ''' parts whose argument was given, and writes the whole object back under the same key. Each
    ''' caller passes a single named argument and leaves the others Nothing.
    ''' </summary>
    Private Shared Sub SaveLeaveSettings(Optional ByVal leaveTypeList As List(Of LeaveTypeArgs) = Nothing, Optional ByVal calendar As CalendarSettings = Nothing,
            Optional ByVal approverArg As LeaveApproverArgs = Nothing, Optional ByVal isSelfApproval As Boolean? = Nothing)
        Try
            Dim cp As New OTSettings
            Dim settingsValue As String = cp.GetSettingValue(OTDB, "calendar_settings")

            ' If nothing is stored yet, no settings object is created and the change is not kept
            ' locally; the caller's message still goes out.
            If String.IsNullOrEmpty(settingsValue) Then
                Return
            End If

            Dim settings As LeaveSettings = ModCommon.ToClassObject(Of LeaveSettings)(settingsValue)

            ' The list replaces the stored one as a whole, so an empty list clears all leave
            ' types.
            If leaveTypeList IsNot Nothing Then settings.LeaveTypes = leaveTypeList

            If calendar IsNot Nothing Then settings.Calendar = calendar

            If approverArg IsNot Nothing Then
                Dim appArg As LeaveApproverArgs = Nothing

                ' An ApproverID of 0 or less skips the lookup and is appended as new. For example,
                ' ApproverID 7 matching a stored approver keeps that entry and replaces only its
                ' Users and NotifyUsers, while ApproverID 0 adds another entry every time it is
                ' saved.
                If approverArg.ApproverID > 0 Then
                    appArg = settings.Approvers.Where(Function(a) a.ApproverID = approverArg.ApproverID).FirstOrDefault()
                End If

                If appArg IsNot Nothing Then
                    appArg.Users = approverArg.Users
                    appArg.NotifyUsers = approverArg.NotifyUsers
                Else
                    settings.Approvers.Add(approverArg)
                End If

            End If

            ' The merged object is serialized back and replaces the previous calendar_settings
            ' value.
            cp.AddSetting(OTDB, "calendar_settings", ModCommon.ToObjectToString(settings))
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub UpdateLeaveStatus(ByVal eventID As Long, ByVal statusID As Long)
        Try
            Dim cp As New OTSettings
            Dim msg As New client.Message() With {.Type = client.MessageType.Event}
            ' The event ID is used as the message Id instead of a generated one, so repeated
            ' status changes for one event reuse the same Id.
            msg.Id = CStr(eventID)
            msg.From = BELREDOR.User.UserServices.GetCurrentUser().JKey
            msg.SetAttribute("mt", Common.eWindowComponent.Plugin)
            msg.SetAttribute("cmd", client.CommandType.Plugin)
            msg.SetAttribute("pluginid", PLUGIN_ID)
            msg.SetAttribute("leavemode", "UPDATESTATUS")
            msg.Body = CStr(statusID)

            Dim table As New OTProjectTask()
            ' The local update runs first; if it throws, the catch skips SendMessage and no
            ' message goes out.
            table.UpdateLeaveStatus(OTDB, eventID, "le", statusID, BELREDOR.User.UserServices.GetCurrentUserID(), 0)
            BELREDOR.User.UserServices.SendMessage(msg)

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Packs the report filters into LeaveSummaryDetails and sends them as JSON. The caller's
    ''' leaveMode becomes the leavemode attribute, so this one method serves any report mode it is
    ''' given.
    ''' </summary>
    Public Shared Sub GetLeaveSummaryReport(ByVal leaveMode As String, ByVal sDate As Date, ByVal eDate As String, ByVal leaveType As Long, ByVal duration As Long,
                                           ByVal leaveStatus As Short, ByVal followers As List(Of Long))
        Try
            Dim summary As New LeaveSummaryDetails
            summary.StartDate = ModCommon.FormatDateOnly(sDate)
            ' eDate is parsed with CDate under the current culture; text that does not parse
            ' throws, the error is logged and no request is sent.
            summary.EndDate = ModCommon.FormatDateOnly(CDate(eDate))
            summary.LeaveType = leaveType
            summary.Duration = duration
            summary.LeaveStatus = leaveStatus
            summary.Followers = followers
            summary.ClientTimeZone = BELREDOR.Common.Func.GetCurrentOffset()

            Dim msg As New client.Message() With {.Type = client.MessageType.Event}
            msg.Id = BELREDOR.Common.Func.GetUniqueAlphaNumericID()
            msg.From = BELREDOR.User.UserServices.GetCurrentUser().JKey
            msg.SetAttribute("mt", Common.eWindowComponent.Plugin)
            msg.SetAttribute("cmd", client.CommandType.Plugin)
            msg.SetAttribute("pluginid", PLUGIN_ID)
            msg.SetAttribute("leavemode", leaveMode)
            msg.Body = ModCommon.ToObjectToString(summary)
            BELREDOR.User.UserServices.SendMessage(msg)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
End Class

''' <summary>
''' Request payload for reports; GetLeaveSummaryReport fills the filter fields and leaves
''' LeaveReports and LeaveDetailReports unset.
''' </summary>
Public Class LeaveSummaryDetails
    Public StartDate As String
    Public EndDate As String
    Public LeaveType As Long
    Public Duration As Long
    Public LeaveStatus As Short
    Public Followers As List(Of Long)
    Public ClientTimeZone As String
    Public LeaveReports As List(Of BELREDOR.Leave.Admin.ExportSummaryReport)
    Public LeaveDetailReports As List(Of BELREDOR.Leave.Admin.ExportDetailReport)
End Class
