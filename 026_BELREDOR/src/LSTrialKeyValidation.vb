Option Strict Off
Option Explicit On

Imports Microsoft.Win32

''' <summary>
''' Handles trial registration keys. A key carries a start date and a numeric ID, both spelled as
''' letters, followed by checksum letters computed from them. IsRegistrationValid rebuilds the
''' checksum and compares it, while CheckExpired only decodes the date.
''' </summary>
Public Class LSTrialKeyValidation
    Implements ILSKeyValidation

    ''' <summary>
    ''' Digit-to-letter table indexed 0 to 9. The same table spells the date digits, the ID, its
    ''' length and the checksum digits, so GetdateSettings and GetDateAndLicenceKey must see
    ''' identical entries or previously issued keys stop matching.
    ''' </summary>
    Private mDays(9) As String
    ''' <summary>
    ''' Month-to-letter table used at indexes 1 to 12; index 0 is never filled or read.
    ''' </summary>
    Private mMonths(12) As String
    Private _errorMessage As String = String.Empty
    Private _alertMessage As String = String.Empty
    ''' <summary>
    ''' Only stored and returned through RemainingDays; nothing in this class computes it.
    ''' </summary>
    Private _remainingDays As Short
    Private _BuildDate As Date

    ''' <summary>
    ''' Builds the checksum letters for a DDMMYYYY date and ID. With bolDisplay it instead returns
    ''' the whole key: the prefix, the encoded date and ID, and the checksum, split by dashes.
    ''' </summary>
    Private Function GenRegistrationKey(ByVal pDate As String, ByVal pRandomID As Long, Optional ByVal bolDisplay As Boolean = False) As String
        Dim strKey As String = String.Empty
        Dim I As Integer
        Dim dblVal As Double

        Dim strOutput As String
        Dim strDisplay As String = String.Empty
        Try

            strKey = GetDateAndLicenceKey(pDate, pRandomID)

            ' Return only the expiry date and licence key
            ' as the display key if bolDisplay is true
            If bolDisplay = True Then
                strDisplay = strKey
            End If

            strKey = UCase(strKey)

            ' Each character adds the number formed by writing its position before its character
            ' code, so position 2 holding code 65 adds 265. Both order and content therefore
            ' change the sum.
            For I = 1 To Len(strKey)
                dblVal = dblVal + Val(CStr(I) & CStr(Asc(Mid(strKey, I, 1))))
            Next I

            strKey = String.Empty
            ' Multiplying by the ID ties the checksum to it. An ID of 0 makes the total 0, so the
            ' checksum becomes the single letter for 0.
            dblVal = dblVal * pRandomID * 24

            ' Str pads non-negative numbers with a leading space, which Trim removes before each
            ' digit is mapped through mDays.
            strOutput = Trim((Str(dblVal)))

            For I = 1 To Len(strOutput)
                strKey = strKey & mDays(CInt(Mid(strOutput, I, 1)))
            Next
        Catch exp As Exception
            ' Rethrows with the method name prefixed to the message. IsRegistrationValid catches
            ' it and reports the key as invalid.
            Throw New Exception("*** Error in LSTrialGenRegistrationKey: " & exp.Message)

        End Try
        If bolDisplay = True Then
            strDisplay = "TRIAL" & strDisplay & strKey
            ' Dashes go after the 5th and 10th characters. Validation strips all dashes, so this
            ' grouping only affects how the key looks.
            strDisplay = Mid(strDisplay, 1, 5) & "-" & Mid(strDisplay, 6, 5) & "-" & Mid(strDisplay, 11)

        Else
            strDisplay = strKey
        End If

        Return strDisplay
    End Function

    ''' <summary>
    ''' Decodes the date and ID, regenerates the checksum and compares it with the key's tail. It
    ''' then applies a date window and records dates in the local-machine registry; any failure
    ''' along the way returns False.
    ''' </summary>
    Public Function IsRegistrationValid(ByVal pCompanyName As String, ByVal pRegId As String) As Boolean Implements ILSKeyValidation.IsRegistrationValid
        Dim strTemp As String
        Dim strDate As String = String.Empty
        Dim strMonth As String = String.Empty
        Dim strYear As String = String.Empty
        Dim strCompany As String = String.Empty
        Dim lngRandomID As Long
        Dim strKey As String = String.Empty
        Dim bolAct As Boolean = False
        Dim sStr As String = Mid(pRegId, 6)
        Try
            _errorMessage = String.Empty
            _alertMessage = String.Empty
            ' Dashes are removed before any position is counted. sStr skips the first five
            ' characters, which are never compared.
            pRegId = CTrim(Replace(pRegId, "-", ""))
            sStr = Mid(pRegId, 6)

            Call GetdateSettings(sStr, strDate, strMonth, strYear, lngRandomID)

            If IsNumeric(strDate) = True And IsNumeric(strMonth) = True And IsNumeric(strYear) = True And IsNumeric(lngRandomID) = True Then

                strTemp = GenRegistrationKey(strDate & strMonth & strYear, lngRandomID)
                If strTemp <> "" Then
                    ' The checksum starts after the 5 prefix characters, the 8 fixed date and
                    ' length characters, and the ID digits. For ID 123 it starts at position 17.
                    ' UCase on both sides makes the match case-insensitive.
                    strKey = UCase(Mid(pRegId, Len(CStr(lngRandomID)) + 14))
                    If UCase(strTemp) = strKey Then
                        bolAct = True
                        Dim strRegKey As String = String.Empty
                        Dim bolWriteKey As Boolean = True
                        ' The strings convert implicitly because Option Strict is Off. A decoded
                        ' day or month that forms no real date throws and ends in the Catch,
                        ' returning False.
                        Dim expiry As Date = New Date(strYear, strMonth, strDate)
                        Dim checkDay As Date = DateAdd(DateInterval.Day, 31, expiry)
                        ' checkDay is 31 days after the encoded date, and the test needs a
                        ' difference above 1. The key is accepted through day 32 after the encoded
                        ' date and rejected from day 33.
                        If DateDiff(DateInterval.Day, checkDay, Date.Now.Date) > 1 Then
                            _errorMessage = "Invalid Server Trial Registration Key !"
                            bolAct = False
                        End If
                        If bolAct Then
                            Dim rKey As RegistryKey
                            ' The encoded key date is rewritten on every successful validation.
                            rKey = Registry.LocalMachine.CreateSubKey("Software\Sste")
                            rKey.SetValue("SST", KeyValidationFunc.Encode(expiry))
                            'Now check if we are older than when it was installed!
                            rKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\DEat")
                            If IsNothing(rKey) = False Then
                                strRegKey = CStr(rKey.GetValue("EAT", ""))
                                If String.IsNullOrEmpty(strRegKey) = False Then
                                    Dim earliest = KeyValidationFunc.Decode(strRegKey)
                                    ' A stored time later than now is kept; otherwise the current
                                    ' time replaces it.
                                    If earliest > Date.Now Then
                                        bolWriteKey = False
                                    End If
                                End If
                            End If
                            If bolWriteKey Then
                                rKey = Registry.LocalMachine.CreateSubKey("Software\Microsoft\DEat")
                                rKey.SetValue("EAT", KeyValidationFunc.Encode(Date.Now))
                            End If
                            ' Closes whichever key rKey refers to last: the opened EAT key when
                            ' nothing was written, else the newly created one.
                            rKey.Close()
                        End If
                    End If
                End If
            End If

        Catch exp As Exception
            DebugLog.Write(exp)
            bolAct = False
        End Try

        ' Failures with no specific reason, including caught exceptions and checksum mismatches,
        ' get this generic message.
        If bolAct = False AndAlso String.IsNullOrEmpty(_errorMessage) Then
            _errorMessage = "Invalid Server Trial Registration Key!"
        End If
        Return (bolAct)

    End Function

    ''' <summary>
    ''' Reads the encoded key: positions 1-2 are the day, 3 the month, 4-7 the year, 8 the ID
    ''' length, then that many ID digits. Letters with no table match are skipped, so a field may
    ''' come out short or empty, which callers detect with IsNumeric.
    ''' </summary>
    Private Sub GetdateSettings(ByVal pstrDateKey As String, ByRef pDate As String, ByRef pMonth As String, ByRef pYear As String, ByRef pRandomID As Long)
        ' A runtime error stops decoding, leaving the ByRef outputs only partly filled.
        On Error GoTo L0
        Dim v As Integer
        Dim intCtr As Integer
        Dim strRandID As String

        For intCtr = 1 To 2
            For v = 0 To 9
                If mDays(v) = UCase(Mid$(pstrDateKey, intCtr, 1)) Then
                    pDate = pDate & CStr(v)

                    Exit For
                End If
            Next
        Next

        'The Month

        For v = 1 To 12
            If mMonths(v) = UCase(Mid$(pstrDateKey, 3, 1)) Then
                pMonth = Format(v, "00")
                Exit For
            End If
        Next

        ' The year digits are appended to pYear, so the caller must pass it in empty.
        For intCtr = 4 To 7
            For v = 0 To 9
                If mDays(v) = UCase(Mid$(pstrDateKey, intCtr, 1)) Then
                    pYear = pYear & CStr(v)

                    Exit For
                End If
            Next
        Next


        Dim LenD As Integer = 8
        strRandID = ""
        For v = 0 To 9

            If mDays(v) = UCase(Mid(pstrDateKey, LenD, 1)) Then
                strRandID = CStr(v)

                Exit For
            End If
        Next
        Dim lngLenRand As Long = Val(strRandID)
        ' A length of 0, or an unmatched letter, leaves pRandomID unchanged; both callers start it
        ' at 0.
        If lngLenRand Then
            LenD = LenD + 1
            strRandID = ""
            For intCtr = LenD To LenD + lngLenRand - 1
                For v = 0 To 9

                    If mDays(v) = UCase(Mid(pstrDateKey, intCtr, 1)) Then
                        strRandID = strRandID & CStr(v)

                        Exit For
                    End If
                Next
            Next
            pRandomID = CLng(strRandID)

        End If

