' Persian implementation of IDateConvertor: dates are formatted as yyyy/MM/dd, input text is
' parsed into that layout, and today's date is rebuilt from System.Globalization.PersianCalendar
' parts. Parsing always uses the invariant culture.
Imports BELREDOR.Common

Public Class PersianDateConvertor
    Implements IDateConvertor

    Public Function DisplayRomeDateOnlyFormat(ByVal dt As Date) As String Implements IDateConvertor.DisplayRomeDateOnlyFormat
        Return dt.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function DisplayRomeDateOnlyFormatFromGregorian(ByVal dt As Date) As String Implements IDateConvertor.DisplayRomeDateOnlyFormatFromGregorian
        ' No culture is passed, so separators and digits follow the current culture, unlike the
        ' invariant formatting above.
        Return dt.ToString("yyyy/MM/dd")
    End Function

    Public Function ToGregorianDate(ByVal dt As String) As String Implements IDateConvertor.ToGregorianDate
        ' CDate parses using the current culture; text that cannot be read as a date throws
        ' InvalidCastException to the caller.
        Return CDate(dt).ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function TodayCultureDate() As Date Implements IDateConvertor.TodayCultureDate
        Try
            Dim myCal As New System.Globalization.PersianCalendar
            ' The Persian year, month and day are stored in an ordinary DateTime, so its Year
            ' property holds the Persian year and its DayOfWeek is computed as if those numbers
            ' were Gregorian. If construction throws, the error is logged and the function returns
            ' DateTime's default value.
            Dim td As New DateTime(myCal.GetYear(Now), myCal.GetMonth(Now), myCal.GetDayOfMonth(Now), myCal.GetHour(Now), myCal.GetMinute(Now), myCal.GetSecond(Now))
            Return td
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function GetCultureInfo() As Globalization.CultureInfo Implements IDateConvertor.GetCultureInfo
        Return Globalization.CultureInfo.InvariantCulture
    End Function
End Class
