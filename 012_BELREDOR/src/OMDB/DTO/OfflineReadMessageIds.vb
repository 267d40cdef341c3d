' Records one message read by a user as plain properties: which message, which user, when, and
' under which flags. No method reads or changes the values, so none of the properties checks any
' rule about them.
Namespace OMDB.DTO
Public Class OfflineReadMessageIds

    Private _ReadMessageID As Long
    Public Property ReadMessageID() As Long
        Get
            Return _ReadMessageID
        End Get
        Set(ByVal value As Long)
            _ReadMessageID = value
        End Set
    End Property

    Private _UserID As Long
    Public Property UserID() As Long
        Get
            Return _UserID
        End Get
        Set(ByVal value As Long)
            _UserID = value
        End Set
    End Property

    ''' <summary>
    ''' MessageID is a String, while ReadMessageID and UserID are Long, so matching it against other
    ''' records needs a string comparison.
    ''' </summary>
    Private _MessageID As String
    Public Property MessageID() As String
        Get
            Return _MessageID
        End Get
        Set(ByVal value As String)
            _MessageID = value
        End Set
    End Property

    ''' <summary>
    ''' MessageReadDate is a non-nullable DateTime, so an unset read time reads as DateTime.MinValue
    ''' rather than Nothing.
    ''' </summary>
    Private _MessageReadDate As DateTime
    Public Property MessageReadDate() As DateTime
        Get
            Return _MessageReadDate
        End Get
        Set(ByVal value As DateTime)
            _MessageReadDate = value
        End Set
    End Property

    Private _TableName As String
    Public Property TableName() As String
        Get
            Return _TableName
        End Get
        Set(ByVal value As String)
            _TableName = value
        End Set
    End Property

    ''' <summary>
    ''' IsAcknowledge and IsAcknowledged are separate nullable flags with no link between them, so
    ''' any combination can occur, including both being Nothing.
    ''' </summary>
    Private _IsAcknowledge As Nullable(Of Boolean)
    Public Property IsAcknowledge() As Nullable(Of Boolean)
        Get
            Return _IsAcknowledge
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            _IsAcknowledge = value
        End Set
    End Property

    Private _IsAcknowledged As Nullable(Of Boolean)
    Public Property IsAcknowledged() As Nullable(Of Boolean)
        Get
            Return _IsAcknowledged
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            _IsAcknowledged = value
        End Set
    End Property

    ''' <summary>
    ''' GroupChatKey and IsChatRoom are independent, so a key can be set while IsChatRoom is Nothing
    ''' or False, because no check ties them.
    ''' </summary>
    Private _GroupChatKey As String
    Public Property GroupChatKey() As String
        Get
            Return _GroupChatKey
        End Get
        Set(ByVal value As String)
            _GroupChatKey = value
        End Set
    End Property


    Private _IsChatRoom As Nullable(Of Boolean)
    Public Property IsChatRoom() As Nullable(Of Boolean)
        Get
            Return _IsChatRoom
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            _IsChatRoom = value
        End Set
    End Property

    Private _Type As String
    Public Property Type() As String
        Get
            Return _Type
        End Get
        Set(ByVal value As String)
            _Type = value
        End Set
    End Property

End Class
End Namespace
