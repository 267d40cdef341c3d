' Module-wide state and helpers for a leave-administration plug-in: shared fields for the plug-in
' host, its id, a temp path, a database handle and a calendar flag, plus text, date, JSON and path
' conversions. Several helpers read these fields, so the host and calendar flag must be set before
' translation or culture lookup runs. Theme-dependent helpers choose a light or dark value from
' IS_DARK_THEME.
Imports BELREDOR.Common.Func
Imports BELREDOR.Common.Template
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.OTDatabase

Module ModCommon

#Region "Const"

    ''' <summary>
    ''' ChangeLanguageForText calls through this; if it is still Nothing, the call throws, and the
    ''' error is logged and Nothing is returned.
    ''' </summary>
    Public PLUGIN_HOST As Plugin.IPluginHost

    Public PLUGIN_ID As String

    Public APP_TEMP_PATH As String

    Public OTDB As OTDatabase

    ''' <summary>
    ''' When True, GetCultureInfo returns the invariant culture instead of the current one.
    ''' </summary>
    Public IS_PERSIAN_CALENDAR As Boolean

#End Region

#Region "Convert"

    Public Function ChangeLanguageForText(ByVal str As String) As String
        Try
            Return PLUGIN_HOST.ConvertTextLanguage(str)

        Catch ex As Exception
            LogData("ChangeLanguageForText", ex)
        End Try
    End Function

    ''' <summary>
    ''' Under the dark theme the second name is used; a name with no matching resource gives Nothing
    ''' from GetObject.
    ''' </summary>
    Public Function GetResourceImage(ByVal imgName As String, ByVal darkImgName As String) As Image
        If IS_DARK_THEME Then imgName = darkImgName
        Return My.Resources.ResourceManager.GetObject(imgName)
    End Function

    Public Function GetTemplateValue(ByVal val1 As String, ByVal val2 As String) As String
        If IS_DARK_THEME Then
            Return val2
        Else
            Return val1
        End If
    End Function

    Public Function ToClassObject(Of T)(ByVal s As String) As T
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(s)
    End Function

    Public Function ToObjectToString(ByVal obj) As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(obj)
    End Function

    Public Function EscapeSingleQuotes(ByVal content As String) As String
        If content Is Nothing Then
            Return ""
        Else
            ' Text already holding \' counts as escaped and skips HTML conversion and quote
            ' escaping, but double quotes always become &quot;; null gives "".
            If Not content.Contains("\'") Then
                content = ConvertHTMLToCharacter(content)
                content = content.Replace("'", "\'")
            End If
            Return content.Replace("""", "&quot;")
        End If
    End Function

    Public Function ToAbsolutePath(ByVal fPath) As String

        Dim value As String = fPath
        If Not String.IsNullOrEmpty(fPath) Then
            ' The Uri constructor needs an absolute path or URI and throws otherwise, with nothing
            ' here catching it; a local path comes back in its file URI form.
            value = Plugin.Func.ConvertApostrophe(New Uri(fPath, True).AbsoluteUri)
        End If

        If Not String.IsNullOrEmpty(value) Then
            ' Straight apostrophes get a backslash, and curly ones, raw or percent-encoded, become
            ' &#8217;; null or empty input comes back unchanged.
            If value.Contains("'") OrElse value.Contains("%E2%80%99") OrElse value.Contains("’") Then
                value = value.Replace("'", "\'")
                value = value.Replace("’", "&#8217;")
                value = value.Replace("%E2%80%99", "&#8217;")
            End If
        End If

        Return value
    End Function

    Public Function ConvertDisplayLeaveDate(ByVal dt As DateTime) As String
        ' The year is dropped only for dates in the current year, and the invariant culture keeps
        ' English month names: a date this year gives "Mar 05", and one from any other year gives
        ' "Mar 05, " followed by its year.
        If dt.Year = Now.Year Then
            Return dt.ToString("MMM dd", System.Globalization.CultureInfo.InvariantCulture)
        Else
            Return dt.ToString("MMM dd, yyyy", System.Globalization.CultureInfo.InvariantCulture)
        End If
    End Function

    Public Function ConvertSystemTime(ByVal dt As Date) As String
        Return dt.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)
    End Function

    Public Function ZeroToEmpty(ByVal val As Long) As String
        ' IIf returns an Object that is converted to String on return, so 3 gives "3", while 0 and
        ' any negative value give "".
        Return IIf(val > 0, val, "")
    End Function

    Public Function ConvertDateToDisplay(ByVal dt As DateTime, ByVal isEveryYear As Boolean) As String
        ' Unlike ConvertDisplayLeaveDate, this uses the current culture and lets the caller drop
        ' the year; on an exception it logs and returns Nothing.
        Try
            If isEveryYear Then
                Return dt.ToString("MMM dd")
            Else
                Return dt.ToString("MMM dd, yyyy")
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function FormatDateOnly(ByVal dt As Date) As String
        Return dt.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function GetCultureInfo() As System.Globalization.CultureInfo
        ' The invariant culture formats with the Gregorian calendar.
        If IS_PERSIAN_CALENDAR Then Return System.Globalization.CultureInfo.InvariantCulture

        Return Globalization.CultureInfo.CurrentCulture
    End Function
#End Region

#Region "Class"

    ''' <summary>
    ''' Two-letter codes for report periods, from today through last quarter, plus a custom one.
    ''' </summary>
    Friend NotInheritable Class LeaveReportDateType
        Public Const TODAY As String = "TO"
        Public Const THIS_WEEK As String = "TW"
        Public Const THIS_MONTH As String = "TM"
        Public Const THIS_QUARTER As String = "TQ"
        Public Const YESTERDAY As String = "YE"
        Public Const LAST_WEEK As String = "LW"
        Public Const LAST_MONTH As String = "LM"
        Public Const LAST_QUARTER As String = "LQ"
        Public Const CUSTOM As String = "CU"
    End Class

    ' The plug-in message type (mt) of a leave status packet; the calendar sends the same call with 5.
    Friend Enum CPLType As Short
        Comment = 5
    End Enum

#End Region

End Module
