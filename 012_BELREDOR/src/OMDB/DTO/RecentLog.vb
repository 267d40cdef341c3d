' Data holder for one recent-log message entry. The constructor gives most string fields an empty
' value and puts a 1900 date in MessageReadDate, so a fresh instance has text and a date instead
' of Nothing. CreatedTime, UserID, ReactedUsers and most nullable flags keep Nothing until a
' caller sets them.
Imports BELREDOR
Namespace OMDB.DTO
Public Class RecentLog

    Public Sub New()
        Type = String.Empty
        FromName = String.Empty
        ToName = String.Empty
        MessageID = String.Empty
        Message = String.Empty
        FileName = String.Empty
        GroupChatKey = String.Empty
        ReplyMessageID = String.Empty
        ' Giving the nullable MessageReadDate a date here makes HasValue True from the start, so
        ' checks for Nothing are false on a new entry.
        MessageReadDate = #1/1/1900#
        IsReactedMessage = False
        IsMultipleAns = False
        VotedUsers = String.Empty
    End Sub

#Region "Property"
    Public Property CreatedTime As String
    Public Property UserID As Long?
    Public Property Type As String
    Public Property FromName As String
    Public Property ToName As String
    Public Property MessageID As String
    Public Property Message As String
    Public Property IsFile As Boolean?
    Public Property FileName As String
    Public Property IsGroupChat As Boolean?
    Public Property IsVoiceCall As Boolean?
    Public Property GroupChatKey As String
    Public Property IsChatRoom As Boolean?
    Public Property IsUnread As Boolean?
    Public Property IsEdit As Boolean?
    Public Property IsHtml As Boolean?
    Public Property IsDelivered As Boolean?
    Public Property IsServerDelivered As Boolean?
    Public Property IsAnnouncement As Boolean?
    Public Property ReplyMessageID As String
    Public Property IsAcknowledgement As Boolean?
    Public Property MessageReadDate As DateTime?
    Public Property ReactedUsers As String
    Public Property IsReactedMessage As Boolean?
    Public Property IsMultipleAns As Boolean?
    Public Property VotedUsers As String

#End Region

    ''' <summary>
    ''' These are public fields, not properties, and the constructor does not set them, so
    ''' ActionUser and ActionMessage start as Nothing and IsVotedMessage starts as False.
    ''' </summary>
    Public ActionUser As String
    Public ActionMessage As String
    Public IsVotedMessage As Boolean

End Class
End Namespace
