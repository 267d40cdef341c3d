Imports Microsoft.Win32

''' <summary>
''' Builds and checks registration keys in which every digit is written as a letter from one of two
''' substitution tables: a field block holding the expiry day, month, optional year, licence count,
''' version and purchase id, followed by a checksum derived from the company name and that block. On
''' a valid key, IsRegistrationValid also records the expiry and a timestamp under
''' HKEY_LOCAL_MACHINE.
''' </summary>
Public Class LSProKeyValidation : Implements ILSKeyValidation

    ''' <summary>
    ''' Digit alphabet: mDays(d) is the letter written for digit d (0–9). It is used both for value
    ''' digits and for the one-digit length that comes before each variable-length field. The ten
    ''' letters are distinct, so the reverse lookups in the decoders are unambiguous.
    ''' </summary>
    Private mDays(9) As String
    ''' <summary>
    ''' Month alphabet, indexed 1–12; index 0 is never filled or read. None of its letters appear in
    ''' mDays, and neither table contains "W", which the key uses as the year marker.
    ''' </summary>
    Private mMonths(12) As String
    ''' <summary>
    ''' An expiry date more than this many years (plus one day) after today is rejected by
    ''' IsRegistrationValid.
    ''' </summary>
    Private _maxLimitInYears As Short = 5
    Private _errorMessage As String = String.Empty
    Private _alertMessage As String = String.Empty
    Private _remainingDays As Short
    Private _BuildDate As Date
    Private _isExpired As Boolean

    Public Property ErrorMessage As String Implements ILSKeyValidation.ErrorMessage
        Get
            Return _errorMessage
        End Get
        Set(ByVal value As String)
            _errorMessage = value
        End Set
    End Property

    Public Property AlertMessage As String Implements ILSKeyValidation.AlertMessage
        Get
            Return _alertMessage
        End Get
        Set(ByVal value As String)
            _alertMessage = value
        End Set
    End Property

    Public Property RemainingDays As Short Implements ILSKeyValidation.RemainingDays
        Get
            Return _remainingDays
        End Get
        Set(ByVal value As Short)
            _remainingDays = value
        End Set
    End Property

    Public Property BuildDate As Date Implements ILSKeyValidation.BuildDate
        Get
            Return _BuildDate
        End Get
        Set(ByVal value As Date)
            _BuildDate = value
        End Set
    End Property

    Public Property IsExpired As Boolean Implements ILSKeyValidation.IsExpired
        Get
            Return _isExpired
        End Get
        Set(ByVal value As Boolean)
            _isExpired = value
        End Set
    End Property

    ''' <summary>
    ''' Both tables must be filled before any encode or decode, which is why this is done in the
    ''' constructor.
    ''' </summary>
    Sub New()
        mDays(0) = "O"
        mDays(1) = "T"
        mDays(2) = "S"
        mDays(3) = "V"
        mDays(4) = "M"
        mDays(5) = "E"
        mDays(6) = "I"
        mDays(7) = "R"
        mDays(8) = "P"
        mDays(9) = "U"

        mMonths(1) = "A"
        mMonths(2) = "Z"
        mMonths(3) = "J"
        mMonths(4) = "Y"
        mMonths(5) = "N"
        mMonths(6) = "B"
        mMonths(7) = "Q"
        mMonths(8) = "G"
        mMonths(9) = "K"
        mMonths(10) = "C"
        mMonths(11) = "X"
        mMonths(12) = "F"
    End Sub

    ''' <summary>
    ''' Returns only the checksum (pDisplay False) or the full display key "OMS-xxxxx-rest"
    ''' (pDisplay True). IsRegistrationValid regenerates the checksum from the decoded fields and
    ''' compares it with the tail of the entered key, so any change here makes every key issued
    ''' earlier invalid.
    ''' </summary>
    Private Function GenRegistrationKey(ByVal pCompanyName As String, ByVal pDate As String, ByVal pLicences As Long, ByVal pPurchaseid As Long, ByVal pVersion As Integer, Optional ByVal pDisplay As Boolean = True) As String
        Dim lDateKey As String = String.Empty
        Dim lCh As Integer
        Dim lSum As Double
        Dim lS As String
        Dim lStr As String = String.Empty

        Try
            lDateKey = GetDateAndLicenceKey(pDate, pLicences, pPurchaseid, pVersion)

            If pDisplay Then lStr = lDateKey

            ' Upper-casing makes the checksum independent of the letter case of the company name.
            lDateKey = (CTrim(pCompanyName) & lDateKey).ToUpperInvariant()

            ' Each character adds its 1-based position with its character code appended, as a
            ' number. For example, "A" (code 65) at position 1 adds 165, and "B" (code 66) at
            ' position 12 adds 1266.
            For lCh = 1 To Len(lDateKey)
                lSum += Val(CStr(lCh) & CStr(Asc(Mid(lDateKey, lCh, 1))))
            Next

            lDateKey = ""
            ' Scaling by the licence count and version means the same company and dates give a
            ' different checksum for each version or licence count.
            lSum = lSum * (pLicences + 12) * pVersion 'added 11 - 07 so that future exe doesn't have same key code as previous version

            ' Each decimal digit of the sum is then written with the digit alphabet, so the
            ' checksum length equals the number of digits in the sum.
            lS = Trim(Str(lSum))
            For lCh = 1 To Len(lS)
                lDateKey = lDateKey & mDays(CInt(Mid(lS, lCh, 1)))
            Next
        Catch ex As Exception
            Throw New Exception("*** Error in LSProGenRegistrationKey: " & ex.Message)
        End Try

        If pDisplay Then
            lStr = "OMS" & lStr & lDateKey
            ' Dashes go after the 3-character prefix and after the next 5 characters.
            ' IsRegistrationValid removes them again before parsing.
            lStr = Mid(lStr, 1, 3) & "-" & Mid(lStr, 4, 5) & "-" & Mid(lStr, 9)
        Else
            lStr = lDateKey
        End If

        Return lStr
    End Function

    ''' <summary>
    ''' Returns True only if the key decodes, its checksum matches one recomputed for pCompanyName,
    ''' the expiry is within the allowed range and the build date is not past the expiry. Set
    ''' BuildDate before calling: left at its default, the build-date check never fails. On False,
    ''' ErrorMessage always holds a message.
    ''' </summary>
    Public Function IsRegistrationValid(pCompanyName As String, pRegId As String) As Boolean Implements ILSKeyValidation.IsRegistrationValid
        Dim lRegID As String = String.Empty, lCoName As String = String.Empty
        Dim lVersion As Version = My.Application.Info.Version
        Dim lLic, lPid As Long
        Dim lVersNo As Integer, lDateStr As String, lKeyGenDate As String
        Dim lValid As Boolean = False, lYearStr As String = String.Empty

        Try
            _errorMessage = String.Empty 'clear the previous error message
            _alertMessage = String.Empty 'clear the previous alert message

            ' After the dashes are removed, the first 3 characters are the fixed prefix, and
            ' GetDateSettings reads from the 4th character on.
            pRegId = CTrim(Replace(pRegId, "-", ""))
            GetDateSettings(Mid(pRegId, 4), lRegID, lCoName, lLic, lPid, lVersNo, lYearStr)

            If IsNumeric(lRegID) AndAlso IsNumeric(lCoName) AndAlso IsNumeric(lLic) AndAlso IsNumeric(lPid) AndAlso IsNumeric(lVersNo) AndAlso IsNumeric(lYearStr) Then
                lDateStr = Trim(Str(lPid))
                ' Day, month and year digits are joined in the order GetDateAndLicenceKey expects:
                ' "DDMM" followed by a four-digit year, or "DDMM0" when the key has no year.
                lKeyGenDate = GenRegistrationKey(CTrim(pCompanyName), lRegID + lCoName + lYearStr, lLic, lPid, lVersNo, False)

                If lKeyGenDate <> "" Then
                    Dim lPos As Integer

                    ' A key without a year block has its checksum 6 characters earlier and is
                    ' given the fixed expiry 31 March 2017.
                    If Val(lYearStr) = 0 Then
                        lPos = 10
                        lYearStr = 2017 : lRegID = 31 : lCoName = 3
                    Else
                        lPos = 16
                    End If

                    ' The checksum starts after the prefix and the fixed-size fields (10
                    ' characters, or 16 with the year block) plus the digits of licences, version
                    ' and purchase id. For example, with licences 25, version 3 and purchase id
                    ' 1234 and no year, the checksum starts at 10 + 2 + 1 + 4 = 17.
                    Dim lStrKey As String = Mid(pRegId, lPos + Len(CStr(lLic)) + Len(CStr(lVersNo)) + Len(lDateStr)).ToUpperInvariant
                    If lKeyGenDate.ToUpperInvariant() = lStrKey Then
                        lValid = True
                        Dim lRegKey As RegistryKey
                        Dim lRegVal As String = String.Empty
                        Dim lIsELReg As Boolean = True
                        ' Built from the decoded year, month and day strings. An impossible date
                        ' throws and is handled by the Catch below as an invalid key.
                        Dim lExpiryDate As DateTime = New DateTime(CInt(lYearStr), CInt(lCoName), CInt(lRegID))
                        Dim lEndDate As Date = DateAdd(DateInterval.Year, _maxLimitInYears, Now.Date)

                        ' DateDiff counts from lEndDate to the expiry, so a positive result means
                        ' the expiry lies beyond today plus _maxLimitInYears.
                        If DateDiff(DateInterval.Day, lEndDate, lExpiryDate.Date) > 1 Then
                            _errorMessage = "Invalid Server Registration Key !"
                            lValid = False
                        End If

                        If lValid Then
                            ' Writing under HKEY_LOCAL_MACHINE normally needs administrative
                            ' rights. A failure here throws, and the Catch treats the key as
                            ' invalid.
                            lRegKey = Registry.LocalMachine.CreateSubKey("Software\Este")
                            lRegKey.SetValue("EST", lExpiryDate.ToString("yyyyMMdd"))

                            lRegKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\DEat")

                            If Not lRegKey Is Nothing Then
                                lRegVal = CStr(lRegKey.GetValue("EAT", ""))
                                ' If a timestamp stored earlier decodes to a moment after the
                                ' current time, the new timestamp and the build-date check are
                                ' both skipped.
                                If Not String.IsNullOrEmpty(lRegVal) AndAlso KeyValidationFunc.Decode(lRegVal) > Now() Then
                                    lIsELReg = False
                                End If
                            End If

                            If lIsELReg Then
                                lRegKey = Registry.LocalMachine.CreateSubKey("Software\Microsoft\DEat")
                                lRegKey.SetValue("EAT", KeyValidationFunc.Encode(Now()))

                                ' Rejects builds made after the licence expired, even though the
                                ' expiry date has already been written to the registry.
                                If DateTime.Compare(BuildDate.Date, lExpiryDate.Date) > 0 Then
                                    lValid = False
                                    _errorMessage = String.Format("Output Messenger version {0} is not compatible with your license details. {1}You may have to renew your license for updates.", My.Application.Info.Version.ToString(), vbNewLine)
                                End If
                            End If

                            ' This closes only the key held last (the opened or created timestamp
                            ' key). The key created earlier for the expiry value is not closed
                            ' here.
                            lRegKey.Close()
                        End If
                    End If
                End If

            End If
        Catch ex As Exception
            ' Every failure, including decode, date and registry errors, ends here. The exception
            ' is logged rather than rethrown.
            lValid = False
            DebugLog.Write(ex)
        End Try

        ' Keeps a more specific message already set above. Otherwise it supplies the generic one,
        ' so a caller always sees some error text on False.
        If (Not lValid) AndAlso String.IsNullOrEmpty(_errorMessage) Then
            _errorMessage = "Invalid Server Registration Key!"
        End If

        IsRegistrationValid = lValid
    End Function

    ''' <summary>
    ''' Parses the field block produced by GetDateAndLicenceKey (the key without its 3-character
    ''' prefix) into the ByRef outputs. pdate and pYear are appended to, so callers must pass them
    ''' empty. A letter not found in a table contributes no digit.
    ''' </summary>
    Private Sub GetDateSettings(ByVal pDateKey As String, ByRef pdate As String, ByRef pMonth As String,
            ByRef pLicences As Long, ByRef pPurchaseid As Long, ByRef pVersion As Integer, ByRef pYear As String)

        Dim lCh, lChar As Integer, lInt As Long, lStr As String = ""

        Try
            For lChar = 1 To 2
                For lCh = 0 To 9
                    If mDays(lCh) = Mid(pDateKey, lChar, 1).ToUpperInvariant() Then
                        pdate = pdate & CStr(lCh)
                        Exit For
                    End If
                Next
            Next

            For lCh = 1 To 12
                If mMonths(lCh) = Mid(pDateKey, 3, 1).ToUpperInvariant() Then
                    pMonth = Format(lCh, "00")
                    Exit For
                End If
            Next

            lChar = 4 : lStr = "" 'get licences count
            For lCh = 0 To 9
                If mDays(lCh) = UCase(Mid(pDateKey, lChar, 1)) Then
                    lStr = CStr(lCh)
                    Exit For
                End If
            Next

            lInt = Val(lStr)
            ' A length of 0, or an unreadable length letter, stops parsing early and leaves the
            ' remaining outputs as the caller passed them.
            If lInt = 0 Then Exit Sub

            lChar = lChar + 1 : lStr = ""
            For lPos As Long = lChar To lChar + lInt - 1
                For lCh = 0 To 9
                    If mDays(lCh) = UCase(Mid(pDateKey, CInt(lPos), 1)) Then
                        lStr = lStr & CStr(lCh)
                        Exit For
                    End If
                Next
            Next
            ' The digit string is converted implicitly. An empty string would throw, which is
            ' reported through the wrapped exception below.
            pLicences = lStr

            lChar = lChar + lInt
            lStr = "" 'Get Version No
            For lCh = 0 To 9
                If mDays(lCh) = Mid(pDateKey, lChar, 1).ToUpperInvariant() Then
                    lStr = CStr(lCh)
                    Exit For
                End If
            Next

            lInt = Val(lStr)
            If lInt = 0 Then Exit Sub

            lChar = lChar + 1 : lStr = ""
            For lPos As Integer = lChar To lChar + lInt - 1
                For lCh = 0 To 9
                    If mDays(lCh) = Mid(pDateKey, lPos, 1).ToUpperInvariant() Then
                        lStr = lStr & CStr(lCh)
                        Exit For
                    End If
                Next
            Next
            ' Each variable-length field advances the cursor by 1 for its length letter plus its
            ' digit count before the next field is read.
            pVersion = CLng(lStr)

            lChar = lChar + lInt
            lStr = "" 'Get Purchaseid
            For lCh = 0 To 9
                If mDays(lCh) = Mid(pDateKey, lChar, 1).ToUpperInvariant() Then
                    lStr = CStr(lCh)
                    Exit For
                End If
            Next
            lInt = Val(lStr)
            If lInt = 0 Then Exit Sub

            lChar = lChar + 1 : lStr = ""
            For lPos As Integer = lChar To lChar + lInt - 1
                For lCh = 0 To 9
                    If mDays(lCh) = Mid(pDateKey, lPos, 1).ToUpperInvariant() Then
                        lStr = lStr & CStr(lCh)
                        Exit For
                    End If
                Next
            Next
            pPurchaseid = CLng(lStr)

            'Get Year
            lChar = lChar + lInt
            ' The year block is optional and is recognised only by this marker letter after the
            ' purchase id.
            If UCase(Mid(pDateKey, lChar, 1)) = "W" Then
                lChar = lChar + 1 : lStr = "" 'Get dateyear
                For lCh = 0 To 9
                    If mDays(lCh) = UCase(Mid(pDateKey, lChar, 1)) Then
                        lStr = CStr(lCh)
                        Exit For
                    End If
                Next
                lInt = Val(lStr)

                If lInt = 0 Then Exit Sub

                lChar = lChar + 1
                For lPos As Long = lChar To lChar + lInt - 1
                    For lCh = 0 To 9
                        If mDays(lCh) = UCase(Mid(pDateKey, CInt(lPos), 1)) Then
                            pYear = pYear & CStr(lCh)
                            Exit For
                        End If
                    Next
                Next
            Else
                ' "0" tells the callers that the key carries no year, so they fall back to the
                ' fixed 2017 expiry.
                pYear = "0"
            End If
        Catch ex As Exception
            ' Wrapping keeps only the message text, so the caller no longer gets the original
            ' exception type.
            Throw New Exception("*** Error in LSProGetDateSettings: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' pDate must be "DDMM" or "DDMM" plus a four-digit year. Every numeric field is written as its
    ''' length letter followed by its digits. For example, licences 25 become the letter for 2, then
    ''' the letters for 2 and 5.
    ''' </summary>
    Private Function GetDateAndLicenceKey(ByVal pDate As String, ByVal pLicences As Long, ByVal pPurchaseid As Long, ByVal pVersion As Integer) As String
        Dim lDateStr, lStr, lStrLic As String
        Dim lCh As Integer

        lDateStr = mDays(CInt(Mid(pDate, 1, 1)))
        lDateStr = lDateStr & mDays(CInt(Mid(pDate, 2, 1)))
        ' Months 1–12 take a single letter from their own table, so the month always occupies
        ' exactly one character.
        lDateStr = lDateStr & mMonths(CInt(Mid(pDate, 3, 2)))

        lStr = Trim(CStr(pLicences))
        lDateStr = lDateStr & mDays(Len(lStr))
        For lCh = 1 To Len(lStr)
            lDateStr = lDateStr & mDays(CInt(Mid(lStr, lCh, 1)))
        Next

        lStr = Trim(CStr(pVersion))
        lDateStr = lDateStr & mDays(Len(lStr))
        For lCh = 1 To Len(lStr)
            lDateStr = lDateStr & mDays(CInt(Mid(lStr, lCh, 1)))
        Next

        ' A purchase id of 0 is not written at all, so the key has no block for it.
        If pPurchaseid <> 0 Then
            lStr = Trim(CStr(pPurchaseid))
            lDateStr = lDateStr & mDays(Len(lStr))
            For lCh = 1 To Len(lStr)
                lDateStr = lDateStr & mDays(CInt(Mid(lStr, lCh, 1)))
            Next
        End If

        'To get Year
        If pDate.Length > 4 AndAlso CInt(Mid(pDate, 5, 1)) > 0 Then
            ' After the marker, the length is always written as 4. The year block is added only
            ' when the fifth character of pDate is a digit above 0.
            lDateStr = lDateStr & "W"
            lDateStr = lDateStr & mDays(4)
            lDateStr = lDateStr & mDays(CInt(Mid(pDate, 5, 1))) 'get year count
            lDateStr = lDateStr & mDays(CInt(Mid(pDate, 6, 1))) 'get year
            lDateStr = lDateStr & mDays(CInt(Mid(pDate, 7, 1))) 'get year
            lDateStr = lDateStr & mDays(CInt(Mid(pDate, 8, 1))) 'get year
        End If

        Return lDateStr
    End Function

    ''' <summary>
    ''' Expects the key without its prefix and with no dashes, as GetRegistrationInfo passes it. It
    ''' returns 0 when the licence length is 0 or unreadable.
    ''' </summary>
    Public Function GetLicense(ByVal pDateKey As String) As Long Implements ILSKeyValidation.GetLicense
        Dim lCh, lChar As Integer, lInt As Long, lStr As String = ""

        Try
            lChar = 4 : lStr = "" 'get licences count
            For lCh = 0 To 9
                If mDays(lCh) = Mid(pDateKey, lChar, 1).ToUpperInvariant() Then
                    lStr = CStr(lCh)
                    Exit For
                End If
            Next

            lInt = Val(lStr)
            If lInt = 0 Then Exit Function

            lStr = "" : lChar = lChar + 1
            ' lChar is reused as the inner index. The outer loop bounds are fixed when the loop
            ' starts, so overwriting it does not change the range of characters read.
            For lCh = lChar To lChar + lInt - 1
                For lChar = 0 To 9
                    If mDays(lChar) = Mid(pDateKey, lCh, 1).ToUpperInvariant() Then
                        lStr = lStr & CStr(lChar)
                        Exit For
                    End If
                Next
            Next

            Return CType(lStr, Long)
        Catch ex As Exception
            Throw New Exception("*** Error in GetLicense: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Skips the licence block by reading its length, then decodes the version that follows it. It
    ''' returns 0 when the version length is 0.
    ''' </summary>
    Public Function GetVersion(ByVal pDateKey As String) As Integer Implements ILSKeyValidation.GetVersion
        Dim lCh, lChar As Integer, lInt As Long, lStr As String = ""

        Try
            lChar = 4 : lStr = "" 'get Current Version No
            For lCh = 0 To 9
                If mDays(lCh) = Mid(pDateKey, lChar, 1).ToUpperInvariant() Then
                    lStr = CStr(lCh)
                    Exit For
                End If
            Next

            lInt = Val(lStr)
            ' Moves past the licence length letter and its lInt digits, so it lands on the version
            ' length letter.
            lChar = lChar + 1 + lInt
            lStr = ""
            For lCh = 0 To 9
                If mDays(lCh) = Mid(pDateKey, lChar, 1).ToUpperInvariant() Then
                    lStr = CStr(lCh)
                    Exit For
                End If
            Next

            lInt = Val(lStr)
            If lInt = 0 Then Exit Function

            lChar = lChar + 1 : lStr = ""
            For lCh = lChar To lChar + lInt - 1
                For lChar = 0 To 9
                    If mDays(lChar) = Mid(pDateKey, lCh, 1).ToUpperInvariant() Then
                        lStr = lStr & CStr(lChar)
                        Exit For
                    End If
                Next
            Next

            Return CInt(lStr)
        Catch ex As Exception
            Throw New Exception("*** Error in GetVersion: " & ex.Message)
        End Try
    End Function

    Public Function GetRegistrationInfo(pRegID As String) As String Implements ILSKeyValidation.GetRegistrationInfo
        Dim lstr As String, lRegId As String
        Dim lSB As New System.Text.StringBuilder

        lRegId = CTrim(Replace(pRegID, "-", ""))
        ' Drops the 3-character prefix so the licence length sits at position 4, where GetLicense
        ' looks for it.
        lstr = Mid(lRegId, 4)

        lSB.AppendFormat("{0} User License", GetLicense(lstr))
        Return lSB.ToString()
    End Function

    ''' <summary>
    ''' Returns 31 March 2017 both for a key without a year and for any key that fails to parse,
    ''' because the Catch swallows every error.
    ''' </summary>
    Public Function GetExpireDate(ByVal pRegId As String) As Date Implements ILSKeyValidation.GetExpireDate
        Dim lDate As String = String.Empty, lMonth As String = String.Empty, lRetDate As Date = New Date(2017, 3, 31)
        Dim lLic As Long, lPid As Long
        Dim lVers As Integer, lYears As String = String.Empty

        Try
            pRegId = CTrim(Replace(pRegId, "-", "")) 'Remove DashSymbol

            GetDateSettings(Mid(pRegId, 4), lDate, lMonth, lLic, lPid, lVers, lYears)

            If Val(lYears) = 0 Then
                lRetDate = New Date(2017, 3, 31)
            Else
                lRetDate = New Date(CInt(lYears), CInt(lMonth), CInt(lDate))
            End If
        Catch
        End Try

        Return lRetDate
    End Function

    Public Function CheckExpired(pRegID As String) As Boolean Implements ILSKeyValidation.CheckExpired
        ' Returns False for any input and never reads pRegID.
        Return False
    End Function

End Class
