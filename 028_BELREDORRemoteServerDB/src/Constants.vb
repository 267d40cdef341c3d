Imports OM.Packet

Public Module Constants

    Public Const SERVER_PORT As Integer = 14121
    Public Const SERVER_BUFFER_SEND_SIZE As Integer = 1024
    Public Const SERVER_BUFFER_REC_SIZE As Integer = 1024
    Public Const UNAUTHENTICATED_TIMEOUT As Long = 999999
    Public Const CONNECTIONPOOL_TIMEOUT As Long = 300000 '5mintes in milliseconds
    Public Const HITS_RESET_INTERVAL_MINS As Integer = 15
    Public Const MAX_HITS As Integer = 500
    ''' <summary>
    ''' Unlike the Const values, this is a mutable field, so the pool limit can be changed at run
    ''' time.
    ''' </summary>
    Public gMAX_POOL_CONNECTIONS As Short = 5

    Public Const FILE_MUTLI_TRANSFR_SIZE As Short = 20


    Public Const SEP As String = "^"
    ''' <summary>
    ''' Func.BuildHash tests JIDs for the literals "conference." and "groupfile."; any JID
    ''' containing CONFERENCE or GROUPFILE passes those tests.
    ''' </summary>
    Public Const CONFERENCE As String = "conference."
    Public Const CHAT_ROOM As String = "chatroom"
    Friend Const GROUPFILE As String = "@groupfile."
End Module
