''' <summary>
''' The perpetual key validator ("OUMS" keys), missing from the first commit with its algorithm and
''' hidden data. Without them it refuses: no key is valid (IsRegistrationValid False), every key
''' counts as expired (CheckExpired True), GetKey returns String.Empty and GetExpireDate
''' Date.MinValue, so the server keeps to the default users.
''' </summary>
Public Class OMNewPerpetualKeyValidation
    Implements ILSKeyValidation

    Public Property ErrorMessage As String = String.Empty Implements ILSKeyValidation.ErrorMessage
    Public Property AlertMessage As String = String.Empty Implements ILSKeyValidation.AlertMessage
    Public Property RemainingDays As Long Implements ILSKeyValidation.RemainingDays
    Public Property BuildDate As Date Implements ILSKeyValidation.BuildDate
    Public Property IsExpired As Boolean = True Implements ILSKeyValidation.IsExpired
    Public Property StartDate As Date Implements ILSKeyValidation.StartDate
    Public Property EndDate As Date Implements ILSKeyValidation.EndDate
    Public Property Licences As Long Implements ILSKeyValidation.Licences
    Public Property PurchaseID As Long Implements ILSKeyValidation.PurchaseID
    Public Property Version As Integer Implements ILSKeyValidation.Version

    Public Sub New(pCompanyName As String)
    End Sub

    Public Function GetKey(pCompanyName As String, pStartDate As String, pEndDate As String, pLicences As Long, pPurchaseid As Long, pVersion As Integer) As String Implements ILSKeyValidation.GetKey
        Return String.Empty
    End Function

    Public Function IsRegistrationValid(pCompanyName As String, pRegId As String) As Boolean Implements ILSKeyValidation.IsRegistrationValid
        ErrorMessage = "Invalid registration key."
        Return False
    End Function

    Public Function GetLicense(pDateKey As String) As Long Implements ILSKeyValidation.GetLicense
        Return 0
    End Function

    Public Function GetVersion(pDateKey As String) As Integer Implements ILSKeyValidation.GetVersion
        Return 0
    End Function

    Public Function GetRegistrationInfo(pRegID As String) As String Implements ILSKeyValidation.GetRegistrationInfo
        Return String.Empty
    End Function

    Public Function GetExpireDate(pRegId As String) As Date Implements ILSKeyValidation.GetExpireDate
        Return Date.MinValue
    End Function

    Public Function CheckExpired(pRegID As String) As Boolean Implements ILSKeyValidation.CheckExpired
        Return True
    End Function
End Class
