' Converts Boolean flags to and from CSV text and turns a numeric file name into a DateTime.
Imports System.Security.Cryptography
Imports BELREDOR.ValvaTec.Func


Public Class CsvCommon


    ''' <summary>
    ''' True gives "1" and False an empty string; CBoolean reads only an exact "1" back as True.
    ''' </summary>
    Public Shared Function CBit(val As Boolean) As String
        Return CType(IIf(val, "1", ""), String)
    End Function
    Public Shared Function CBoolean(val As String) As Boolean
        Return val.Equals("1")
    End Function

    Public Shared Function ConvertFileNameToDate(filenameWithoutExtension As String) As DateTime
        Try
            Dim y As Short
            Dim M As Short
            Dim d As Short
            Integer.TryParse(Left(filenameWithoutExtension, 4), y)
            ' Names over six characters are read as yyyyMMdd, and shorter ones as yyyyMM with day
            ' 1; any invalid part makes DateTime throw, so Nothing (MinValue) is returned.
            If filenameWithoutExtension.Length > 6 Then
                Integer.TryParse(Right(filenameWithoutExtension, 2), d)
                Integer.TryParse(filenameWithoutExtension.Substring(4, 2), M)
                Return New DateTime(y, M, d)
            Else
                Integer.TryParse(Right(filenameWithoutExtension, 2), M)
                Return New DateTime(y, M, 1)
            End If
        Catch ex As Exception
            AppendFile(ex)
        End Try
        Return Nothing
    End Function


End Class
