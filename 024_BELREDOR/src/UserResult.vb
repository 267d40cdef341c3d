''' <summary>
''' Holds a user's profile, session and server settings as auto-implemented properties, all of them
''' strings. Yes/no settings such as IsSSLWebApi, IsBlockFile and IsSaveFile, and the port in
''' WebApiPort, are text rather than Boolean or Integer, so readers must parse them; nothing is
''' initialized, so each starts as Nothing.
''' </summary>
Public Class UserResult
    Public Property SessionKey As String
    Public Property DisplayName As String
    Public Property UserKey As String
    Public Property JKey As String
    Public Property GroupName As String
    Public Property Gender As String
    Public Property UserStatus As String
    Public Property PersonalStatus As String
    Public Property CID As String
    Public Property CompanyName As String
    Public Property Role As String
    Public Property ClientKey As String
    Public Property PhotoKey As String
    Public Property OTR As String
    Public Property DisplayMobileStatusOnline As String
    Public Property IsSSLWebApi As String
    Public Property WebApiPort As String
    Public Property IsBlockFile As String
    Public Property IsSaveFile As String
    Public Property DeviceID As String
    Public Property IsPersonalMessageDisabled As String
End Class
