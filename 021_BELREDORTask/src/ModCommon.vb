' Holds the task plugin's shared state and small helpers. The state covers the open forms, the
' database connection in OTDB, the plugin host and the OT session values. Init must run before the
' rest: it resets the session, opens the database, replaces the tab image in APP_TEMP_PATH and
' reloads the session values through Actions. Several helpers read Template.IS_DARK_THEME to
' choose between light and dark resources. Others shape paths and text so they can sit inside
' single-quoted script strings.
Imports System.IO
Imports System.Linq
Imports BELREDOR.Plugin
Imports BELREDOR.Common
Imports BELREDOR.Workflow
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Module ModCommon

#Region "Form Control References"
    Public TASK_BOARD_FORM As TaskBoard
    Public WORKFLOW_FORM As BELREDOR.Workflow.WorkflowMain
    Public TASK_NOTIFICATION As TaskNotification

#End Region

#Region "Member Variables"
    Public IS_MORE_DELAY_EXECUTION_DONE As Boolean
    Public OTDB As OTDatabase
    Public PLUGIN_ID As String
    Public APP_TEMP_PATH As String
    Public PLUGIN_HOST As IPluginHost
    Public OT_TOKEN As String
    Public OT_USER_ID As Long
    Public OT_URL As String
    Public OM_DB_PATH As String = String.Empty
    Public OT_NAME As String
    Public OT_AUTHENTICATED As Boolean = True
    ''' <summary>
    ''' Assigned when the module is first loaded, so the built-in sync task is in place before Init
    ''' runs.
    ''' </summary>
    Public I_SYNC_TASK As ITaskSync = TaskSyncActions.GetBuiltInSyncTask()
    Public IS_SEPARATE_WINDOW_ENABLED As Boolean = False

    Private Declare Function SetWindowPos Lib "user32" (ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal x As Int32, ByVal y As Int32, ByVal cx As Int32, ByVal cY As Int32, ByVal wFlags As Int32) As Integer

    Private Const SWP_NOMOVE As Int32 = &H2
    Private Const SWP_NOSIZE As Int32 = &H1
    ''' <summary>
    ''' With both flags set, SetWindowPos ignores the position and size arguments, so the zeros
    ''' passed by MakeWindowTop have no effect and only the z-order changes.
    ''' </summary>
    Private Const FLAGS = SWP_NOMOVE Or SWP_NOSIZE
    Private ReadOnly HWND_TOPMOST As New IntPtr(-1)
    Private ReadOnly HWND_NOTOPMOST As New IntPtr(-2)

#End Region

#Region "Events"

#End Region

#Region "Delegates"

#End Region

#Region "Methods"

