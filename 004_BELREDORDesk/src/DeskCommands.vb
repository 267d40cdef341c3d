''' <summary>
''' Groups fixed string codes by their use: short command codes in DeskCommands, one-letter ticket
''' status, sender, source and file codes, message-type codes, display labels for the statuses,
''' custom field type names, an HTML tag name, and registry value names. Some values repeat. STATUS
''' and EDIT_SUBJECT are both "STD", and SCREEN_SHARE and VIEWSCREEN are both "SNOTS", so a
''' comparison on the code alone cannot tell them apart. One-letter codes such as "O" mean different
''' things in different classes, so their meaning comes only from the field being read. The
''' RegistryKeyword members are shared read-write properties, not constants, and can be reassigned
''' at runtime.
''' </summary>
Public Class DeskCommands
    Public Const APP_VALIDATION As String = "VALAPP"
    Public Const APP_VALIDATION_SUCCESS As String = "VALAPP_SUCCESS"
    Public Const AUTH As String = "AUTH"
    Public Const AUTH_SUCCESS As String = "AUTH_SUCCESS"
    Public Const [ERROR] As String = "ERROR"
    Public Const TICKET_LIST As String = "GTL"
    Public Const CONTACT_TICKET_LIST As String = "GCONTL"
    Public Const SCREEN_SHARE As String = "SNOTS"
    Public Const SCREEN_SHARE_STOP As String = "SNOTT"
    Public Const MORETICKET_LIST As String = "GLMT"
    Public Const PENDINGTICKET_LIST As String = "GTML"
    Public Const MERGE_TICKET_LIST As String = "GMTL"
    Public Const SEARCH_TICKET_LIST As String = "SEARTIC"
    Public Const TICKET_COUNT As String = "GTC"
    Public Const MENTIONS_LIST As String = "GMENTL"
    Public Const TICKET_DETAIL As String = "GTD"
    Public Const CONTACT_TICKET_DETAIL As String = "GCONTLREP"
    Public Const OPERATORS As String = "GOL"
    Public Const DEPARTMENTS As String = "GDL"
    Public Const PRODUCTS As String = "GPL"
    Public Const PING As String = "PING"
    Public Const PONG As String = "PONG"
    Public Const SAVREP As String = "SAVREP"
    Public Const STATUS As String = "STD"
    Public Const TICKET_STATUS_NOTIFICATION As String = "TSN"
    Public Const INTERNAL_NOTES As String = "SNOT"
    Public Const MORE_MESSAGES As String = "GREP"
    Public Const NEW_TICKET_NOTIFICATION As String = "NTN"
    Public Const REPLY_TICKET_NOTIFICATION As String = "RTN"
    Public Const CONS As String = "CONS"
    Public Const POST_REPLY As String = "PRY"
    Public Const OPERATOR_LOGIN As String = "OL"
    Public Const OPERATOR_LOGOUT As String = "OT"
    Public Const ASSIGNEE_NOTIFICATION As String = "ASN"
    Public Const STATUS_CHANGE As String = "CS"
    Public Const DELETE_MESSAGE As String = "DREP"
    Public Const REPLY_MAIL_SUCCESS_NOTIFICATION As String = "RMSN"
    Public Const REPLY_MAIL_SUCCESS As String = "RMS"
    Public Const TYPING_NOTIFICATION As String = "TN"
    Public Const SAVE_FOLLOWERS As String = "SAVFOL"
    Public Const CC_Notification As String = "CCN"
    Public Const CANNED_RESPONSE_LIST As String = "GCRL"
    Public Const CANNED_RESPONSE_DETAIL As String = "GCRD"
    Public Const ADD_TAG As String = "STT"
    Public Const REMOVE_TAG As String = "RTT"
    Public Const ADD_CONTACT_TAG As String = "SCT"
    Public Const REMOVE_CONTACT_TAG As String = "RCT"
    Public Const CONTACT_RECENT_TICKETS As String = "GCONT"
    Public Const CONTACT_TAGS As String = "CONDET"
    Public Const SEEN_MESSAGE_NOTIFICATION As String = "RSEN"
    Public Const REQUEST_VISITOR_DETAILS As String = "GVD"
    Public Const RESPONSE_VISITOR_DETAILS As String = "DVD"
    Public Const REPEAT_VISITOR_DETAILS As String = "BE"
    Public Const SAVE_MERGE_TICKET As String = "SAVMER"
    Public Const END_CONNECTION As String = "ENDCONN"
    Public Const SAVE_NEW_TICKET As String = "SAVNEWTIC"
    Public Const SEARCH_CONTACT As String = "SEARCON"
    Public Const TICKET_SEEN_NOTIFICATION As String = "TSEN"
    Public Const CHAT_CLOSE As String = "CL"
    Public Const TICKET_HISTORY As String = "DCALLHIS"
    Public Const CREATE_CONTACT As String = "CRTCON"
    Public Const CHECK_ASSIGNEE_ONLINE As String = "CHKASSISTA"
    Public Const CUSTOM_FIELDS As String = "GTCF"
    Public Const EDIT_SUBJECT As String = "STD"
End Class

Public Class TicketType
    Public Const Spam As String = "S"
    Public Const Closed As String = "C"
    Public Const Pending As String = "H"
    Public Const Open As String = "O"
    Public Const Trash As String = "T"
    Public Const Progress As String = "P"
    Public Const Mentions As String = "M"
End Class

Public Class TicketMessageType
    Public Const SCREENSHARENOTIFICATION As String = "SN"
    Public Const NOTIFICATION As String = "N"
    Public Const MESSAGE As String = "M"
    Public Const VIEWSCREEN As String = "SNOTS"
    Public Const STOPSCREEN As String = "SNOTT"
End Class

Public Class TicketSenderType
    Public Const [OPERATOR] As String = "O"
    Public Const VISITOR As String = "V"
    Public Const SYSTEM As String = "S"
End Class

Public Class TicketSourceType
    Public Const InternalNotes As String = "N"
    Public Const Email As String = "E"
    Public Const Chat As String = "C"
    Public Const ContactsLinkPage As String = "L"
    Public Const WebTicket As String = "W"
    Public Const Facebook As String = "F"
End Class

Public Class TicketTypeDescription
    Public Const SPAM As String = "Spam"
    Public Const CLOSED As String = "Closed"
    Public Const PENDING As String = "Pending"
    Public Const OPEN As String = "Open"
    Public Const TRASH As String = "Trash"
    Public Const PROGRESS As String = "Progress"
    Public Const MENTIONS As String = "@mentions"
End Class

Public Class TicketFileType
    Public Const [DEFAULT] As String = "D"
    Public Const CANNED_RESPONSE As String = "C"
End Class

Public Class FieldTypes
    Public Const TEXTBOX As String = "textbox"
    Public Const DROPDOWN As String = "dropdown"
    Public Const [OPTION] As String = "option"
    Public Const CHECKBOX As String = "checkbox"
End Class

Friend NotInheritable Class HtmlTagNames
    Public Const PRE As String = "PRE"
End Class

Friend NotInheritable Class RegistryKeyword
    Public Shared Property TOKEN() As String = "TOKEN"
    Public Shared Property CONTACT_TOKEN() As String = "CONTACTTOKEN"
    Public Shared Property USERNAME() As String = "USERNAME"
End Class
