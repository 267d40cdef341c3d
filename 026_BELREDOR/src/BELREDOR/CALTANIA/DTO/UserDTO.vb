' Holds the data shapes for user profiles, presence status, per-company client settings and
' company records. Only UserDetails has behaviour: each string setter also raises a matching
' Available flag, so a consumer can tell which profile fields were assigned, even to an empty
' string, and which were left at their defaults. The other classes are plain holders. Their
' nullable members can hold Nothing as well as a value, so readers must treat an unset value
' separately from False or zero.
Namespace BELREDOR.CALTANIA.DTO

    Public Class UserDetails
        Public Property UserID() As Long

#Region "Dirty Checking Properties"

        ''' <summary>
        ''' Each flag starts False and turns True on any assignment of its property, whether the
        ''' value is new, the same, or Nothing. Nothing in this class resets the flags, so a reused
        ''' instance keeps them raised.
        ''' </summary>
        Public Property AvailableSystemUserName As Boolean

        Public Property AvailableHostName As Boolean

        Public Property AvailableHostIP As Boolean

        Public Property AvailableEmail As Boolean

        Public Property AvailableMobilePhone As Boolean

        Public Property AvailableTitle As Boolean

#End Region

#Region "User Profile Property"

        ''' <summary>
        ''' Backing fields start as String.Empty, so an unassigned profile field reads back as an
        ''' empty string rather than Nothing.
        ''' </summary>
        Private _systemUserName As String = String.Empty

        Private _hostName As String = String.Empty

        Private _hostIP As String = String.Empty

        Private _email As String = String.Empty

        Private _mobilePhone As String = String.Empty

        Private _title As String = String.Empty

#End Region

#Region "User Profile Property Setter"

        Public Property SystemUserName() As String
            Get
                Return _systemUserName
            End Get
            Set(ByVal value As String)
                ' The flag records that an assignment happened, not that the value changed. For
                ' example, setting SystemUserName to String.Empty leaves the stored text equal to
                ' its initial value, yet AvailableSystemUserName becomes True.
                AvailableSystemUserName = True
                _systemUserName = value
            End Set
        End Property

        Public Property HostName() As String
            Get
                Return _hostName
            End Get
            Set(ByVal value As String)
                AvailableHostName = True
                _hostName = value
            End Set
        End Property

        Public Property HostIP() As String
            Get
                Return _hostIP
            End Get
            Set(ByVal value As String)
                AvailableHostIP = True
                _hostIP = value
            End Set
        End Property

        Public Property Email() As String
            Get
                Return _email
            End Get
            Set(ByVal value As String)
                AvailableEmail = True
                _email = value
            End Set
        End Property

        Public Property MobilePhone() As String
            Get
                Return _mobilePhone
            End Get
            Set(ByVal value As String)
                AvailableMobilePhone = True
                _mobilePhone = value
            End Set
        End Property

        Public Property Title() As String
            Get
                Return _title
            End Get
            Set(ByVal value As String)
                AvailableTitle = True
                _title = value
            End Set
        End Property

#End Region

    End Class

    Public Class UserStatus
        Public Property UserStatusId() As Long

        Public Property UserID() As Long

        Public Property Status() As String

        ''' <summary>
        ''' The default is 1 Jan 1900 rather than Nothing, so a new instance has a date unless a
        ''' caller assigns Nothing explicitly.
        ''' </summary>
        Public Property StatusDate() As Date? = New Date(1900, 1, 1)
        Public Property NetworkID() As Long

        Public Property DeviceID() As String

        Public Property IsMobile() As Boolean?

        ''' <summary>
        ''' DisplayName and LoginName are public fields that start empty. NetworkName has no
        ''' initializer and starts as Nothing.
        ''' </summary>
        Public DisplayName As String = String.Empty
        Public LoginName As String = String.Empty

        Public NetworkName As String

        Public IsTempDeleted As Boolean

        Public StatusDateOnly As Date
    End Class

    Public Class ClientSettings

        Public Property CilentSettingId() As Long

        Public Property VoiceServerIp() As String = String.Empty

        Public Property Idle() As Boolean

        Public Property IdleMinutes() As Long

        ''' <summary>
        ''' These two switches are plain Boolean and default to False. Most switches below are
        ''' Boolean? and stay Nothing until assigned, so code reading them must handle three states.
        ''' </summary>
        Public Property ChangePassword() As Boolean = False
        Public Property ChangePhone() As Boolean = False

        Public Property CompanyID() As Long

        Public Property RemoteDesktop() As Boolean?

        Public Property VoiceChat() As Boolean?

        Public Property VideoChat() As Boolean?

        Public Property ConfidenticalMessage() As Boolean?

        Public Property DisplayMobileStatusOnline() As Boolean?

        Public Property ChangeProfilePicture() As Boolean?

        Public Property DisableSignout() As Boolean?

        Public Property DisableExit() As Boolean?

        Public Property BuzzMessage() As Boolean?

        Public Property PreviousGroupChatMessage() As Boolean?

        Public Property ServerLessCommunication() As Boolean?

        Public Property AcknowledgementMessage() As Boolean?

        Public Property DisallowPaste() As Boolean?

        Public Property CreateChatRoom() As Boolean?

        Public Property CreateGroupchat() As Boolean?

        Public Property EditDeleteMessage() As Boolean?

        Public Property HideUserProfile() As Boolean?

        Public Property DisplayAllUsersTab() As Boolean?

        Public Property ChatWindowBackground() As Boolean?

        Public Property RecordVoice() As Boolean?

        Public Property LogAndFileStorageInLocal() As Boolean?

        Public Property DonotFileAutoDownload() As Boolean?

        ''' <summary>
        ''' Unlike the other nullable members, this one starts at 0 rather than Nothing, so it has a
        ''' value unless Nothing is assigned.
        ''' </summary>
        Public Property EditDeleteMinutes() As Short? = 0

        Public Property DisablePersonalMessage() As Boolean?

        Public Property EnableWorkflow() As Boolean?

        Public Property PhotoKey() As String

    End Class

    Public Class Company
        Public Property CompanyID() As Long

        Public Property CompanyName() As String

        Public Property CompanyCode() As String

        Public Property CreatedDate() As Date?

        Public Property LinkserverRegistrationID() As String

        ''' <summary>
        ''' Nullable, so Nothing here is distinct from a licence count of 0.
        ''' </summary>
        Public Property NoOfLicense() As Long?
    End Class

End Namespace
