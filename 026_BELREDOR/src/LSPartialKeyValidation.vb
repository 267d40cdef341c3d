Imports Microsoft.Win32
Imports OM.Auth.KeyValidationFunc
Imports CALTANIA
Imports CyvaVia


''' <summary>
''' Checks registration keys by rebuilding them rather than storing them. The date, licence-count
''' and purchase-id fields are letter-encoded digits, and a checksum suffix is derived from the
''' company name and those fields. GetDateAndLicenceKey encodes the fields and GetdateSettings
''' decodes them; both use the mDays and mMonths substitution tables filled by the constructor.
''' GenRegistrationKey appends the checksum, and IsRegistrationValid compares the regenerated
''' checksum with the one the user supplied. It then enforces the date window and a five-year span
''' cap, and stores a run timestamp in the registry. The other public readers decode the same fields
''' for display or expiry checks without verifying the checksum.
''' </summary>
Public Class LSPartialKeyValidation

   Implements ILSKeyValidation

   ''' <summary>
   ''' Substitution table for decimal digits: the index is the digit 0–9 and the element is its
   ''' letter. Encoding indexes it directly, and decoding searches it linearly for a matching
   ''' letter.
   ''' </summary>
   Private mDays(9) As String
   ''' <summary>
   ''' Month letters indexed 1–12; element 0 is never assigned, and the decode loops start at 1 so
   ''' they never compare against it.
   ''' </summary>
   Private mMonths(12) As String
   ''' <summary>
   ''' Longest allowed licence span, measured from the start date; IsRegistrationValid rejects a key
   ''' whose end date lies more than one day beyond start plus this many years.
   ''' </summary>
   Private _maxLimitInYears As Short = 5
   Private _errorMessage As String = String.Empty
   Private _alertMessage As String = String.Empty

   Private _remainingDays As Short

   Private _BuildDate As DateTime

   Public Property ErrorMessage() As String Implements ILSKeyValidation.ErrorMessage
      Get
         Return _errorMessage
      End Get
      Set(ByVal value As String)
         _errorMessage = value
      End Set
   End Property

   Public Property AlertMessage() As String Implements ILSKeyValidation.AlertMessage
      Get
         Return _alertMessage
      End Get
      Set(ByVal value As String)
         _alertMessage = value
      End Set
   End Property

   Public Property RemainingDays() As Short Implements ILSKeyValidation.RemainingDays
      Get
         Return _remainingDays
      End Get
      Set(ByVal value As Short)
         _remainingDays = value
      End Set
   End Property

   Public Property BuildDate() As Date Implements ILSKeyValidation.BuildDate
      Get
         Return _BuildDate
      End Get
      Set(ByVal value As Date)
         _BuildDate = value
      End Set
   End Property

   Private _isExpired As Boolean

   Public Property IsExpired() As Boolean Implements ILSKeyValidation.IsExpired
      Get
         Return _isExpired
      End Get
      Set(ByVal value As Boolean)
         _isExpired = value
      End Set
   End Property

   Public Sub New()
      ' store the codes for days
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

      'store the codes for months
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
   ''' Returns only the checksum letters when bolDisplay is False, which is how IsRegistrationValid
   ''' calls it. With bolDisplay True it returns the full displayable key: the "OMP" prefix, the
   ''' encoded fields, then the checksum, with dashes inserted. The two halves must match the layout
   ''' that IsRegistrationValid slices apart.
   ''' </summary>
   Private Function GenRegistrationKey(ByVal pCompanyName As String, ByVal pStartDate As String, ByVal pEndDate As String, ByVal pLicences As Long, ByVal pPurchaseid As Long, Optional ByVal bolDisplay As Boolean = False) As String
      'This function is used to generate the LSPartial registration key

      Dim strCode As String = String.Empty
      Dim x As Integer
      Dim y As Double
      Dim strY As String
      Dim lngLen As Integer

      Dim strCodeDisplay As String = String.Empty

      Try
         ' The encoded date/licence/purchase part is kept here so the display form can include it
         ' after the checksum is computed.
         strCode = GetDateAndLicenceKey(pStartDate, pEndDate, pLicences, pPurchaseid)
         If bolDisplay Then
            strCodeDisplay = strCode
         End If

         ' The checksum input is the trimmed company name followed by the encoded fields,
         ' upper-cased so letter case in either part does not change the result.
         strCode = CTrim(pCompanyName) + strCode			'Concatenate the 2 parts together
         strCode = strCode.ToUpperInvariant

         'generate a number using the ascii value of each character
         lngLen = Len(strCode)
         For x = 1 To lngLen
            ' Each term is the character position and the character's ASCII code joined as decimal
            ' text and then read back as a number; for example, position 3 holding "C" (code 67)
            ' gives "367", which adds 367.
            y = y + Val(x & Asc(Mid$(strCode, x, 1)))
         Next x

         'now use the number to generate a new start of key
         strCode = ""
         ' The sum is scaled by the licence count plus 15 and by the purchase id, so both values
         ' affect every checksum digit.
         y = y * (pLicences + 15) * (pPurchaseid)
         'convert the number to a string and then generate the first part of the key
         strY = Trim$(Str$(y))
         For x = 1 To Len(strY)
            strCode = strCode + mDays(CInt(Mid$(strY, x, 1)))
         Next x
      Catch ex As Exception
         Throw New Exception("*** Error in LSPartialKeyValidation: " & ex.Message)
      End Try

      If bolDisplay Then
         strCodeDisplay = "OMP" & strCodeDisplay & strCode
         ' Produces prefix-dash-ten characters-dash-rest, so the first dash falls after the
         ' three-letter prefix. Validation strips all dashes before parsing, so their placement
         ' does not affect checking.
         strCodeDisplay = Mid$(strCodeDisplay, 1, 3) & "-" & Mid$(strCodeDisplay, 4, 10) & "-" & Mid$(strCodeDisplay, 14)
      Else
         strCodeDisplay = strCode
      End If

      'return the key
      Return strCodeDisplay
   End Function

   ''' <summary>
   ''' Returns True only when the checksum matches, the span cap holds, the stored timestamp is not
   ''' in the future, and today lies within the start–end window. Side effects: it sets
   ''' _errorMessage, _alertMessage, _remainingDays and IsExpired, and it writes the registry
   ''' timestamp on success. Any exception is logged and yields False.
   ''' </summary>
   Public Function IsRegistrationValid(ByVal pCompanyName As String, ByVal pRegId As String) As Boolean Implements ILSKeyValidation.IsRegistrationValid

      Dim strRegKey As String = String.Empty

      Dim strStart_Day As String = String.Empty
      Dim strStart_Month As String = String.Empty
      Dim strStart_Year As String = String.Empty
      Dim strEnd_Day As String = String.Empty
      Dim strEnd_Month As String = String.Empty
      Dim strEnd_Year As String = String.Empty

      Dim lngLicences As Long
      Dim lngPurchaseid As Long
      Dim strClientValidationCode As String = String.Empty
      Dim bolValid As Boolean = False

      Try
         ' Messages are cleared first so a result from an earlier call cannot leak into this one.
         _errorMessage = String.Empty
         _alertMessage = String.Empty

         'Take out the company name and dashes from the key, leaving just the datekey
         pRegId = CTrim(Replace(pRegId, "-", ""))

         'Now take the datestring and convert to real date and purchase id
         GetdateSettings(Mid$(pRegId, 4), strStart_Day, strStart_Month, strStart_Year, strEnd_Day, strEnd_Month, strEnd_Year, lngLicences, lngPurchaseid)

         ' GetdateSettings drops any character it cannot find in the tables, so a damaged key
         ' shows up here as empty, non-numeric fields.
         If IsNumeric(strStart_Day) And IsNumeric(strStart_Month) And IsNumeric(strStart_Year) And IsNumeric(strEnd_Day) And IsNumeric(strEnd_Month) And IsNumeric(strEnd_Year) And IsNumeric(lngLicences) And IsNumeric(lngPurchaseid) Then
            'Regenerate the key from the company name and dates every time and compare with the key
            'entered from the user.  If they match then the user file loads otherwise access is not granted.
            strClientValidationCode = Trim(Str(lngPurchaseid))

            ' The decoded day, month and year strings are concatenated back into the eight-digit
            ' DDMMYYYY form that GetDateAndLicenceKey expects.
            strRegKey = GenRegistrationKey(CTrim(pCompanyName), strStart_Day & strStart_Month & strStart_Year, strEnd_Day & strEnd_Month & strEnd_Year, lngLicences, lngPurchaseid, False)

            If strRegKey <> "" Then
               ' The user's checksum starts after the 3-letter prefix, the 14 date letters, and
               ' two length markers with their digits, that is, at position 20 + L + P. For
               ' example, 25 licences (L=2) and purchase id 123 (P=3) put the checksum at position
               ' 25 of the dash-free key.
               Dim clientValidationStr = UCase(Mid$(pRegId, 20 + Len(CStr(lngLicences)) + Len(strClientValidationCode)))
               If UCase(strRegKey) = clientValidationStr Then
                  bolValid = True

                  ' A field that decodes to an impossible date, such as day 31 of month 02, makes
                  ' New Date throw. The outer Catch then turns that into an invalid result.
                  Dim key = New Date(CInt(strStart_Year), CInt(strStart_Month), CInt(strStart_Day))
                  Dim enddate = New Date(CInt(strEnd_Year), CInt(strEnd_Month), CInt(strEnd_Day))

                  Dim expiredDate = ""

                  ' Example: a start of 1 Jan 2020 gives a cap of 1 Jan 2025. An end of 2 Jan 2025
                  ' (difference 1) passes, and an end of 3 Jan 2025 (difference 2) is rejected.
                  Dim maxexpirydate = DateAdd(DateInterval.Year, CDbl(_maxLimitInYears), key.Date)

                  'need to check if end date otherwise user can simply set system clock to bypass the expiry
                  If (DateDiff(DateInterval.Day, maxexpirydate, enddate.Date, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) > 1) Then
                     _errorMessage = "Invalid Server Registration Key !"
                     bolValid = False
                  End If

                  If (bolValid) Then

                     ' The value read here is the timestamp written by an earlier successful call;
                     ' a decoded time later than the current clock marks the key invalid.
                     Dim reg As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\DEat")
                     If (reg IsNot Nothing) Then
                        expiredDate = CStr(reg.GetValue("EAT", ""))

                        If Not String.IsNullOrEmpty(expiredDate) AndAlso (Decode(expiredDate) > Now) Then
                           bolValid = False
                        End If

                     End If

                     ' Exit Try skips the timestamp write and the remaining-day calculation. "Free
                     ' Plan" is already set, so the generic message after the Try is not applied.
                     If Not bolValid OrElse (key > Now.Date) OrElse (enddate < Now.Date) Then
                        bolValid = False
                        IsExpired = True
                        _errorMessage = "Free Plan"
                        Exit Try
                     End If

                     ' CreateSubKey opens the key or creates it, so the timestamp is refreshed on
                     ' every successful validation, including the first.
                     reg = Registry.LocalMachine.CreateSubKey("Software\Microsoft\DEat")
                     reg.SetValue("EAT", Encode(Date.Now))

                     ' This is whole days from today to the end date; for example, an end date of
                     ' tomorrow gives 1.
                     Dim day As Short = CShort(DateDiff(DateInterval.Day, Now.Date, enddate))
                     Me._remainingDays = day

                     ' Alerts are raised only in the last six days (0–5). Larger counts leave
                     ' _alertMessage empty, although _remainingDays is still set.
                     If (day < 6) AndAlso (day >= 0) Then

                        Select Case day
                           Case 0
                              _alertMessage = "Expires Today"
                           Case 1
                              _alertMessage = "Expires Tomorrow"
                           Case Else
                              _alertMessage = String.Format("{0} Days Remaining.", day)
                        End Select

                     End If


                  End If


               End If
            End If

         End If

      Catch ex As Exception
         ' Errors from decoding, date construction or checksum generation all end here, so callers
         ' only ever see False plus a message, never an exception.
         bolValid = False
         DebugLog.Write(ex)
      End Try

      ' A specific message set earlier (span cap or "Free Plan") is kept; any other failure gets
      ' the generic text.
      If Not bolValid AndAlso String.IsNullOrEmpty(_errorMessage) Then
         _errorMessage = "Invalid Server Registration Key!"
      End If

      Return bolValid

   End Function

   ''' <summary>
   ''' Decodes a dash-free key that has its 3-letter prefix already removed. Layout by position: 1–2
   ''' start day, 3 start month, 4–7 start year, 8–9 end day, 10 end month, 11–14 end year, and 15
   ''' the licence digit count. After that come the licence digits, a purchase-id digit count, and
   ''' the purchase-id digits. Outputs are appended to, so callers must pass empty strings; a count
   ''' of 0 leaves the numeric outputs unchanged.
   ''' </summary>
   Private Sub GetdateSettings(ByVal pstrDateKey As String,
                               ByRef pStartDay As String, ByRef pStartMonth As String, ByRef pStartYear As String,
                               ByRef pEndDay As String, ByRef pEndMonth As String, ByRef pEndYear As String,
                               ByRef pLicences As Long, ByRef pPurchaseid As Long)

      Dim z As Integer, y As Integer, y2 As Integer
      Dim strTmp As String

      Try
         ' retrieve dates
         For y = 1 To 2
            For z = 0 To 9
               ' Exit For stops at the first match; a character with no match adds nothing, which
               ' shortens the field.
               If mDays(z) = UCase(Mid$(pstrDateKey, y, 1)) Then
                  pStartDay = pStartDay & z
                  Exit For
               End If
            Next z
         Next y

         ' The matched month index is written with two digits, for example 3 becomes "03", so it
         ' has the same width as the encoder's month input.
         For z = 1 To 12
            If mMonths(z) = UCase(Mid$(pstrDateKey, 3, 1)) Then
               pStartMonth = Format$(z, "00")
               Exit For
            End If
         Next z

         'get start year
         For y = 4 To 7
            ' The four year letters are decoded one digit at a time, in order, so the digits
            ' concatenate to the year.
            For z = 0 To 9
               If mDays(z) = UCase(Mid$(pstrDateKey, y, 1)) Then
                  pStartYear = pStartYear & z
                  Exit For
               End If
            Next z
         Next y

         For y = 8 To 9
            For z = 0 To 9
               If mDays(z) = UCase(Mid$(pstrDateKey, y, 1)) Then
                  pEndDay = pEndDay & z
                  Exit For
               End If
            Next z
         Next y

         For z = 1 To 12
            If mMonths(z) = UCase(Mid$(pstrDateKey, 10, 1)) Then
               pEndMonth = Format$(z, "00")
               Exit For
            End If
         Next z

         'get end year
         For y = 11 To 14
            For z = 0 To 9
               If mDays(z) = UCase(Mid$(pstrDateKey, y, 1)) Then
                  pEndYear = pEndYear & z
                  Exit For
               End If
            Next z
         Next y


         ' retrieve Licences value
         Dim lngNoChars As Long

         ' Position 15 holds a single letter whose digit is the number of licence digits that
         ' follow.
         y = 15
         strTmp = ""
         For z = 0 To 9
            If mDays(z) = UCase(Mid$(pstrDateKey, y, 1)) Then
               strTmp = z
               Exit For
            End If
         Next z

         ' If the marker letter is not found, strTmp stays empty and Val yields 0, which is
         ' treated the same as no licence field.
         lngNoChars = Val(strTmp)
         ' no Licences value in the key
         If lngNoChars = 0 Then
            Exit Sub
         End If
         ' Example: a count of 2 reads positions 16–17 as the licence digits. The purchase-id
         ' marker is then at position 18.
         y = y + 1
         strTmp = ""
         For y2 = y To y + lngNoChars - 1
            For z = 0 To 9
               If mDays(z) = UCase(Mid$(pstrDateKey, y2, 1)) Then
                  strTmp = strTmp & z
                  Exit For
               End If
            Next z
         Next y2
         pLicences = CLng(strTmp)

         'Move the string pointer up ready to get the next part of the key
         y = y + lngNoChars

         ' now get Purchaseid
         strTmp = ""

         ' The purchase-id marker follows the licence digits and uses the same count-then-digits
         ' scheme.
         For z = 0 To 9
            If (mDays(z) = UCase(Mid$(pstrDateKey, y, 1))) Then
               strTmp = z
               Exit For
            End If
         Next

         lngNoChars = Val(strTmp)
         ' ignore Purchaseid
         If lngNoChars = 0 Then
            Exit Sub
         End If
         y = y + 1
         'Get the Purchaseid
         strTmp = ""
         For y2 = y To y + lngNoChars - 1
            For z = 0 To 9
               If (mDays(z) = UCase(Mid$(pstrDateKey, y2, 1))) Then
                  strTmp = strTmp & z
                  Exit For
               End If
            Next z
         Next y2

         ' For example, a marker of 3 followed by the letters for 1, 2 and 3 gives 123.
         pPurchaseid = CLng(strTmp)

      Catch ex As Exception
         ' The original message is wrapped, so callers see which stage failed;
         ' IsRegistrationValid's Catch absorbs it.
         Throw New Exception("*** Error in LSPartialGetDateSettings: " & ex.Message)
      End Try

   End Sub

   ''' <summary>
   ''' Expects pStartDate and pEndDate as eight-digit DDMMYYYY strings; a non-digit character makes
   ''' CInt throw. The month's two digits (3–4) index mMonths, and every other digit indexes mDays.
   ''' </summary>
   Private Function GetDateAndLicenceKey(ByVal pStartDate As String, ByVal pEndDate As String, ByVal pLicences As Long, ByVal pPurchaseid As Long) As String

      Dim strCode As String
      Dim strTmp As String
      Dim x As Integer

      ' encode start day, 2 digits
      strCode = mDays(CInt(Mid$(pStartDate, 1, 1)))
      strCode = strCode & mDays(CInt(Mid$(pStartDate, 2, 1)))

      ' encode month, via a character
      strCode = strCode & mMonths(CInt(Mid$(pStartDate, 3, 2)))

      ' encode start year, 4 digits
      strCode = strCode & mDays(CInt(Mid$(pStartDate, 5, 1)))
      strCode = strCode & mDays(CInt(Mid$(pStartDate, 6, 1)))
      strCode = strCode & mDays(CInt(Mid$(pStartDate, 7, 1)))
      strCode = strCode & mDays(CInt(Mid$(pStartDate, 8, 1)))


      ' encode end day, 2 digits
      strCode = strCode & mDays(CInt(Mid$(pEndDate, 1, 1)))
      strCode = strCode & mDays(CInt(Mid$(pEndDate, 2, 1)))

      ' encode month, via a character
      strCode = strCode & mMonths(CInt(Mid$(pEndDate, 3, 2)))

      ' encode end year, 4 digits
      strCode = strCode & mDays(CInt(Mid$(pEndDate, 5, 1)))
      strCode = strCode & mDays(CInt(Mid$(pEndDate, 6, 1)))
      strCode = strCode & mDays(CInt(Mid$(pEndDate, 7, 1)))
      strCode = strCode & mDays(CInt(Mid$(pEndDate, 8, 1)))

      ' now get Licences part of the key
      strTmp = Trim$(pLicences)
      ' get the actual Licences number
      strCode = strCode & mDays(Len(strTmp))
      ' The licence count is written as a length letter followed by one letter per digit. For
      ' example, 25 becomes the letter for 2 and then the letters for 2 and 5. Counts longer than
      ' nine digits would need an mDays index above 9.
      For x = 1 To Len(strTmp)
         strCode = strCode & mDays(CInt(Mid$(strTmp, x, 1)))
      Next x

      ' Now get the purchaseid part of the key
      If (pPurchaseid <> 0) Then
         ' The purchase id is appended only when it is non-zero, using the same length-then-digits
         ' form as the licence count.
         strTmp = Trim$(CStr(pPurchaseid))
         ' get the actual purchaseid number
         strCode = strCode + (mDays(Len(strTmp)))
         For x = 1 To Len(strTmp)
            strCode = strCode & mDays(CInt(Mid(strTmp, x, 1)))
         Next x
      End If


      Return strCode

   End Function

   ''' <summary>
   ''' Reads only the licence count from a dash-free key with the prefix removed, using the same
   ''' position-15 layout as GetdateSettings. It returns 0 when the count marker is 0 or unreadable.
   ''' </summary>
   Public Function GetLicense(ByVal pDateKey As String) As Long
      Dim y As Integer, y2 As Integer
      Dim strTmp As String
      Dim lngNoChars As Long

      Try
         'now get Licences value
         y = 15
         ' Upper-casing each character lets keys entered in lower case match the upper-case table.
         strTmp = ""
         For y2 = 0 To 9
            If (mDays(y2) = Mid$(pDateKey, y, 1).ToUpperInvariant) Then
               strTmp = y2
               Exit For
            End If
         Next y2
         lngNoChars = Val(strTmp)
         If lngNoChars = 0 Then
            Exit Function
         End If

         strTmp = ""
         ' The loop bounds are evaluated once at entry, so with y at 15 and a count of 2 the loop
         ' reads positions 16 and 17.
         For y = y + 1 To y + lngNoChars
            For y2 = 0 To 9
               If (mDays(y2) = Mid$(pDateKey, y, 1).ToUpperInvariant) Then
                  strTmp = strTmp & y2
                  Exit For
               End If
            Next y2
         Next y

         ' Digits that are not in the table are dropped before this conversion; an empty result
         ' makes CLng throw, and the Catch wraps that error.
         Return CLng(strTmp)

      Catch ex As Exception
         Throw New Exception("*** Error in GetLicense: " & ex.Message)
      End Try
   End Function

   Public Function GetVersion(ByVal pDateKey As String) As Integer
   End Function

   ''' <summary>
   ''' Returns two lines: the licence count, then the start and end dates in the current culture's
   ''' short format. If any date field fails to decode it returns an empty string. The checksum is
   ''' not verified here.
   ''' </summary>
   Public Function GetRegistrationInfo(ByVal pRegID As String) As String Implements ILSKeyValidation.GetRegistrationInfo

      Dim strRegDateKey As String = CTrim(Replace(pRegID, "-", ""))
      ' Removes the three-letter prefix so position 1 is the start day, as GetdateSettings
      ' expects.
      strRegDateKey = Mid$(strRegDateKey, 4)

      Dim strStart_Day As String = String.Empty
      Dim strStart_Month As String = String.Empty
      Dim strStart_Year As String = String.Empty

      Dim strEnd_Day As String = String.Empty
      Dim strEnd_Month As String = String.Empty
      Dim strEnd_Year As String = String.Empty

      Dim lngLicences As Long
      Dim lngPurchaseid As Long

      Dim sb = New System.Text.StringBuilder()

      GetdateSettings(strRegDateKey, strStart_Day, strStart_Month, strStart_Year, strEnd_Day, strEnd_Month, strEnd_Year, lngLicences, lngPurchaseid)

      ' Unlike IsRegistrationValid, this check leaves out the purchase id, so keys without one
      ' still produce output.
      If IsNumeric(strStart_Day) And IsNumeric(strStart_Month) And IsNumeric(strStart_Year) And IsNumeric(strEnd_Day) And IsNumeric(strEnd_Month) And IsNumeric(strEnd_Year) And IsNumeric(lngLicences) Then

         ' The format string ends with a line break, which separates the licence line from the
         ' date range.
         sb.AppendFormat("{0} User License {1}", lngLicences, vbCrLf)

         Dim key = New Date(CInt(strStart_Year), CInt(strStart_Month), CInt(strStart_Day))
         Dim enddate = New Date(CInt(strEnd_Year), CInt(strEnd_Month), CInt(strEnd_Day))

         sb.AppendFormat("{0} - {1}", key.ToShortDateString, enddate.ToShortDateString)

      End If

      Return sb.ToString()

   End Function

   ''' <summary>
   ''' Returns the decoded end date without verifying the checksum.
   ''' </summary>
   Public Function GetExpireDate(ByVal pRegId As String) As DateTime Implements ILSKeyValidation.GetExpireDate
      Dim strRegDateKey As String = CTrim(Replace(pRegId, "-", ""))
      strRegDateKey = Mid$(strRegDateKey, 4)

      Dim strStart_Day As String = String.Empty
      Dim strStart_Month As String = String.Empty
      Dim strStart_Year As String = String.Empty
      Dim strEnd_Day As String = String.Empty
      Dim strEnd_Month As String = String.Empty
      Dim strEnd_Year As String = String.Empty

      Dim lngLicences As Long
      Dim lngPurchaseid As Long

      ' This date is returned when any decoded field is not numeric, so callers can distinguish an
      ' unreadable key from a real end date.
      Dim expiredDate = #1/1/1900#

      'Now take the datestring and convert to real date and purchase id
      GetdateSettings(strRegDateKey, strStart_Day, strStart_Month, strStart_Year, strEnd_Day, strEnd_Month, strEnd_Year, lngLicences, lngPurchaseid)

      If IsNumeric(strStart_Day) And IsNumeric(strStart_Month) And IsNumeric(strStart_Year) And IsNumeric(strEnd_Day) And IsNumeric(strEnd_Month) And IsNumeric(strEnd_Year) And IsNumeric(lngLicences) Then

         expiredDate = New Date(CInt(strEnd_Year), CInt(strEnd_Month), CInt(strEnd_Day))

      End If

      Return expiredDate
   End Function

   ''' <summary>
   ''' True when today is before the start date or after the end date. Undecodable fields give
   ''' False, and an exception is logged and the function returns Boolean's default, False. The
   ''' checksum is not checked.
   ''' </summary>
   Public Function CheckExpired(ByVal pRegID As String) As Boolean

      Try
         Dim strRegDateKey As String = CTrim(Replace(pRegID, "-", ""))
         strRegDateKey = Mid$(strRegDateKey, 4)

         Dim strStart_Day As String = String.Empty
         Dim strStart_Month As String = String.Empty
         Dim strStart_Year As String = String.Empty

         Dim strEnd_Day As String = String.Empty
         Dim strEnd_Month As String = String.Empty
         Dim strEnd_Year As String = String.Empty

         Dim lngLicences As Long
         Dim lngPurchaseid As Long

         Dim bolExpired As Boolean

         GetdateSettings(strRegDateKey, strStart_Day, strStart_Month, strStart_Year, strEnd_Day, strEnd_Month, strEnd_Year, lngLicences, lngPurchaseid)

         If IsNumeric(strStart_Day) And IsNumeric(strStart_Month) And IsNumeric(strStart_Year) And IsNumeric(strEnd_Day) And IsNumeric(strEnd_Month) And IsNumeric(strEnd_Year) And IsNumeric(lngLicences) Then

            Dim key = New Date(CInt(strStart_Year), CInt(strStart_Month), CInt(strStart_Day))
            Dim enddate = New Date(CInt(strEnd_Year), CInt(strEnd_Month), CInt(strEnd_Day))

            ' Both bounds are inclusive: a key is still current on its start day and on its end
            ' day.
            If ((key > Now.Date) OrElse (enddate < Now.Date)) Then
               bolExpired = True
            End If

         End If

         Return bolExpired
      Catch ex As Exception
         DebugLog.Write(ex)
      End Try

   End Function

End Class
