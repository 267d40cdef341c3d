' Builds and sends a chat-type message that asks a contact to download a named file, and rewrites
' a semicolon-separated file list so its entries use the stored names of files received for a
' message. The send routine adds optional attributes only when their values differ from the
' defaults. The conversion routine takes the file records held for a message id and puts each
' record's new name in place of the matching list entry. Both routines log any exception instead
' of raising it.
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.File
Imports System.IO
Imports BELREDOR.User
Imports BELREDOR.Packet
Imports BELREDOR.Plugin
Imports BELREDOR.OMDB
Imports BELREDOR.Common.Func

Public Class MailActions

    Public Shared Sub SendDownloadFileRequest(ByVal messageID As String, ByVal fileName As String, _
                                       ByVal fromJID As Packet.Jid, ByVal mailType As String, ByVal folderName As String, _
                                       Optional ByVal receiveddate As Date = #1/1/1900#, _
                                       Optional ByVal remoteServerID As Long = 0, Optional ByVal fromName As String = "")

        Try

            Dim mObj As New client.Message
            mObj.Type = Packet.protocol.client.MessageType.chat
            mObj.Id = messageID
            mObj.To = fromJID
            mObj.SetAttribute("mt", Common.Commands.MESSAGE_TYPE.OTHER_MESSAGE)
            mObj.SetAttribute("cmd", Common.Commands.CAD.CAD_DOWNLOADFILE)
            mObj.SetAttribute("filename", fileName)
            mObj.SetAttribute("pluginid", PLUGIN_ID)

            ' The default date of 1 January 1900 means "no date", so the dt attribute is sent only
            ' for later years.
            If receiveddate.Year > 1900 Then
                mObj.SetAttribute("dt", UTCFormatDate(receiveddate))
            End If

            ' rsid and dname are sent only with a positive server id, so a display name passed
            ' without one is dropped.
            If remoteServerID > 0 Then
                mObj.SetAttribute("rsid", remoteServerID)
                If String.IsNullOrEmpty(fromName) = False Then
                    mObj.SetAttribute("dname", fromName)
                End If
            End If
            If String.IsNullOrEmpty(mailType) = False Then
                mObj.SetAttribute("mail", mailType)
                ' The folder is attached only for mail type "M", and the comparison is
                ' case-sensitive.
                If mailType.Equals("M") Then
                    mObj.SetAttribute("folder", folderName)

                End If
            End If

            UserServices.SendMessage(mObj)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Returns the input unchanged when no file records exist for the message or an exception
    ''' occurs.
    ''' </summary>
    Public Shared Function ConvertToReceivedFilesName(ByVal messageID As String, ByVal files As String) As String
        Try
            Dim lstOldFiles = File.ModCommon.DequeueMessageFiles(messageID)
            Dim sbOldFiles As New Text.StringBuilder
            If lstOldFiles IsNot Nothing Then

                Dim lstFiles = files.Split(";").ToList

                For Each fileinfo As MessageFileInfo In lstOldFiles
                    ' Entries are compared by the original name derived from the file name alone,
                    ' so directory parts never affect a match.
                    Dim current_index As Int16 = lstFiles.FindIndex(Function(s) MailModule.GetOrgFileName(Path.GetFileName(s)) = MailModule.GetOrgFileName(Path.GetFileName(fileinfo.NewFilename)))
                    ' The trimmed-name comparison is tried only when no entry matched and the
                    ' record's base name is longer than 50 characters.
                    If current_index = -1 AndAlso Path.GetFileNameWithoutExtension(fileinfo.NewFilename).Length > 50 Then
                        current_index = lstFiles.FindIndex(Function(s) GetTrimFileName(Path.GetFileName(s), "") = GetTrimFileName(Path.GetFileName(fileinfo.NewFilename), "") OrElse GetTrimFileName(Path.GetFileName(s), "") = GetTrimFileName(Path.GetFileName(fileinfo.NewFilename), ""))
                    End If
                    ' Unmatched entries are kept in their original order, e.g. with "a.txt;b.txt"
                    ' and a record matching b.txt, only the second entry takes the record's
                    ' NewFilename.
                    If current_index > -1 Then
                        If lstFiles(current_index) <> fileinfo.NewFilename Then
                            lstFiles(current_index) = fileinfo.NewFilename
                        End If
                    End If

                Next

                files = String.Format("{0}{1}", sbOldFiles.ToString, String.Join(";", lstFiles.ToArray))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Return files
    End Function
End Class
