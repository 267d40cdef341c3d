' Holds one chat room member: its key, nickname, presence and role flags, with the flags derived
' from the key at construction.
Imports BELREDOR.Packet

Public Class MUCUser
    Public UserKey As String
    Public DisplayName As String
    Public UserPresence As protocol.client.Presence
    Public RemoteUser As Boolean
    Public RemoteServerID As Long
    Public ParentUserID As Long
    Public IsOwner As Boolean
    Public IsThirdUser As Boolean
    Public IsPluginUser As Boolean
    Public UserName As String
    Private _userJid As Jid

    Public Property UserJid As Jid
        Get
            ' Third users are reported under the JID that ToParentRSUserJID maps them to, while
            ' the setter keeps the raw JID.
            If IsThirdUser Then
                Return modCommon.ToParentRSUserJID(_userJid)
            Else
                Return _userJid
            End If
        End Get
        Set(value As Jid)
            _userJid = value
        End Set
    End Property

    Public Sub New(ukey As Jid, pre As protocol.client.Presence, owner As Boolean, remoteServerID As Long, Optional parentUID As Long = 0, Optional uName As String = "")
        UserJid = ukey
        ' IsThirdUser is still False here, so UserKey comes from the raw JID, and every flag below
        ' is derived from it.
        UserKey = UserJid.Bare
        UserPresence = pre
        RemoteUser = modCommon.IsRemoteUser(UserKey)
        IsOwner = owner
        IsThirdUser = modCommon.IsRSThirdUser(UserKey)
        IsPluginUser = modCommon.IsPluginUser(UserKey)
        Me.RemoteServerID = remoteServerID
        ParentUserID = parentUID

        ' Without a target JID, DisplayName stays Nothing, and name lookups will not find this
        ' member.
        If pre.To IsNot Nothing Then
            DisplayName = pre.To.Resource
        End If
        UserName = uName
    End Sub
End Class
