' Uploads a local file to a web address as a one-part multipart/form-data POST and returns the
' server's reply. GetURLToken reads the whole file into memory and wraps it in an UploadFileArg
' under the form field "flAttach". It then passes it to UploadFiles, which writes the boundary,
' part headers, file bytes and closing boundary, sends the access token as a header, and collects
' the response bytes. Both methods log caught exceptions instead of rethrowing them, so
' UploadFiles returns Nothing when it fails.
Imports System.IO
Imports System.Net
Imports System.Text
Imports BELREDOR.Common

Public Class FileUploadManager
    Public Shared Function GetURLToken(accessToken As String, url As String, filename As String) As String
        Dim output As String
        Try
            ' Turning off Expect: 100-continue makes the request send its body at once instead of
            ' first waiting for the server's interim reply.
            System.Net.ServicePointManager.Expect100Continue = False
            Dim nStreamReq As New MemoryStream()

            Using nFileStream As New FileStream(filename, FileMode.Open, FileAccess.Read)
                ' VB array bounds are inclusive, so Length - 1 gives a buffer of exactly the
                ' file's size.
                Dim bytesBuffer(nFileStream.Length - 1) As Byte
                nFileStream.Read(bytesBuffer, 0, nFileStream.Length)
                nStreamReq.Write(bytesBuffer, 0, nFileStream.Length)
                ' Rewinding is required because UploadFiles copies from the current position;
                ' without it no file bytes would be sent.
                nStreamReq.Position = 0
            End Using

            Dim nFile = New UploadFileArg With {.Name = "flAttach",
                                                .Filename = System.IO.Path.GetFileName(filename),
                                                .ContentType = "image/jpeg",
                                                .Stream = nStreamReq}
            output = BytesToString(UploadFiles(accessToken, url, nFile))
        Catch ex As Exception
            LogData(ex)
        End Try
        Return output
    End Function


    Private Shared Sub CertificateCallback()
        ServicePointManager.ServerCertificateValidationCallback =
            Function(sender As Object, certificate As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, errors As System.Net.Security.SslPolicyErrors)
                Return errors = System.Net.Security.SslPolicyErrors.None
            End Function
    End Sub
    Public Shared Function UploadFiles(accessToken As String, address As String, uFile As UploadFileArg) As Byte()
        Dim data() As Byte
        Try
            Common.Modcommon.SetSecurityProtocol()
            Dim wr As WebRequest = WebRequest.Create(address)
            wr.Method = "POST"
            ' The current tick count in hex gives a marker that is unlikely to occur inside the
            ' file bytes.
            Dim boundary As String = "---------------------------" & DateTime.Now.Ticks.ToString("x", System.Globalization.NumberFormatInfo.InvariantInfo)
            wr.ContentType = "multipart/form-data; boundary=" & boundary
            wr.Headers.Add("accesstoken", accessToken)
            ' Delimiter lines in the body need two extra leading dashes, while the Content-Type
            ' header above carries the bare boundary.
            boundary = "--" & boundary
            Using rs As Stream = wr.GetRequestStream()

                Dim buffer() As Byte = Encoding.UTF8.GetBytes(boundary & Environment.NewLine)
                rs.Write(buffer, 0, buffer.Length)
                buffer = Encoding.UTF8.GetBytes(String.Format("Content-Disposition: form-data; name=""{0}""; filename=""{1}""{2}", uFile.Name, uFile.Filename, Environment.NewLine))
                rs.Write(buffer, 0, buffer.Length)
                ' Repeating {1} ends the line and adds the blank line that separates part headers
                ' from the file content.
                buffer = Encoding.UTF8.GetBytes(String.Format("Content-Type: {0}{1}{1}", uFile.ContentType, Environment.NewLine))
                rs.Write(buffer, 0, buffer.Length)
                uFile.Stream.CopyTo(rs)
                buffer = Encoding.UTF8.GetBytes(Environment.NewLine)
                rs.Write(buffer, 0, buffer.Length)

                ' The closing delimiter is the boundary followed by "--", which ends the multipart
                ' body.
                Dim trailer As Byte() = Encoding.ASCII.GetBytes(boundary & "--")
                rs.Write(trailer, 0, trailer.Length)
            End Using
            ' The request stream must already be closed by the Using block above, or the body is
            ' not complete when the response is requested.
            Using wresp As WebResponse = wr.GetResponse()
                Using stream2 As Stream = wresp.GetResponseStream()
                    Using reader2 As New MemoryStream()
                        stream2.CopyTo(reader2)
                        data = reader2.ToArray()
                    End Using
                End Using
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
        Return data
    End Function
End Class

Public Class UploadFileArg

    Public Sub New()
        ' This is only a default; GetURLToken sets its own content type.
        Me.ContentType = "application/octet-stream"
    End Sub
    Public Property Name As String
    Public Property Filename As String
    Public Property ContentType As String
    Public Property Stream As Stream

End Class
