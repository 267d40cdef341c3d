Imports BELREDOR.CALTANIA.DTO
Imports System.Data.Entity
Imports System.Data.Entity.Migrations
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices
Imports System.Transactions
Imports System.IO

Namespace BELREDOR.CALTANIA
Partial Public Class LSDb

#Region "Variables"

    ''' <summary>
    ''' Supplies the PrincipalContext for each LDAP host tried by ValidateActiveDirectory; each
    ''' context it returns is disposed by that method after one attempt.
    ''' </summary>
    Private _adPrincipalContext As IADPrincipalContext
    ''' <summary>
    ''' Name of the directory attribute read into a new user's group; when empty or Nothing it is
    ''' set to "department" the first time a user is created.
    ''' </summary>
    Private _adDepartment As String
    ''' <summary>
    ''' Semicolon-separated list of containers paired by position with the LDAPHOSTNAME hosts, e.g.
    ''' hosts "a;b" with OUs "ou1;ou2" give host b the container ou2; Nothing is turned into an
    ''' empty string before use.
    ''' </summary>
    Private _adOU As String

#End Region

#Region "Helper"

#Region "User"

    ''' <summary>
    ''' Tries each configured LDAP host in turn and returns True at the first one that accepts the
    ''' user. A host where the user is not found, the password is rejected or an exception occurs
    ''' just moves the loop on, while a disabled account ends the search at once with
    ''' isADUserDisabled set. With isNewUser, acceptance also creates the local user through the
    ''' overload below. Without LDAPHOSTNAME the result is simply isAuthenticatedToken.
    ''' </summary>
    Private Function ValidateActiveDirectory(username As String, password As String, isNewUser As Boolean, Optional ByVal isWinAuth As Boolean = False, Optional ByRef isADUserDisabled As Boolean = False, Optional isAuthenticatedToken As Boolean = False, Optional ByVal isSSO As Boolean = False) As Boolean
        Try
            Dim ldapHostname = ConfigOpt.GetOption("LDAPHOSTNAME", "")
            If String.IsNullOrEmpty(ldapHostname) = True Then
                Return isAuthenticatedToken
            End If

            ldapHostname = ldapHostname.Trim()
            ' Commas and spaces both become separators, so "dc1, dc2" becomes "dc1;;dc2" and
            ' splits into "dc1", "" and "dc2".
            ldapHostname = ldapHostname.Replace(",", ";").Replace(" ", ";")

            If _adOU Is Nothing Then _adOU = String.Empty

            Dim item As String
            Dim ListOfSSOHostnames() As String
            Dim listHostnames() As String = Split(ldapHostname, ";")
            ' Refers to the same array, not a lowercased copy; it is kept unchanged when SSO
            ' narrows listHostnames, so positions still line up with the OU list.
            Dim listHostnamesLower = listHostnames
            Dim listDomainOU() As String = Split(_adOU, ";")
            ' For SSO the password argument carries a "^"-separated list of hostnames; the first
            ' configured host matching one of them case-insensitively becomes the only host tried.
            ' E.g. hosts "dc1;dc2;dc3" and password "DC3^dc2" pick "dc2", because matching follows
            ' configuration order. With no match, isSSO is cleared and the normal credential check
            ' is used.
            If isSSO = True Then
                If TRACELOG Then DebugLog.TraceLog("ValidateActiveDirectory-ldapHostname: " + ldapHostname + ",username:" + username + ",password:" + password + ",isAuthenticatedToken: " & isAuthenticatedToken)
                ListOfSSOHostnames = Split(password, "^")
                'do a search of the ListOfSSOHostnames in the ldapHostname, only first match returned
                Dim HitHostname As String = listHostnames.Where(Function(x) ListOfSSOHostnames.Any(Function(y) y.ToLower = x.ToLower) AndAlso String.IsNullOrEmpty(x) = False).FirstOrDefault

                If String.IsNullOrEmpty(HitHostname) = False Then
                    listHostnames = {HitHostname}
                    If TRACELOG Then DebugLog.TraceLog("ValidateActiveDirectory-Hostname matched: " + password)
                Else
                    isSSO = False
                End If
            End If

            Dim ldapServerType = ConfigOpt.GetOption("LDAPServerType", "")
            Dim ldapIdentityType = ConfigOpt.GetOption("LDAPIdentityType", "")

            ' Defaults are a Domain context and SamAccountName lookup; LDAPServerType must equal
            ' "ApplicationDirectory" exactly, while LDAPIdentityType is trimmed and lowercased and
            ' unknown values fall back to SamAccountName.
            Dim principalContextType = ContextType.Domain
            Dim principalIdentityType = IdentityType.SamAccountName

            If ldapServerType = "ApplicationDirectory" Then
                principalContextType = ContextType.ApplicationDirectory
            End If

            If Not String.IsNullOrEmpty(ldapIdentityType) Then
                Select Case ldapIdentityType.Trim().ToLower()
                    Case "samaccountname"
                        principalIdentityType = IdentityType.SamAccountName
                    Case "name"
                        principalIdentityType = IdentityType.Name
                    Case "userprincipalname"
                        principalIdentityType = IdentityType.UserPrincipalName
                    Case "distinguishedname"
                        principalIdentityType = IdentityType.DistinguishedName
                    Case "sid"
                        principalIdentityType = IdentityType.Sid
                    Case "guid"
                        principalIdentityType = IdentityType.Guid
                    Case Else
                        principalIdentityType = IdentityType.SamAccountName
                End Select
            End If
            Dim adOU As String = String.Empty
            Dim indexOfLdapList As Integer = 0

            For Each item In listHostnames
                item = item.Trim()
                adOU = String.Empty

                ' The host's position in the configured list picks its OU; a position past the end
                ' of the OU list, or -1, uses the first OU. E.g. three hosts with _adOU "ou1" all
                ' use "ou1", and an empty _adOU leaves adOU empty for every host.
                If Not String.IsNullOrEmpty(_adOU) Then
                    indexOfLdapList = Array.IndexOf(listHostnamesLower, item)

                    If indexOfLdapList > -1 AndAlso indexOfLdapList < listDomainOU.Length Then
                        adOU = listDomainOU(indexOfLdapList)
                    Else
                        adOU = listDomainOU(0)
                    End If
                End If

                Dim adContext As PrincipalContext = Nothing
                Try
                    adContext = _adPrincipalContext.GetPrincipalContext(principalContextType, item, adOU)

                    ' Windows authentication has already proven the identity, so only existence
                    ' and Enabled are checked and no password is validated. An Enabled of Nothing
                    ' counts as active, since Not Nothing is Nothing and If treats it as False.
                    If isWinAuth Then
                        Dim foundPrincipal = UserPrincipal.FindByIdentity(adContext, username)

                        If foundPrincipal IsNot Nothing Then
                            Dim isActiveUser = foundPrincipal.Enabled
                            If Not isActiveUser Then
                                isADUserDisabled = True
                                DebugLog.Write("ValidateActiveDirectory4-" + username + "- Not active user")
                                Return False
                            End If
                            ' The overload's result becomes this method's result, so a failed
                            ' local creation returns False without trying other hosts.
                            If isNewUser Then
                                Dim entry As DirectoryEntry = DirectCast(foundPrincipal.GetUnderlyingObject(), DirectoryEntry)
                                Return ValidateActiveDirectory(item, entry, username, isNewUser)
                            Else
                                Return True
                            End If
                        End If
                    Else
                        Dim foundPrincipal As UserPrincipal

                        ' The configured identity type is used only when LDAPIdentityType is set;
                        ' otherwise the FindByIdentity overload without a type is used, which
                        ' matches against several identity forms.
                        If Not String.IsNullOrEmpty(ldapIdentityType) Then
                            foundPrincipal = UserPrincipal.FindByIdentity(adContext, principalIdentityType, username)
                        Else
                            foundPrincipal = UserPrincipal.FindByIdentity(adContext, username)
                        End If

                        ' Counts as disabled only when Enabled has a value and it is False; a user
                        ' not found still goes on to the credential check.
                        If foundPrincipal IsNot Nothing AndAlso foundPrincipal.Enabled.HasValue() AndAlso (Not foundPrincipal.Enabled.GetValueOrDefault()) Then
                            isADUserDisabled = True
                            DebugLog.Write("ValidateActiveDirectory3-" + username + "- Not active user")
                            Return False
                        End If

                        Dim isValidUsername As Boolean
                        ' Precedence: an authenticated token skips the password check, SSO accepts
                        ' any user found on the matched host, and otherwise the password is
                        ' checked with Negotiate.
                        If isAuthenticatedToken Then
                            isValidUsername = True
                        ElseIf isSSO = True AndAlso foundPrincipal IsNot Nothing Then
                            isValidUsername = True
                            If TRACELOG Then DebugLog.TraceLog("ValidateActiveDirectory-isSSO Valid: " & isValidUsername)
                        Else
                            isValidUsername = adContext.ValidateCredentials(username, password, ContextOptions.Negotiate)
                        End If
                        If TRACELOG Then DebugLog.TraceLog("ValidateActiveDirectory-Username1: " + username + ", " & isValidUsername)

                        If isValidUsername Then
                            If isNewUser Then
                                ' Without a found principal there is no directory entry to copy
                                ' attributes from, so this returns False immediately instead of
                                ' trying the next host.
                                If foundPrincipal IsNot Nothing Then
                                    Dim entry As DirectoryEntry = DirectCast(foundPrincipal.GetUnderlyingObject(), DirectoryEntry)
                                    Return ValidateActiveDirectory(item, entry, username, isNewUser)
                                Else
                                    Return False
                                End If
                            Else
                                Return True
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Per-host failures are only logged and the loop continues; Finally disposes
                    ' the context whether this host returned, failed or threw.
                    DebugLog.Write("ValidateActiveDirectory2-" + username, ex)
                Finally
                    If adContext IsNot Nothing Then
                        adContext.Dispose()
                    End If
                End Try
            Next

            ' Reached when no host accepted the user.
            Return False
        Catch ex As Exception
            ' Unreachable-server errors are left out of the log; every exception here yields
            ' False.
            If Not ex.Message.Contains("The server could not be contacted") Then
                DebugLog.Write("ValidateActiveDirectory-" + username, ex)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a local User from the directory entry's attributes and saves it together with its
    ''' group and photo; when isNewUser is False it changes nothing and returns True. Any exception
    ''' is logged and gives False.
    ''' </summary>
    Private Function ValidateActiveDirectory(domainName As String, entry As DirectoryEntry, username As String, isNewUser As Boolean) As Boolean
        Try
            If isNewUser Then
                If String.IsNullOrEmpty(_adDepartment) Then _adDepartment = "department"

                ' Every user created here joins the company returned by GetFirstCompanyID,
                ' whatever domain it came from.
                Dim companyID = GetFirstCompanyID()
                Dim newUser As New User()

                newUser.CompanyID = companyID
                newUser.LoginName = username
                newUser.DisplayName = GetLDAPPropertyValue(entry, "displayname")
                newUser.Email = GetLDAPPropertyValue(entry, "mail")
                newUser.MobilePhone = GetLDAPPropertyValue(entry, "telephonenumber")

                ' telephonenumber is preferred; mobile is read only when it is empty.
                If String.IsNullOrEmpty(newUser.MobilePhone) Then
                    newUser.MobilePhone = GetLDAPPropertyValue(entry, "mobile")
                End If

                newUser.Notes = GetLDAPPropertyValue(entry, "title")
                ' The group name comes from the attribute named by _adDepartment; an empty value
                ' puts the user in "Others".
                newUser.GroupName = GetLDAPPropertyValue(entry, _adDepartment)
                newUser.ADPhoto = GetLDAPBytePropertyValue(entry, "thumbnailPhoto")
                newUser.Gender = ""
                newUser.Role = "U"

                If String.IsNullOrEmpty(newUser.GroupName) Then newUser.GroupName = "Others"

                newUser.IsActiveDirectoryUser = True
                newUser.ADDomainName = domainName
                newUser.Active = True
                ' The stored password is a random value passed through SaltMd5AddSecret, so the
                ' record always has one.
                newUser.Password = SaltMd5AddSecret(RandomPassword())
                newUser.CreatedDate = Now

                ' The email is cleared when CheckEmailExists reports it, and the user is still
                ' created.
                If CheckEmailExists(newUser.Email) Then
                    newUser.Email = String.Empty
                End If

                If Not String.IsNullOrEmpty(newUser.LoginName) Then
                    ' The display name falls back to the login name.
                    If String.IsNullOrEmpty(newUser.DisplayName) Then newUser.DisplayName = newUser.LoginName
                End If

                ' Because of the "Others" default, GroupName is never empty here. A group with
                ' this name in the company is reused; otherwise one is created with GroupID 0 and
                ' AddGroup's return value becomes the user's GroupId.
                If Not String.IsNullOrEmpty(newUser.GroupName) Then
                    Dim userGroup = GetGroup(CInt(companyID), newUser.GroupName)

                    If userGroup IsNot Nothing Then
                        newUser.GroupId = userGroup.GroupID
                    Else
                        userGroup = New Group()

                        userGroup.CompanyID = companyID
                        userGroup.GroupID = 0
                        userGroup.GroupName = newUser.GroupName

                        newUser.GroupId = AddGroup(userGroup)
                    End If
                End If

                AddUser(newUser)
                ' Uses newUser.UserID as it stands after AddUser, so the photo step must come
                ' after the user is added.
                UpdateADUserPhoto(companyID, newUser.UserID, newUser.ADPhoto)
            Else
            End If

            Return True
        Catch ex As Exception
            DebugLog.Write("ValidateActiveDirectory2", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the attribute's value through CStr; a missing attribute yields Nothing, and a value
    ''' that cannot be converted, such as the array of a multi-valued attribute, yields "". Callers
    ''' test with String.IsNullOrEmpty, so both are treated alike.
    ''' </summary>
    Private Function GetLDAPPropertyValue(de As DirectoryEntry, keyword As String) As String
        Try
            Return CStr(de.Properties(keyword).Value)

        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when the attribute is absent or not a byte array, and UpdateADUserPhoto then
    ''' does nothing.
    ''' </summary>
    Private Function GetLDAPBytePropertyValue(de As DirectoryEntry, keyword As String) As Byte()
        Try
            Return TryCast(de.Properties(keyword).Value, Byte())

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Writes the bytes to a temp file, resizes them to 200 by 200 into
    ''' Client/Profile/Photos/&lt;companyID&gt; under the current directory, and records a Photo row
    ''' with a new key. If a file for the user's existing key is already there, nothing changes.
    ''' Errors are only logged.
    ''' </summary>
    Private Sub UpdateADUserPhoto(companyID As Long, userID As Long, photo As Byte())
        Try
            If photo Is Nothing Then
                Return
            End If

            Dim destinationPhotoPath As String, tempDestinationPhotoPath As String

            Dim photoKey As String = GetPhotoKey(userID)
            Dim rootPath As String = System.IO.Path.Combine(Environment.CurrentDirectory, "Client", "Profile", "Photos", CStr(companyID))

            If Not String.IsNullOrEmpty(photoKey) Then
                destinationPhotoPath = System.IO.Path.Combine(rootPath, String.Format("{0}.jpg", photoKey))

                If File.Exists(destinationPhotoPath) Then
                    Return
                Else
                    File.Delete(destinationPhotoPath)
                End If
            End If

            ' A new key is generated on each write; the temp file uses the same key inside a
            ' "temp" subfolder of the company folder.
            photoKey = GeneratePhotoKey(CInt(userID))

            tempDestinationPhotoPath = Path.Combine(rootPath, "temp", String.Format("{0}.jpg", photoKey))

            If File.Exists(tempDestinationPhotoPath) Then
                File.Delete(tempDestinationPhotoPath)
            End If

            destinationPhotoPath = Path.Combine(rootPath, String.Format("{0}.jpg", photoKey))

            Using stream As FileStream = File.Create(tempDestinationPhotoPath)
                stream.Write(photo, 0, photo.Length)
            End Using

            ' Any existing file at the final path is removed before ImageHelper.Resize writes the
            ' resized image there from the temp file.
            If File.Exists(tempDestinationPhotoPath) Then
                If File.Exists(destinationPhotoPath) Then
                    File.Delete(destinationPhotoPath)
                End If

                ImageHelper.Resize(tempDestinationPhotoPath, 200, 200, destinationPhotoPath)
            End If

            Dim photoEntity = New Photo()
            photoEntity.UserID = userID
            ' PhotoFormat is the extension of the final path, ".jpg".
            photoEntity.PhotoFormat = System.IO.Path.GetExtension(destinationPhotoPath)
            photoEntity.PhotoKey = photoKey

            AddPhoto(photoEntity)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub


