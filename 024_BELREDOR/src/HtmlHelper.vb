Imports System.Drawing
Imports System.IO
Imports Newtonsoft.Json

''' <summary>
''' The pieces of the chat-log HTML that ViewLog writes (a standalone page, so images are embedded as data URIs).
''' </summary>
Friend Class HtmlHelper

    ''' <summary>An img tag holding the image (PNG) as a data URI.</summary>
    Public Shared Function EmbedImageToHtmlImage(img As Image, fileName As String, title As String, align As String, width As Integer, height As Integer) As String
        If img Is Nothing Then Return String.Empty
        Using ms As New MemoryStream()
            img.Save(ms, Imaging.ImageFormat.Png)
            Dim tag = String.Format("<img src=""data:image/png;base64,{0}"" alt=""{1}"" title=""{2}""", Convert.ToBase64String(ms.ToArray()), fileName, title)
            If Not String.IsNullOrEmpty(align) Then tag &= String.Format(" align=""{0}""", align)
            If width > 0 Then tag &= String.Format(" width=""{0}""", width)
            If height > 0 Then tag &= String.Format(" height=""{0}""", height)
            Return tag & " />"
        End Using
    End Function

    ''' <summary>The same for an image file (empty when the file can't be read).</summary>
    Public Shared Function EmbedImageToHtmlImage(imagePath As String, title As String, align As String, width As Integer, height As Integer) As String
        If Not File.Exists(imagePath) Then Return String.Empty
        Using img = Image.FromFile(imagePath)
            Return EmbedImageToHtmlImage(img, Path.GetFileName(imagePath), title, align, width, height)
        End Using
    End Function

    ''' <summary>The small round mark before a message: green once read, grey otherwise.</summary>
    Public Shared Function GetBulletImage(title As String, status As String) As String
        Return String.Format("<span class=""bullet"" title=""{0}"" style=""display:inline-block;width:8px;height:8px;border-radius:4px;background:{1}""></span>",
                             title, If(status = "read", "#4CAF50", "#BDBDBD"))
    End Function

    ''' <summary>The user's photo (gPROFILEPATH\Photos\companyID\photoKey.jpg) as an img tag; a blank circle when there is none.</summary>
    Public Shared Function GetUserImage(photoKey As String, companyID As Long, align As String) As String
        Dim photo = Path.Combine(gPROFILEPATH, "Photos", CStr(companyID), photoKey & ".jpg")
        If Not String.IsNullOrEmpty(photoKey) AndAlso File.Exists(photo) Then
            Using img = Image.FromFile(photo)
                Return EmbedImageToHtmlImage(img, Path.GetFileName(photo), String.Empty, align, 24, 24)
            End Using
        End If
        Return String.Format("<span style=""display:inline-block;width:24px;height:24px;border-radius:12px;background:#E0E0E0;vertical-align:{0}""></span>", align)
    End Function

    ''' <summary>
    ''' A reply's quoted messages as HTML. msg is the reply's JSON (JsonMessage: its own text and the quoted
    ''' UsersMessages), read into jsonMsg; a plain text gives no quote and leaves jsonMsg Nothing.
    ''' </summary>
    Public Shared Function GetReplyMessage(ByRef jsonMsg As JsonMessage, msg As String, level As Integer, parentKey As String, replyMessageID As String, color As String) As String
        jsonMsg = Nothing
        Try
            jsonMsg = JsonConvert.DeserializeObject(Of JsonMessage)(msg)
        Catch ex As JsonException
            Return String.Empty
        End Try
        If jsonMsg Is Nothing OrElse jsonMsg.UsersMessages Is Nothing Then Return String.Empty
        Dim sb As New System.Text.StringBuilder
        For Each q In jsonMsg.UsersMessages
            sb.AppendFormat("<div class=""replymessage {0}"" id=""{1}""><b>{2}</b> <span class=""replydate"">{3}</span><br>{4}</div>",
                            color, Net.WebUtility.HtmlEncode(replyMessageID), Net.WebUtility.HtmlEncode(q.Displayname), Net.WebUtility.HtmlEncode(q.Date), Net.WebUtility.HtmlEncode(q.Message))
        Next
        Return sb.ToString()
    End Function
End Class
