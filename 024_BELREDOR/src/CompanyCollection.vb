Imports BELREDOR.ValvaTec
Imports BELREDOR.CALTANIA.DTO
''' <summary>
''' Process-wide cache keyed by company ID, holding each company's licence count and the user IDs
''' counted against it. Init must run first, because _company is Nothing until then.
''' </summary>
Public Class CompanyCollection
    Private Shared _company As SafeDictionary(Of Long, CompanyDetail)    ' Company Id
    Private Shared ReadOnly _lock As New Object
    ''' <summary>
    ''' Fallback licence count used when a key fails validation or has expired, or when there is no
    ''' registration and gIsExpired is set.
    ''' </summary>
    Private Shared _defaultUsers As Short = 3

    Public Shared Sub Init()
        _company = New SafeDictionary(Of Long, CompanyDetail)
    End Sub

    ''' <summary>
    ''' A Long in an If is true when it is nonzero, so company ID 0 skips all work and returns True.
    ''' The lock serialises building a company entry and changing its user list. Remove and
    ''' GetCompanyDetail do not take the lock.
    ''' </summary>
    Public Shared Function Add(companyID As Long, userID As Long) As Boolean
        Try
            If companyID Then
                Dim detail As CompanyDetail
                SyncLock _lock
                    If Not CheckCompanyExists(companyID) Then
                        detail = New CompanyDetail
                        detail.CompanyID = companyID
                        Dim company As Company = gLS.GetCompany(companyID)

                        ' Without a registration ID, UserLicense keeps its initial -1, which the
                        ' check below treats as no limit, unless gIsExpired forces the default.
                        If company IsNot Nothing AndAlso Not String.IsNullOrEmpty(company.LinkserverRegistrationID) Then
                            Dim kv As ILSKeyValidation
                            Dim mKey As String
                            Dim isValid As Boolean = True
                            Dim isTrialKey As Boolean
                            Dim subStrIdx As Short = 4

                            ' The ID's prefix selects the validator, and any ID matching no prefix
                            ' falls to OMProKeyValidation. The "TRIAL" and "BELREDOR-TRIAL"
                            ' prefixes mark the key as a trial, while "OUMS" and "OUMP" move the
                            ' key start to position 5.
                            If company.LinkserverRegistrationID.StartsWith("TRIAL") Then
                                kv = New OMTrialKeyValidation
                                isTrialKey = True
                            ElseIf company.LinkserverRegistrationID.StartsWith("BELREDOR-TRIAL") Then
                                kv = New OMNewTrialKeyValidation(company.LinkserverRegistrationID)
                                isTrialKey = True
                            ElseIf company.LinkserverRegistrationID.StartsWith("OUMS") Then
                                kv = New OMNewPerpetualKeyValidation(company.CompanyName)
                                subStrIdx = 5
                            ElseIf company.LinkserverRegistrationID.StartsWith("OUMP") Then
                                kv = New OMNewAnnualKeyValidation(company.CompanyName)
                                subStrIdx = 5
                            ElseIf company.LinkserverRegistrationID.StartsWith("OMP") Then
                                kv = New OMPartialKeyValidation
                            Else
                                kv = New OMProKeyValidation
                            End If

                            ' Mid is 1-based, so after dashes are removed the first subStrIdx-1
                            ' characters are skipped. For example, "AB-CD-EFG" becomes "ABCDEFG",
                            ' and from position 4 this leaves "DEFG".
                            mKey = Mid(Replace(company.LinkserverRegistrationID, "-", ""), subStrIdx)

                            ' For non-trial keys, a key is regenerated from the validator's parsed
                            ' values. The registration is rejected when the regenerated key does
                            ' not equal the stored ID exactly.
                            If Not isTrialKey Then
                                If kv.IsRegistrationValid(company.CompanyName, company.LinkserverRegistrationID) Then
                                    ' Dates are built as two-digit day, two-digit month and
                                    ' four-digit year. For example, day 5 of month 3 starts
                                    ' "0503".
                                    Dim startDate As String = Format(kv.StartDate.Day, "00") & Format(kv.StartDate.Month, "00") & Format(kv.StartDate.Year, "0000")
                                    Dim endDate As String = Format(kv.EndDate.Day, "00") & Format(kv.EndDate.Month, "00") & Format(kv.EndDate.Year, "0000")
                                    Dim companyKey As String = kv.GetKey(company.CompanyName, _
                                                                        startDate, _
                                                                        endDate, _
                                                                        kv.Licences, kv.PurchaseID, kv.Version)
                                    If company.LinkserverRegistrationID <> companyKey Then
                                        isValid = False
                                    End If
                                End If
                            End If

                            ' A valid key takes its licence count from mKey, but an expired key
                            ' replaces it with the default.
                            If isValid Then
                                detail.UserLicense = kv.GetLicense(mKey)
                                If kv.CheckExpired(company.LinkserverRegistrationID) Then
                                    detail.UserLicense = _defaultUsers
                                End If
                            Else
                                detail.UserLicense = _defaultUsers
                            End If
                        Else
                            If gIsExpired Then
                                detail.UserLicense = _defaultUsers
                            End If
                        End If

                        ' Each company is built once. Later calls reuse the cached detail, so
                        ' licence changes are not re-read.
                        _company.Add(companyID, detail)
                    Else
                        detail = GetCompanyDetail(companyID)
                    End If

                    ' A userID of 0 or less adds nothing. A user already in the list returns True
                    ' without a count check. Zero IDs are purged before counting. With a licence
                    ' of 3 and three users listed, 3 + 1 > 3 returns False and the new user is not
                    ' added.
                    If userID > 0 Then
                        If Not detail.UserList.Contains(userID) Then
                            If detail.UserLicense > -1 Then
                                If detail.UserList.Where(Function(uid) uid = 0).Count > 0 Then
                                    detail.UserList.RemoveAll(Function(uid) uid = 0)
                                End If
                                If detail.UserList.Count + 1 > detail.UserLicense Then
                                    Return False
                                End If
                            End If
                            detail.UserList.Add(userID)
                        End If
                    End If
                End SyncLock
            End If
            Return True
        Catch ex As Exception
            ' After an exception is logged, the function returns False.
            AppendFile(ex)
        End Try
    End Function

    ''' <summary>
    ''' A missing company or a user not in the list is ignored.
    ''' </summary>
    Public Shared Sub Remove(companyID As Long, userID As Long)
        Dim detail As CompanyDetail = GetCompanyDetail(companyID)
        If detail IsNot Nothing AndAlso detail.UserList.Contains(userID) Then
            detail.UserList.Remove(userID)
        End If
    End Sub

    Private Shared Function CheckCompanyExists(companyID As Long) As Boolean
        Return _company.ContainsKey(companyID)
    End Function

    ''' <summary>
    ''' Returns Nothing when the company is not cached. Exceptions are swallowed.
    ''' </summary>
    Public Shared Function GetCompanyDetail(companyID As Long) As CompanyDetail
        Dim detail As CompanyDetail = Nothing
        Try
            If CheckCompanyExists(companyID) Then
                detail = _company(companyID)
            End If
        Catch ex As Exception
        End Try
        Return detail
    End Function

    ''' <summary>
    ''' True whenever the current company's licence differs from the default, including -1 and any
    ''' count above or below it. Returns False when the company is not cached.
    ''' </summary>
    Public Shared Function CheckUserLicenseExceed() As Boolean
        Try
            Dim isExceed As Boolean = False
            Dim detail As CompanyDetail = GetCompanyDetail(gCOMPANYID)
            If detail IsNot Nothing AndAlso detail.UserLicense <> _defaultUsers Then
                isExceed = True
            End If
            Return isExceed
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' May return -1 when the company was cached without a licence limit.
    ''' </summary>
    Public Shared Function GetUserLicense() As Long
        Try
            Dim detail As CompanyDetail = GetCompanyDetail(gCOMPANYID)
            If detail IsNot Nothing Then
                Return detail.UserLicense
            End If
            Return _defaultUsers
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Empties the dictionary but keeps it, so Add works afterwards without another Init.
    ''' </summary>
    Public Shared Sub Dispose()
        _company.Clear()
    End Sub
End Class

''' <summary>
''' UserLicense starts at -1, which Add treats as no user limit.
''' </summary>
Public Class CompanyDetail
    Public CompanyID As Long
    Public UserLicense As Long = -1
    Public UserList As New List(Of Long)
End Class
