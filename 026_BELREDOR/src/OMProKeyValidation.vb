Imports Microsoft.Win32
Imports OMSApplication2
Imports System.CodeDom.Compiler
Imports System.CodeDom

''' <summary>
''' Creates and checks registration keys of the form OMS-xxxxx-…, in which a day, month, licence
''' count, version, optional purchase ID and optional year are written as substitution letters and
''' followed by a checksum run computed from the company name and those details. GetKey builds a key
''' through GetDateAndLicenceKey and GenRegistrationKey. IsRegistrationValid runs the reverse path:
''' it decodes the fields with GetDateSettings, regenerates the checksum and compares it with the
''' key's tail. The two letter tables filled in the constructor are shared state that the encoders
''' and decoders rely on. A key that passes sets the date, licence, purchase and version properties
''' and writes timestamps under the local machine registry.
''' </summary>
Public Class OMProKeyValidation

    Implements ILSKeyValidation

    ''' <summary>
    ''' Digit-to-letter table, indexed by the digit 0–9; decoding searches it linearly for a letter
    ''' and takes the index as the digit.
    ''' </summary>
    Dim mDays(9) As String
    ''' <summary>
    ''' Month-to-letter table indexed 1–12; index 0 is left empty, so month decoding only searches 1
    ''' to 12.
    ''' </summary>
    Dim mMonths(12) As String
    ''' <summary>
    ''' A key whose date lies more than this many years (plus one day) after today is rejected by
    ''' IsRegistrationValid.
    ''' </summary>
    Dim _maxLimitInYears As Short = 5
    Private _errorMessage As String = String.Empty

    Public Property ErrorMessage As String Implements ILSKeyValidation.ErrorMessage
        Get
            Return _errorMessage
        End Get
        Set(value As String)
            _errorMessage = value
        End Set
    End Property

    Private _alertMessage As String = String.Empty

    Public Property AlertMessage As String Implements ILSKeyValidation.AlertMessage
        Get
            Return _alertMessage
        End Get
        Set(value As String)
            _alertMessage = value
        End Set
    End Property

    Public Property RemainingDays As Long Implements ILSKeyValidation.RemainingDays


    Public Property BuildDate As Date Implements ILSKeyValidation.BuildDate

    Public Property IsExpired As Boolean Implements ILSKeyValidation.IsExpired
    Public Property StartDate As Date Implements ILSKeyValidation.StartDate
    Public Property EndDate As Date Implements ILSKeyValidation.EndDate
    Public Property Licences As Long Implements ILSKeyValidation.Licences
    Public Property PurchaseID As Long Implements ILSKeyValidation.PurchaseID
    Public Property Version As Integer Implements ILSKeyValidation.Version

    Public Sub New()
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
    ''' With pDisplay True, returns the full dashed key "OMS" + detail + checksum; with pDisplay
    ''' False, returns only the checksum letters, which is what IsRegistrationValid compares against
    ''' the key's tail.
    ''' </summary>
    Private Function GenRegistrationKey(ByVal pCompanyName As String, ByVal pDate As String, ByVal pLicences As Long, ByVal pPurchaseid As Long, ByVal pVersion As Integer, Optional ByVal pDisplay As Boolean = True) As String
        Dim vRegID As String = String.Empty
        Dim i As Integer
        Dim vTotal As Double
        Dim vTemp As String
        Dim vTempKey As String = String.Empty
        Try
            vRegID = GetDateAndLicenceKey(pDate, pLicences, pPurchaseid, pVersion)
            If pDisplay = True Then vTempKey = vRegID
            vRegID = (CTrim(pCompanyName) & vRegID).ToUpperInvariant
            ' Each character adds the number formed by writing its position followed by its
            ' character code. For "AB" that is 1 then 65, giving 165, plus 2 then 66, giving 266,
            ' for a total of 431.
            For i = 1 To Len(vRegID)
                vTotal = vTotal + Val(i & Asc(Mid(vRegID, i, 1)))
            Next

            vRegID = ""
            ' Continuing the example with 5 licences and version 1: 431 × 17 × 1 = 7327, which
            ' becomes four letters, one per digit. A version of 0 makes the product 0, so the
            ' checksum is a single letter.
            vTotal = vTotal * (pLicences + 12) * pVersion
            ' Str puts a leading space before positive numbers, so Trim is needed before indexing
            ' the table digit by digit.
            vTemp = Trim(Str(vTotal))
            For i = 1 To Len(vTemp)
                vRegID = vRegID & mDays(Mid(vTemp, i, 1))
            Next
        Catch ex As Exception
            Throw New Exception("*** Error in LSProGenRegistrationKey: " & ex.Message)
        End Try
        If pDisplay = True Then
            vTempKey = "OMS" & vTempKey & vRegID
            ' Splits into "OMS", the next five characters, and the rest; validation removes every
            ' dash again, so only the character positions matter.
            vTempKey = Mid(vTempKey, 1, 3) & "-" & Mid(vTempKey, 4, 5) & "-" & Mid(vTempKey, 9)
        Else
            vTempKey = vRegID
        End If
        Return vTempKey
    End Function
    Public Function GetKey(ByVal pCompanyName As String, ByVal pStartDate As String, ByVal pEndDate As String, ByVal pLicences As Long, ByVal pPurchaseid As Long, ByVal pVersion As Integer) As String Implements ILSKeyValidation.GetKey
        Try
            ' Only the start date is encoded into the key. On any failure the exception is logged
            ' and the function returns Nothing.
            GetKey = GenRegistrationKey(CTrim(pCompanyName), pStartDate, pLicences, pPurchaseid, pVersion)
        Catch ex As Exception
            DebugLog.Write(ex)
            Exit Function
        End Try

    End Function
