''' <summary>
''' What every licence-key validator offers (written from its implementers: OMTrialKeyValidation,
''' OMProKeyValidation, OMPartialKeyValidation and 024's OMNewAnnualKeyValidation).
''' </summary>
Public Interface ILSKeyValidation
    Property ErrorMessage As String
    Property AlertMessage As String
    Property RemainingDays As Long
    Property BuildDate As Date
    Property IsExpired As Boolean
    Property StartDate As Date
    Property EndDate As Date
    Property Licences As Long
    Property PurchaseID As Long
    Property Version As Integer
    Function GetKey(pCompanyName As String, pStartDate As String, pEndDate As String, pLicences As Long, pPurchaseid As Long, pVersion As Integer) As String
    Function IsRegistrationValid(pCompanyName As String, pRegId As String) As Boolean
    Function GetLicense(pDateKey As String) As Long
    Function GetVersion(pDateKey As String) As Integer
    Function GetRegistrationInfo(pRegID As String) As String
    Function GetExpireDate(pRegId As String) As Date
    Function CheckExpired(pRegID As String) As Boolean
End Interface
