' Plain data-transfer classes for one-to-one messages, group messages with per-recipient rows,
' custom messages, IP ranges and sync records, with no behaviour of their own. Group and custom
' messages pair a header class with a list of recipient classes linked by their message ID
' properties. The Imports brings in the Model entity types that two classes hold internally.
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA.DTO

	Public Class Message
		Public Property MessageLogID() As Long
		Public Property FromID() As Nullable(Of Long)
		Public Property ToID() As Nullable(Of Long)
		Public Property MessageID() As String = String.Empty
		''' <summary>
		''' The date is stored as text defaulting to "1/1/1900", not as a Date, so consumers must
		''' parse it; GroupMessage uses Nullable(Of DateTime) instead.
		''' </summary>
		Public Property MessageDate() As String = "1/1/1900"
		Public Property Message() As String = String.Empty
		''' <summary>
		''' These nullable flags start as False, not Nothing, so a fresh instance reads as delivered
		''' and not a file.
		''' </summary>
		Public Property IsUndelivered() As Nullable(Of Boolean) = False
		Public Property IsFile() As Nullable(Of Boolean) = False
		Public Property FileStatus() As String = String.Empty
        Public Property FromDisplayName As String
        Public Property ToDisplayName As String
    End Class

#Region "Group Message"

	Public Class GroupMessage
		Public Property GroupMessageID() As Long
		Public Property FromID() As Nullable(Of Long)
		''' <summary>
		''' ToID is a string here, unlike the Long ToID of the other message types; per-recipient
		''' Long IDs live in GroupMessageUserList.
		''' </summary>
		Public Property ToID() As String = String.Empty
		Public Property MessageID() As String = String.Empty
		Public Property GroupKey() As String = String.Empty
		Public Property MessageDate() As Nullable(Of DateTime)
		Public Property Message() As String = String.Empty
		Public Property GroupMessageUserList() As List(Of GroupMessageUser)
		''' <summary>
		''' Friend keeps this Model entity collection visible only inside this assembly, outside the
		''' public DTO members.
		''' </summary>
		Friend Property IGroupMessageUser() As IEnumerable(Of om_group_message_user)
	End Class

	Public Class GroupMessageUser
		Public Property GroupMessageUserID() As Long
		Public Property GroupMessageID() As Nullable(Of Long)
		Public Property ToID() As Nullable(Of Long)
	End Class

#End Region

#Region "Custom Message"

	Public Class CustomMessage
		Public Property CustomMessageID() As Long
		Public Property FromID() As Nullable(Of Long)
		Public Property ToID() As Nullable(Of Long)
		''' <summary>
		''' ToIDs carries recipients as a single string alongside the single nullable ToID.
		''' </summary>
		Public Property ToIDs() As String = String.Empty
		Public Property MessageID() As String = String.Empty
		Public Property MessageKey() As String = String.Empty
		Public Property MessageDate() As String = "1/1/1900"
		Public Property Message() As String = String.Empty
		Public Property CustomMessageUserList() As List(Of CustomMessageUser)
		Friend Property ICustomMessageUser() As IEnumerable(Of om_custom_message_user)
	End Class

	Public Class CustomMessageUser
		Public Property CustomMessageUserID() As Long
		Public Property CustomMessageID() As Nullable(Of Long)
		Public Property ToID() As Nullable(Of Long)
		Public Property ToIDs() As String
		Public Property IsUndelivered() As Nullable(Of Boolean) = False
	End Class

#End Region

	Public Class RangeIP
		Public Property RangeID() As Long
		Public Property IPAddress() As String
		Public Property IsSingle() As Boolean
	End Class

	Public Class Sync
		Public Property SyncID() As Long
		Public Property ServerID() As Long
		''' <summary>
		''' UpdatedDate is a non-nullable Date, so an unset value is Date.MinValue rather than
		''' Nothing.
		''' </summary>
		Public Property UpdatedDate() As Date
		Public Property AppCode() As String
		Public Property Action() As String
	End Class

End Namespace
