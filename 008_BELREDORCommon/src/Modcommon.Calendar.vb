' Members of Modcommon that the calendar (001) and leave (005) plug-ins call unqualified.
Partial Public Module Modcommon

    ''' <summary>Set by a detail form opened inside the month view, which draws its own padding.</summary>
    Public IS_CUSTOM_PADDING As Boolean

    ''' <summary>Reminder.ModuleType codes.</summary>
    Public NotInheritable Class ModuleName
        Public Const TaskDeadline As String = "TD"
    End Class

    ''' <summary>A date and time in the system's short date and short time patterns.</summary>
    Public Function ToSystemDateTimeFormat(dt As Date) As String
        Dim f = Globalization.CultureInfo.CurrentCulture.DateTimeFormat
        Return dt.ToString(f.ShortDatePattern & " " & f.ShortTimePattern)
    End Function

    ''' <summary>A date in the system's short date pattern.</summary>
    Public Function ToShortDate(dt As Date) As String
        Return dt.ToString(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
    End Function

    ''' <summary>A stored date or date text as a DateTime; Date.MinValue when it is none.</summary>
    Public Function CToDateTime(val As Object) As DateTime
        If val Is Nothing OrElse Not IsDate(val) Then Return Date.MinValue
        Return CDate(val)
    End Function

    Public Function CBitToBoolean(val As String) As Boolean
        Return Func.CBitToBoolean(val)
    End Function

    Public Function HttpHtmlDecode(msg As String) As String
        Return CStr(Func.HttpHtmlDecode(msg))
    End Function

    Public Function GetNewGuid() As String
        Return Guid.NewGuid().ToString()
    End Function

    ''' <summary>Undoes the \' escaping a page's script string carries back.</summary>
    Public Function DecodeEscapeSingleQuotes(content As String) As String
        If content Is Nothing Then Return ""
        Return content.Replace("\'", "'")
    End Function

End Module

Partial Public Class Func
    ''' <summary>True for a user the server has deleted (a known user marked deleted).</summary>
    Public Shared Function IsDeletedUser(userID As Long) As Boolean
        Dim u = BELREDOR.User.UserServices.GetUser(userID)
        Return u IsNot Nothing AndAlso u.IsDeletedUser
    End Function

End Class
