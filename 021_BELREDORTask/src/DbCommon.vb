Namespace Global.BELREDOR
Public Class DbCommon

    Public Shared Function ConvertFullDate(dt As DateTime) As String
        ' The backslashes make the dashes and colons literal, and InvariantCulture fixes the
        ' digits and calendar. So a time of 14:37:09 always ends in "14:37:09", whatever the
        ' machine's locale.
        Return dt.ToString("yyyy\-MM\-dd HH\:mm\:ss", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Shared Function ConvertFullDateWithoutSecond(dt As DateTime) As String
        Return dt.ToString("yyyy\-MM\-dd HH\:mm", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Shared Function ConvertFullDateToSystemFormat(dt As DateTime) As String
        ' Joins the current culture's short date and short time patterns with a space. Anything
        ' those patterns omit, such as seconds in many locales, is missing from the output.
        Dim dateTimeFormat As String = String.Format("{0} {1}", Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern, Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)
        Return dt.ToString(dateTimeFormat, System.Globalization.CultureInfo.CurrentCulture)
    End Function

    Public Shared Function ConvertFullDateEmptyHours(dt As DateTime) As String
        ' Only the date part is formatted, and the time is always the literal "00:00:00". A value
        ' at 14:37:09 therefore prints as midnight, while dt itself is unchanged.
        Return dt.ToString("yyyy\-MM\-dd 00:00:00", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ' "1"/"true" (any case) as sent in the sync JSON.
    Public Shared Function CStrBoolean(val As String) As Boolean
        ' Accepts only "1" or "true" in any letter case. Anything else gives False, including
        ' Nothing, "0" and " true" with a leading space.
        Return val = "1" OrElse String.Equals(val, "true", StringComparison.OrdinalIgnoreCase)
    End Function

    Public Shared Function ConvertDate(dt As DateTime) As String
        Return dt.ToString("yyyy\-MM\-dd", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    'Convert the message for SQL executing
    Public Shared Function ToSQL(message As String) As String
        Try
            ' Nothing and "" both give "", so callers never get Nothing back.
            If String.IsNullOrEmpty(message) Then Return String.Empty
            ' Each single quote is doubled so the text can sit inside a '...' SQL literal; for
            ' example, it's becomes it''s.
            Return Replace(message, "'", "''")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function CBit(val As Boolean?) As Integer
        If Not val.HasValue Then Return 0
        ' Nothing maps to 0, so a missing value is stored the same way as False.
        Return IIf(val.Value, 1, 0)
    End Function

    Public Shared Function CBoolean(val As Integer?) As Boolean
        If Not val.HasValue Then Return False
        ' Only exactly 1 gives True; 0, 2, -1 and Nothing all give False.
        Return IIf(val.Value = 1, True, False)
    End Function
End Class
End Namespace
