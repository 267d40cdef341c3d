''' <summary>
''' Base class of AnnoucementMessageResult, holding twelve public string fields for sender,
''' recipient, text, date, identifiers and reply data; flags such as Edited and IsFile are strings
''' too.
''' </summary>
Public Class MessageResult
    Public Type As String
    Public From As String
    Public JKey As String
    Public [To] As String
    Public Message As String
    Public ReceivedDate As String
    Public APINotify As String
    Public MessageID As String
    Public Edited As String
    Public ReplyMessage As String
    Public ReplyID As String
    Public IsFile As String
End Class
