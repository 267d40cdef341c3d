' Plain data holders made only of auto-properties with no behaviour, so they share no state and
' need no call order; code that builds or reads them relies only on the defaults set here.
Namespace OMDB.DTO
    ''' <summary>
    ''' String properties start as String.Empty, so readers get an empty string rather than Nothing
    ''' unless a caller assigns Nothing.
    ''' </summary>
    Public Class StarredMessages
        Public Property CreatedTime As Date
        Public Property UserID As Long
        Public Property Type As String = String.Empty
        Public Property MessageID As String = String.Empty
        Public Property Message As String = String.Empty
        Public Property IsFile As Boolean
        Public Property FileName As String = String.Empty
        Public Property FilePath As String = String.Empty
        Public Property IsGroupchat As Boolean
        Public Property GroupchatKey As String = String.Empty
        Public Property IsChatroom As Boolean
        Public Property UpdatedTime As Date
        Public Property FromName As String = String.Empty
        ''' <summary>
        ''' A nullable Boolean keeps "not set" (Nothing) apart from False.
        ''' </summary>
        Public Property IsOffline As Boolean?
    End Class

    ''' <summary>
    ''' Holds a subset of the StarredMessages fields, but these strings have no initializer, so they
    ''' start as Nothing.
    ''' </summary>
    Public Class LimitedStarredMessages
        Public Property UserID As Long
        Public Property MessageID As String
        Public Property GroupchatKey As String
        Public Property CreatedTime As Date
    End Class

    Public Class TableLog
        Public Property MonthTableName As String
    End Class

    Public Class User
        Public Property UserID As Long
        Public Property ServerUserID As Long
        Public Property UserKey As String = String.Empty
        ''' <summary>
        ''' Starts at 1 January 1900, whereas the Date properties without an initializer start at
        ''' Date.MinValue.
        ''' </summary>
        Public Property UpdatedDate As Date = #1/1/1900#
        Public Property DisplayName As String = String.Empty
        Public Property GroupName As String = String.Empty
        Public Property NewGroupName As String = String.Empty
        Public Property Gender As String = String.Empty
        Public Property Phone As String = String.Empty
        Public Property Chatformat As String = String.Empty
        Public Property Email As String = String.Empty
        Public Property PersonalMessage As String = String.Empty
        Public Property Status As String = String.Empty
        Public Property IsActive As Boolean = False
        Public Property APIPersonalMessage As String = String.Empty
        ''' <summary>
        ''' Both nullable properties stay Nothing until assigned.
        ''' </summary>
        Public Property Rank As Long?
        Public Property IsHidden As Boolean?

        Public Property UserPhoto As Photo
        ''' <summary>
        ''' Friend, so only code in the same assembly sees it; outside callers see only UserPhoto.
        ''' </summary>
        Friend Property IUserPhoto As IEnumerable(Of Model.om_user_photo)
        Public Property PinMessage As String = String.Empty
    End Class
End Namespace
