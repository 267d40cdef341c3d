' Shared helpers and global state for the desk client. Connection settings, upload paths, the
' selected ticket tab and the search filter live in module-level fields that callers read and
' change. Objects are serialized to JSON with MSG_SEP appended and read back with the
' ToClassObject overloads. Small string parsers split keys, resources and host strings, and GetVal
' and SetVal read and write late-bound keyed objects. Operator photos go from GetUserPhoto or
' GetUserPhotoImageTag into GetUserPhotoLocalPath, which downloads and caches images under
' DESK_TEMP_PROFILE_PATH and falls back to generated letter images.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Newtonsoft.Json
Imports BELREDOR.Common
Module ModCommon
    Public Const SERVER_BUFFER_SEND_SIZE As Integer = 1024
    Public Const SERVER_BUFFER_REC_SIZE As Integer = 1024
    Public DCLIENT As DeskClient
    Public WEB_SERVER_URL As String
    Public APP_TOKEN As String
    Public IS_ENABLED_INTERNAL_TICKETING_SYSTEM As Boolean
    Public APP_TEMP_PATH As String
    Public DESK_TEMP_PROFILE_PATH As String
    Public DESK_TEMP_FILE_PATH As String
    Public SERVER_HTTP_PORT As Integer = 8234
    Public EMAIL_FILE_UPLOAD_URL As String = "/upload/replyattachment/"
    Public CHAT_FILE_UPLOAD_URL As String = "/upload/ticketattachment/"
    Public CANNED_RESPONSE_FILE_URL As String = "/cannedTicket/attachment/"

    Public TRACE As Boolean = False
    Public REPLY_SOURCE As String = "E"
    Public OM_LANGUAGE As String = "English"
    ''' <summary>
    ''' Current selected tab, default is "O" - Open
    ''' </summary>
    Public CURRENT_SELECTED_TAB As String = "O"

    ''' <summary>
    ''' Current selected tab's tickets count record
    ''' </summary>
    Public CURRENT_SELECTED_TAB_COUNT As Integer = 0

    ''' <summary>
    ''' Department the cached tickets were asked for (its menu item's Tag), empty for All
    ''' </summary>
    Public CURRENT_SELECTED_DEPARTMENT As String = String.Empty

    ''' <summary>
    '''  Text separator
    ''' </summary>
    Public TEXT_SEPARATOR As String = ">D>"
    ''' <summary>
    ''' ToJsonByte appends this to every JSON payload, so it marks where one serialized message ends
    ''' in a byte stream.
    ''' </summary>
    Public MSG_SEP As String = ";EOL;"

    ''' <summary>
    ''' Have Search Field
    ''' </summary>
    Public SEARCH_FIELD As Boolean = False

    ''' <summary>
    ''' search Field Type
    ''' </summary>
    Public SEARCH_FIELD_TYPE As String = ""

    ''' <summary>
    ''' search Field Value
    ''' </summary>
    Public SEARCH_FIELD_VAL As String = ""

    ''' <summary>
    ''' Edit ticket subject value
    ''' </summary>
    Public EDIT_SUBJECT As String = ""

    Public MINTABWIDTH As Integer = 120
    Public NEW_DESK_KEY As String = "NEWDESK"

    ''' <summary>
    ''' Passes text through the plugin host's English conversion when a plugin host is set. With no
    ''' host, the text comes back unchanged, and exceptions are logged rather than thrown.
    ''' </summary>
    Public Function ChangeEnglishText(ByVal str As String) As String
        Try
            If PLUGIN_HOST IsNot Nothing Then
                Return PLUGIN_HOST.ConvertEnglishTextLanguage(str)
            Else
                Return str
            End If
        Catch ex As Exception
            LogData("ChangeLanguageForText", ex)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same pattern as ChangeEnglishText but uses the host's general conversion. Both
    ''' log under the same tag.
    ''' </summary>
    Public Function ChangeLanguageForText(ByVal str As String) As String
        Try
            If PLUGIN_HOST Is Nothing Then Return str
            Return PLUGIN_HOST.ConvertTextLanguage(str)
        Catch ex As Exception
            LogData("ChangeLanguageForText", ex)
        End Try
    End Function

    ''' <summary>
    ''' Serializes obj to JSON and adds MSG_SEP before converting to bytes. With the default
    ''' separator, an object with A = 1 becomes the bytes of {"A":1};EOL;.
    ''' </summary>
    Public Function ToJsonByte(Of T)(ByVal obj As T) As Byte()
        Dim str = JsonConvert.SerializeObject(obj)
        Return StringToBytes($"{str}{MSG_SEP}")
    End Function

    ''' <summary>
    ''' Turns the bytes back into text with BytesToString and deserializes that text as T.
    ''' </summary>
    Public Function ToClassObject(Of T)(ByVal b As Byte()) As T
        Return JsonConvert.DeserializeObject(Of T)(BytesToString(b))
    End Function

    Public Function ToClassObject(Of T)(ByVal s As String) As T
        Return JsonConvert.DeserializeObject(Of T)(s)
    End Function

    ''' <summary>
    ''' Keeps the part before the first slash, so "abc/desk" gives "abc". Text without a slash comes
    ''' back whole, and null or empty input gives an empty string.
    ''' </summary>
    Public Function ToBareKey(s As String) As String
        If String.IsNullOrEmpty(s) = True Then
            Return ""
        End If

        Return s.Split("/"c)(0)
    End Function

    ''' <summary>
    ''' Returns the second slash-separated part, so "abc/desk" gives "desk" and "a/b/c" gives "b".
    ''' Text with no slash gives an empty string.
    ''' </summary>
    Public Function ToResource(s As String) As String
        If String.IsNullOrEmpty(s) = True Then
            Return ""
        End If

        Dim strs As String() = s.Split("/"c)
        If strs.Length > 1 Then
            Return strs(1)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Removes every occurrence of userID and every underscore from s. For example, "42_7" with
    ''' userID "42" gives "7".
    ''' </summary>
    Public Function ToUserID(s As String, userID As String) As String
        If String.IsNullOrEmpty(s) = True Then
            Return ""
        End If

        Return s.Replace(userID, "").Replace("_", "")
    End Function

    Public Function FromColor(ByVal c As Color) As String
        Return BELREDOR.Common.Modcommon.FromColor(c)
    End Function

    ''' <summary>
    ''' Keeps the text before the first colon of a host:port string. Text without a colon is
    ''' returned whole.
    ''' </summary>
    Public Function ServerIP(s As String) As String
        If String.IsNullOrEmpty(s) = True Then
            Return ""
        End If

        Return s.Split(":"c)(0)
    End Function

    ''' <summary>
    ''' Collapses status codes into two groups: C, T and S become C, and everything else, including
    ''' Nothing, becomes O.
    ''' </summary>
    Public Function ToContactTicketType(ByVal status As String) As String
        Select Case status
            Case "C", "T", "S"
                status = "C"
            Case Else
                status = "O"
        End Select
        Return status
    End Function

    ''' <summary>
    ''' Uses an empty string as the default when the item or its value is missing.
    ''' </summary>
    Public Function GetVal(ByVal s As Object, ByVal k As String) As Object
        Return GetVal(s, k, "")
    End Function

    ''' <summary>
    ''' s is late-bound, and indexing it by k must give Nothing or an item with a value member. A
    ''' missing item returns d and leaves s alone. An item whose value is Nothing gets d written
    ''' into it, so the default sticks for later reads.
    ''' </summary>
    Public Function GetVal(ByVal s As Object, ByVal k As String, ByVal d As Object) As Object
        If s Is Nothing OrElse s(k) Is Nothing Then
            Return d
        End If


        If s(k).value Is Nothing Then
            s(k).value = d
        End If

        Return s(k).value
    End Function

    ''' <summary>
    ''' Returns the keyed item itself rather than its value, or Nothing when s or the item is
    ''' missing.
    ''' </summary>
    Public Function GetVals(ByVal s As Object, ByVal k As String) As Object
        If s Is Nothing OrElse s(k) Is Nothing Then
            Return Nothing
        End If

        Return s(k)
    End Function

    ''' <summary>
    ''' Writes only into an item that already exists; a missing key is ignored and never created.
    ''' </summary>
    Public Sub SetVal(ByVal s As Object, ByVal k As String, ByVal d As Object)
        If s Is Nothing OrElse s(k) Is Nothing Then Exit Sub
        s(k).value = d
    End Sub

    ''' <summary>
    ''' Any value IsDate accepts is converted. Nothing or unparseable input gives 1 January 1900 as
    ''' the fallback.
    ''' </summary>
    Public Function ConvertDate(val As Object) As Date
        Try
            If val IsNot Nothing AndAlso IsDate(val) = True Then
                Return CDate(val)
            Else
                Return New Date(1900, 1, 1)
            End If
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Converts through the shared ISO_8601Date helper. The String overload further down returns a
    ''' Date instead of text.
    ''' </summary>
    Public Function UTCFormatDate(dt As Date) As String
        Return BELREDOR.Packet.util.Time.ISO_8601Date(dt)
    End Function

    ''' <summary>
    ''' Empty content falls back to the argumentless IsRTL check. Otherwise isFullRTL picks between
    ''' the full-text check and the ordinary per-content check. The result starts as RightToLeft.No,
    ''' which is also what is returned after an exception is logged.
    ''' </summary>
    Public Function CheckRTL(content As String, Optional isFullRTL As Boolean = False) As RightToLeft
        CheckRTL = RightToLeft.No
        Try
            Dim hasRTL As Boolean
            If String.IsNullOrEmpty(content) = True Then
                hasRTL = IsRTL()
            ElseIf isFullRTL = True Then
                hasRTL = BELREDOR.Common.Modcommon.IsFullRTL(content)
            Else
                hasRTL = IsRTL(content)
            End If

            If hasRTL = True Then
                Return RightToLeft.Yes
            Else
                Return RightToLeft.No
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Enum FrmType
        Login
        List
    End Enum

    Public Enum ServerDeskMoreDetatils
        IsAppearOffline
        WebPort
        WebServerURL
        EmailFileUploadURL
        ChatFileUploadURL
        CannedResponseFileUrl
        AppToken
        InternalTicketingSystem
    End Enum

    Public Function UTCFormatDate(dt As String) As Date
        Return BELREDOR.Packet.util.Time.ISO_8601Date(dt)
    End Function

    ' Draws a rounded rectangle
    Public Function RoundedRectangle(r As Rectangle, radius As Integer) As GraphicsPath
        ' Create a new GraphicsPath object
        Dim graphPath As New GraphicsPath()

        ' double the radius
        Dim radiusTimes2 As Integer = radius * 2

        'Add lines and arcs to form the rounded rectangle. 
        graphPath.AddLine(r.Left + radiusTimes2, r.Top, r.Right - radiusTimes2, r.Top)
        ' Each corner arc sits in a square whose side is twice the radius, and the path joins each
        ' segment to the next with a straight line. For r at 0,0 sized 100x50 with radius 5, the
        ' top line runs from x 10 to 90, and the top-right arc lies in the box 90,0 to 100,10,
        ' sweeping from -90 to 0 degrees.
        graphPath.AddArc(Rectangle.FromLTRB(r.Right - radiusTimes2, r.Top, r.Right, r.Top + radiusTimes2), -90, 90)
        graphPath.AddLine(r.Right, r.Top + radiusTimes2, r.Right, r.Bottom - radiusTimes2)
        graphPath.AddArc(Rectangle.FromLTRB(r.Right - radiusTimes2, r.Bottom - radiusTimes2, r.Right, r.Bottom), 0, 90)
        graphPath.AddLine(r.Right - radiusTimes2, r.Bottom, r.Left + radiusTimes2, r.Bottom)
        graphPath.AddArc(Rectangle.FromLTRB(r.Left, r.Bottom - radiusTimes2, r.Left + radiusTimes2, r.Bottom), 90, 90)
        graphPath.AddLine(r.Left, r.Bottom - radiusTimes2, r.Left, r.Top + radiusTimes2)
        graphPath.AddArc(Rectangle.FromLTRB(r.Left, r.Top, r.Left + radiusTimes2, r.Top + radiusTimes2), 180, 90)

        ' close the figure
        graphPath.CloseFigure()

        ' return the graphics path
        Return graphPath
    End Function

    ''' <summary>
    ''' One shared generator; GetUniqueID locks on it because Random is not thread-safe.
    ''' </summary>
    Private ReadOnly UniqueIdGen As New Random()

    ''' <summary>
    ''' Returns a random non-negative Int32 as text.
    ''' </summary>
    Public Function GetUniqueID() As String
        SyncLock UniqueIdGen
            Return UniqueIdGen.Next().ToString()
        End SyncLock
    End Function

    ''' <summary>
    ''' Switches to anti-aliasing only for the fill and then restores the caller's smoothing mode. A
    ''' Nothing Graphics returns without drawing.
    ''' </summary>
    Public Sub FillRoundedRectangle(graphics As Graphics, rectangle As Rectangle, brush As Brush, radius As Integer)
        Try
            If (graphics Is Nothing) Then
                Return
            End If

            ' preserve the original smoothing mode
            Dim smoothingMode As SmoothingMode = graphics.SmoothingMode

            ' Anti alias
            graphics.SmoothingMode = SmoothingMode.AntiAlias
            ' Using disposes the temporary path once it has been filled.
            Using path As GraphicsPath = RoundedRectangle(rectangle, radius)

                ' fill
                graphics.FillPath(brush, path)
            End Using
            ' Change back the smoothing mode
            graphics.SmoothingMode = smoothingMode
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Tab codes checked against CURRENT_SELECTED_TAB by these functions: O open, P progress, H
    ''' pending, T trash, S spam, C closed, M mentions.
    ''' </summary>
    Public Function IsOpenTabSelected() As Boolean
        Return CURRENT_SELECTED_TAB.Equals("O")
    End Function

    Public Function IsProgressTabSelected() As Boolean
        Return CURRENT_SELECTED_TAB.Equals("P")
    End Function

    Public Function IsPendingTabSelected() As Boolean
        Return CURRENT_SELECTED_TAB.Equals("H")
    End Function

    Public Function IsTrashTabSelected() As Boolean
        Return CURRENT_SELECTED_TAB.Equals("T")
    End Function

    Public Function IsSpamTabSelected() As Boolean
        Return CURRENT_SELECTED_TAB.Equals("S")
    End Function

    Public Function IsClosedTabSelected() As Boolean
        Return CURRENT_SELECTED_TAB.Equals("C")
    End Function

    Public Function IsMentionsTabSelected() As Boolean
        Return CURRENT_SELECTED_TAB.Equals("M")
    End Function

    ''' <summary>
    ''' Prefers the cached small photo on disk. Otherwise it draws a letter image from the first
    ''' non-empty of the given name, the operator's UserName, the client's DisplayName and finally
    ''' its Username.
    ''' </summary>
    Public Function GetUserPhoto(operatorID As String, name As String) As Image
        Try

            ' The lookup may give Nothing, and GetUserPhotoLocalPath then returns an empty path,
            ' so the letter-image branch runs.
            Dim dOperator As DeskOperator = OperatorCollections.GetOperator(operatorID)
            Dim pic As String = GetUserPhotoLocalPath(dOperator, True)
            If IO.File.Exists(pic) Then
                Return BELREDOR.Common.Modcommon.ImageFromFile(pic, False, False)
            Else
                Dim n As String = name
                If String.IsNullOrEmpty(n) AndAlso dOperator IsNot Nothing Then
                    n = dOperator.UserName
                End If
                If String.IsNullOrEmpty(n) Then
                    n = DCLIENT.DisplayName
                End If
                If String.IsNullOrEmpty(n) Then
                    n = DCLIENT.Username
                End If
                Return LetterImage.CreateLetterImage(n)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Resolves a photo file under DESK_TEMP_PROFILE_PATH, downloading it from WEB_SERVER_URL plus
    ''' the client's ProfilePath on first use. When needSmallSize is set, it also makes a 20x20 copy
    ''' with an S_ prefix. Without a photo file, it returns the letter-image path for the operator's
    ''' UserName and creates that image if needed.
    ''' </summary>
    Public Function GetUserPhotoLocalPath(dOperator As DeskOperator, Optional needSmallSize As Boolean = True) As String
        Try
            If dOperator Is Nothing Then
                Return String.Empty
            End If
            Dim url As String = $"{WEB_SERVER_URL}{DCLIENT.ProfilePath}{dOperator.Photo}"
            Dim pic As String = IO.Path.Combine(DESK_TEMP_PROFILE_PATH, dOperator.Photo)

            Dim smallPic As String = IO.Path.Combine(DESK_TEMP_PROFILE_PATH, $"S_{dOperator.Photo}")
            ' A photo name whose full or S_ path resolves outside the profile folder, for example
            ' by climbing out with .. segments, is cleared, so nothing is downloaded or written
            ' there.
            If String.IsNullOrEmpty(dOperator.Photo) = False AndAlso
                (IsInsideFolder(DESK_TEMP_PROFILE_PATH, pic) = False OrElse IsInsideFolder(DESK_TEMP_PROFILE_PATH, smallPic) = False) Then
                dOperator.Photo = String.Empty
                pic = String.Empty
            End If
            If String.IsNullOrEmpty(dOperator.Photo) = False Then
                If IO.File.Exists(pic) = False Then
                    Try
                        BELREDOR.Common.Modcommon.SetSecurityProtocol()
                        Using web As New Net.WebClient
                            web.DownloadFile(url, pic)
                        End Using
                    Catch ex As Exception
                        ' A failed download clears Photo on this operator object, so later calls
                        ' with the same object skip the download.
                        dOperator.Photo = String.Empty
                    End Try
                End If
                If needSmallSize = True Then
                    ' The small copy is built once from the full image and reused while it exists.
                    If IO.File.Exists(pic) AndAlso IO.File.Exists(smallPic) = False Then
                        ImageHelper.Resize(pic, 20, 20, smallPic, False)
                    End If
                    If IO.File.Exists(smallPic) Then
                        pic = smallPic
                    End If
                End If
            End If
            ' Reached when there is no photo name, the download failed, or the file is absent; pic
            ' may be empty here.
            If IO.File.Exists(pic) = False Then
                pic = CStr(LetterImage.GetLetterPath(dOperator.UserName))
                If IO.File.Exists(pic) = False Then
                    LetterImage.CreateLetterImage(dOperator.UserName)
                End If
            End If
            Return pic
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The trailing separator stops sibling folders from matching. With root ending in profile, a
    ''' path inside profile2 fails because it does not start with profile plus the separator. An
    ''' empty base folder means the current directory, and case is ignored.
    ''' </summary>
    Private Function IsInsideFolder(baseFolder As String, path As String) As Boolean
        Dim root As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(baseFolder), ".", baseFolder))
        If root.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) = False Then
            root &= IO.Path.DirectorySeparatorChar
        End If
        Return IO.Path.GetFullPath(path).StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Uses the full-size photo path, not the S_ copy, as the img source. Clicking the image calls
    ''' the page's showackusers with "assignee" and 0.
    ''' </summary>
    Public Function GetUserPhotoImageTag(dOperator As DeskOperator) As String
        Try
            Dim pic = GetUserPhotoLocalPath(dOperator, False)
            Return $"<img draggable='false' src=""{pic}"" class='user-profile' onclick='javascript: showackusers(""assignee"", 0);' />"
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
End Module
