' Decodes, and can build, annual licence keys in which every digit and month is written as a
' symbol from a substitution table chosen per company name. The constructor picks one table set
' from the Annual resource and fills mDays (symbols for digits 0–9) and mMonths (symbols for
' months 1–12). GetDateAndLicenceKey and GetdateSettings mirror each other over one fixed layout.
' Positions 1–7 hold the start date as day, month and year, and 8–14 hold the end date the same
' way. From 15 come length-prefixed groups for licences, version and purchase id. GetLicense and
' GetVersion each read a single field by walking the same layout from position 15.
Imports BELREDOR.OMLS

Partial Public Class OMNewAnnualKeyValidation
    Implements ILSKeyValidation
    ''' <summary>
    ''' The constructor replaces this with the resource's comma list, so the real size comes from
    ''' the resource. The index is the digit value and the element is its symbol.
    ''' </summary>
    Private mDays(9) As String
    ''' <summary>
    ''' Indexed by month number 1–12. The decoder never reads element 0.
    ''' </summary>
    Private mMonths(12) As String

    Private _maxLimitInYears As Int16 = 5
    Private _token As String
    Private _licenseExtra As Int16
    Private _prefix As String
    Private _startIndx As Int16
    Public Property ErrorMessage As String = String.Empty Implements ILSKeyValidation.ErrorMessage
    Public Property AlertMessage As String = String.Empty Implements ILSKeyValidation.AlertMessage
    Public Property RemainingDays As Long Implements ILSKeyValidation.RemainingDays
    Public Property BuildDate As Date Implements ILSKeyValidation.BuildDate
    Public Property IsExpired As Boolean Implements ILSKeyValidation.IsExpired
    Public Property StartDate As Date Implements ILSKeyValidation.StartDate
    Public Property EndDate As Date Implements ILSKeyValidation.EndDate
    Public Property Licences As Long Implements ILSKeyValidation.Licences
    Public Property PurchaseID As Long Implements ILSKeyValidation.PurchaseID
    Public Property Version As Integer Implements ILSKeyValidation.Version

    Public Sub New(pCompanyName As String)
        ' Chooses the table set. For example, a trimmed name of 14 characters gives 14 Mod 6 = 2,
        ' the third ";"-separated set. A Nothing name throws here.
        Dim _arrSeq As Int16 = pCompanyName.Trim.Length Mod 6

        ' The resource must have a "^^" split whose second part holds at least _arrSeq + 1 sets,
        ' each with day symbols, month symbols and token separated by "||". Otherwise the indexing
        ' below throws.
        Dim arr() As String = Split(My.Resources.Annual, "^^")
        Dim firstpart() As String = Split(arr(0), "||")
        Dim secondpart() As String = Split(Split(arr(1), ";")(_arrSeq), "||")

        mDays = Split(secondpart(0), ",")
        mMonths = Split(secondpart(1), ",")
        _prefix = firstpart(0)
        ' TryParse leaves the field at 0 when the text is not a number.
        Int16.TryParse(firstpart(1), _licenseExtra)
        Int16.TryParse(firstpart(2), _startIndx)
        _token = secondpart(2)

    End Sub

    ''' <summary>
    ''' Outputs are appended to with &amp;, so callers should pass empty strings. A symbol that
    ''' matches no table entry adds nothing, which makes that field shorter instead of raising an
    ''' error.
    ''' </summary>
    Private Sub GetdateSettings(pstrDateKey As String, ByRef pStartDay As String, ByRef pStartMonth As String, ByRef pStartYear As String, ByRef pEndDay As String, ByRef pEndMonth As String, ByRef pEndYear As String, ByRef pLicences As Long, ByRef pPurchaseid As Long, ByRef pVersion As Integer)
        Try
            Dim pdateCount As Integer
            Dim plen As Integer
            'Decode the Start date
            'First 2 characters represent the exact day in decoded form.
            For pdateCount = 1 To 2
                For plen = 0 To 9
                    ' The key character is upper-cased before comparing, so keys match
                    ' case-insensitively only if the table symbols are upper-case.
                    If mDays(plen) = UCase(Mid(pstrDateKey, pdateCount, 1)) Then
                        pStartDay = pStartDay & plen
                        Exit For
                    End If
                Next plen
            Next pdateCount

            'Third character represents the month in decoded form
            For plen = 1 To 12
                If mMonths(plen) = UCase(Mid(pstrDateKey, 3, 1)) Then
                    ' Formats as two digits, so month 3 becomes "03". If no symbol matches,
                    ' pStartMonth keeps its incoming value.
                    pStartMonth = Format(plen, "00")
                    Exit For
                End If
            Next

            'Next 4 characters represent the year in decoded form.
            For pdateCount = 4 To 7
                For plen = 0 To 9
                    If mDays(plen) = UCase(Mid(pstrDateKey, pdateCount, 1)) Then
                        pStartYear = pStartYear & plen
                        Exit For
                    End If
                Next plen
            Next pdateCount

            'Decode the End date
            'First 2 characters represent the exact daty in decoded form.
            For pdateCount = 8 To 9
                For plen = 0 To 9
                    If mDays(plen) = UCase(Mid(pstrDateKey, pdateCount, 1)) Then
                        pEndDay = pEndDay & plen
                        Exit For
                    End If
                Next plen
            Next pdateCount

            'Third character represents the month in decoded form
            For plen = 1 To 12
                If mMonths(plen) = UCase(Mid(pstrDateKey, 10, 1)) Then
                    pEndMonth = Format(plen, "00")
                    Exit For
                End If
            Next plen
            'Next 4 characters represent the year in decoded form.
            For pdateCount = 11 To 14
                For plen = 0 To 9
                    If mDays(plen) = UCase(Mid(pstrDateKey, pdateCount, 1)) Then
                        pEndYear = pEndYear & plen
                        Exit For
                    End If
                Next plen
            Next pdateCount

            ' The licence group starts at 15. One symbol gives the digit count N, and N digit
            ' symbols follow at 16 to 15+N. For example, a count symbol decoding to 2 puts licence
            ' digits at 16–17 and the version count at 18.
            Dim nLen As Integer
            Dim strValue As String
            Dim strLen As Long
            'decode the Licences
            nLen = 15
            strValue = String.Empty

            For plen = 0 To 9
                If mDays(plen) = UCase(Mid(pstrDateKey, nLen, 1)) Then
                    strValue = plen
                    Exit For
                End If
            Next

            strLen = Val(strValue)

            ' A zero count ends decoding here, so pLicences, pVersion and pPurchaseid keep
            ' whatever the caller passed in.
            If (strLen = 0) Then
                Exit Sub
            End If


            nLen = nLen + 1
            strValue = String.Empty

            For pdateCount = nLen To (nLen + strLen - 1)
                For plen = 0 To 9
                    If mDays(plen) = UCase(Mid(pstrDateKey, pdateCount, 1)) Then
                        strValue = strValue & plen
                        Exit For
                    End If
                Next

            Next

            ' Implicit string-to-Long conversion. An empty strValue throws, and the Catch below
            ' rewraps it.
            pLicences = strValue

            ' nLen now points at the version group's count symbol, just past the licence digits.
            nLen = (nLen + strLen)

            strValue = ""
            For plen = 0 To 9
                If mDays(plen) = (Mid(pstrDateKey, nLen, 1)).ToUpperInvariant Then
                    strValue = plen
                    Exit For
                End If
            Next

            strLen = Val(strValue)

            If (strLen = 0) Then
                Exit Sub
            End If

            nLen = nLen + 1
            strValue = ""

            For pdateCount = nLen To (nLen + strLen - 1)
                For plen = 0 To 9
                    If mDays(plen) = (Mid(pstrDateKey, pdateCount, 1)).ToUpperInvariant Then
                        strValue = strValue & plen
                        Exit For
                    End If
                Next
            Next

            ' CLng yields a Long that is then narrowed to the Integer pVersion.
            pVersion = CLng(strValue)

            nLen = (nLen + strLen)

            strValue = String.Empty
            For plen = 0 To 9
                If mDays(plen) = UCase(Mid(pstrDateKey, nLen, 1)) Then
                    strValue = plen
                    Exit For
                End If
            Next plen

            strLen = Val(strValue)

            ' The purchase group is absent when the encoder saw a zero id, and its count then
            ' decodes as 0.
            If (strLen = 0) Then
                Exit Sub
            End If

            nLen = nLen + 1
            strValue = String.Empty

            For pdateCount = nLen To (nLen + strLen - 1)
                For plen = 0 To 9
                    If mDays(plen) = UCase(Mid(pstrDateKey, pdateCount, 1)) Then
                        strValue = strValue & plen
                        Exit For
                    End If
                Next

            Next

            pPurchaseid = strValue
        Catch ex As Exception
            ' Every failure surfaces as a plain Exception whose text carries only the inner
            ' message, prefixed with a fixed label.
            Throw New Exception("*** Error in LSPartialGetDateSettings: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Inverse of GetdateSettings. pStartDate and pEndDate are read as eight-digit DDMMYYYY
    ''' strings, and non-digit characters make CInt throw. The output is the symbol string in the
    ''' same positions the decoder reads.
    ''' </summary>
    Private Function GetDateAndLicenceKey(pStartDate As String, ByVal pEndDate As String, ByVal pLicences As Long, ByVal pPurchaseid As Long, ByVal pVersion As Integer) As String
        Dim pdate As String
        Dim pLen As String
        Dim i As Integer
        'Encode start & end date..

        pdate = mDays(CInt(Mid(pStartDate, 1, 1)))
        pdate = pdate & mDays(CInt(Mid(pStartDate, 2, 1)))
        ' Characters 3–4 form the month number 1–12, which picks one mMonths symbol. The encoded
        ' date therefore takes 7 symbols, not 8.
        pdate = pdate & mMonths(CInt(Mid(pStartDate, 3, 2)))
        pdate = pdate & mDays(CInt(Mid(pStartDate, 5, 1)))
        pdate = pdate & mDays(CInt(Mid(pStartDate, 6, 1)))
        pdate = pdate & mDays(CInt(Mid(pStartDate, 7, 1)))
        pdate = pdate & mDays(CInt(Mid(pStartDate, 8, 1)))

        pdate = pdate & mDays(CInt(Mid(pEndDate, 1, 1)))
        pdate = pdate & mDays(CInt(Mid(pEndDate, 2, 1)))
        pdate = pdate & mMonths(CInt(Mid(pEndDate, 3, 2)))
        pdate = pdate & mDays(CInt(Mid(pEndDate, 5, 1)))
        pdate = pdate & mDays(CInt(Mid(pEndDate, 6, 1)))
        pdate = pdate & mDays(CInt(Mid(pEndDate, 7, 1)))
        pdate = pdate & mDays(CInt(Mid(pEndDate, 8, 1)))

        pLen = Trim(pLicences)
        ' The digit count itself is written as one mDays symbol, so each number may have at most 9
        ' digits. For example, licences 25 become the symbols for 2, 2 and 5.
        pdate = pdate & mDays(Len(pLen))
        For i = 1 To Len(pLen)
            pdate = pdate & mDays(CInt(Mid(pLen, i, 1)))
        Next
        pLen = Trim(pVersion)
        pdate = pdate & mDays(Len(pLen))
        For i = 1 To Len(pLen)
            pdate = pdate & mDays(CInt(Mid(pLen, i, 1)))
        Next

        ' A zero purchase id writes no group at all, which is why the decoder stops on a zero
        ' count.
        If (pPurchaseid <> 0) Then
            pLen = Trim(pPurchaseid)
            pdate = pdate & mDays(Len(pLen))
            For i = 1 To Len(pLen)
                pdate = pdate & mDays(CInt(Mid(pLen, i, 1)))
            Next
        End If

        Return pdate
    End Function


    ''' <summary>
    ''' Reads only the licence group at position 15. It returns the Long's default 0 when the count
    ''' symbol decodes as 0 or matches nothing.
    ''' </summary>
    Public Function GetLicense(ByVal pDateKey As String) As Long Implements ILSKeyValidation.GetLicense
        Try
            Dim nLen As Integer
            Dim plen As Integer
            Dim strValue As String
            Dim strLen As Long
            'decode the Licences
            nLen = 15
            strValue = String.Empty

            For plen = 0 To 9
                If mDays(plen) = (Mid(pDateKey, nLen, 1)).ToUpperInvariant Then
                    strValue = plen
                    Exit For
                End If
            Next

            strLen = Val(strValue)

            If (strLen = 0) Then
                Exit Function
            End If

            strValue = String.Empty
            nLen = nLen + 1

            For I As Integer = nLen To (nLen + strLen - 1)
                For plen = 0 To 9
                    If mDays(plen) = (Mid(pDateKey, I, 1)).ToUpperInvariant Then
                        strValue = strValue & plen
                        Exit For
                    End If
                Next

            Next

            ' CType throws on an empty string, and the Catch below turns that into the GetLicense
            ' error.
            Return CType(strValue, Long)
        Catch ex As Exception
            Throw New Exception("*** Error in GetLicense: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Reads the version by first skipping the licence group, using its count, and then reading the
    ''' version's own count and digits. It returns 0 when the version count decodes as 0.
    ''' </summary>
    Public Function GetVersion(ByVal pDateKey As String) As Integer Implements ILSKeyValidation.GetVersion
        Dim strValue As String = ""
        Try
            Dim nLen As Integer
            Dim plen As Integer
            Dim strLen As Long

            'decode the Licences
            nLen = 15
            strValue = ""

            For plen = 0 To 9
                If mDays(plen) = (Mid(pDateKey, nLen, 1)).ToUpperInvariant Then
                    strValue = plen
                    Exit For
                End If
            Next

            strLen = Val(strValue)
            ' Jumps past the licence count symbol and its digits. For example, a licence count of
            ' 2 gives 15 + 1 + 2 = 18, the version count position.
            nLen = nLen + 1 + strLen

            strValue = ""

            For plen = 0 To 9
                If mDays(plen) = (Mid(pDateKey, nLen, 1)).ToUpperInvariant Then
                    strValue = plen
                    Exit For
                End If
            Next

            strLen = Val(strValue)

            If (strLen = 0) Then
                Exit Function
            End If

            nLen = nLen + 1
            strValue = ""

            For I As Integer = nLen To (nLen + strLen - 1)
                For plen = 0 To 9
                    If mDays(plen) = (Mid(pDateKey, I, 1)).ToUpperInvariant Then
                        strValue = strValue & plen
                        Exit For
                    End If
                Next
            Next

            ' CLng result is narrowed to Integer on return. An empty strValue throws here, and the
            ' Catch below wraps it.
            Return CLng(strValue)
        Catch ex As Exception
            Throw New Exception("*** Error in GetVersion: " & ex.Message)
        End Try

    End Function
End Class
