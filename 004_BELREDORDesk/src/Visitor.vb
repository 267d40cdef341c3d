Public Class Visitor
    Public Property ServerUserID As Long
    Public Property UserID As String
    Public Property DisplayName As String
    Public Property ChatSettionId As String
    Public Property GroupChatKey As String
    Public Property IsCloseChat As Boolean
    Public Property IsOperatorToOperatorChat As Boolean
    Public Property IsTransferChat As Boolean
    Public Property IsGroupChat As Boolean
    ''' <summary>
    ''' These lists start empty, never Nothing.
    ''' </summary>
    Public Property PreviousMessages As New List(Of DeskPreviousMessageResponse)
    Public Property GroupChatUsers As New List(Of String)
    Public Property Subject As String
    Public Property IsReceivedVisitorDetails As Boolean
    Public Property IsReceivedRCS As Boolean
    Public Property Operators As New List(Of Long)
    ''' <summary>
    ''' Flagged visitors stay in VisitorCollection. GetUserByChatSessionID skips them, but
    ''' GetUserWithoutConditionByChatSessionID does not.
    ''' </summary>
    Public Property IsDeleted As Boolean
    Public Property IsContinueChat As Boolean
End Class
