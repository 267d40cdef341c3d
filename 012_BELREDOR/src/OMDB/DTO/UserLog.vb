' Plain data-holder classes with no methods or shared state: one wide message record and several
' narrower records that reuse some of its field names, adding read dates or counts. Callers fill
' and read instances directly. Only UserViewLog derives from UserLog, and it adds nothing. Most
' strings start as String.Empty, but those with no initializer start as Nothing, so callers must
' handle both.
Namespace OMDB.DTO
Public Class UserLog
    Public Property CreatedTime As String
    ''' <summary>
    ''' OrderId is a public field, not a property, so code that enumerates properties only (many
    ''' serializers and data binders) will not see it.
    ''' </summary>
    Public OrderId As Integer = 0
    Public Property UserID As Nullable(Of Long)
    Public Property Type As String = String.Empty
    Public Property FromName As String = String.Empty
    Public Property ToName As String = String.Empty
    Public Property MsgFormat As String = String.Empty
    Public Property MessageID As String = String.Empty
    Public Property Subject As String = String.Empty
    Public Property CCname As String = String.Empty
    Public Property readusers As String = String.Empty
    Public Property Message As String = String.Empty
    ''' <summary>
    ''' These Nullable(Of Boolean) flags start as Nothing, giving three states: True, False and
    ''' unset.
    ''' </summary>
    Public Property IsHtml As Nullable(Of Boolean)
    Public Property IsUnread As Nullable(Of Boolean)
    Public Property IsEdit As Nullable(Of Boolean)
    Public Property IsAnnouncement As Nullable(Of Boolean)
    Public Property IsMail As Nullable(Of Boolean)
    Public Property IsFile As Nullable(Of Boolean)
    Public Property FilesAttached As String = String.Empty
    Public Property Files_Attached_Path As String = String.Empty
    Public Property FileName As String = String.Empty
    Public Property FilePath As String = String.Empty
    Public Property FileSize As String = String.Empty
    Public Property FileMode As String = String.Empty
    Public Property IsGroupChat As Nullable(Of Boolean)
    Public Property IsVoiceCall As Nullable(Of Boolean)
    Public Property GroupChatKey As String = String.Empty
    Public Property IsChatRoom As Nullable(Of Boolean)
    Public Property IsApiNotify As Nullable(Of Boolean)
    Public Property ApiColor As String = String.Empty
    Public Property ApiTitle As String = String.Empty
    Public Property ImageWidth As Nullable(Of Long)
    Public Property ImageHeight As Nullable(Of Long)
    Public Property IsDelivered As Nullable(Of Boolean)
    Public Property IsServerDelivered As Nullable(Of Boolean)
    Public Property MinFileName As String = String.Empty
    Public Property IsGroupchatSubject As Nullable(Of Boolean)
    Public Property IsRightsideNotify As Nullable(Of Boolean)

    ''' <summary>
    ''' Although nullable, this starts at the literal shown rather than Nothing, so HasValue is True
    ''' on a fresh instance. Only an explicit assignment of Nothing clears it. SeenDate below
    ''' behaves the same way.
    ''' </summary>
    Public Property MessageReadDate As Nullable(Of Date) = #1/1/1900#
    Public Property IsPluginFile As Nullable(Of Boolean)
    Public Property UpdatedDate As Nullable(Of Date)
    Public Property ReplyMessageID As String = String.Empty
    Public Property IsPeer As Nullable(Of Boolean)

    Public Property IsAcknowledgement As Nullable(Of Boolean)
    Public Property AcknowledgedUsers As String
    Public Property IsAcknowledged As Nullable(Of Boolean)
    Public Property FileDescription As String
    Public Property IsViewedAcknowledge As Nullable(Of Boolean)
    Public Property SeenDate As Nullable(Of Date) = #1/1/1900#
    ''' <summary>
    ''' Starts at 0, not Nothing, so unset and zero cannot be told apart.
    ''' </summary>
    Public Property RemoteServerID As Nullable(Of Long) = 0

    Public Property ReactedUsers As String
    Public Property IsMultipleAns As Nullable(Of Boolean)
    Public Property VotedUsers As String
    Public Property CreatedDateOnly As String
    ''' <summary>
    ''' Unlike most flags above, this and IsVoteMessage start as False rather than Nothing.
    ''' </summary>
    Public Property IsReactMessage As Nullable(Of Boolean) = False

    Public Property TableName As String
    Public Property IsVoteMessage As Nullable(Of Boolean) = False
End Class

''' <summary>
''' Same shape as UserLog under a distinct type, usable wherever a UserLog is expected.
''' </summary>
Public Class UserViewLog
    Inherits UserLog
End Class

''' <summary>
''' Not derived from UserLog. It only repeats five of its member names and types, so values must be
''' copied member by member.
''' </summary>
Public Class LimitedUserLog
    Public Property MessageID As String = String.Empty
    Public Property Message As String = String.Empty
    Public Property IsEdit As Nullable(Of Boolean)
    Public Property IsFile As Nullable(Of Boolean)
    Public Property UpdatedDate As Nullable(Of Date)
End Class

Public Class LastChatRoomLog
    Public Property RoomID As Long
    Public Property MessageID As String = String.Empty
    Public Property MessageIDs As String = String.Empty
    Public Property GroupChatKey As String = String.Empty
    Public Property DisplayName As String = String.Empty
    ''' <summary>
    ''' Plain Date, not nullable, so an unset value stays at the initial literal instead of Nothing.
    ''' </summary>
    Public Property ReadDate As Date = #1/1/1900#
    Public Property TillDate As Date = #1/1/1900#

    ''' <summary>
    ''' MessageCount starts at 0. TableName and Type have no initializer and start as Nothing.
    ''' </summary>
    Public Property MessageCount As Integer
    Public Property TableName As String
    Public Property Type As String
End Class

Public Class LastSingleChatAckLog
    Public Property MessageID As String = String.Empty
    ''' <summary>
    ''' Non-nullable Long here, starting at 0, unlike the nullable UserID in UserLog.
    ''' </summary>
    Public Property UserID As Long
    Public Property DisplayName As String = String.Empty
    Public Property ReadDate As Date = #1/1/1900#
    Public Property TableName As String
End Class
Public Class SentMessageActivityLog
    Public Property MessageID As String = String.Empty
    Public Property ReadDate As Date = #1/1/1900#
End Class

Public Class ReactUserLog
    Public Property FromName As String = String.Empty
    Public Property MessageID As String = String.Empty
    ''' <summary>
    ''' Starts as String.Empty, whereas the same-named member in UserLog starts as Nothing.
    ''' </summary>
    Public Property ReactedUsers As String = String.Empty

End Class

Public Class VoteUserLog
    Public Property FromName As String = String.Empty
    Public Property MessageID As String = String.Empty
    ''' <summary>
    ''' Starts as String.Empty, whereas UserLog.VotedUsers starts as Nothing.
    ''' </summary>
    Public Property VotedUsers As String = String.Empty
End Class

End Namespace
