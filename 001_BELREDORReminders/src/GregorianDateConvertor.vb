''' <summary>
''' Gregorian implementation of IDateConvertor: both display methods call
''' Plugin.TaskActions.DisplayRomeDateOnlyFormat, ToGregorianDate returns its input unchanged, and
''' TodayCultureDate is simply Now. GetCultureInfo returns the invariant culture when
''' IS_PERSIAN_CALENDAR is set and the current culture otherwise.
''' </summary>
Public Class GregorianDateConvertor
    Implements IDateConvertor
    Public Function DisplayRomeDateOnlyFormat(ByVal dt As Date) As String Implements IDateConvertor.DisplayRomeDateOnlyFormat
        Return Plugin.TaskActions.DisplayRomeDateOnlyFormat(dt)
    End Function

    Public Function DisplayRomeDateOnlyFormatFromGregorian(ByVal dt As Date) As String Implements IDateConvertor.DisplayRomeDateOnlyFormatFromGregorian
        Return Plugin.TaskActions.DisplayRomeDateOnlyFormat(dt)
    End Function

    Public Function ToGregorianDate(ByVal dt As String) As String Implements IDateConvertor.ToGregorianDate
        Return dt
    End Function

    Public Function TodayCultureDate() As Date Implements IDateConvertor.TodayCultureDate
        Return Now
    End Function

    Public Function GetCultureInfo() As Globalization.CultureInfo Implements IDateConvertor.GetCultureInfo
        If (IS_PERSIAN_CALENDAR) Then
            Return Globalization.CultureInfo.InvariantCulture
        Else
            Return Globalization.CultureInfo.CurrentCulture
        End If

    End Function


End Class
