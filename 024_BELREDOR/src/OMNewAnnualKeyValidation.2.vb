''' <summary>
''' The members the first commit's annual ("OUMP") validator is cut short before. Its algorithm and
''' its hidden resource (My.Resources.Annual) are absent, so this validator refuses: no key is
''' valid, every key counts as expired, GetKey makes no key and no expiry date is known.
''' </summary>
Partial Public Class OMNewAnnualKeyValidation

    Public Function GetKey(pCompanyName As String, pStartDate As String, pEndDate As String, pLicences As Long, pPurchaseid As Long, pVersion As Integer) As String Implements ILSKeyValidation.GetKey
        Return String.Empty
    End Function

    Public Function IsRegistrationValid(pCompanyName As String, pRegId As String) As Boolean Implements ILSKeyValidation.IsRegistrationValid
        ErrorMessage = "Invalid registration key."
        Return False
    End Function

    Public Function GetRegistrationInfo(pRegID As String) As String Implements ILSKeyValidation.GetRegistrationInfo
        Return String.Empty
    End Function

    Public Function GetExpireDate(pRegId As String) As Date Implements ILSKeyValidation.GetExpireDate
        Return Date.MinValue
    End Function

    Public Function CheckExpired(pRegID As String) As Boolean Implements ILSKeyValidation.CheckExpired
        IsExpired = True
        Return True
    End Function
End Class
