' Defines a user presence status, a host contract through which the surrounding application
' supplies users, groups, photos, chat rooms and messaging, and a shared facade, UserServices,
' that forwards calls to one registered host. Init, or the Host property, must store the host
' before the other lookups run; apart from IsServerConnected, which turns any exception into
' False, those calls throw when no host is set. UserServices also carries shared events that any
' code can fire through its RaiseEvent_ methods. A few members add logic of their own: chat room
' lookup by key or name, and case-insensitive sender and recipient matching.
Imports System.Drawing
Imports System.ComponentModel
Imports OM.Packet
Imports OM.Packet.protocol

''' <summary>
''' Each member carries a Description attribute with its display text; None sits at -1, below the
''' contiguous 0 to 9 range, so it can mark the absence of a status.
''' </summary>
Public Enum UserStatus
    <Description("None")> None = -1
    <Description("Idle")> Idle = 0
    <Description("Chat")> Chat = 1
    ''' <summary>
    ''' The display text is "Do not Disturb" while the member is Busy, so code that reads the
    ''' attribute shows different text than code that prints the member name.
    ''' </summary>
    <Description("Do not Disturb")> Busy = 2
    <Description("Stepped Out")> SteppedOut = 3
    <Description("Lunch")> Lunch = 4
    <Description("Meeting")> Meeting = 5
    <Description("Online")> Online = 6
    <Description("Offline")> Offline = 7
    <Description("Mobile")> Mobile = 8
    <Description("Inactive")> Inactive = 9
End Enum


''' <summary>
''' Implemented by the application that owns the connection and the user cache; UserServices passes
''' its calls straight through to the instance it holds.
''' </summary>
Public Interface IUserHost
    Function GetLanguageList() As Hashtable
    Function GetUserList() As List(Of UserInfo)
    Function GetAllUsers() As List(Of UserInfo)
    Function GetUser(ByVal userID As Long) As UserInfo
    Function GetUserByName(ByVal usern As String) As UserInfo
    Function GetCurrentUser() As UserInfo
    Function GetCurrentUserFullDetails() As UserFullInfo
    Function IsAmAdmin() As Boolean
    Function IsAmManager() As Boolean
    Function IsAmManagerForAll() As Boolean
    Function GetGroupList() As List(Of GroupInfo)
    Function GetUserGroupsOnly() As List(Of GroupInfo)
    Function GetManagerUserGroupsOnly() As List(Of GroupInfo)
    Function GetGroup(ByVal gname As String) As GroupInfo
    ''' <summary>
    ''' displayName defaults to the empty string, and the UserServices wrapper never passes it, so
    ''' calls through the facade always reach the host with that default.
    ''' </summary>
    Function GetUserBigPhoto(ByVal userID As Integer, ByVal stat As UserStatus, Optional ByVal loadPhoto As Boolean = True, Optional ByVal isBigPhoto As Boolean = False, Optional ByVal displayName As String = "") As System.Drawing.Image
    Function GetUserPhoto(ByVal user As UserInfo, Optional ByVal displayName As String = "") As System.Drawing.Image
    Function GetUserPhotoPath(ByVal user As UserInfo, Optional ByVal displayName As String = "") As String
    Function GetMobileStatusImageCommon() As Image
    Function UserID() As Long
    Function UserServer() As String
    Function UserDisplayName() As String
    Sub SendMessage(ByVal e As Element)
    Function IsServerConnected() As Boolean
    Function IsEnabledIPRange() As Boolean
    Function IsMobileStatusOnline() As Boolean
    Function GetChatRoomList() As List(Of ChatRoomInfo)
    Function GetAdminChatRoomKeys(ByVal keys As String()) As String()
    Function GetChatRoomName(ByVal key As String) As String
    Function IsCurrentUserChatroomAdmin(ByVal key As String) As Boolean
    ''' <summary>
    ''' Rooms are selected by numeric IDs here, or by string key in the second
    ''' GetChatRoomFullUserList overload.
    ''' </summary>
    Function GetChatRoomUserList(ByVal roomIDs As Long()) As List(Of Long)
    Function GetChatRoomFullUserList(ByVal roomIDs As Long()) As List(Of ChatRoomUserInfo)
    Function GetChatRoomFullUserList(ByVal roomKey As String) As List(Of ChatRoomUserInfo)
    Function GetDepartmentImagePath() As String
    Function GetCustomGroups() As List(Of GroupInfo)
End Interface