#Region "Register"
    Public Function IsRegistrationValid(ByVal pCompanyName As String, ByVal pRegId As String) As Boolean Implements ILSKeyValidation.IsRegistrationValid
        Dim vNewKey As String

        Dim vDate As String = String.Empty
        Dim vMonth As String = String.Empty
        Dim vLicences As Long
        Dim vPurchaseid As Long
        Dim vVersion As Integer
        Dim vYear As String
        Dim vDetailKey As String
        Dim vCurrentVersion As Version = My.Application.Info.Version
        Dim isValid As Boolean = False
        Dim vfromKeyValue As String = String.Empty
        Try
            'Expected return values from key
            'Start Date :  message box = 02-03-2017(02MMYYYY)  pdate(02/03)  pMonth(03)  pYear(2017)
            'End Date :    Message box = 02-03-2022(02MMYYYY)  pdate(02/03)  pMonth(03)  pYear(2022)
            'Licenses                                          pLicense = 5
            'PurchaseID :                                      pPurchaseID = 1001
            _errorMessage = String.Empty
            _alertMessage = String.Empty
            ' The dashes are stripped and the first three characters ("OMS") are skipped, so
            ' decoding starts at the day letters.
            If KeyValidationFunc.IsValidKey(pRegId) = True Then
                pRegId = CTrim(Replace(pRegId, "-", ""))
                'Start Date Will be same as end date in pro license
                GetDateSettings(Mid(pRegId, 4), vDate, vMonth, vLicences, vPurchaseid, vVersion, vfromKeyValue)

                ' Any field GetDateSettings could not decode is left empty or zero, and an empty
                ' string fails IsNumeric, so such a key is rejected here without raising an error.
                If IsNumeric(vDate) = True AndAlso IsNumeric(vMonth) = True AndAlso IsNumeric(vLicences) = True AndAlso IsNumeric(vPurchaseid) = True AndAlso IsNumeric(vVersion) = True AndAlso IsNumeric(vfromKeyValue) = True Then
                    ' Despite its name, vYear holds the purchase ID digits; only their length is
                    ' used, to find where the checksum begins.
                    vYear = Trim(Str(vPurchaseid))
                    ' The day, month and year are concatenated into the same ddMM[yyyy] form that
                    ' GetDateAndLicenceKey expects. A year of "0" is not re-encoded, because its
                    ' first digit is not greater than 0.
                    vNewKey = GenRegistrationKey(CTrim(pCompanyName), vDate & vMonth & vfromKeyValue, vLicences, vPurchaseid, vVersion, False)
                    If vNewKey <> "" Then
                        Dim vKeyStart As Integer
                        ' A key without a year section has no "W" + count + four digits (six
                        ' characters), so its checksum starts six characters earlier. Such keys
                        ' are treated as dated 31 March 2017.
                        If Val(vfromKeyValue) = 0 Then
                            vKeyStart = 10
                            vfromKeyValue = "2017"
                            vDate = "31"
                            vMonth = "3"
                        Else
                            vKeyStart = 16
                        End If
                        ' The offset counts "OMS"(3), the two day letters, the month letter, and
                        ' one length letter each for licences, version and purchase ID, plus their
                        ' digits. Example: 5 licences, version 1, purchase ID 1001 and a year
                        ' gives 16+1+1+4 = 22.
                        vDetailKey = Mid(pRegId, vKeyStart + Len(CStr(vLicences)) + Len(CStr(vVersion)) + Len(vYear)).ToUpperInvariant
                        ' The comparison is case-insensitive on both sides, so lowercase keys are
                        ' accepted.
                        If vNewKey.ToUpperInvariant = vDetailKey Then
                            isValid = True

                            Dim _appSetting As RegistryKey
                            Dim strEatValue As String = String.Empty
                            Dim dtOldtime As DateTime
                            Dim canUpdateEAT As Boolean = True
                            ' A key carries a single date, so StartDate and EndDate below are both
                            ' set to it.
                            Dim dtServerDate As Date = New Date(vfromKeyValue, vMonth, vDate)
                            Dim MaxServerDate As Date = DateAdd(DateInterval.Year, _maxLimitInYears, Now.Date)
                            StartDate = dtServerDate
                            EndDate = dtServerDate
                            Licences = vLicences
                            PurchaseID = vPurchaseid
                            Version = vVersion

                            ' Example: if today is 1 Jan, the limit is 1 Jan five years on, and a
                            ' key dated 3 Jan of that year (2 days past the limit) is rejected.
                            If (DateDiff(DateInterval.Day, MaxServerDate, dtServerDate.Date) > 1) Then
                                _errorMessage = "Invalid Server Registration Key !"
                                isValid = False
                            End If

                            If isValid = True Then
                                ' Writing under HKEY_LOCAL_MACHINE can throw without sufficient
                                ' rights; that exception reaches the Catch block, so the key is
                                ' then reported as invalid with the generic message.
                                _appSetting = Registry.LocalMachine.CreateSubKey("Software\Este")
                                _appSetting.SetValue("EST", dtServerDate.ToString("yyyyMMdd"))
                                _appSetting = Registry.LocalMachine.OpenSubKey("Software\Microsoft\DEat")
                                If _appSetting IsNot Nothing Then
                                    strEatValue = _appSetting.GetValue("EAT", "")
                                    If Not String.IsNullOrEmpty(strEatValue) Then
                                        dtOldtime = KeyValidationFunc.Decode(strEatValue)
                                        ' If the stored time is later than the current clock, it
                                        ' is kept rather than overwritten with an earlier time.
                                        If dtOldtime > Now Then
                                            canUpdateEAT = False

                                        End If
                                    End If
                                End If
                                If canUpdateEAT Then
                                    _appSetting = Registry.LocalMachine.CreateSubKey("Software\Microsoft\DEat")
                                    _appSetting.SetValue("EAT", KeyValidationFunc.Encode(Now())) ' Encoding Actual Time
                                    ' This build-date check runs only when the stored time was
                                    ' updated. BuildDate left at its default (year 1) never
                                    ' exceeds the key date.
                                    If BuildDate.Date > dtServerDate.Date Then
                                        isValid = False
                                        _errorMessage = String.Format("Output Messenger version {0} is not compatible with your license details. {1}You may have to renew your license for updates.", My.Application.Info.Version.ToString(), vbNewLine)
                                    End If
                                End If
                                ' Closes whichever key was opened last: the created DEat key, or
                                ' the opened one when no update was made.
                                _appSetting.Close()
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            isValid = False
            DebugLog.Write(ex)
        End Try
        ' Ensures every failure path, including an exception, leaves a message for the caller.
        If Not isValid AndAlso String.IsNullOrEmpty(_errorMessage) Then
            _errorMessage = "Invalid Server Registration Key!"
        End If
        Return isValid
    End Function

    ''' <summary>
    ''' The output parameters for date and year are appended to, not assigned, so callers must pass
    ''' empty strings. A zero or unrecognised digit-count letter exits early and leaves the later
    ''' outputs unchanged.
    ''' </summary>
    Private Sub GetDateSettings(ByVal pDateKey As String, ByRef pdate As String, ByRef pMonth As String, ByRef pLicences As Long, ByRef pPurchaseid As Long, ByRef pVersion As Integer, ByRef pYear As String)
        Dim i As Integer
        Dim j As Integer
        Dim vNoOfDigits As Long
        Dim vTemp As String = ""
        Try
            ' Positions 1–2 are the day digits; an unrecognised letter is silently skipped, which
            ' shortens the day string.
            For i = 1 To 2
                For j = 0 To 9
                    If mDays(j) = Mid(pDateKey, i, 1).ToUpperInvariant Then
                        pdate = pdate & j
                        Exit For
                    End If
                Next
            Next

            ' Position 3 is the month letter; the month is formatted as two digits, e.g. 3 becomes
            ' "03".
            For i = 1 To 12
                If mMonths(i) = Mid(pDateKey, 3, 1).ToUpperInvariant Then
                    pMonth = Format(i, "00")
                    Exit For
                End If
            Next

            ' Position 4 holds the number of licence digits, followed by the digits themselves.
            ' The same count-then-digits layout is repeated for version and purchase ID.
            i = 4
            vTemp = ""
            For j = 0 To 9
                If mDays(j) = UCase(Mid(pDateKey, i, 1)) Then
                    vTemp = j
                    Exit For
                End If
            Next

            vNoOfDigits = Val(vTemp)
            If vNoOfDigits = 0 Then Exit Sub

            i = i + 1
            vTemp = ""
            For j = i To (i + vNoOfDigits - 1)
                Dim k As Integer
                For k = 0 To 9
                    If mDays(k) = UCase(Mid(pDateKey, j, 1)) Then
                        vTemp = vTemp & k
                        Exit For
                    End If
                Next
            Next
            ' The conversion from an empty or non-digit string throws, and the Catch block rewraps
            ' that exception.
            pLicences = vTemp

            i = i + vNoOfDigits
            vTemp = ""
            For j = 0 To 9
                If mDays(j) = Mid(pDateKey, i, 1).ToUpperInvariant Then
                    vTemp = j
                    Exit For
                End If
            Next
            vNoOfDigits = Val(vTemp)
            If vNoOfDigits = 0 Then Exit Sub

            i = i + 1
            vTemp = ""
            For j = i To (i + vNoOfDigits - 1)
                For k = 0 To 9
                    If mDays(k) = Mid(pDateKey, j, 1).ToUpperInvariant Then
                        vTemp = vTemp & k
                        Exit For
                    End If
                Next
            Next
            pVersion = CLng(vTemp)

            'Purchaseid 
            i = i + vNoOfDigits
            vTemp = ""
            For j = 0 To 9
                If mDays(j) = Mid(pDateKey, i, 1).ToUpperInvariant Then
                    vTemp = j
                    Exit For
                End If
            Next

            vNoOfDigits = Val(vTemp)
            If vNoOfDigits = 0 Then Exit Sub

            i = i + 1
            vTemp = ""
            For j = i To (i + vNoOfDigits - 1)
                Dim k As Integer
                For k = 0 To 9
                    If mDays(k) = Mid(pDateKey, j, 1).ToUpperInvariant Then
                        vTemp = vTemp & k
                        Exit For
                    End If
                Next
            Next
            pPurchaseid = vTemp

            'year
            i = i + vNoOfDigits
            ' "W" marks the optional year section: a count letter, then that many year digits.
            ' Without the marker, the year is reported as "0".
            If (UCase(Mid(pDateKey, i, 1)) = "W") Then
                i = i + 1
                vTemp = ""
                For j = 0 To 9
                    If mDays(j) = UCase(Mid(pDateKey, i, 1)) Then
                        vTemp = j
                        Exit For
                    End If
                Next

                vNoOfDigits = Val(vTemp)
                If vNoOfDigits = 0 Then Exit Sub

                i = i + 1
                For j = i To (i + vNoOfDigits - 1)
                    Dim k As Integer
                    For k = 0 To 9
                        If mDays(k) = UCase(Mid(pDateKey, j, 1)) Then
                            pYear = pYear & k
                            Exit For
                        End If
                    Next
                Next

            Else
                pYear = "0"
            End If
        Catch ex As Exception
            Throw New Exception("*** Error in LSProGetDateSettings: " & ex.Message)
        End Try

    End Sub

    Private Function GetDateAndLicenceKey(ByVal pDate As String, ByVal pLicences As Long, ByVal pPurchaseid As Long, ByVal pVersion As Integer) As String
        ' pDate must start with two day digits and two month digits. Example: "02032017" gives the
        ' letters for 0 and 2, then the month letter for 03.
        Dim vDateKey As String = mDays(Mid(pDate, 1, 1))
        vDateKey = vDateKey & mDays(Mid(pDate, 2, 1))
        vDateKey = vDateKey & mMonths(Mid(pDate, 3, 2))

        ' Each number is written as a letter for its digit count followed by one letter per digit.
        ' For example, 25 licences gives the letters for 2, then 2, then 5.
        Dim vLicences As String = Trim(pLicences)
        vDateKey = vDateKey & mDays(Len(vLicences))
        Dim i As Integer
        For i = 1 To Len(vLicences)
            vDateKey = vDateKey & mDays(Mid(vLicences, i, 1))
        Next

        vLicences = Trim(pVersion)
        vDateKey = vDateKey & mDays(Len(vLicences))
        For i = 1 To Len(vLicences)
            vDateKey = vDateKey & mDays(Mid(vLicences, i, 1))
        Next

        ' A purchase ID of 0 adds no section at all, not even a length letter.
        If pPurchaseid <> 0 Then
            vLicences = Trim(pPurchaseid)
            vDateKey = vDateKey & mDays(Len(vLicences))
            For i = 1 To Len(vLicences)
                vDateKey = vDateKey & mDays(Mid(vLicences, i, 1))
            Next
        End If

        ' The year is appended only when pDate has more than four characters and its fifth
        ' character (the year's first digit) is above 0. It is then written as "W", a count letter
        ' for 4, and four digit letters.
        If pDate.Length > 4 Then
            If (CInt(Mid(pDate, 5, 1)) > 0) Then
                vDateKey = vDateKey & "W"
                vDateKey = vDateKey & mDays(4)
                vDateKey = vDateKey & mDays(Mid(pDate, 5, 1))
                vDateKey = vDateKey & mDays(Mid(pDate, 6, 1))
                vDateKey = vDateKey & mDays(Mid(pDate, 7, 1))
                vDateKey = vDateKey & mDays(Mid(pDate, 8, 1))
            End If
        End If

        Return vDateKey
    End Function

    ''' <summary>
    ''' Expects the key without "OMS" and dashes. Returns 0 when the count letter at position 4 is 0
    ''' or unrecognised.
    ''' </summary>
    Public Function GetLicense(ByVal pDateKey As String) As Long Implements ILSKeyValidation.GetLicense
        Dim i As Integer
        Dim j As Integer
        Dim vNoOfDigits As Long
        Dim vTemp As String = ""
        Dim strLicence As Long
        Try
            i = 4
            vTemp = ""
            For j = 0 To 9
                If mDays(j) = Mid(pDateKey, i, 1).ToUpperInvariant Then
                    vTemp = j
                    Exit For
                End If
            Next

            vNoOfDigits = Val(vTemp)
            If vNoOfDigits = 0 Then Exit Function

            vTemp = ""
            i = i + 1
            For j = i To (i + vNoOfDigits - 1)
                For k = 0 To 9
                    If mDays(k) = Mid(pDateKey, j, 1).ToUpperInvariant Then
                        vTemp = vTemp & k
                        Exit For
                    End If
                Next
            Next
            strLicence = vTemp
        Catch ex As Exception
            Throw New Exception("*** Error in GetLicense: " & ex.Message)
        End Try
        Return strLicence
    End Function

    Public Function GetVersion(ByVal pDateKey As String) As Integer Implements ILSKeyValidation.GetVersion
        Dim i As Integer
        Dim j As Integer
        Dim vNoOfDigits As Long
        Dim vTemp As String = ""
        Dim vVersion As Integer
        Try
            i = 4
            vTemp = ""
            For j = 0 To 9
                If mDays(j) = Mid(pDateKey, i, 1).ToUpperInvariant Then
                    vTemp = j
                    Exit For
                End If
            Next

            vNoOfDigits = Val(vTemp)
            ' Skips the licence section, i.e. its count letter plus that many digits, to land on
            ' the version's count letter.
            i = i + 1 + vNoOfDigits

            vTemp = ""
            For j = 0 To 9
                If mDays(j) = Mid(pDateKey, i, 1).ToUpperInvariant Then
                    vTemp = j
                    Exit For
                End If
            Next

            vNoOfDigits = Val(vTemp)
            If vNoOfDigits = 0 Then Exit Function

            i = i + 1
            vTemp = ""
            For j = i To (i + vNoOfDigits - 1)
                For k = 0 To 9
                    If mDays(k) = Mid(pDateKey, j, 1).ToUpperInvariant Then
                        vTemp = vTemp & k
                        Exit For
                    End If
                Next
            Next
            vVersion = CLng(vTemp)
        Catch ex As Exception
            Throw New Exception("*** Error in GetVersion: " & ex.Message)
        End Try
        Return vVersion
    End Function

    Public Function GetRegistrationInfo(ByVal pRegID As String) As String Implements ILSKeyValidation.GetRegistrationInfo
        ' Strips dashes and the "OMS" prefix so GetLicense sees the licence count at position 4.
        Dim vDateKey As String = Mid(CTrim(Replace(pRegID, "-", "")), 4)
        Dim wDetail As New System.Text.StringBuilder()
        wDetail.AppendFormat("{0} User License", GetLicense(vDateKey))
        Return wDetail.ToString()
    End Function
    Public Function GetExpireDate(ByVal pRegId As String) As Date Implements ILSKeyValidation.GetExpireDate
        Dim vDate As String = String.Empty
        Dim vMonth As String = String.Empty
        Dim vLicences As Long
        Dim vPurchaseid As Long
        Dim vVersion As Integer
        Dim vYear As String = String.Empty
        ' 31 March 2017 is the fallback for keys without a year and for any decoding or date
        ' error, since the Catch block is empty.
        Dim dtDate As Date = New Date(2017, 3, 31)
        Try
            pRegId = CTrim(Replace(pRegId, "-", ""))
            GetDateSettings(Mid(pRegId, 4), vDate, vMonth, vLicences, vPurchaseid, vVersion, vYear)
            ' vYear stays empty if decoding stopped before the year section, and Val of an empty
            ' string is 0, so such keys also get the fallback date.
            If Val(vYear) = 0 Then
                dtDate = New Date(2017, 3, 31)
            Else
                dtDate = New Date(vYear, vMonth, vDate)
            End If

        Catch ex As Exception

        End Try
        Return dtDate

    End Function
    Public Function CheckExpired(ByVal pRegID As String) As Boolean Implements ILSKeyValidation.CheckExpired
        ' Always reports not expired, whatever the key.
        Return False
    End Function
#End Region
End Class
