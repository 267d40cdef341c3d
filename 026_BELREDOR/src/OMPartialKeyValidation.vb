Imports System.Text
Imports Microsoft.Win32

Public Class OMPartialKeyValidation
    Implements ILSKeyValidation

    ''' <summary>
    ''' Digit-to-letter substitution table indexed 0 to 9. The same table encodes keys in
    ''' GetDateAndLicenceKey and GenRegistrationKey and decodes them in GetdateSettings and
    ''' GetLicense, so changing any letter invalidates every key already issued. Letters must stay
    ''' distinct, because decoding takes the first match.
    ''' </summary>
    Dim mDays(9) As String
    ''' <summary>
    ''' Month-to-letter table indexed 1 to 12; element 0 is never filled. A start or end month is
    ''' encoded as one letter, which is why a date takes seven characters rather than eight.
    ''' </summary>
    Dim mMonths(12) As String
    ''' <summary>
    ''' Largest allowed span between a key's start and end dates, checked in IsRegistrationValid.
    ''' </summary>
    Dim _maxLimitInYears As Short = 5
    ' for Error Message
    Dim _errorMessage As String = String.Empty
    Dim _alertMessage As String = String.Empty
    Dim _remainingDays As Long
    Dim _isExpired As Boolean


    Public Property ErrorMessage As String Implements ILSKeyValidation.ErrorMessage
        Set(value As String)
            _errorMessage = value
        End Set
        Get
            Return _errorMessage
        End Get
    End Property

    Public Property AlertMessage As String Implements ILSKeyValidation.AlertMessage
        Set(value As String)
            _alertMessage = value
        End Set
        Get
            Return _alertMessage
        End Get
    End Property

    Public Property RemainingDays As Long Implements ILSKeyValidation.RemainingDays
        Set(value As Long)
            _remainingDays = value
        End Set
        Get
            Return _remainingDays
        End Get
    End Property

    Public Property BuildDate As Date Implements ILSKeyValidation.BuildDate

    Public Property IsExpired As Boolean Implements ILSKeyValidation.IsExpired
        Set(value As Boolean)
            _isExpired = value
        End Set
        Get
            Return _isExpired
        End Get
    End Property

    ''' <summary>
    ''' These five properties are set only in IsRegistrationValid, as soon as the checksum matches.
    ''' That happens before the span and grace checks, so they hold values even when the method
    ''' still returns False.
    ''' </summary>
    Public Property StartDate As Date Implements ILSKeyValidation.StartDate
    Public Property EndDate As Date Implements ILSKeyValidation.EndDate
    Public Property Licences As Long Implements ILSKeyValidation.Licences
    Public Property PurchaseID As Long Implements ILSKeyValidation.PurchaseID
    Public Property Version As Integer Implements ILSKeyValidation.Version

    Public Sub New()
        mDays(0) = "U"
        mDays(1) = "P"
        mDays(2) = "R"
        mDays(3) = "V"
        mDays(4) = "S"
        mDays(5) = "E"
        mDays(6) = "M"
        mDays(7) = "I"
        mDays(8) = "T"
        mDays(9) = "O"

        mMonths(1) = "F"
        mMonths(2) = "X"
        mMonths(3) = "C"
        mMonths(4) = "K"
        mMonths(5) = "G"
        mMonths(6) = "B"
        mMonths(7) = "Q"
        mMonths(8) = "N"
        mMonths(9) = "Y"
        mMonths(10) = "J"
        mMonths(11) = "Z"
        mMonths(12) = "A"
    End Sub

    ''' <summary>
    ''' Builds either the checksum tail alone (bolDisplay False, used for validation) or the full
    ''' display key "OMP" + encoded dates/licences/purchase + checksum, with hyphens (bolDisplay
    ''' True, used by GetKey). Any failure is rethrown with a prefixed message.
    ''' </summary>
    Private Function GenRegistrationKey(pCompanyName As String, pStartDate As String, pEndDate As String, pLicences As Long, pPurchaseid As Long, Optional bolDisplay As Boolean = False) As String
        Dim strKey As String = String.Empty
        Dim intLen As Integer
        Dim lngNum As Double
        Dim strNum As String
        Dim strretKey As String = String.Empty
        Try

            strKey = GetDateAndLicenceKey(pStartDate, pEndDate, pLicences, pPurchaseid)
            ' The encoded field part is kept here because strKey is reused below for the checksum
            ' and would otherwise be lost.
            If bolDisplay = True Then strretKey = strKey
            ' Prefixing the company name ties the checksum to that name. Upper-casing makes the
            ' name's letter case irrelevant, which matches the UCase comparison in
            ' IsRegistrationValid.
            strKey = (CTrim(pCompanyName) + strKey).ToUpperInvariant()

            For intLen = 1 To Len(strKey)
                ' Each position contributes the number formed by its 1-based index followed by its
                ' character code. For example, "AB" gives Val("165") + Val("266") = 431.
                lngNum = lngNum + Val(CStr(intLen) & CStr(Asc(Mid$(strKey, intLen, 1))))
            Next

            strKey = ""

            ' Continuing the example, 10 licences and purchase id 7 give 431 * 25 * 7 = 75425. A
            ' purchase id of 0 collapses the product to 0, so the checksum becomes a single mapped
            ' "0".
            lngNum = lngNum * (pLicences + 15) * pPurchaseid
            ' Str$ puts a leading space before non-negative numbers; Trim removes it so that only
            ' digits reach the mapping loop.
            strNum = Trim(Str$(lngNum))

            For intLen = 1 To Len(strNum)
                ' Every digit of the product is replaced by its mDays letter. The checksum
                ' therefore has one letter per digit.
                strKey = strKey + mDays(CInt(Mid$(strNum, intLen, 1)))
            Next

        Catch ex As Exception
            Throw New Exception("*** Error in LSPartialKeyValidation: " & ex.Message)
        End Try

        If bolDisplay = True Then
            strretKey = "OMP" + strretKey + strKey
            ' Inserts hyphens after the 3-character prefix and after the next 10 characters.
            ' Everything from position 14 onward forms the last group.
            strretKey = Mid$(strretKey, 1, 3) & "-" & Mid$(strretKey, 4, 10) & "-" & Mid$(strretKey, 14)
        Else
            strretKey = strKey
        End If

        Return strretKey

    End Function


    ''' <summary>
    ''' On any exception the error is logged and the function falls through, returning Nothing.
    ''' pVersion is not passed on.
    ''' </summary>
    Public Function GetKey(pCompanyName As String, pStartDate As String, pEndDate As String, pLicences As Long, pPurchaseid As Long, pVersion As Integer) As String Implements ILSKeyValidation.GetKey
        Try
            Return GenRegistrationKey(CTrim(pCompanyName), pStartDate, pEndDate, pLicences, pPurchaseid, True)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function


    ''' <summary>
    ''' Validates a key for a company in this order: format check, decode the fields, recompute the
    ''' checksum and compare, check the maximum span, check the stored grace time, then check
    ''' today's date against the window. It sets ErrorMessage, AlertMessage, RemainingDays and
    ''' IsExpired as side effects.
    ''' </summary>
    Public Function IsRegistrationValid(pCompanyName As String, pRegId As String) As Boolean _
        Implements ILSKeyValidation.IsRegistrationValid


        Dim mStartDate As String = String.Empty
        Dim mStartMonth As String = String.Empty
        Dim mStartYear As String = String.Empty
        Dim mEndDate As String = String.Empty
        Dim mEndMonth As String = String.Empty
        Dim mEndYear As String = String.Empty
        Dim stNumLic As Long
        Dim stPurchase As Long

        Dim stKey As String = String.Empty
        Dim stPurchaseId As String = String.Empty
        Dim stempky As String = String.Empty

        Dim bolResult As Boolean = False

        Try
            ' Messages are cleared first so that text from an earlier call cannot leak into this
            ' result.
            _errorMessage = String.Empty
            _alertMessage = String.Empty

            If KeyValidationFunc.IsValidKey(pRegId) = True Then
                pRegId = CTrim(Replace(pRegId, "-", ""))

                ' Decoding starts at position 4 to skip the 3-character prefix. The ByRef strings
                ' start empty because GetdateSettings appends digits to them.
                GetdateSettings(Mid$(pRegId, 4), mStartDate, mStartMonth, mStartYear,
                                mEndDate, mEndMonth, mEndYear, stNumLic, stPurchase)


                ' GetdateSettings silently skips characters it cannot map, so a field can come
                ' back short or empty. IsNumeric rejects empty fields before they reach New Date.
                If IsNumeric(mStartDate) And
                   IsNumeric(mStartMonth) And
                   IsNumeric(mStartYear) And
                   IsNumeric(mEndDate) And
                   IsNumeric(mEndMonth) And
                   IsNumeric(mEndYear) And
                   IsNumeric(stNumLic) And
                   IsNumeric(stPurchase) Then


                    stPurchaseId = Trim(Str$(stPurchase))

                    ' Dates are rebuilt as DDMMYYYY strings, the form GetDateAndLicenceKey
                    ' expects. bolDisplay is left False, so only the checksum tail comes back.
                    stempky = GenRegistrationKey(CTrim(pCompanyName),
                                                 mStartDate + mStartMonth + mStartYear,
                                                 mEndDate + mEndMonth + mEndYear,
                                                 stNumLic, stPurchase)

                    If stempky <> "" Then
                        ' The checksum follows 3 prefix letters, 14 date letters, a licence count
                        ' letter plus its digits, and a purchase count letter plus its digits. For
                        ' example, 25 licences and purchase id 1234 give 20 + 2 + 4 = 26 as the
                        ' checksum's start position.
                        stKey = UCase(Mid$(pRegId, 20 + Len(CStr(stNumLic)) + Len(stPurchaseId)))   'Length of LicenceNo + StartDate + EndDate + Purchase Id


                        If UCase(stempky) = stKey Then          ' We have a match.

                            bolResult = True

                            Dim dtStart As Date = New Date(CInt(mStartYear), CInt(mStartMonth), CInt(mStartDate))
                            Dim dtEnd As Date = New Date(CInt(mEndYear), CInt(mEndMonth), CInt(mEndDate))
                            Dim rGraceKey As RegistryKey
                            Dim eatvalue As [String] = ""
                            StartDate = dtStart
                            EndDate = dtEnd
                            Licences = stNumLic
                            PurchaseID = stPurchase
                            Version = 1
                            Dim eatTime As DateTime
                            '--Expire the application if the key end date is greater than allowed max limit from the start date
                            Dim dtmaxLimit As DateTime = DateAdd(DateInterval.Year, _maxLimitInYears, dtStart.Date)
                            ' Rejects an end date more than one day after start plus five years.
                            ' With a start of 1 Jan 2020, the limit is 1 Jan 2025: an end of 2 Jan
                            ' 2025 gives a difference of 1 and passes, while 3 Jan 2025 gives 2
                            ' and fails.
                            If DateDiff(DateInterval.Day, dtmaxLimit, dtEnd.Date, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) > 1 Then
                                _errorMessage = "Invalid Server Registration Key !"
                                bolResult = False
                            End If

                            If bolResult = True Then
                                ' for grace period
                                rGraceKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\DEat")
                                If rGraceKey IsNot Nothing Then
                                    eatvalue = CStr(rGraceKey.GetValue("EAT", ""))
                                    If Not [String].IsNullOrEmpty(eatvalue) Then
                                        eatTime = KeyValidationFunc.Decode(eatvalue)
                                        If eatTime > Now Then
                                            bolResult = False
                                        End If
                                    End If
                                End If

                                ' Any refusal at this stage, including the grace check, is
                                ' reported as expired with the "Free Plan" message rather than as
                                ' an invalid key.
                                If Not bolResult OrElse dtStart > Now.Date OrElse dtEnd < Now.Date Then
                                    bolResult = False
                                    IsExpired = True
                                    _errorMessage = "Free Plan"
                                Else
                                    '' set end access time for validation
                                    rGraceKey = Registry.LocalMachine.CreateSubKey("Software\Microsoft\DEat")
                                    rGraceKey.SetValue("EAT", KeyValidationFunc.Encode(Now))

                                    ' Counts whole days from today to the end date. Because the
                                    ' start and end window check above has passed, the value is
                                    ' never negative here.
                                    Dim diff As Long = DateDiff(DateInterval.Day, Now.Date, dtEnd, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                                    _remainingDays = diff
                                    ' Alerts are raised only in the last six days: 0 gives
                                    ' "Expires Today", 1 gives "Expires Tomorrow", and 2 to 5 give
                                    ' "n Days Remaining."
                                    If diff >= 0 AndAlso diff < 6 Then
                                        Select Case diff
                                            Case 0
                                                _alertMessage = "Expires Today"
                                            Case 1
                                                _alertMessage = "Expires Tomorrow"
                                            Case Else
                                                _alertMessage = String.Format("{0} Days Remaining.", diff)
                                        End Select
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            bolResult = False
            DebugLog.Write(ex)
        End Try
        ' A generic message is used only when no more specific one was set earlier, so "Free Plan"
        ' and the span message survive.
        If Not bolResult AndAlso String.IsNullOrEmpty(_errorMessage) Then
            _errorMessage = "Invalid Server Registration Key!"
        End If
        Return bolResult
    End Function

    ''' <summary>
    ''' Reverses GetDateAndLicenceKey on the key with its prefix removed. Positions 1–2 hold the
    ''' start day, 3 the start month and 4–7 the start year. Positions 8–14 hold the end date in the
    ''' same layout, and position 15 begins the length-prefixed licence and purchase numbers.
    ''' </summary>
    Private Sub GetdateSettings(pstrDateKey As String, ByRef pStartDay As String, ByRef pStartMonth As String, ByRef pStartYear As String, ByRef pEndDay As String, ByRef pEndMonth As String, ByRef pEndYear As String, ByRef pLicences As Long, ByRef pPurchaseid As Long)
        Dim intPos As Integer
        Dim intNumber As Integer
        Try

            For intPos = 1 To 2
                For intNumber = 0 To 9
                    If mDays(intNumber) = UCase(Mid$(pstrDateKey, intPos, 1)) Then
                        ' Digits are appended to whatever the caller passed in, so callers must
                        ' supply empty strings.
                        pStartDay = pStartDay + CStr(intNumber)
                        Exit For
                    End If
                Next intNumber
            Next intPos

            For intNumber = 1 To 12
                If mMonths(intNumber) = UCase(Mid$(pstrDateKey, 3, 1)) Then
                    ' The month is returned zero-padded, for example 3 becomes "03", so that the
                    ' rebuilt DDMMYYYY string keeps its fixed width.
                    pStartMonth = Format(intNumber, "00")
                    Exit For
                End If
            Next intNumber

            For intPos = 4 To 7
                For intNumber = 0 To 9
                    If mDays(intNumber) = UCase(Mid$(pstrDateKey, intPos, 1)) Then
                        pStartYear = pStartYear + CStr(intNumber)
                        Exit For
                    End If
                Next intNumber
            Next intPos

            For intPos = 8 To 9
                For intNumber = 0 To 9
                    If mDays(intNumber) = UCase(Mid$(pstrDateKey, intPos, 1)) Then
                        pEndDay = pEndDay + CStr(intNumber)
                        Exit For
                    End If
                Next intNumber
            Next intPos

            For intNumber = 1 To 12
                If mMonths(intNumber) = UCase(Mid$(pstrDateKey, 10, 1)) Then
                    pEndMonth = Format(intNumber, "00")
                    Exit For
                End If
            Next intNumber

            For intPos = 11 To 14
                For intNumber = 0 To 9
                    If mDays(intNumber) = UCase(Mid$(pstrDateKey, intPos, 1)) Then
                        pEndYear = pEndYear + CStr(intNumber)
                        Exit For
                    End If
                Next intNumber
            Next intPos

            '------------------------------------------------------------

            Dim intPos1 As Integer = 15
            Dim strNum As String
            Dim numChar As Long
            strNum = String.Empty
            For intNumber = 0 To 9
                If mDays(intNumber) = UCase(Mid$(pstrDateKey, intPos1, 1)) Then
                    strNum = CStr(intNumber)
                    Exit For
                End If
            Next intNumber

            ' Val of an empty string is 0, so an unmappable count letter is treated the same as a
            ' zero count.
            numChar = CLng(Val(strNum))

            ' With a zero count the sub returns early, leaving the licence and purchase outputs at
            ' the caller's values.
            If numChar = 0 Then Exit Sub

            intPos1 = intPos1 + 1
            strNum = String.Empty
            ' Reads exactly numChar letters after the count letter. For example, a count of 2
            ' followed by the letters for 2 and 5 yields 25.
            For intPos = intPos1 To intPos1 + numChar - 1
                For intNumber = 0 To 9
                    If mDays(intNumber) = UCase(Mid$(pstrDateKey, intPos, 1)) Then
                        strNum += CStr(intNumber)
                        Exit For
                    End If
                Next intNumber
            Next intPos
            pLicences = CLng(strNum)

            '------------------------------------------------------------
            intPos1 = CInt(intPos1 + numChar)
            strNum = String.Empty
            For intNumber = 0 To 9
                If mDays(intNumber) = UCase(Mid$(pstrDateKey, intPos1, 1)) Then
                    strNum = CStr(intNumber)
                    Exit For
                End If
            Next intNumber

            numChar = CLng(Val(strNum))

            If numChar = 0 Then Exit Sub
            intPos1 = intPos1 + 1
            strNum = String.Empty
            For intPos = intPos1 To intPos1 + numChar - 1
                For intNumber = 0 To 9
                    If mDays(intNumber) = UCase(Mid$(pstrDateKey, intPos, 1)) Then
                        strNum = strNum + CStr(intNumber)
                        Exit For
                    End If
                Next intNumber
            Next intPos
            pPurchaseid = CLng(strNum)
            '--------------------------------------------------------------
            Exit Sub

        Catch ex As Exception
            ' Any failure, such as CLng on a string of unmapped letters, is rethrown with a
            ' prefixed message; callers catch it.
            Throw New Exception("*** Error in LSPartialGetDateSettings: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Expects dates as 8-digit DDMMYYYY strings. Each day and year digit becomes one mDays letter,
    ''' and the two month digits together index mMonths, giving 7 letters per date.
    ''' </summary>
    Private Function GetDateAndLicenceKey(pStartDate As String, pEndDate As String, pLicences As Long, pPurchaseid As Long) As String
        Dim retKye As String
        retKye = mDays(CInt(Mid$(pStartDate, 1, 1)))
        retKye = retKye + mDays(CInt(Mid$(pStartDate, 2, 1)))
        retKye = retKye + mMonths(CInt(Mid$(pStartDate, 3, 2)))
        retKye = retKye + mDays(CInt(Mid$(pStartDate, 5, 1)))
        retKye = retKye + mDays(CInt(Mid$(pStartDate, 6, 1)))
        retKye = retKye + mDays(CInt(Mid$(pStartDate, 7, 1)))
        retKye = retKye + mDays(CInt(Mid$(pStartDate, 8, 1)))

        retKye = retKye + mDays(CInt(Mid$(pEndDate, 1, 1)))
        retKye = retKye + mDays(CInt(Mid$(pEndDate, 2, 1)))
        retKye = retKye + mMonths(CInt(Mid$(pEndDate, 3, 2)))
        retKye = retKye + mDays(CInt(Mid$(pEndDate, 5, 1)))
        retKye = retKye + mDays(CInt(Mid$(pEndDate, 6, 1)))
        retKye = retKye + mDays(CInt(Mid$(pEndDate, 7, 1)))
        retKye = retKye + mDays(CInt(Mid$(pEndDate, 8, 1)))
        Dim str As String
        Dim intLen As Integer
        str = Trim(CStr(pLicences))

        ' The number of licence digits is written first as one letter, so the decoder knows how
        ' many letters to read. A value of 10 or more digits would index past mDays.
        retKye = retKye + mDays(Len(str))
        For intLen = 1 To Len(str)
            retKye = retKye + mDays(CInt(Mid$(str, intLen, 1)))
        Next
        ' A purchase id of 0 adds nothing at all, not even a count letter.
        If pPurchaseid <> 0 Then
            str = Trim(CStr(pPurchaseid))
            retKye = retKye + mDays(Len(str))
            For intLen = 1 To Len(str)
                retKye = retKye + mDays(CInt(Mid$(str, intLen, 1)))
            Next
        End If

        Return retKye
    End Function

    ''' <summary>
    ''' Decodes only the licence count from a key whose 3-character prefix has already been removed,
    ''' using the same position 15 layout as GetdateSettings. It returns 0 when the count letter
    ''' maps to 0 or to nothing.
    ''' </summary>
    Public Function GetLicense(pDateKey As String) As Long _
        Implements ILSKeyValidation.GetLicense

        Try
            Dim stringNum As String
            Dim iPos As Integer, intNumber As Integer
            Dim intPos As Integer = 15
            Dim numChar As Long
            stringNum = String.Empty
            For intNumber = 0 To 9
                If mDays(intNumber) = (Mid$(pDateKey, intPos, 1)).ToUpperInvariant() Then
                    stringNum = CStr(intNumber)
                    Exit For
                End If
            Next intNumber

            numChar = CLng(Val(stringNum))

            If numChar = 0 Then Exit Function

            stringNum = String.Empty
            intPos = intPos + 1
            For iPos = intPos To intPos + numChar - 1
                For intNumber = 0 To 9
                    If mDays(intNumber) = Mid$(pDateKey, iPos, 1).ToUpperInvariant() Then
                        stringNum += CStr(intNumber)
                        Exit For
                    End If
                Next intNumber
            Next iPos
            Return CLng(stringNum)
        Catch ex As Exception
            Throw New Exception("*** Error in GetLicense: " & ex.Message)
        End Try

    End Function

    Public Function GetVersion(pDateKey As String) As Integer _
        Implements ILSKeyValidation.GetVersion

    End Function

    ''' <summary>
    ''' Produces "N User License" on one line and the start and end dates in the current culture's
    ''' short date format on the next. The result is empty when any date field fails to decode.
    ''' </summary>
    Public Function GetRegistrationInfo(pRegID As String) As String Implements ILSKeyValidation.GetRegistrationInfo
        Dim strdateKey As String = Mid$(CTrim(Replace(pRegID, "-", "")), 4)
        Dim mStartDate As String = String.Empty, mStartMonth As String = String.Empty, mStartYear As String = String.Empty
        Dim mEndDate As String = String.Empty, mEndMonth As String = String.Empty, mEndYear As String = String.Empty
        Dim stNumLic As Long, stPurchase As Long
        Dim sb As StringBuilder = New StringBuilder()
        GetdateSettings(strdateKey, mStartDate, mStartMonth, mStartYear, mEndDate, mEndMonth, mEndYear, stNumLic, stPurchase)
        If IsNumeric(mStartDate) And
            IsNumeric(mStartMonth) And
            IsNumeric(mStartYear) And
            IsNumeric(mEndDate) And
            IsNumeric(mEndMonth) And
            IsNumeric(mEndYear) And
            IsNumeric(stNumLic) Then
            '=============================================================================
            ' Format: User Licence
            sb.AppendFormat("{0} User License {1}", stNumLic, vbCrLf)
            ' No Try block here, so an impossible date such as day 31 with month 02 lets the New
            ' Date exception reach the caller.
            Dim dtFrom As Date = New Date(CInt(mStartYear), CInt(mStartMonth), CInt(mStartDate))
            Dim dtTo As Date = New Date(CInt(mEndYear), CInt(mEndMonth), CInt(mEndDate))
            sb.AppendFormat("{0} - {1}", dtFrom.ToShortDateString(), dtTo.ToShortDateString())
            '=============================================================================
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Decodes the end date without checking the checksum. 1 Jan 1900 is returned when the fields
    ''' do not decode.
    ''' </summary>
    Public Function GetExpireDate(pRegId As String) As Date Implements ILSKeyValidation.GetExpireDate
        Dim strdateKey As String = Mid$(CTrim(Replace(pRegId, "-", "")), 4)
        Dim mStartDate As String = String.Empty, mStartMonth As String = String.Empty, mStartYear As String = String.Empty
        Dim mEndDate As String = String.Empty, mEndMonth As String = String.Empty, mEndYear As String = String.Empty
        Dim stNumLic As Long, stPurchase As Long
        Dim dtExpDate As Date = #1/1/1900#
        GetdateSettings(strdateKey, mStartDate, mStartMonth, mStartYear, mEndDate, mEndMonth, mEndYear, stNumLic, stPurchase)
        If IsNumeric(mStartDate) And
            IsNumeric(mStartMonth) And
            IsNumeric(mStartYear) And
            IsNumeric(mEndDate) And
            IsNumeric(mEndMonth) And
            IsNumeric(mEndYear) And
            IsNumeric(stNumLic) Then

            dtExpDate = New Date(CInt(mEndYear), CInt(mEndMonth), CInt(mEndDate))

        End If
        Return dtExpDate
    End Function

    ''' <summary>
    ''' Judges expiry from the decoded dates alone, with no checksum comparison. It returns True
    ''' when today falls outside the start-to-end window. After an exception is logged, the function
    ''' falls through and returns False.
    ''' </summary>
    Public Function CheckExpired(pRegID As String) As Boolean Implements ILSKeyValidation.CheckExpired
        Dim bolResult As Boolean
        Try
            Dim strdateKey As String = Mid$(CTrim(Replace(pRegID, "-", "")), 4), mStartDate As String = String.Empty, mStartMonth As String = String.Empty, mStartYear As String = String.Empty, mEndDate As String = String.Empty, mEndMonth As String = String.Empty, mEndYear As String = String.Empty, stNumLic As Long, stPurchase As Long
            GetdateSettings(strdateKey, mStartDate, mStartMonth, mStartYear, mEndDate, mEndMonth, mEndYear, stNumLic, stPurchase)
            If (IsNumeric(mStartDate) And IsNumeric(mStartMonth) And IsNumeric(mStartYear) And IsNumeric(mEndDate) And IsNumeric(mEndMonth) And IsNumeric(mEndYear) And IsNumeric(stNumLic)) Then
                Dim dtFrom As Date = New Date(CInt(mStartYear), CInt(mStartMonth), CInt(mStartDate))
                Dim dtTo As Date = New Date(CInt(mEndYear), CInt(mEndMonth), CInt(mEndDate))
                If dtFrom > Now.Date OrElse dtTo < Now.Date Then
                    bolResult = True
                End If

            End If
            Return bolResult
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

    End Function

End Class