#End Region

#Region "Company"

    ''' <summary>
    ''' Case-insensitive login lookup; returns Nothing when there is no match or when an error is
    ''' logged.
    ''' </summary>
    Private Function Get_OM_USER_MASTER(loginName As String) As Model.om_user_master
        Try
            Using context = New Entity.ServerDbContext(_connectionString)
                Return (From u In context.om_user_master
                Where u.login_name.ToLower() = loginName.ToLower()
                ).FirstOrDefault
            End Using

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Finds or creates the company by case-insensitive name, then the group by case-insensitive
    ''' name within that company, and adds the user through AddUser. Each new row is saved at once
    ''' so its generated id can be read. Returns True on success; any exception is logged and gives
    ''' False, and rows saved before it stay saved.
    ''' </summary>
    Private Function CreateCompanyAndUser(username As String, company As String, department As String, email As String) As Boolean
        Try
            Dim _CompanyId As Long
            Dim _GroupId As Long
            Using context = New Entity.ServerDbContext(_connectionString)
                Dim existingCompany = (From c In context.om_company_master
                Where c.company_name.ToLower() = company.ToLower()
                    ).FirstOrDefault
                If existingCompany Is Nothing Then
                    '*** Create Company
                    Dim _NewCompany As New Model.om_company_master With {
                        .company_name = company
                        }
                    context.AddToom_company_master(_NewCompany)
                    context.SaveChanges()
                    ' company_id is read after SaveChanges, and the group lookup below filters on
                    ' it.
                    _CompanyId = _NewCompany.company_id
                Else
                    _CompanyId = existingCompany.company_id
                End If

                Dim existingGroup = (From g In context.om_group_master
                Where g.company_id = _CompanyId And g.name.ToLower() = department.ToLower()
                    ).FirstOrDefault
                If existingGroup Is Nothing Then
                    '*** Create Group
                    Dim _NewGroup As New Model.om_group_master With {
                        .name = department,
                        .company_id = _CompanyId
                        }
                    context.AddToom_group_master(_NewGroup)
                    context.SaveChanges()
                    _GroupId = _NewGroup.group_id
                Else
                    _GroupId = existingGroup.group_id
                End If

                Dim _NewUser As New User
                _NewUser.CompanyID = _CompanyId
                _NewUser.GroupId = _GroupId
                _NewUser.LoginName = username
                ' The display name is the login name, unlike the directory path, which reads
                ' displayname.
                _NewUser.DisplayName = username
                _NewUser.Email = email
                _NewUser.Gender = String.Empty
                _NewUser.Role = "U"
                _NewUser.Active = True
                _NewUser.Password = SaltMd5AddSecret(RandomPassword()) 'not really needed in ADUser logon 
                _NewUser.CreatedDate = Now
                AddUser(_NewUser)
            End Using
            Return True
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

        Return False
    End Function


#End Region

#End Region
End Class
End Namespace
