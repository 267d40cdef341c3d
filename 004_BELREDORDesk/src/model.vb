' Defines the data shapes of a help desk client: request classes that inherit DeskToken and carry
' the arguments of one call each, and response classes that hold tickets, replies, operators and
' lookup lists. None of the types has methods, so field initializers are the only behaviour here.
' The response types nest: ServerTicketDetail holds TicketReply entries, which hold TicketEmail,
' TicketStatus, TicketSeen and TicketFileAttribute, while ServerTicket reuses TicketEmail and
' TicketLastReplied. Option Strict Off permits late binding and implicit narrowing conversions,
' which the Object-typed members below rely on when read.
Option Strict Off
Imports Newtonsoft.Json

Public Class DeskTicketList
    Inherits DeskToken
    ''' <summary>
    ''' Brackets are needed because Date is a Visual Basic keyword; the member name stays "date".
    ''' </summary>
    Public Property [date] As String
    Public Property status_id As String
    Public Property latest As Boolean
    Public Property department As String
End Class

''' <summary>
''' Inherits every DeskTicketList member, so a count request carries the same date, status_id,
''' latest and department filters plus the isdeptcount flag.
''' </summary>
Public Class DeskTicketCount
    Inherits DeskTicketList
    Public Property isdeptcount As Boolean
End Class

Public Class MoreTicketList
    Inherits DeskToken
    Public Property status As String
    Public Property pageno As String
    Public Property department As String
End Class

Public Class MentionsTicketList
    Inherits DeskToken
    Public Property pageno As String
    Public Property department As String
End Class

Public Class RequestMergeTickets
    Inherits DeskToken
    Public Property tcode As String
    Public Property email As String
    Public Property pageno As String
End Class

Public Class RequestTicketHistory
    Inherits DeskToken
    Public Property pageno As String
End Class

Public Class RequestCannedResponseDetail
    Inherits DeskToken
    Public Property cannedid As String
End Class

Public Class SearchTicketList
    Inherits DeskToken
    Public Property searchval As String
    ''' <summary>
    ''' Integer here, while the other page numbers in this file are String or Short, so callers must
    ''' pass a number rather than text.
    ''' </summary>
    Public Property pageno As Integer
    Public Property searchfield As String
End Class

Public Class ClosedTicketList
    Inherits DeskToken
    Public Property status As String
    Public Property pageno As String
End Class

Public Class DeskTicketDetail
    Inherits DeskToken
    Public Property ticketid As String
    Public Property ticket_code As String
    Public Property name As String
End Class

Public Class SendDeskTicket
    Inherits DeskToken
    Public Property ticketid As String
    Public Property content As String
    ''' <summary>
    ''' Starts as Nothing, unlike SendNewTicket.customfields, so a caller must assign a list before
    ''' adding recipients.
    ''' </summary>
    Public Property cc As List(Of SendTicketEmail)
    ''' <summary>
    ''' Reuses SendTicketStatusType, so a reply can carry a before and after status pair in the same
    ''' shape as SendTicketStatus.
    ''' </summary>
    Public Property status As SendTicketStatusType
    Public Property rt As Date
    Public Property cmsgid As String
End Class

Public Class SendInternalNotes
    Inherits DeskToken
    Public Property ticketid As String
    Public Property content As String
End Class

Public Class SendVisitorDetails
    Inherits DeskToken
    Public Property ticketid As String
    Public Property contact_id As String
    Public Property user_id As String
End Class

Public Class SendSeenMessage
    Inherits DeskToken
    Public Property ticketid As String
    Public Property reply_ids As List(Of String)
End Class

Public Class SendChatReply
    Inherits DeskToken
    Public Property ticketid As String
    Public Property msg As String
    Public Property visitor_id As String
    Public Property cmsgid As String
    ''' <summary>
    ''' Typed as Object so any value can be assigned; with Option Strict Off, reading it back
    ''' converts implicitly and may fail at run time if the value doesn't fit.
    ''' </summary>
    Public Property content As Object
    Public Property file As Boolean
End Class

Public Class SendMoreMessages
    Inherits DeskToken
    Public Property ticketid As String
    Public Property srctype As String
    ''' <summary>
    ''' Short holds page numbers only up to 32767.
    ''' </summary>
    Public Property pageno As Short
End Class

Public Class SendTicketAssignee
    Inherits DeskToken
    Public Property assignee As String
    Public Property ticketid As String
End Class

Public Class SendTicketDepartment
    Inherits DeskToken
    Public Property deptid As String
    Public Property ticketid As String
End Class

Public Class SendTicketProduct
    Inherits DeskToken
    Public Property product_id As String
    Public Property ticketid As String
End Class

Public Class SendTicketStatus
    Inherits DeskToken
    Public Property status As SendTicketStatusType
    Public Property ticketid As String
End Class
''' <summary>
''' Plain public fields rather than properties; Json.NET reads and writes public fields by default,
''' so this still maps to "after" and "before" keys.
''' </summary>
Public Class SendTicketStatusType
    Public after As String
    Public before As String
