Imports System.Security.Cryptography
Imports System.DirectoryServices
Imports Microsoft.Win32

''' <summary>
''' Generates and checks trial keys. The key body writes a date and a numeric ID as letters, with
''' mDays turning a digit 0 to 9 into a letter and mMonths turning a month 1 to 12 into a letter. A
''' checksum follows, written with the same digit letters.
''' </summary>
Public Class OMTrialKeyValidation
    Implements ILSKeyValidation

#Region "Private Variables"

    ''' <summary>
    ''' The index is the digit. Decoding scans the array for a letter to get back its index.
    ''' </summary>
    Dim mDays(9) As String
    ''' <summary>
    ''' Only indexes 1 to 12 are filled, so index 0 stays Nothing.
    ''' </summary>
    Dim mMonths(12) As String
    Private _errorMessage As String = String.Empty
    Private _alertMessage As String = String.Empty
    Private _remainingDays As Long

#End Region

#Region "Properties"

    Public Property ErrorMessage() As String Implements ILSKeyValidation.ErrorMessage
        Get
            Return _errorMessage
        End Get
        Set(value As String)
            _errorMessage = value
        End Set
    End Property

    Public Property AlertMessage() As String Implements ILSKeyValidation.AlertMessage
        Get
            Return _alertMessage
        End Get
        Set(value As String)
            _alertMessage = value
        End Set
    End Property

    Public Property RemainingDays() As Long Implements ILSKeyValidation.RemainingDays
        Get
            Return _remainingDays
        End Get
        Set(value As Long)
            _remainingDays = value
        End Set
    End Property

    Public Property BuildDate As Date Implements ILSKeyValidation.BuildDate

    ''' <summary>
    ''' Reads always give False and writes are discarded.
    ''' </summary>
    Public Property IsExpired As Boolean Implements ILSKeyValidation.IsExpired
        Get
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public Property StartDate As Date Implements ILSKeyValidation.StartDate

    Public Property EndDate As Date Implements ILSKeyValidation.EndDate

    Public Property Licences As Long Implements ILSKeyValidation.Licences

    Public Property PurchaseID As Long Implements ILSKeyValidation.PurchaseID

    Public Property Version As Integer Implements ILSKeyValidation.Version

#End Region