#Region "Public"

    ''' <summary>
    ''' APP_TEMP_PATH must be set beforehand. If it is Nothing, Path.Combine throws, and the catch
    ''' skips the image and session steps.
    ''' </summary>
    Sub Init(appPath As String)
        Try
            ClearOTValues()
            ' ClearOTValues leaves the flag False, so it is set back to True before the values are
            ' reloaded.
            OT_AUTHENTICATED = True
            TaskActions.OpenDBConnection(appPath, OTDB)

            Dim fName As String = GetPluginFileName()
            Dim file As String = System.IO.Path.Combine(APP_TEMP_PATH, fName)

            ' The old image is removed first so the embedded tab image is written under the same
            ' name without clashing with an earlier copy.
            If System.IO.File.Exists(file) Then
                System.IO.File.Delete(file)
            End If

            HtmlHelper.EmbedImageToSourcePath(My.Resources.tab_n_task, fName)

            Actions.SetOTValues()

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the session fields, then pushes the blank values to the sync layer so it does not
    ''' keep the previous user.
    ''' </summary>
    Sub ClearOTValues()
        Try
            OT_USER_ID = 0
            OT_NAME = String.Empty
            OT_TOKEN = String.Empty
            OT_AUTHENTICATED = False
            Actions.SetOTValuesToSync()

        Catch ex As Exception
            Common.Func.LogData(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Without a host the text comes back unchanged. If the host's conversion throws, the error is
    ''' logged and the function returns Nothing.
    ''' </summary>
    Function ChangeLanguageForText(str As String) As String
        Try
            If PLUGIN_HOST IsNot Nothing Then Return PLUGIN_HOST.ConvertTextLanguage(str)
            Return str
        Catch ex As Exception
            Common.Func.LogData("ChangeLanguageForText", ex)
        End Try
    End Function

    ''' <summary>
    ''' There is no As clause, so the result is typed Object. It always holds "Task.png".
    ''' </summary>
    Function GetPluginFileName()
        Return String.Format("{0}.png", "Task")
    End Function

    NotInheritable Class WebbrowserExpandMethodType
        Public Const CHARACTER = "character"
        Public Const WORD = "word"
        Public Const SENTENCE = "sentence"
        Public Const TEXTEDIT = "textedit"
    End Class

    NotInheritable Class TaskDueType
        Public Const OVER_DUE = "OverDue"
        Public Const LATER = "Later"
        Public Const TODAY = "Today"
        Public Const TOMORROW = "Tomorrow"
    End Class

    ''' <summary>
    ''' If the resource name is not found, GetObject yields Nothing, so callers receive Nothing
    ''' rather than an exception.
    ''' </summary>
    Public Function GetResourceImage(imgName As String, darkImgName As String) As Image
        If Template.IS_DARK_THEME Then imgName = darkImgName
        Return CType(My.Resources.ResourceManager.GetObject(imgName), Image)
    End Function

    ''' <summary>
    ''' val1 is the light-theme value and val2 is the dark-theme value.
    ''' </summary>
    Function GetTemplateValue(val1 As String, val2 As String) As String
        If Template.IS_DARK_THEME Then
            Return val2
        Else
            Return val1
        End If
    End Function

    ''' <summary>
    ''' Pads to at least four digits: 42 gives "#0042" and 12345 gives "#12345".
    ''' </summary>
    Function ToTaskNumber(number As Long) As String
        Return $"#{number.ToString("0000")}"
    End Function

    ''' <summary>
    ''' Uses the text before the first "@": "15@host" gives 15. Text that is not numeric leaves uID
    ''' at 0 because TryParse fails.
    ''' </summary>
    Function UserID(data As String) As Long
        If data Is Nothing Then Return 0
        Dim uID As Long
        Try
            Long.TryParse(data.Split("@"c)(0), uID)
        Catch ex As Exception
            Common.Func.LogData("UserID", ex)
        End Try
        Return uID
    End Function

    Function IsOTTask(source As String) As Boolean
        Return TaskActions.IsOTTask(source)
    End Function

    Function ToAbsolutePath(fPath) As String
        Dim absPath As String = fPath
        If Not String.IsNullOrEmpty(fPath) Then
            absPath = Plugin.Func.ConvertApostrophe(New Uri(CStr(fPath), True).AbsoluteUri)
        End If
        ' Apostrophes get escaped so the path can sit in a single-quoted script string. The curly
        ' apostrophe and its percent-encoded form both become the HTML entity &#8217;.
        If Not String.IsNullOrEmpty(absPath) AndAlso (absPath.Contains("'") OrElse absPath.Contains("%E2%80%99") OrElse absPath.Contains("’")) Then
            absPath = absPath.Replace("'", "\'")
            absPath = absPath.Replace("’", "&#8217;")
            absPath = absPath.Replace("%E2%80%99", "&#8217;")
        End If
        Return absPath
    End Function

    Function EscapeSingleQuotes(content As String) As String
        If content Is Nothing Then
            Return ""
        Else
            ' Content that already contains \' is treated as escaped and is not converted again.
            ' Double quotes always become &quot;.
            If Not content.Contains("\'") Then
                ' The HTML entities are converted before the apostrophes are escaped, so any
                ' apostrophe the conversion produces is escaped too.
                content = Common.Func.ConvertHTMLToCharacter(content)
                content = content.Replace("'", "\'")
            End If
            content = content.Replace("""", "&quot;")
        End If
        Return content
    End Function

    Function ToFullDateTimeFormat(dt As Date) As String
        Dim str As String
        ' DateDiff counts calendar-day boundaries, so 23:50 yesterday counts as 1. A future date
        ' gives a negative count and uses the month-and-day form.
        Select Case DateDiff(DateInterval.Day, dt.Date, Now().Date)
            Case 0
                str = dt.ToShortTimeString()
            Case 1
                str = $"Yesterday {dt.ToShortTimeString()}"
            Case Else
                ' The year is prefixed only when it differs from the current year. The month
                ' abbreviation uses the invariant culture, while the time follows the current
                ' culture.
                str = $"{IIf(Not dt.Year = Now.Year, dt.Year & " ", "") & dt.ToString("MMM dd,", Globalization.CultureInfo.InvariantCulture)} {dt.ToShortTimeString()}"
        End Select
        Return str
    End Function

    Function ToGroupChatKey(gKey As String) As String
        If String.IsNullOrEmpty(gKey) Then
            Return String.Empty
        End If

        ' The current user's JKey server is prefixed so the same group key on different servers
        ' gives distinct keys.
        Return $"{BELREDOR.User.UserServices.GetCurrentUser().JKey.Server}_{gKey}"
    End Function

    Function ToCSSName(statusName As String, Optional remoteServerID As Long = 0) As String
        If String.IsNullOrEmpty(statusName) Then
            Return String.Empty
        End If

        ' "In Progress" with server 3 becomes "In Progress-3", then "inprogress-3" once the spaces
        ' are removed and the text is lowercased.
        If remoteServerID > 0 Then
            statusName = $"{statusName}-{remoteServerID}"
        End If

        Return statusName.Replace(" ", "").ToLower()
    End Function

    Function GetDeleteSyncKey(ByVal source As String, Optional remoteServerID As Long = 0) As String
        Return TaskActions.GetDeleteSyncKey(source, remoteServerID)
    End Function

    Function GetSyncKey(ByVal source As String, Optional remoteServerID As Long = 0) As String
        Return TaskActions.GetSyncKey(source, remoteServerID)
    End Function

    ''' <summary>
    ''' Task 7 gives "TR7".
    ''' </summary>
    Public Function GetReminderKey(taskID As Long) As String
        Return $"TR{taskID}"
    End Function

    Sub MakeWindowTop(hwnd As Long)
        ' Making the window topmost and then not topmost raises it above other normal windows
        ' without leaving it pinned on top.
        SetWindowPos(New IntPtr(hwnd), HWND_TOPMOST, 0, 0, 0, 0, FLAGS)
        SetWindowPos(New IntPtr(hwnd), HWND_NOTOPMOST, 0, 0, 0, 0, FLAGS)
    End Sub

#End Region

#Region "Private"

#End Region

#End Region


End Module
