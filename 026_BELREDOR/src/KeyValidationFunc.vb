#Region "Imports"

Imports System.Math

#End Region

Public Class KeyValidationFunc

    ''' <summary>
    ''' Builds a code of the whole-day count from the reference date, then "Z", then the two-digit
    ''' hour, minute and second, so Dec/06/2011 13:05:09 gives "1Z130509"; Decode reverses this.
    ''' </summary>
    Public Shared Function Encode(ByVal pDate As Date) As String
        Try
            Dim lintBasicDate As Long
            Dim lszResults As String

            lintBasicDate = DateDiff("d", ConvertDateString("Dec/05/2011"), pDate, vbSunday)
            lszResults = lintBasicDate & "Z" & pDate.ToString("HH") & pDate.ToString("mm") & pDate.ToString("ss")

            Return lszResults
        Catch ex As Exception
            DebugLog.Write("*** Error in Encode: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reverses Encode by reading the day count before the first "Z" and fixed two-character hour,
    ''' minute and second fields after it. On any failure, such as a missing "Z", it logs and ends
    ''' with no Return, so the caller gets the default Date.
    ''' </summary>
    Public Shared Function Decode(ByVal pCode As String) As Date
        Try
            Dim lintBasicDate As Integer
            Dim lszResults As Date
            Dim lszHour As String
            Dim lszMin As String
            Dim lszSec As String

            lintBasicDate = CInt(Val(Mid(pCode, 1, InStr(1, pCode, "Z") - 1)))
            lszHour = Mid(pCode, InStr(1, pCode, "Z") + 1, 2)
            lszMin = Mid(pCode, InStr(1, pCode, "Z") + 3, 2)
            lszSec = Mid(pCode, InStr(1, pCode, "Z") + 5, 2)

            lszResults = DateAdd(DateInterval.Day, lintBasicDate, ConvertDateString("Dec/05/2011"))

            Dim ldtTemp As New TimeSpan(CInt(lszHour), CInt(lszMin), CInt(lszSec))
            lszResults = lszResults.Add(ldtTemp)

            Return lszResults
        Catch ex As Exception
            DebugLog.Write("*** Error in Decode: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Checks only the shape of the key: exactly two hyphens, giving three parts. Empty text splits
    ''' into one part and fails.
    ''' </summary>
    Public Shared Function IsValidKey(ByVal key As String) As Boolean
        Try
            Dim tmpAry As String()
            tmpAry = Split(key, "-")
            If tmpAry.Length = 3 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A trial key differs only by needing three hyphens, giving four parts such as "A-B-C-D".
    ''' </summary>
    Public Shared Function IsValidTrialKey(ByVal key As String) As Boolean
        Try
            Dim tmpAry As String()
            tmpAry = Split(key, "-")
            If tmpAry.Length = 4 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
            Return Nothing
        End Try
    End Function

End Class
