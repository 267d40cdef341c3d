' Carries one user's account, contact, presence, device and permission data as a plain property
' bag with no behaviour. Most strings start out empty, but the strings without an initializer
' start as Nothing, so callers must check for both. Most unset dates default to 1/1/1900. Several
' Booleans are nullable, which gives them a third, unset state. The Friend collections at the end
' hold sequences of Model entities and can only be reached from inside this assembly.
Namespace BELREDOR.CALTANIA.DTO
Public Class User

    Public Property CompanyID As Long?
    Public Property UserID As Long
    Public Property UserKey As String = String.Empty
    ''' <summary>
    ''' This date and LastLoggedIn are not nullable, so "not set" is shown by 1/1/1900, not by
    ''' Nothing.
    ''' </summary>
    Public Property CreatedDate As Date = #1/1/1900#
    Public Property DisplayName As String = String.Empty
    ''' <summary>
    ''' Nullable, yet it starts as False instead of Nothing. Active below starts as True.
    ''' </summary>
    Public Property HideOffline As Boolean? = False
    Public Property LoginName As String = String.Empty
    Public Property Password As String = String.Empty
    Public Property GroupId As Long?
    Public Property GroupName As String = String.Empty
    Public Property Gender As String = String.Empty
    Public Property FilterType As String = String.Empty
    Public Property Role As String = String.Empty
    Public Property CompanyMode As String = String.Empty
    Public Property LocalTimeZone As String = String.Empty
    ''' <summary>
    ''' A plain Double that defaults to 0 when it is not assigned.
    ''' </summary>
    Public Property TimeZoneValue As Double
    Public Property BusinessPhone As String = String.Empty
    Public Property MobilePhone As String = String.Empty
    Public Property Fax As String = String.Empty
    Public Property Notes As String = String.Empty
    Public Property Active As Boolean? = True
    Public Property LastLoggedIn As Date = #1/1/1900#
    Public Property ML As String = String.Empty
    Public Property Email As String = String.Empty
    Public Property Photo As String = String.Empty
    Public Property IsOnline As Boolean = False
    Public Property IsActiveDirectoryUser As Boolean?
    Public Property IsAccept As Boolean = False
    Public Property PersonalMessage As String = String.Empty
    Public Property Status As String = String.Empty
    Public Property IsDebug As Boolean = False
    Public Property Resource As String = String.Empty
    ''' <summary>
    ''' These four permission flags have no initializer, so they stay Nothing until they are
    ''' assigned.
    ''' </summary>
    Public Property BlockFile As Boolean?
    Public Property RemoteDesktop As Boolean?
    Public Property VoiceChat As Boolean?
    Public Property VideoChat As Boolean?
    ''' <summary>
    ''' These strings have no initializer and start as Nothing, not String.Empty as the strings
    ''' above do.
    ''' </summary>
    Public Property SystemUserName As String
    Public Property HostName As String
    Public Property HostIP As String
    Public Property ClientKey As String
    Public Property RegisterKey As String
    Public Property OperatingSystem As String
    Public Property RegisterkeyUpdateddate As Date?
    Public Property UpdatedDate As Date? = #1/1/1900#
    Public Property GroupUpdatedDate As Date? = #1/1/1900#
    Public Property HostIP6 As String
    Public Property PasswordCode As String
    ''' <summary>
    ''' This default is 1/1/1990, not the 1/1/1900 used elsewhere, so any check for an unset date
    ''' must compare against this value.
    ''' </summary>
    Public Property PasswordCodeCreatedDate As Date? = #1/1/1990#
    Public Property NetworkID As Long?
    Public Property IsManagerForAll As Boolean?
    Public Property CustomDepartments As String
    Public Property RemoteServerID As Long?
    Public Property RemoteUserID As Long?
    Public Property ADDomainName As String
    ''' <summary>
    ''' This object and the PushNotifications list stay Nothing until they are assigned. The list is
    ''' not an empty list.
    ''' </summary>
    Public Property UserPhoto As Photo
    ''' <summary>
    ''' ADPhoto and IsHidden are public fields, not properties, so code that reflects only over
    ''' properties will not see them.
    ''' </summary>
    Public ADPhoto As Byte()
    Public IsHidden As Boolean
    Public Property PushNotifications As List(Of PushNotification)
    Public Property Title As String
    Public Property CustomDepartmentNames As String
    ''' <summary>
    ''' These Friend members hold sequences of Model entities next to the DTO values.
    ''' </summary>
    Friend Property IUserPhoto As IEnumerable(Of Model.om_user_photo)
    Friend Property ICompanyUser As IEnumerable(Of Model.om_company_user)
    Friend Property IPushNotification As IEnumerable(Of Model.om_push_notification)

End Class
End Namespace