#Region "Constructor/Destructor"

    ''' <summary>
    ''' Fills the lookup tables that every encode and decode step depends on. The letters within
    ''' each table are all distinct, so a reverse lookup finds at most one index.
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

#End Region

#Region "Key Generate Function"

    ''' <summary>
    ''' pDate must be eight digits in day, month, year order (DDMMYYYY). The encoded date and ID are
    ''' folded into a number, multiplied by the ID and 24, and the digits of the result are turned
    ''' back into letters. With bolDisplay the full display key is returned; otherwise only the
    ''' checksum letters.
    ''' </summary>
    Private Function GenRegistrationKey(pDate As String, pRandomID As Long, Optional bolDisplay As Boolean = False) As String

        Dim mstr As String = String.Empty
        Dim sldChrAsc As Double
        Dim i As Integer
        Dim sRegKey As String
        Dim strRet As String = String.Empty

        Try
            mstr = GetDateAndLicenceKey(pDate, pRandomID)
            If (bolDisplay) Then strRet = mstr

            mstr = UCase(mstr)
            Dim aSldLen As Integer = Len(mstr)
            ' Each position adds the number formed by writing its index and then its character
            ' code. For example, "D" (code 68) at position 1 adds 168, and "J" (code 74) at
            ' position 2 adds 274.
            For i = 1 To aSldLen
                sldChrAsc = sldChrAsc + Val(CStr(i) + CStr(Asc(Mid(mstr, i, 1))))
            Next i

            mstr = String.Empty

            ' An ID of 0 makes the checksum 0, which becomes the single letter "D".
            sldChrAsc = (sldChrAsc * pRandomID * 24)

            ' Only a result whose Str form is plain digits can be mapped. An exponent or decimal
            ' point in it makes CInt throw in the loop below, and that error is rethrown with the
            ' LSTrial prefix.
            sRegKey = Trim(Str(sldChrAsc))  '//Convert it to String and pass

            aSldLen = Len(sRegKey)

            For i = 1 To aSldLen
                mstr = mstr + mDays(CInt(Mid(sRegKey, i, 1)))
            Next i

        Catch ex As Exception
            Throw New Exception("*** Error in LSTrialGenRegistrationKey: " & ex.Message)
        End Try

        ' The display key is "TRIAL", then the encoded date and ID, then the checksum, with
        ' hyphens added after the 5th and 10th characters.
        If (bolDisplay) Then
            strRet = "TRIAL" + strRet + mstr
            strRet = Mid(strRet, 1, 5) & "-" + Mid(strRet, 6, 5) & "-" & Mid(strRet, 11)
        Else
            strRet = mstr
        End If

        Return strRet

    End Function

    ''' <summary>
    ''' Only the start date and purchase ID reach the generator, so this returns just the checksum
    ''' letters. On an exception it logs and returns Nothing.
    ''' </summary>
    Public Function GetKey(pCompanyName As String, pStartDate As String, pEndDate As String, pLicences As Long, pPurchaseid As Long, pVersion As Integer) As String Implements ILSKeyValidation.GetKey

        Try

            Return GenRegistrationKey(pStartDate, pPurchaseid)

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

    End Function

#End Region

#Region " Registration "

    ''' <summary>
    ''' Strips hyphens and decodes the date and ID from position 6, after the five-character prefix.
    ''' It then rebuilds the checksum and compares it with the key's tail, ignoring case. A match
    ''' also has to pass the date window, after which registry values are written. Any exception
    ''' makes the result False.
    ''' </summary>
    Public Function IsRegistrationValid(pCompanyName As String, pRegId As String) As Boolean Implements ILSKeyValidation.IsRegistrationValid
        Dim mStrBuild As String
        Dim mstrBuffer As String = String.Empty
        Dim strGetDate As String = String.Empty
        Dim strGMonth As String = String.Empty
        Dim strGYear As String = String.Empty
        Dim lngGRandomID As Long
        Dim strMRegId As String = String.Empty
        Dim strValue As String
        Dim bolRegistered As Boolean = False

        mStrBuild = Mid(pRegId, 6)

        Try
            _errorMessage = String.Empty
            _alertMessage = String.Empty

            If KeyValidationFunc.IsValidKey(pRegId) Then
                pRegId = CTrim(Replace(pRegId, "-", ""))
                mStrBuild = Mid(pRegId, 6)

                GetdateSettings(mStrBuild, strGetDate, strGMonth, strGYear, lngGRandomID)
                ' A letter not found in the tables is skipped while decoding, so a part can come
                ' back short or empty. An empty part fails IsNumeric here.
                If (IsNumeric(strGetDate) And IsNumeric(strGMonth) And IsNumeric(strGYear) And IsNumeric(lngGRandomID)) Then
                    strValue = GenRegistrationKey(strGetDate + strGMonth + strGYear, lngGRandomID)
                    If (strValue <> "") Then
                        ' The tail starts after 5 prefix, 2 day, 1 month, 4 year and 1 length
                        ' characters, plus the ID digits. For ID 123 that is position 14 + 3 = 17.
                        strMRegId = UCase(Mid(pRegId, 14 + Len(CStr(lngGRandomID))))
                        If UCase(strValue) = strMRegId Then
                            bolRegistered = True

                            Dim regKey As RegistryKey
                            Dim installDateStr As String = String.Empty
                            Dim installDate As Date
                            Dim installDateExpire As Boolean = True

                            ' An impossible date, such as day 31 in month 02, throws here and ends
                            ' in the Catch with False.
                            Dim keyBuildDate As Date = New Date(strGYear, strGMonth, strGetDate)
                            Dim originalDate As Date = DateAdd(DateInterval.Day, 31, keyBuildDate)

                            ' Worked example: for a key date of 1 January, originalDate is 1
                            ' February. On 2 February the difference is 1, so the key is still
                            ' accepted; from 3 February it is rejected.
                            If DateDiff(DateInterval.Day, originalDate, Now.Date) > 1 Then
                                _errorMessage = "Invalid Server Trial Registration Key !"
                                bolRegistered = False
                            End If

                            If bolRegistered Then
                                ' Writing under LocalMachine usually needs administrator rights. A
                                ' failure here lands in the Catch, and registration returns False.
                                regKey = Registry.LocalMachine.CreateSubKey("Software\Sste")
                                regKey.SetValue("SST", KeyValidationFunc.Encode(keyBuildDate))

                                ' Install Date
                                regKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\DEat")
                                ' A stored install date is kept only if it decodes to a moment
                                ' later than now. If it is absent, empty or not in the future, it
                                ' is overwritten with Now.
                                If (regKey IsNot Nothing) Then
                                    installDateStr = CStr(regKey.GetValue("EAT", ""))
                                    If (Not String.IsNullOrEmpty(installDateStr)) Then
                                        installDate = KeyValidationFunc.Decode(installDateStr)
                                        If (installDate > Now) Then installDateExpire = False
                                    End If
                                End If

                                If (installDateExpire) Then
                                    regKey = Registry.LocalMachine.CreateSubKey("Software\Microsoft\DEat")
                                    regKey.SetValue("EAT", KeyValidationFunc.Encode(Now))
                                End If

                                regKey.Close()
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
            bolRegistered = False
        End Try

        ' Failures without a specific message get a generic one, so callers always have text when
        ' False is returned.
        If bolRegistered = False Then
            If String.IsNullOrEmpty(_errorMessage) Then
                _errorMessage = "Invalid Server Trial Registration Key!"
            End If
        End If

        Return bolRegistered

    End Function

    ''' <summary>
    ''' Reads day digits from characters 1 and 2, the month from character 3, and the year from
    ''' characters 4 to 7. Character 8 gives how many ID digits follow, and those digits come next.
    ''' The day and year strings are appended to, so callers must pass them empty. On Error GoTo L0
    ''' ends the sub on any runtime error and leaves whatever was already filled in.
    ''' </summary>
    Private Sub GetdateSettings(pstrDateKey As String, ByRef pDate As String, ByRef pMonth As String, ByRef pYear As String, ByRef pRandomID As Long)
        On Error GoTo L0
        Dim i, j As Integer

        For j = 1 To 2
            For i = 0 To 9
                If mDays(i) = UCase(Mid(pstrDateKey, j, 1)) Then
                    pDate = pDate & CStr(i)
                    Exit For
                End If
            Next i
        Next j

        For i = 1 To 12
            If (mMonths(i) = UCase(Mid(pstrDateKey, 3, 1))) Then
                ' The month is formatted to two digits, so 3 becomes "03", which keeps the date at
                ' eight digits for GenRegistrationKey.
                pMonth = Format(i, "00")
                Exit For
            End If
        Next i

        For j = 4 To 7
            For i = 0 To 9
                If mDays(i) = UCase(Mid(pstrDateKey, j, 1)) Then
                    pYear = pYear & CStr(i)
                    Exit For
                End If
            Next i
        Next j

        Dim strIDIGIT As String
        Dim lngArrIndex As Integer
        Dim lngIDIGIT As Long

        '//get the digit
        lngArrIndex = 8
        strIDIGIT = ""
        For i = 0 To 9
            If (mDays(i) = UCase(Mid(pstrDateKey, lngArrIndex, 1))) Then
                strIDIGIT = CStr(i)
                Exit For
            End If
        Next i
        lngIDIGIT = Val(strIDIGIT)

        ' A count of 0 (letter "D") or an unknown letter leaves pRandomID as the caller passed it.
        If lngIDIGIT = 0 Then Exit Sub
        '//loop thru the rest of the array for the digit
        lngArrIndex = lngArrIndex + 1
        strIDIGIT = ""
        For j = lngArrIndex To lngArrIndex + lngIDIGIT - 1
            For i = 0 To 9
                If mDays(i) = UCase(Mid(pstrDateKey, j, 1)) Then
                    strIDIGIT = strIDIGIT & CStr(i)
                    Exit For
                End If
            Next i
        Next j
        ' If none of the ID letters are found the string is empty, the conversion fails, and On
        ' Error leaves pRandomID unchanged.
        pRandomID = strIDIGIT
L0:
    End Sub

    ''' <summary>
    ''' Produces the layout that GetdateSettings reads. For example, pDate "05032024" starts with
    ''' "DC" for day 05 and "M" for month 03.
    ''' </summary>
    Private Function GetDateAndLicenceKey(pDate As String, pRandomID As Long) As String

        Dim mStringFunctBuff, srnd As String

        mStringFunctBuff = mDays(CInt(Mid(pDate, 1, 1)))
        mStringFunctBuff = mStringFunctBuff & mDays(CInt(Mid(pDate, 2, 1)))

        mStringFunctBuff = mStringFunctBuff & mMonths(CInt(Mid(pDate, 3, 2)))

        mStringFunctBuff = mStringFunctBuff & mDays(CInt(Mid(pDate, 5, 1)))
        mStringFunctBuff = mStringFunctBuff & mDays(CInt(Mid(pDate, 6, 1)))
        mStringFunctBuff = mStringFunctBuff & mDays(CInt(Mid(pDate, 7, 1)))
        mStringFunctBuff = mStringFunctBuff & mDays(CInt(Mid(pDate, 8, 1)))

        srnd = Trim(CStr(pRandomID))
        ' One letter holds the ID's digit count, so an ID longer than 9 digits indexes past mDays
        ' and throws.
        mStringFunctBuff = mStringFunctBuff & mDays(Len(srnd))

        Dim i As Integer

        For i = 1 To Len(srnd)
            mStringFunctBuff = mStringFunctBuff & mDays(CInt(Mid(srnd, i, 1)))
        Next i

        Return mStringFunctBuff

    End Function

    ''' <summary>
    ''' Always returns -1, whatever key is passed.
    ''' </summary>
    Public Function GetLicense(pDateKey As String) As Long Implements ILSKeyValidation.GetLicense

        Return -1

    End Function

    ''' <summary>
    ''' The empty body returns 0 for every key.
    ''' </summary>
    Public Function GetVersion(pDateKey As String) As Integer Implements ILSKeyValidation.GetVersion

    End Function

#End Region

#Region "Expired"

    Public Function GetRegistrationInfo(pRegID As String) As String Implements ILSKeyValidation.GetRegistrationInfo
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns a fixed 1 January 1900 for any key.
    ''' </summary>
    Public Function GetExpireDate(pRegId As String) As Date Implements ILSKeyValidation.GetExpireDate
        Dim dt As Date = #1/1/1900#
        Return dt
    End Function

    ''' <summary>
    ''' True means the key date is in the future or more than 30 days past; the checksum is not
    ''' checked. Example: for a key date of 1 January, originalDate is 31 January, so from 1
    ''' February this returns True. Failed decoding gives False, and so does an exception after it
    ''' is logged.
    ''' </summary>
    Public Function CheckExpired(pRegID As String) As Boolean Implements ILSKeyValidation.CheckExpired
        Try
            Dim mstrDate As String = String.Empty
            Dim mstrMonth As String = String.Empty
            Dim mstrYear As String = String.Empty
            Dim mstrRandomID As String = String.Empty
            Dim longMyID As Long
            Dim mbolProceed As Boolean = False

            Dim mstrBuffer As String = Mid(pRegID, 6)
            pRegID = CTrim(Replace(pRegID, "-", ""))
            mstrBuffer = Mid(pRegID, 6)

            GetdateSettings(mstrBuffer, mstrDate, mstrMonth, mstrYear, longMyID)
            If (IsNumeric(mstrDate) And IsNumeric(mstrMonth) And IsNumeric(mstrYear) And IsNumeric(longMyID)) Then
                Dim keyBuildDate As Date = New Date(mstrYear, mstrMonth, mstrDate)
                Dim originalDate As Date = DateAdd(DateInterval.Day, 30, keyBuildDate)
                If keyBuildDate > Now.Date OrElse originalDate < Now.Date Then
                    mbolProceed = True
                End If
            End If
            Return mbolProceed
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

#End Region

End Class