''' <summary>
''' Shared members only, so there is exactly one host and one set of event subscribers per
''' application domain.
''' </summary>
Public Class UserServices
    Public Delegate Sub MessageDelegete(ByVal sender As Object, ByVal msg As client.Message, ByVal data As Object)
    ''' <summary>
    ''' One signature serves the status-change, sign-off and network-ID events, each passing the
    ''' affected user.
    ''' </summary>
    Public Delegate Sub StatusHandler(ByVal u As UserInfo)
    Public Delegate Sub OnSignInEventHandler()
    ''' <summary>
    ''' Replacing this through Init or Host changes the target of every later forwarding call at
    ''' once.
    ''' </summary>
    Private Shared _host As IUserHost
    ''' <summary>
    ''' Friend limits this property to the same assembly; outside code sets the host through Init.
    ''' </summary>
    Friend Shared Property Host As IUserHost
        Get
            Return _host
        End Get
        Set(ByVal value As IUserHost)
            _host = value
        End Set
    End Property
    ''' <summary>
    ''' Shared events keep a reference to each subscriber until it removes its handler.
    ''' </summary>
    Public Shared Event OnStatusChange As StatusHandler
    Public Shared Event OnSignOff As StatusHandler
    Public Shared Event OnNetworkIDChange As StatusHandler
    Public Shared Event OnSignIn As OnSignInEventHandler

    ''' <summary>
    ''' Visual Basic lets only the declaring class raise an event, so these public wrappers let
    ''' other code fire it; with no subscribers, RaiseEvent does nothing.
    ''' </summary>
    Public Shared Sub RaiseEvent_OnStatusChange(ByVal u As UserInfo)
        RaiseEvent OnStatusChange(u)
    End Sub

    Public Shared Sub RaiseEvent_OnSignOff(ByVal u As UserInfo)
        RaiseEvent OnSignOff(u)
    End Sub

    Public Shared Sub RaiseEvent_OnSignIn()
        RaiseEvent OnSignIn()
    End Sub

    ''' <summary>
    ''' Fires only when the host reports IP ranges as enabled; otherwise subscribers are never told.
    ''' Unlike the other raisers, this one needs the host to be set first.
    ''' </summary>
    Public Shared Sub RaiseEvent_OnNetworkIDChange(ByVal u As UserInfo)
        If _host.IsEnabledIPRange Then
            RaiseEvent OnNetworkIDChange(u)
        End If
    End Sub
    Public Shared Sub Init(ByVal uHost As IUserHost)
        _host = uHost
    End Sub

    Public Shared Function GetGroup(ByVal gname As String) As GroupInfo
        Return _host.GetGroup(gname)
    End Function

    Public Shared Function GetGroupList() As List(Of GroupInfo)
        Return _host.GetGroupList
    End Function

    Public Shared Function GetCustomGroups() As List(Of GroupInfo)
        Return _host.GetCustomGroups()
    End Function

    Public Shared Function GetUserGroupsOnly() As List(Of GroupInfo)
        Return _host.GetUserGroupsOnly()
    End Function
    Public Shared Function GetManagerUserGroupsOnly() As List(Of GroupInfo)
        Return _host.GetManagerUserGroupsOnly()
    End Function
    Public Shared Function GetUser(ByVal userID As Long) As UserInfo
        Return _host.GetUser(userID)
    End Function
    Public Shared Function GetAllUsers() As List(Of UserInfo)
        Return _host.GetAllUsers()
    End Function
    Public Shared Function GetUserList() As List(Of UserInfo)
        Return _host.GetUserList()
    End Function

    Public Shared Sub SendMessage(ByVal e As protocol.Element)
        _host.SendMessage(e)
    End Sub
    Public Shared Function IsServerConnected() As Boolean
        ' Any failure, including a host not yet set, becomes False, so callers can poll connection
        ' state before Init.
        Try
            Return _host.IsServerConnected()
        Catch ex As Exception
        End Try
        Return False
    End Function

    Public Shared Function GetCurrentUser() As UserInfo
        Return _host.GetCurrentUser()
    End Function
    Public Shared Function GetCurrentUserFullDetails() As UserFullInfo
        Return _host.GetCurrentUserFullDetails()
    End Function
    ''' <summary>
    ''' Reads the ID from the host directly instead of through GetCurrentUser's UserInfo.
    ''' </summary>
    Public Shared Function GetCurrentUserID() As Long
        Return _host.UserID
    End Function
    Public Shared Function GetCurrentUserServer() As String
        Return _host.UserServer
    End Function
    Public Shared Function GetCurrentUserDisplayName() As String
        Return _host.UserDisplayName
    End Function

    Public Shared Function GetMobileStatusImage() As Image
        Return _host.GetMobileStatusImageCommon()
    End Function


    ''' <summary>
    ''' displayName is not exposed here, so the host receives its own default for that parameter.
    ''' </summary>
    Public Shared Function GetUserBigPhoto(ByVal userID As Integer, ByVal stat As UserStatus, Optional ByVal loadPhoto As Boolean = True, Optional ByVal isBigPhoto As Boolean = False) As System.Drawing.Image
        Return _host.GetUserBigPhoto(userID, stat, loadPhoto, isBigPhoto)
    End Function
    Public Shared Function GetUserPhoto(ByVal user As UserInfo, Optional ByVal displayName As String = "") As System.Drawing.Image
        Return _host.GetUserPhoto(user, displayName)
    End Function
    Public Shared Function GetUserPhotoPath(ByVal user As UserInfo, Optional ByVal displayName As String = "") As String
        Return _host.GetUserPhotoPath(user, displayName)
    End Function

    Public Shared Function GetUserByName(ByVal usern As String) As UserInfo
        Return _host.GetUserByName(usern)
    End Function
    Public Shared Function IsAmAdmin() As Boolean
        Return _host.IsAmAdmin()
    End Function
    Public Shared Function IsAmManager() As Boolean
        Return _host.IsAmManager()
    End Function
    Public Shared Function IsAmManagerForAll() As Boolean
        Return _host.IsAmManagerForAll()
    End Function
    Public Shared Function IsMobileStatusOnline() As Boolean
        Return _host.IsMobileStatusOnline()
    End Function
    Public Shared Function GetChatRooms() As List(Of ChatRoomInfo)
        Return _host.GetChatRoomList()
    End Function

    Public Shared Function GetAdminChatRoomKeys(ByVal keys As String()) As String()
        Return _host.GetAdminChatRoomKeys(keys)
    End Function
    Public Shared Function GetChatRoom(ByVal key As String) As ChatRoomInfo
        ' The key comparison is exact and case-sensitive; with duplicate keys the first in host
        ' list order wins, and no match gives Nothing. The host list is fetched afresh on every
        ' call.
        Return _host.GetChatRoomList().Where(Function(c) c.ChatRoomKey = key).FirstOrDefault
    End Function
    Public Shared Function IsCurrentUserChatroomAdmin(ByVal key As String) As Boolean
        Return _host.IsCurrentUserChatroomAdmin(key)
    End Function
    Public Shared Function GetChatRoomName(ByVal key As String) As String
        Return _host.GetChatRoomName(key)
    End Function
    Public Shared Function GetChatRoomKey(ByVal name As String) As String
        ' Both sides are trimmed and lower-cased, so " Sales " matches a room named "sales"; a
        ' Nothing name throws on Trim before any lookup.
        name = name.Trim.ToLower
        ' Returns the key of the first matching room, or Nothing when no room name matches.
        Return _host.GetChatRoomList.Where(Function(c) c.ChatRoomName.Trim.ToLower = name).Select(Function(c) c.ChatRoomKey).FirstOrDefault
    End Function

    Public Shared Function GetChatRoomUserList(ByVal roomIDs As Long()) As List(Of Long)
        Return _host.GetChatRoomUserList(roomIDs)
    End Function
    Public Shared Function GetChatRoomFullUserList(ByVal roomIDs As Long()) As List(Of ChatRoomUserInfo)
        Return _host.GetChatRoomFullUserList(roomIDs)
    End Function
    Public Shared Function GetChatRoomFullUserList(ByVal roomKey As String) As List(Of ChatRoomUserInfo)
        Return _host.GetChatRoomFullUserList(roomKey)
    End Function

    Public Shared Function GetDepartmentImagePath() As String
        Return _host.GetDepartmentImagePath()
    End Function

    ''' <summary>True when text is the user's display name, the form a sender is shown in.</summary>
    Public Shared Function IsMatchFrom(ByVal user As UserInfo, ByVal text As String) As Boolean
        ' OrdinalIgnoreCase makes "ann" match "Ann"; a Nothing user gives False, while a Nothing
        ' DisplayName and Nothing text compare equal.
        Return user IsNot Nothing AndAlso String.Equals(user.DisplayName, text, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>True when text is the user's key, the form a recipient is addressed by.</summary>
    Public Shared Function IsMatchTo(ByVal user As UserInfo, ByVal text As String) As Boolean
        ' Uses the same comparison as IsMatchFrom but against Key, so a display name passed here
        ' matches only if it also equals the key.
        Return user IsNot Nothing AndAlso String.Equals(user.Key, text, StringComparison.OrdinalIgnoreCase)
    End Function
End Class