End Class
Public Class SendStatusChange
    Inherits DeskToken
    Public status As String
    Public force As String
End Class
Public Class SendDeleteMessage
    Inherits DeskToken
    Public replyid As String
End Class
Public Class SendReplyMailSuccess
    Inherits DeskToken
    Public signature As String
    Public replyid As String
End Class
Public Class SendFollowers
    Inherits DeskToken
    Public ticketid As String
    ''' <summary>
    ''' Upper-case CC, where SendDeskTicket uses lower-case cc; a serializer that writes member
    ''' names as they stand emits different key casing for the two.
    ''' </summary>
    Public CC As List(Of SendTicketEmail)
End Class
Public Class SendNewTicket
    Inherits DeskToken
    Public Property cid As String
    Public Property email As String
    Public Property name As String
    Public Property company As String
    Public Property subject As String
    Public Property content As String
    Public Property assignee As String
    Public Property deptid As String
    Public Property priority As String
    ''' <summary>
    ''' Initialized to an empty list, so callers can Add fields at once, and the member is an empty
    ''' collection rather than Nothing when none are given.
    ''' </summary>
    Public Property customfields As List(Of CustomField) = New List(Of CustomField)
End Class
Public Class CustomField
    Public name As String
    ''' <summary>
    ''' Object so a field can hold text, numbers or other values; the receiver decides how to read
    ''' it.
    ''' </summary>
    Public value As Object
End Class

Public Class SendSearchContact
    Inherits DeskToken
    Public Property searchvalue As String
End Class

Public Class DeskContactTickets
    Inherits DeskToken
    Public ticketid As String
    Public cid As String
    Public pageno As String
    Public email As String
End Class

Public Class SendTag
    Inherits DeskToken
    Public ticketid As String
    Public tags As List(Of String)
End Class

Public Class SendContactTag
    Inherits DeskToken
    Public contactid As String
    Public tags As List(Of String)
End Class

Public Class SendMergeTickets
    Inherits DeskToken
    Public Property mergeid As String
    Public Property primaryid As String
    Public Property mergecode As String
    Public Property primarycode As String
    Public Property primarysrc As String
    Public Property mergestatus As String
End Class


Public Class SendTypingMessage
    Inherits DeskToken
    Public sender As String
    Public ticketid As String
    Public name As String
    Public user_id As String
    ''' <summary>
    ''' Default text is sent whenever the caller leaves msg unset; assigning msg replaces it.
    ''' </summary>
    Public msg As String = "Operator is typing message"
    Public visitor_id As String
    Public department_id As String
    Public assignee As String
    ''' <summary>
    ''' Starts as Nothing; a caller must create the list before adding followers.
    ''' </summary>
    Public followers As List(Of String)
End Class

Public Class ServerTicket
    Public ID As String
    Public AssigneeUser As DeskOperator
    Public CreatorUser As DeskOperator
    ''' <summary>
    ''' Comments and Tags start as empty strings, so string operations on a new ServerTicket don't
    ''' meet Nothing.
    ''' </summary>
    Public Comments As String = ""
    Public Tags As String = ""
    Public TicketCode As String
    Public Assignee As String
    Public UpdatedOn As Date
    Public CUpdateOn As Date
    Public Source As String
    Public Name As String
    Public Content As String
    Public Subject As String
    Public IsMentions As Boolean = False
    Public IsNewTicket As Boolean = False
    Public IsMyNewTicket As Boolean = False
    Public From As TicketEmail
    Public Status As String
    ''' <summary>
    ''' Short limits the count to 32767.
    ''' </summary>
    Public ReplyCount As Short
    Public LastReplied As TicketLastReplied
    Public DiffTime As String
    Public DepartmentId As String
    ''' <summary>
    ''' Nullable, so three states are possible: True, False and Nothing when no value was supplied.
    ''' </summary>
    Public IsNew As Boolean?
End Class

Public Class TicketLastReplied
    ''' <summary>
    ''' Plain IDs here, whereas TicketReply.Seen holds full TicketSeen records with a read time.
    ''' </summary>
    Public Seen As List(Of String)
    Public Source As String
    Public [Date] As DateTime
    Public Content As String
    Public Name As String
    Public ID As String
End Class

Public Class ServerTicketDetail
    Public ID As String
    Public TicketCode As String
    Public MailBoxID As String
    Public MergedWith As String
    ''' <summary>
    ''' CInti is used as it stands; its content isn't set anywhere in this code.
    ''' </summary>
    Public CInti As String
    Public UpdatedOn As Date
    Public CUpdatedOn As Date
    Public Source As String
    Public Name As String
    Public Subject As String
    Public From As TicketEmail
    Public EntityId As String
    Public PostedOn As Date
    Public Status As String
    ''' <summary>
    ''' ToEmails and CC are lists of TicketEmail, while TicketReply.CC holds a single TicketEmail.
    ''' </summary>
    Public ToEmails As List(Of TicketEmail)
    Public ReplyCount As Short
    Public V As Short
    Public CC As List(Of TicketEmail)
    Public LastReplied As TicketLastReplied
    Public Assignee As String
    Public Reply As List(Of TicketReply)
    Public TicketCount As Short
    Public FirstContactedOn As Date
    Public LastContactedOn As Date
    Public IsContact As Boolean
    Public EntityName As String
    Public DepartmentId As String
    Public DepartmentParentId As String
    Public ProductId As String
    Public PageNo As Short
    ''' <summary>
    ''' Nullable like ServerTicket.IsNew, so an absent value stays Nothing rather than False.
    ''' </summary>
    Public IsNew As Boolean?
    Public Followers As List(Of String)
    Public NodeAppUrl As String
    Public Tags As List(Of String)
    Public ContactTags As List(Of String)
    Public OtherTicketCount As Short
