Namespace OMDB
''' <summary>
''' Contails the Common Functions of all Classes.
''' </summary>
''' <remarks></remarks>
Public Class Common

#Region "Variables Declarations."
    ''' <summary>
    ''' Length of the random letter-and-digit prefix. A full ID is this prefix, then six time
    ''' digits, then any suffix.
    ''' </summary>
    Private Const UNIQUE_ALPHANUMERIC_SIZE As Short = 6
    Private Const UNIQUE_ALPHANUMERIC_DATA As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
    Private Shared ReadOnly SharedRandomGen As New Random()
#End Region


    ''' <summary>
    ''' Gets or creates the Unique AlphaNumeric ID.
    ''' </summary>
    ''' <returns>a string.ToString.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetUniqueAlphaNumericID(Optional ByVal uniqueIndx As String = "") As String
        Try
            Dim chars As String = UNIQUE_ALPHANUMERIC_DATA
            Dim charsLen As Short = CShort(chars.Length)
            Dim randomGen As Random = SharedRandomGen

            Dim sb As New System.Text.StringBuilder()
            SyncLock randomGen
            For counter As Integer = 1 To UNIQUE_ALPHANUMERIC_SIZE
                ' The upper bound of Random.Next is exclusive, so the index runs from 0 to 35 and
                ' Substring always stays inside the 36 characters.
                Dim randomindx As Integer = randomGen.[Next](0, charsLen)
                sb.Append(UNIQUE_ALPHANUMERIC_DATA.Substring(randomindx, 1))
            Next
            End SyncLock

            ''Add the Date Based Time (HHmmss) - 6 Length based Numeric
            sb.Append(Now.ToString("HHmmss", System.Globalization.CultureInfo.InvariantCulture))
            ' A suffix such as "7" after prefix "K3Z9QA" at 15:30:45 gives "K3Z9QA1530457", which
            ' is 13 characters.
            If Not String.IsNullOrEmpty(uniqueIndx) Then
                sb.Append(uniqueIndx)
            End If
            Return sb.ToString()
        Catch ex As Exception
            ' After logging, the function returns Nothing, so callers must handle a missing ID.
            DebugLog.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Converts the date without separator.
    ''' </summary>
    ''' <returns>a string</returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertDateWithoutSeparator(ByVal dt As Date) As String
        ' Eight digits, year first, so string order matches date order. Invariant culture keeps
        ' the digits independent of the user's locale.
        Return dt.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Converts the full date.
    ''' </summary>
    ''' <returns>a string</returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertFullDate(ByVal dt As Date) As String
        ' The escaped separators stay literal "-" and ":" instead of being replaced by the
        ' culture's separators.
        Return dt.ToString("yyyy\-MM\-dd HH\:mm\:ss", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Converts the date string.
    ''' </summary>
    ''' <returns>a string</returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertDateString(ByVal sdt As String) As Date
        Try
            Dim dt As Date
            ' If parsing fails, dt stays Date.MinValue and is returned without an exception.
            Date.TryParse(sdt, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt)
            Return dt
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Parse the User ID.
    ''' </summary>
    ''' <param name="data">The data.</param>
    ''' <returns>a long.</returns>
    ''' <remarks></remarks>
    Public Shared Function ToUserID(ByVal data As String) As Long
        Dim userId As Long = -1
        ' Only the text before the first "@" is parsed. If it is not a number, TryParse sets
        ' userId to 0, not -1. A Nothing argument throws.
        Long.TryParse(data.Split("@"c)(0), userId)
        Return userId
    End Function

    ''' <summary>
    ''' Determines if the server is version 1.9.33 or above.
    ''' </summary>
    ''' <param name="curServerVersion">The current server's version.</param>
    ''' <returns>a boolean.</returns>
    ''' <remarks></remarks>
    Public Shared Function Is_Above_1_9_33_Server(ByVal curServerVersion As Version) As Boolean
        Dim oldVersion As New Version(1, 9, 33)
        Return Common.IsLatestServer(curServerVersion, oldVersion) OrElse oldVersion.Equals(curServerVersion)
    End Function

    ''' <summary>
    ''' Determines if the server version is above the pass in version.
    ''' </summary>
    ''' <param name="curServerVersion">The current server's version.</param>
    ''' <param name="oldVersion">The version to compare</param>
    ''' <returns>a boolean.</returns>
    ''' <remarks></remarks>
    Public Shared Function IsLatestServer(ByVal curServerVersion As Version, ByVal oldVersion As Version) As Boolean
        Try
            If curServerVersion Is Nothing Then Return False
            ' Comparing to a Nothing oldVersion returns a positive value, so the result is True.
            Return curServerVersion.CompareTo(oldVersion) > 0
        Catch ex As Exception

        End Try
        Return False
    End Function

End Class
End Namespace