L0:
    End Sub

    ''' <summary>
    ''' Fills both lookup tables. Every encode and decode here depends on them, so they must be
    ''' filled before any other method runs.
    ''' </summary>
    Public Sub New()

        mDays(0) = "D"
        mDays(1) = "J"
        mDays(2) = "N"
        mDays(3) = "Q"
        mDays(4) = "G"
        mDays(5) = "C"
        mDays(6) = "K"
        mDays(7) = "B"
        mDays(8) = "Y"
        mDays(9) = "W"


        mMonths(1) = "O"
        mMonths(2) = "L"
        mMonths(3) = "M"
        mMonths(4) = "I"
        mMonths(5) = "P"
        mMonths(6) = "U"
        mMonths(7) = "H"
        mMonths(8) = "E"
        mMonths(9) = "V"
        mMonths(10) = "T"
        mMonths(11) = "X"
        mMonths(12) = "F"

    End Sub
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

    ''' <summary>
    ''' Always reports not expired, and assignments are discarded; CheckExpired is the method that
    ''' evaluates dates.
    ''' </summary>
    Public Property IsExpired As Boolean Implements ILSKeyValidation.IsExpired
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Reverses GetdateSettings. pDate is DDMMYYYY, and the output is two day letters, one month
    ''' letter, four year letters, an ID-length letter and the ID letters.
    ''' </summary>
    Private Function GetDateAndLicenceKey(ByVal pDate As String, ByVal pRandomID As Long) As String
        Dim tempKey As String
        Dim strTemp As String
        Dim I As Integer
        ' The one-character digit string is used directly as an array index through implicit
        ' conversion.
        tempKey = mDays(Mid(pDate, 1, 1))
        tempKey = tempKey & mDays(Mid(pDate, 2, 1))
        tempKey = tempKey & mMonths(CInt(Mid(pDate, 3, 2)))
        For I = 5 To 8
            tempKey = tempKey & mDays(Mid(pDate, I, 1))
        Next

        strTemp = Trim(pRandomID)

        ' The digit count is stored as one mDays letter, which GetdateSettings reads back from
        ' position 8.
        tempKey = tempKey & mDays(Len(strTemp))
        For I = 1 To Len(strTemp)
            tempKey = tempKey & mDays(CInt(Mid(strTemp, I, 1)))
        Next

        Return tempKey
    End Function

    ''' <summary>
    ''' Returns a fixed value whatever key is passed, as do GetVersion, GetRegistrationInfo and
    ''' GetExpireDate.
    ''' </summary>
    Public Function GetLicense(ByVal pDateKey As String) As Long Implements ILSKeyValidation.GetLicense
        Return -1
    End Function

    Public Function GetVersion(ByVal pDateKey As String) As Integer Implements ILSKeyValidation.GetVersion
        Return 0
    End Function

    Public Function GetRegistrationInfo(ByVal pRegID As String) As String Implements ILSKeyValidation.GetRegistrationInfo
        Return String.Empty
    End Function

    Public Function GetExpireDate(ByVal pRegId As String) As Date Implements ILSKeyValidation.GetExpireDate
        Return #1/1/1900#
    End Function

    ''' <summary>
    ''' Decodes only the date and ignores the checksum, so a key can be reported as current here yet
    ''' fail IsRegistrationValid.
    ''' </summary>
    Public Function CheckExpired(ByVal pRegID As String) As Boolean Implements ILSKeyValidation.CheckExpired
        Dim bolResult As Boolean
        Dim strDate As String
        Dim strMonth As String
        Dim strYear As String
        Dim strCompany As String
        Dim strTemp As String
        Dim lngRandomID As Long
        Dim sStr As String
        Dim bolExpired As Boolean
        Try
            strDate = String.Empty
            strMonth = String.Empty
            strYear = String.Empty
            strCompany = String.Empty
            strTemp = String.Empty
            sStr = Mid(pRegID, 6)
            pRegID = CTrim(Replace(pRegID, "-", ""))
            sStr = Mid(pRegID, 6)

            Call GetdateSettings(sStr, strDate, strMonth, strYear, lngRandomID)

            If IsNumeric(strDate) = True And IsNumeric(strMonth) = True And IsNumeric(strYear) = True And IsNumeric(lngRandomID) = True Then
                Dim startDay As Date = New Date(CInt(strYear), CInt(strMonth), CInt(strDate))
                Dim endDay As Date = DateAdd(DateInterval.Day, 30, startDay)
                ' The valid window runs from the encoded date through 30 days later, inclusive. A
                ' key that cannot be decoded, or that throws, is reported as not expired.
                If startDay > Now.Date OrElse endDay < Now.Date Then
                    bolExpired = True
                End If
            End If
            bolResult = bolExpired
        Catch exp As Exception
            DebugLog.Write(exp)
        End Try
        Return bolResult
    End Function
End Class