End Class

Public Class TicketEmail
    Public Id As String
    Public Address As String
    Public Name As String
    Public Email As String
    ''' <summary>
    ''' Defaults to True; when Json.NET fills a new instance and the input has no IsOP key, the
    ''' field keeps True.
    ''' </summary>
    Public IsOP As Boolean = True
End Class

Public Class SendTicketEmail
    Public address As String
    Public name As String
End Class

Public Class TicketReply
    Public Id As String
    Public Source As String
    ''' <summary>
    ''' One address only, unlike the CC list on ServerTicketDetail.
    ''' </summary>
    Public CC As TicketEmail
    Public Status As TicketStatus
    Public Content As String
    Public From As TicketEmail
    Public PostedOn As Date
    Public Seen As List(Of TicketSeen)
    Public FileAttributes As List(Of TicketFileAttribute)
    ''' <summary>
    ''' Marks an internal note; SendInternalNotes is the request type that carries such a note's
    ''' content.
    ''' </summary>
    Public IsInternalNote As Boolean
    Public CMsgID As String
    Public Type As String
    Public CanEdit As Boolean
    Public IsHtml As Boolean
    Public IsFirstReply As Boolean
    Public IsSessionEnd As Boolean
    Public StripMessage As String
    Public HtmlContent As String
End Class
Public Class TicketHtmlReply
    Public Id As String
    Public HtmlContent As String
End Class
''' <summary>
''' Same After and Before pair as SendTicketStatusType in Pascal case; Json.NET matches names
''' case-insensitively when reading, so either class can take the same JSON.
''' </summary>
Public Class TicketStatus
    Public After As String
    Public Before As String
End Class
Public Class TicketSeen
    Public ID As String
    Public MessageID As String
    Public ReadOn As Date
End Class
Public Class TicketFileAttribute
    Public ID As String
    Public File As String
    Public Filename As String
    Public ContentType As String
    ''' <summary>
    ''' Long, so sizes above the Integer range of about 2.1 billion still fit.
    ''' </summary>
    Public Size As Long
End Class
Public Class DeskOperator
    ''' <summary>
    ''' One declaration gives nine separate String fields, all starting as Nothing.
    ''' </summary>
    Public ID, UserName, Email, Role, Status, Online, AccessToken, Photo, Signature As String
    Public Departments As List(Of String)
End Class
Public Class DeskOperatorRole
    Public Const Admin As String = "A"
    ''' <summary>
    ''' Brackets are needed because Operator is a Visual Basic keyword.
    ''' </summary>
    Public Const [Operator] As String = "O"
    Public Const Contact As String = "C"
End Class
Public Class DeskDepartment
    Public ID As String
    Public DepartmentName As String
    Public Parent_Id As String
End Class
Public Class DeskSubject
    Public ID As String
    Public Subject As String
End Class
Public Class DeskProduct
    Public ID As String
    Public Name As String
End Class
Public Class CannedResponse
    Public ID As String
    Public Title As String
    Public CannedText As String
    Public Department As String
    Public CreatedDate As Date
    Public UpdatedDate As Date
    ''' <summary>
    ''' Reuses TicketFileAttribute, so canned response images have the same ID, file name, content
    ''' type and size fields as reply attachments.
    ''' </summary>
    Public CannedResponsePhotos As List(Of TicketFileAttribute)
End Class
Public Class MessageAttributes
    Public MessageID As String
    Public CanEdit As Boolean
    Public Message As String
    Public HtmlMessage As String
End Class
Public Class AppearStatusType
    Public Const Online As String = "1"
    Public Const AppearOffline As String = "A"
    ''' <summary>
    ''' "A1" begins with "A", so telling it from AppearOffline needs an exact comparison, not a
    ''' prefix test.
    ''' </summary>
    Public Const AppearOfflineAlways As String = "A1"
End Class
''' <summary>
''' Groups merge candidates under one TicketCode; each MergeTicketDetails entry repeats its own
''' code, status, sender and assignee.
''' </summary>
Public Class MergeTickets
    Public TicketCode As String
    Public MTicketDetails As List(Of MergeTicketDetails)
End Class
Public Class MergeTicketDetails
    Public ID As String
    Public PostedOn As Date
    Public Status As String
    Public From As TicketEmail
    Public Subject As String
    Public TicketCode As String
    Public Assignee As String
End Class
