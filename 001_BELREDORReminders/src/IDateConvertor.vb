''' <summary>
''' Converts dates between culture display strings and Gregorian form, and supplies today's culture
''' date and culture.
''' </summary>
Public Interface IDateConvertor
    Function DisplayRomeDateOnlyFormat(ByVal dt As DateTime) As String
    Function DisplayRomeDateOnlyFormatFromGregorian(ByVal dt As DateTime) As String
    Function ToGregorianDate(ByVal dt As String) As String
    Function TodayCultureDate() As DateTime
    Function GetCultureInfo() As Globalization.CultureInfo
End Interface
