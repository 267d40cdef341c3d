Imports BELREDOR.ValvaTec
Imports BELREDOR.CALTANIA.DTO
Imports System.Net.Http
Imports System.Text
Imports System.Web.Http
Imports System.Web.Script.Serialization
Imports System.Xml.Linq

''' <summary>
''' Web API controller for chat rooms. Every action except GetChatRooms takes the company from the
''' request through APIActions.GetCompanyIDFromHttpRequest, so lookups, saves and deletes are scoped
''' to the caller's company. Most failures are returned as a response carrying a message rather than
''' thrown to the framework.
''' </summary>
<Reflection.Obfuscation(Feature:="renaming", Exclude:=True)>
Public Class ChatRoomsController
    Inherits System.Web.Http.ApiController


    ''' <summary>
    '''     Get Chat rooms
    ''' </summary>
    ''' <param name="companyId"></param>
    ''' <param name="pageIndex"></param>
    ''' <param name="pageSize"></param>
    ''' <param name="sortName"></param>
    ''' <param name="sortOrder"></param>
    ''' <returns></returns>
    <HttpGet>
    Public Function GetChatRooms(ByVal companyId As Long, ByVal pageIndex As Integer, ByVal pageSize As Integer, Optional ByVal sortName As String = "RoomName", Optional ByVal sortOrder As String = "asc") As PagingResult
        Try
            ' Only zero is replaced by a default: a zero page index becomes 1 and a zero page size
            ' becomes 15, while negative values pass through to GetChatRoomList unchanged.
            If pageIndex = 0 Then
                pageIndex = 1
            End If
            If pageSize = 0 Then
                pageSize = 15
            End If
            If String.IsNullOrEmpty(sortName) Then
                sortName = "RoomName"
            End If
            If String.IsNullOrEmpty(sortOrder) Then
                sortOrder = "asc"
            End If

            ' total starts at 0, and model.total reports whatever value it holds after the
            ' GetChatRoomList call.
            Dim total As Integer

            Dim result = gLS.GetChatRoomList(companyId, pageIndex, pageSize, sortName, sortOrder, total)

            Dim model As New PagingResult
            model.total = total
            model.rows = result
            Return model
        Catch ex As Exception
            ' Unlike the other actions, this one logs the exception through Func.AppendFile and
            ' returns Nothing instead of an error message.
            Func.AppendFile(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    '''     get single chat room
    ''' </summary>
    ''' <param name="id"></param>
    ''' <returns></returns>
    <HttpGet>
    Public Function GetChatroom(ByVal id As String) As HttpResponseMessage
        ' Both a missing room and an exception fill message, and either case returns a
        ' WebApiResponse carrying that text. The WebApiSingleListResponse with its row is sent
        ' only when message stays empty.
        Dim result As New WebApiSingleListResponse
        Dim message As String = String.Empty
        Try
            Dim companyID As Long = APIActions.GetCompanyIDFromHttpRequest(Me.Request)
            Dim row = gLS.GetExportChatRoom(companyID, id)
            If Not row Is Nothing Then
                result.row = row
            Else
                message = String.Format("{0} chatroom does not exists!", id)
            End If
        Catch ex As Exception
            message = ex.Message
        End Try

        If Not String.IsNullOrEmpty(message) Then
            Return WebAPIHelper.ResponseResult(New WebApiResponse() With {
                .message = message
            })
        Else
            Return WebAPIHelper.ResponseResult(result)
        End If
    End Function

    ''' <summary>
    ''' get all chat room
    ''' </summary>
    ''' <returns></returns>
    <HttpGet>
    Public Function GetAllChatrooms() As HttpResponseMessage
        Dim result As New WebApiListResponse
        Dim message As String = String.Empty
        Try
            Dim companyID As Long = APIActions.GetCompanyIDFromHttpRequest(Me.Request)
            Dim rows() = gLS.GetExportChatRoomList(companyID)
            ' When the list call gives Nothing, rows is left unset, but the success shape is still
            ' returned because message stays empty.
            If rows IsNot Nothing Then
                result.rows = rows
            End If

        Catch ex As Exception
            message = ex.Message
        End Try

        If Not String.IsNullOrEmpty(message) Then
            Return WebAPIHelper.ResponseResult(New WebApiResponse() With {
                .message = message
            })
        Else
            Return WebAPIHelper.ResponseResult(result)
        End If
    End Function

    <HttpGet>
    Public Function GetLogs(roomKey As String, fromDate As Date, toDate As Date) As HttpResponseMessage
        ' success tells the caller how to read logs: when it is True, logs holds the HTML log;
        ' when it is False, logs holds error text.
        Dim result As New WebApiLogResponse
        Dim message As String = String.Empty
        Try
            Dim companyID As Long = APIActions.GetCompanyIDFromHttpRequest(Me.Request)
            Dim room = gLS.GetChatRoomByRoomKey(roomKey)
            ' The room must exist and belong to the caller's company. A room with no CompanyID
            ' compares as 0, so it matches only when the request's company ID is also 0. On
            ' failure the method returns early with success False.
            If room Is Nothing OrElse room.CompanyID.GetValueOrDefault <> companyID Then
                result.success = False
                result.logs = String.Format("{0} chatroom does not exists!", roomKey)
                Return WebAPIHelper.ResponseResult(result)
            End If
            Dim uri As Uri = Request.RequestUri
            Dim accessToken = APIActions.GetHeaderValueFromHttpRequest(Request, "API-Key")
            Dim fileUri As String = String.Format("{0}://{1}/ntapi/file?accesstoken={2}", uri.Scheme, uri.Authority, accessToken)
            Dim log As New ViewLog
            log.AppendChatRoomLog(roomKey, fromDate, toDate, fileUri)
            result.success = True
            ' The format places the style block ({1}) before the log markup ({0}). The room_log
            ' wrapper is the class that most rules in GetChatoomLogStyle are scoped under.
            result.logs = String.Format("<style>{1}</style><div class='room_log'>{0}</div>", log.GetLogList(), GetChatoomLogStyle())
        Catch ex As Exception
            ' Any exception while building the log is reported with success False and the
            ' exception text in logs.
            result.success = False
            result.logs = ex.Message
        End Try

        Return WebAPIHelper.ResponseResult(result)
    End Function

    Private Function GetChatoomLogStyle() As String
        ' The CSS is held as a VB XML literal, so the text cannot contain a raw < or &. The
        ' emotion rules pick icons from one sprite image by negative margins, stepping 25px per
        ' column.
        Dim xCss As XElement = <css>
*, *:before, *:after {
box-sizing: border-box;
}
a {
text-decoration:none;
color: black;
}
a:link,a:visited,a:hover,a:active  {
color: black;
}
.room_log{
font-family: "Open Sans" ,Segoe UI,Calibri,Candara,Arial,sans-serif;
font-size: 13px;
font-weight: 400;
color: #333;
background-color: #fff;
}
.room_log p {
margin: 0px;
padding: 0px;
line-height: 20px;
}
.room_log #greybk {
background-color: #f7f7f7;
clear: both;
width: 100%;
float: left;
}
.room_log #whitebk {
background-color: #fcfcfc;
clear: both;
width: 100%;
float: left;
}
.room_log .nickname {
clear: both;
color: #A1A1A1;
float: left;
width: 70%;
}
.room_log .currentusernickname {
clear: both;
color: #319aff;
float: left;
width: 70%;
}
.room_log .msg_time, .room_log .msg_timeorange {
padding: 2px 0p 0px 5px;
clear: right;
float: right;
font-size: 12px;
color: #A1A1A1;
width: 30%;
text-align: right;
}
.room_log .msg_timeorange {
color: #f98c01;
}
.room_log .msg_body {
color: #000000;
float: left;
padding: 0px 0px 5px 5px;
width: 96%;
overflow:auto;
}
.room_log .msg_leftgc{
color: #A1A1A1;
font-size: 12px;
float: right;
font-weight: bold;
padding-bottom: 5px;
}
#whitebk.msg_leftgc, #greybk.msg_leftgc{
text-align:right;
}
.room_log .msg_signout {
color: #0072c6;
float: right;
font-weight: bold;
padding-bottom: 5px;
}
.room_log .unreadmsg {
float: right;
padding: 5px 6px 0px 0px;
width: 18px;
}
.room_log .datefont {
font-size: 17px;
font-weight: bold;
color: #686667;
text-align: center;
word-wrap: break-word;
}
.room_log .monthfont {
font-size: 12px;
font-weight: bold;
color: #686667;
text-align: left;
word-wrap: break-word;
}
.room_log .datebox {
width: 38px;
background-color: #e0e0e0;
text-align: center;
text-color: #686667;
word-wrap: break-word;
float: right;
}
.room_log .dashedline {
margin-top: 26px;
border-top: 1px dashed #d8d8d8;
background-color: #FFFFFF;
height: 1px;
width: 100%;
}
.room_log .highlighttext {
background-color: lime;
font-weight: bold;
text-color: white;
}
.room_log .logfromname {
padding-top: 4px;
vertical-align: middle;
color: #397dba;
clear: both;
display: box;
}
.room_log .logdateorange {
color: #ff9104;
font-size: 11px;
font-weight: italic;
float: left;
padding-top: 5px;
clear: both;
height: 25px;
width: 50%;
}
.room_log img.middle {
vertical-align: middle;
}
.room_log img.bottom {
vertical-align: bottom;
}
/*** Bullets ***/
.room_log .bullet {
float: left;
position: relative;
width: 5px;
height: 15px;
margin: 0px 0px 0px 15px;
overflow: hidden;
clear: both;
}
.room_log .bullet img {
vertical-align: middle;
position: absolute;
top: 60%;
left: 0px;
}
.room_log .bullet img.unread {
margin-left: -6px;
}
.room_log .bullet img.non-delivered {
}
.room_log .bullet img.read {
margin-left: -12px;
}
.room_log .sep {
padding: 0 0 0 0;
clear: both;
}
/*** End Bullets ***/
/*** Emotions ***/
.room_log .emotion {
width: 16px;
height: 16px;
overflow: hidden;
position: relative;
display: inline-block;
}
.room_log .emotion img {
position: absolute;
left: -5px;
top: -5px;
}
.room_log .e_whistle {
width: 17px;
height: 17px;
}
.room_log .e_brb {
width: 17px;
height: 17px;
}
.room_log .e_secret {
width: 19px;
height: 19px;
}
/*First Row*/
.room_log .emotion img.smile {
}
.room_log .emotion img.very_happy {
margin-left: -25px;
}
.room_log .emotion img.baring_teeth {
margin-left: -50px;
}
.room_log .emotion img.winking {
margin-left: -75px;
}
.room_log .emotion img.shocked {
margin-left: -100px;
}
.room_log .emotion img.omg {
margin-left: -125px;
}
.room_log .emotion img.tonque_out {
margin-left: -150px;
}
.room_log .emotion img.nerd {
margin-left: -175px;
}
/*Second Row*/
.room_log .emotion img.angry {
margin-top: -25px;
}
.room_log .emotion img.ashamed {
margin-left: -25px;
margin-top: -25px;
}
.room_log .emotion img.i_dont_know {
margin-left: -50px;
margin-top: -25px;
}
.room_log .emotion img.confused {
margin-left: -75px;
margin-top: -25px;
}
.room_log .emotion img.crying {
margin-left: -100px;
margin-top: -25px;
}
.room_log .emotion img.sad {
margin-left: -125px;
margin-top: -25px;
}
.room_log .emotion img.dont_tell_anyone {
margin-left: -150px;
margin-top: -25px;
}
.room_log .emotion img.bye {
margin-left: -175px;
margin-top: -25px;
}
/*Third Row*/
.room_log .emotion img.thinking {
margin-top: -51px;
}
.room_log .emotion img.sorry {
margin-left: -25px;
margin-top: -51px;
}
.room_log .emotion img.sleepy {
margin-left: -50px;
margin-top: -51px;
}
.room_log .emotion img.sick {
margin-left: -75px;
margin-top: -51px;
}
.room_log .emotion img.cool {
margin-left: -100px;
margin-top: -51px;
}
.room_log .emotion img.angel {
margin-left: -125px;
margin-top: -51px;
}
.room_log .emotion img.devil {
margin-left: -150px;
margin-top: -51px;
}
.room_log .emotion img.party {
margin-left: -175px;
margin-top: -51px;
}
/*Forth Row*/
.room_log .emotion img.whistle {
margin-top: -78px;
}
.room_log .emotion img.brb {
margin-left: -25px;
margin-top: -78px;
}
.room_log .emotion img.secret {
margin-left: -50px;
margin-top: -78px;
}
.room_log .emotion img.headache {
margin-left: -75px;
margin-top: -78px;
}
.room_log .emotion img.gift {
margin-left: -100px;
margin-top: -78px;
}
.room_log .emotion img.birthday_cake {
margin-left: -125px;
margin-top: -78px;
}
.room_log .emotion img.heart {
margin-left: -150px;
margin-top: -78px;
}
.room_log .emotion img.broken_heart {
margin-left: -175px;
margin-top: -78px;
}
/*Fifth Row*/
.room_log .emotion img.star {
margin-top: -106px;
}
.room_log .emotion img.clock {
margin-left: -25px;
margin-top: -103px;
}
.room_log .emotion img.coffee {
margin-left: -50px;
margin-top: -105px;
}
.room_log .emotion img.food {
margin-left: -75px;
margin-top: -105px;
}
.room_log .emotion img.money {
margin-left: -100px;
margin-top: -105px;
}
.room_log .emotion img.clapping_hands {
margin-left: -125px;
margin-top: -105px;
}
.room_log .emotion img.fingers_crossed {
margin-left: -150px;
margin-top: -105px;
}
.room_log .emotion img.snail {
margin-left: -175px;
margin-top: -105px;
}
/*Sixth Row*/
.room_log .emotion img.rose {
margin-top: -130px;
}
.room_log .emotion img.wilted_rose {
margin-left: -25px;
margin-top: -130px;
}
.room_log .emotion img.play {
margin-left: -50px;
margin-top: -130px;
}
.room_log .emotion img.idea {
margin-left: -75px;
margin-top: -130px;
}
.room_log .emotion img.beer {
margin-left: -100px;
margin-top: -130px;
}
.room_log .emotion img.phone {
margin-left: -125px;
margin-top: -130px;
}
.room_log .emotion img.thumbs_up {
margin-left: -150px;
margin-top: -130px;
}
.room_log .emotion img.thumbs_down {
margin-left: -175px;
margin-top: -130px;
}
/*** End Emotions ***/
#subject{
border:1px solid #A2E5FF;
background-color:#C7EDFC;
padding:5px 10px;
width:100%;
FONT-FAMILY: Segoe UI;
font-size:12px;
}
.notify_container{
float:left;
clear:both;
width:100%;
padding:10px 0px;
}
.notify{
float:left;
padding:5px 0px 5px 5px;
background-color:#C7EDFC;
color:Black;
width:100%;
}
.notify .nickname{
color:#000000;
}
#greybk.notify_container, #whitebk.notify_container{
padding-top:0px;            
}
.reply {
border-left:3px solid green;
padding-left:5px;
margin-top:2px;
margin-bottom:5px;
background-color:#f5f5f5;
float:left;
width:100%;
}
.reply_name {
color:green;
font-size: 14px;
}
.reply_message {
text-overflow: ellipsis;
width: 100%;
height:20px;
white-space: nowrap;
overflow: hidden;
text-overflow: ellipsis;
}
.reply_file {
float:left;
display:none;
height:40px;
vertical-align:middle; 
text-align:center;
position:absolute;
left: 10px;
top: 2px;
}
.reply_file img {
position: absolute;
margin: auto;
top: 0;
left: 0;
right: 0;
bottom: 0;
}
.reply_container{
float:left;
width:100%;
box-sizing: border-box;
}
.reply_container .msg_time {
font-size: 10px;
padding-right: 10px;
padding-top: 3px;
}
           </css>
        ' Value returns only the literal's text content, without the surrounding css element,
        ' ready to be placed inside the style tag.
        Return xCss.Value
    End Function

    ''' <summary>
    ''' add new chat room
    ''' </summary>
    ''' <param name="message"></param>
    ''' <returns></returns>
    <HttpPost>
    Public Function Add(message As HttpRequestMessage) As HttpResponseMessage
        Try
            ' The body is read from Request.Content and waited on synchronously through .Result.
            Dim bodyString As String = Request.Content.ReadAsStringAsync().Result
            Dim script As JavaScriptSerializer = New JavaScriptSerializer()
            Dim roomdata As ChatRoomArgs
            ' IsJSON chooses between JSON deserialization and converting a query-string style
            ' body, such as "roomname=x&roomusers=a|1", into ChatRoomArgs.
            If IsJSON(bodyString) Then
                roomdata = script.Deserialize(Of ChatRoomArgs)(bodyString)
            Else
                roomdata = WebAPIHelper.ConvertQueryStringToObject(Of ChatRoomArgs)(bodyString)
            End If
            ' A missing list or the default "-1" both mean no members for a new room. Update, by
            ' contrast, treats "-1" as keeping the current members.
            If roomdata.roomusers Is Nothing Then roomdata.roomusers = String.Empty
            If roomdata.roomusers = "-1" Then roomdata.roomusers = String.Empty
            Return Add(roomdata.roomname, roomdata.roomusers)
        Catch ex As Exception
            Return WebAPIHelper.ResponseResult(New WebApiResponse() With {
            .message = ex.Message
        })
        End Try
    End Function

    <HttpPost>
    Public Function Add(roomname As String, roomusers As String) As HttpResponseMessage
        Try
            Dim result As New WebApiResponse
            Dim chatRoom As New WebApiChatRoom

            ' Passes 0 as the room ID together with a fresh key from CreateRoomKey. Save's error
            ' text decides the response: empty gives WebApiSuccessResponse, and anything else is
            ' sent as the message.
            Dim res As WebApiSaveReposnse = Save(0, roomname, roomusers, CreateRoomKey())
            result.message = res.error
            If String.IsNullOrEmpty(result.message) Then
                Return WebAPIHelper.ResponseResult(New WebApiSuccessResponse())
            Else
                Return WebAPIHelper.ResponseResult(result)
            End If
        Catch ex As Exception
            Return WebAPIHelper.ResponseResult(New WebApiResponse() With {
                .message = ex.Message
            })
        End Try
    End Function

    ''' <summary>
    ''' update chat room
    ''' </summary>
    ''' <param name="id"></param>
    ''' <param name="message"></param>
    ''' <returns></returns>
    <HttpPut>
    Public Function Update(id As String, message As HttpRequestMessage) As HttpResponseMessage
        Try
            Dim bodyString As String = Request.Content.ReadAsStringAsync().Result

            Dim script As JavaScriptSerializer = New JavaScriptSerializer()
            Dim product As ChatRoomArgs
            If IsJSON(bodyString) Then
                ' With JavaScriptSerializer, a JSON body that lacks roomusers keeps the default
                ' "-1", so existing members are kept. An explicit null reaches Save as Nothing and
                ' produces an empty member list.
                product = script.Deserialize(Of ChatRoomArgs)(bodyString)
            Else
                product = WebAPIHelper.ConvertQueryStringToObject(Of ChatRoomArgs)(bodyString)
            End If
            Return Update(id, product.roomname, product.roomusers)
        Catch ex As Exception
            Return WebAPIHelper.ResponseResult(New WebApiResponse() With {
                .message = ex.Message
            })
        End Try

    End Function
    ''' <summary>
    ''' update chat room
    ''' </summary>
    ''' <param name="id"></param>
    ''' <param name="roomname"></param>
    ''' <param name="roomusers"></param>
    ''' <returns></returns>
    <HttpPut>
    Public Function Update(id As String, roomname As String, Optional roomusers As String = "-1") As HttpResponseMessage
        ' Looks up the room by company and the string id. The stored room supplies the numeric
        ' ChatRoomID and the RoomKey that Save keeps unchanged.
        Dim result As New WebApiResponse
        Dim chatRoom As New WebApiChatRoom
        Try
            Dim companyID As Long = APIActions.GetCompanyIDFromHttpRequest(Me.Request)

            Dim chatroomdb = gLS.GetChatRoom(companyID, id)
            If chatroomdb Is Nothing Then
                result.message = String.Format("{0} chatroom does not exists!", id)
                Return WebAPIHelper.ResponseResult(result)
            End If

            ' "-1" rebuilds the member list from the stored users in the same "login|flag" comma
            ' format that Save parses. Roles "A" and "O" map to flag 1 and any other role to 0, so
            ' ann (A) and bob (M) give "ann|1,bob|0".
            If roomusers = "-1" Then
                roomusers = String.Empty
                If chatroomdb.ChatRoomUserList IsNot Nothing Then
                    Dim sb As New StringBuilder
                    Dim roles() = New String() {"A", "O"}
                    For Each user As BELREDOR.CALTANIA.DTO.ChatRoomUser In chatroomdb.ChatRoomUserList
                        sb.AppendFormat("{0}|{1},", user.UserLoginName, IIf(roles.Contains(user.Role), 1, 0))
                    Next
                    ' Drops the trailing comma. A room whose user list is empty leaves roomusers
                    ' as an empty string, which Save turns into no members.
                    If sb.Length > 1 Then
                        sb.Remove(sb.Length - 1, 1)
                        roomusers = sb.ToString()
                    End If
                End If
            End If

            Dim saveResult = Save(chatroomdb.ChatRoomID, roomname, roomusers, chatroomdb.RoomKey)
            result.message = saveResult.error
        Catch ex As Exception
            result.message = ex.Message
        End Try
        ' Both a missing room and a failed save reach this point with text in message. Only an
        ' empty message yields WebApiSuccessResponse.
        If String.IsNullOrEmpty(result.message) Then
            Return WebAPIHelper.ResponseResult(New WebApiSuccessResponse())
        Else
            Return WebAPIHelper.ResponseResult(result)
        End If
    End Function

    ''' <summary>
    ''' Converts "login|flag" entries into the "userId;isAdmin|..." string stored in
    ''' WebApiChatRoom.UserIDs. Logins are matched case-insensitively against the company's user
    ''' list. For example, "Ann|1,zed" with Ann as ID 7 and zed unknown gives "7;True".
    ''' </summary>
    Private Function Save(chatroomid As Long, chatroomname As String, chatroomusers As String, roomkey As String) As WebApiSaveReposnse
        Dim result As New WebApiSaveReposnse()
        Dim chatRoom As New WebApiChatRoom
        Try
            Dim companyID As Long = APIActions.GetCompanyIDFromHttpRequest(Me.Request)

            Dim userids As String() = New String() {}
            Dim users = gLS.GetUserList(companyID)
            Dim userList() = New String() {}
            Dim sbRoomUsers As New StringBuilder
            ' RemoveEmptyEntries skips empty items, so "a,,b" yields two entries, and a null or
            ' empty list yields none.
            If Not String.IsNullOrEmpty(chatroomusers) Then userList = chatroomusers.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            Dim ul As String()
            Dim id As Long
            Dim isAdmin As Boolean
            For Each userEntry In userList
                ul = userEntry.Split("|"c)
                Dim name = ul(0)

                ' FirstOrDefault gives 0 when no login matches, so unknown names fail the id > 0
                ' test and are silently left out. A repeated login is added once per occurrence.
                id = users.Where(Function(x) x.LoginName.ToLower() = name.ToLower()).Select(Function(u) u.UserID).FirstOrDefault()
                If id > 0 Then
                    ' isAdmin is declared outside the loop, so it is reset for each entry. Only a
                    ' second part exactly equal to "1" marks an admin, and AppendFormat writes the
                    ' Boolean as True or False.
                    isAdmin = False
                    If ul.Length > 1 Then
                        isAdmin = ul(1).Equals("1")
                    End If
                    sbRoomUsers.AppendFormat("{0};{1}|", id, isAdmin)
                End If
            Next

            ' Removes the trailing "|". When no login matched, the string stays empty and the room
            ' is saved without members.
            If sbRoomUsers.Length > 1 Then
                sbRoomUsers.Remove(sbRoomUsers.Length - 1, 1)
            End If
            chatRoom.ChatRoomID = chatroomid
            chatRoom.CompanyID = companyID
            chatRoom.RoomName = chatroomname
            chatRoom.RoomKey = roomkey
            chatRoom.UserIDs = sbRoomUsers.ToString()
            ' The result of APIActions.SaveChatRoom is returned as is. Only an exception raised in
            ' this method is turned into the error text on the local result.
            Return APIActions.SaveChatRoom(chatRoom)
        Catch ex As Exception
            result.error = ex.Message
        End Try

        Return result
    End Function

    ''' <summary>
    ''' delete chat room
    ''' </summary>
    ''' <param name="id"></param>
    ''' <returns></returns>
    <HttpDelete>
    Public Function Delete(id As String) As HttpResponseMessage
        Dim result As New WebApiResponse
        Try
            Dim companyID As Long = APIActions.GetCompanyIDFromHttpRequest(Me.Request)

            ' The room is found by company and string id, and the delete call then uses its
            ' numeric ChatRoomID. The error text from DeleteChatRoom becomes the response message.
            Dim chatroomdb = gLS.GetChatRoom(companyID, id)
            If chatroomdb IsNot Nothing Then
                Dim res = APIActions.DeleteChatRoom(companyID, chatroomdb.ChatRoomID)
                result.message = res.error
            Else
                result.message = String.Format("{0} chatroom does not exists!", id)
            End If
        Catch ex As Exception
            result.message = ex.Message
        End Try
        If String.IsNullOrEmpty(result.message) Then
            Return WebAPIHelper.ResponseResult(New WebApiSuccessResponse())
        Else
            Return WebAPIHelper.ResponseResult(result)
        End If
    End Function

    Private Function CreateRoomKey() As String
        ' Produces a 14-digit local timestamp (yyyyMMddHHmmss, invariant culture), then 32 hex
        ' digits of a new GUID with no dashes, then "@conference.com", for a key of 61 characters.
        Return String.Format("{0}{1}@conference.com", Now.ToString("yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture), Guid.NewGuid().ToString("N"))
    End Function

End Class

''' <summary>
''' The lowercase property names are the JSON or query-string keys read by Add and Update. roomusers
''' defaults to "-1" so that an omitted value can be told apart from an empty one.
''' </summary>
Public Class ChatRoomArgs
    Public Property roomname As String
    Public Property roomusers As String = "-1"
End Class
