''' <summary>
''' Checks a registration ID against a company name by decoding a header from the ID and rebuilding
''' a key from it. IsRegistrationValid strips hyphens and two leading characters. GetDateSettings
''' turns header letters back into day, month, licence count and purchase ID through the two letter
''' tables. GenRegistrationKey re-encodes these with GetDateAndLicenceKey, folds them with the
''' company name into a checksum, and the result is compared with the rest of the ID. The
''' constructor fills the tables the other methods rely on, and any exception makes
''' IsRegistrationValid return False.
''' </summary>
Public Class KeyValidation
    ''' <summary>
    ''' Maps a digit 0-9 to a letter by index; decoding searches the array for a letter and uses the
    ''' index it is found at.
    ''' </summary>
    Private mDays As String() = New String(9) {}
    ''' <summary>
    ''' Has 13 slots; index 0 stays Nothing and months use indexes 1-12.
    ''' </summary>
    Private mMonths As String() = New String(12) {}

    Public Sub New()

        ' day's names
        mDays.SetValue("O", 0)
        mDays.SetValue("S", 1)
        mDays.SetValue("R", 2)
        mDays.SetValue("A", 3)
        mDays.SetValue("Z", 4)
        mDays.SetValue("X", 5)
        mDays.SetValue("Q", 6)
        mDays.SetValue("M", 7)
        mDays.SetValue("D", 8)
        mDays.SetValue("J", 9)

        ' month's names
        mMonths.SetValue("N", 1)
        mMonths.SetValue("W", 2)
        mMonths.SetValue("J", 3)
        mMonths.SetValue("K", 4)
        mMonths.SetValue("A", 5)
        mMonths.SetValue("I", 6)
        mMonths.SetValue("F", 7)
        mMonths.SetValue("T", 8)
        mMonths.SetValue("C", 9)
        mMonths.SetValue("B", 10)
        mMonths.SetValue("Q", 11)
        mMonths.SetValue("X", 12)
    End Sub


    Public Function IsRegistrationValid(ByVal pCompanyName As String, ByVal pRegId As String) As Boolean
        Dim valid = False
        Dim sDate As String = ""
        Dim sMonth As String = ""
        Dim licences As Integer
        Dim purchaseid As Int64
        Dim regId As String
        Dim genRegKey As String
        Dim sPurchaseId As String
        Try
            pRegId = Replace(pRegId, "-", "")


            ' Mid from 3 drops the first two characters, and the decoded values come back through
            ' the ByRef arguments.
            Call GetDateSettings(Mid(pRegId, 3), sDate, sMonth, licences, purchaseid)
            ' only proceed on successfully validation of date  
            If IsNumeric(sDate) And IsNumeric(sMonth) And IsNumeric(licences) And IsNumeric(purchaseid) Then
                ' register key  gen
                sPurchaseId = Trim(Str(purchaseid))
                ' Day and month are joined as text, e.g. day 07 and month 11 give "0711", which
                ' GetDateAndLicenceKey splits again into two day digits and a month.
                genRegKey = GenRegistrationKey(pCompanyName, sDate & sMonth, licences, purchaseid)
                If genRegKey <> "" Then
                    ' Skips 2 prefix characters, 7 header characters and the purchase ID digits,
                    ' e.g. a 4-digit purchase ID puts the key at position 14; the comparison
                    ' ignores case.
                    regId = (Mid(pRegId, 10 + Len(sPurchaseId))).ToUpperInvariant

                    If genRegKey.ToUpperInvariant = regId Then valid = True
                End If
            End If
        Catch ex As Exception
            valid = False
        End Try
        Return valid
    End Function

    Private Sub GetDateSettings(ByVal pDateKey As String, ByRef pdate As String, ByRef pMonth As String, ByRef pLicences As Integer, ByRef pPurchaseid As Long)
        Dim i, j As Integer
        Dim idLength As Long
        Dim splitKey As String = ""
        Try
            'get day
            For j = 1 To 2
                For i = 0 To 9
                    ' A character with no match in the table adds no digit, so pdate can come out
                    ' short or empty, and an empty value fails the IsNumeric test in the caller.
                    If mDays(i) = Mid(pDateKey, j, 1).ToUpperInvariant Then pdate &= CStr(i) : Exit For
                Next
            Next
            'get month
            For i = 1 To 12
                If mMonths(i) = Mid(pDateKey, 3, 1).ToUpperInvariant Then pMonth = CStr(i) : Exit For
            Next
            'get licence
            For j = 4 To 6
                For i = 0 To 9
                    If mDays(i) = Mid(pDateKey, j, 1).ToUpperInvariant Then splitKey &= CStr(i) : Exit For
                Next
            Next

            pLicences = Val(splitKey)
            'get add info
            splitKey = ""
            For i = 0 To 9
                If mDays(i) = Mid(pDateKey, 7, 1).ToUpperInvariant Then splitKey = CStr(i) : Exit For
            Next
            idLength = Val(splitKey)
            ' A length letter that is zero or has no match leaves the purchase ID at its incoming
            ' value, 0 from IsRegistrationValid.
            If idLength = 0 Then Exit Sub ' no more after date no add info found
            'get purchase id
            splitKey = ""
            For j = 8 To 7 + idLength
                For i = 0 To 9
                    If mDays(i) = Mid(pDateKey, j, 1).ToUpperInvariant Then splitKey &= CStr(i) : Exit For
                Next
            Next
            ' The string is converted to Long implicitly; an empty string throws here and the
            ' catch wraps it in a new exception.
            pPurchaseid = splitKey
        Catch ex As Exception
            Throw New Exception("*** Error in GetDateSettings: " + ex.Message)
        End Try

    End Sub

    Private Function GenRegistrationKey(ByVal pCompanyName As String, ByVal pDate As String, ByVal pLicences As Integer, ByVal pPurchaseid As Long) As String
        Dim i As Integer
        Dim regKey As String = ""
        Dim sum As Int64
        Dim s2 As String
        Dim j As Integer
        Try
            regKey = GetDateAndLicenceKey(pDate, pLicences, pPurchaseid)
            regKey = (pCompanyName & regKey).ToUpperInvariant
            For j = 1 To Len(regKey)
                ' Joins the position number and the character's ASCII code as text before adding,
                ' e.g. 'A' (65) at position 12 adds 1265.
                sum += Val(CStr(j) + CStr(Asc(Mid(regKey, j, 1))))
            Next
            regKey = ""
            ' The licence count scales the checksum, e.g. 5 licences multiply the sum by 12.
            sum = sum * (pLicences + 7)
            s2 = Trim(Str(sum))
            For i = 1 To Len(s2)
                ' Each decimal digit of the product picks its letter from mDays by index.
                regKey &= mDays(Mid(s2, i, 1))
            Next
        Catch ex As Exception
            Throw New Exception("*** Error in GenRegistrationKey: " + ex.Message)
        End Try
        Return regKey
    End Function

    Private Function GetDateAndLicenceKey(ByVal pDate As String, ByVal pLicences As Integer, ByVal pPurchaseid As Long) As String
        Dim i As Integer
        Dim spn = mDays(Mid(pDate, 1, 1))
        spn &= mDays(Mid(pDate, 2, 1))
        ' Mid(pDate, 3, 2) takes the one- or two-digit month text, which is converted to an index
        ' into mMonths.
        spn &= mMonths(Mid(pDate, 3, 2))
        'pad licences with zeroes, so that always 3 digits are at their position
        spn &= mDays(Mid(Format(pLicences, "00#"), 1, 1))
        spn &= mDays(Mid(Format(pLicences, "00#"), 2, 1))
        spn &= mDays(Mid(Format(pLicences, "00#"), 3, 1))
        ' A zero purchase ID adds neither a length letter nor digits, which matches the early exit
        ' in GetDateSettings.
        If pPurchaseid <> 0 Then
            Dim s As String = Trim(pPurchaseid)
            spn &= mDays(Len(s))
            For i = 1 To Len(s)
                spn &= mDays(Mid(s, i, 1))
            Next
        End If
        Return spn
    End Function

    ''' <summary>
    ''' Reads characters 4-6 as GetDateSettings does, so it expects the key with its two leading
    ''' characters already removed; characters with no match are skipped, and no match at all
    ''' returns 0.
    ''' </summary>
    Public Function GetLicense(ByVal pDateKey As String) As Integer
        Dim i, j As Integer
        Dim splitKey As String = ""
        Try
            'get licence
            For j = 4 To 6
                For i = 0 To 9
                    If mDays(i) = Mid(pDateKey, j, 1).ToUpperInvariant Then splitKey &= CStr(i) : Exit For
                Next
            Next
            Return Val(splitKey)
        Catch ex As Exception
            Throw New Exception("*** Error in GetLicense: " + ex.Message)
        End Try
    End Function
End Class
