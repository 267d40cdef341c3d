Imports System.Timers
Imports ICSharpCode.SharpZipLib.Zip
Imports BELREDOR.ValvaTec

Class SyncLog
    ''' <summary>
    ''' Handles a FileRouter's OfflineFileWritten event. It unzips the archive named by filename,
    ''' merges its ClientLogs folder into the company log path (only when the company log is
    ''' enabled), merges its OfflineMessages folder into gOFFLINEPATH\companyID, then deletes the
    ''' archive and the extracted folder. Any exception is logged and ends the run.
    ''' </summary>
    Public Shared Sub ProcessSyncLog(fleRouter As BELREDOR.OMUser.FileRouter, companyID As Short, from As String, [to] As String, filename As String, orgFilename As String)
        Try
            ' Detaches this handler from the router first, so a later OfflineFileWritten on the
            ' same router does not run it again.
            RemoveHandler fleRouter.OfflineFileWritten, AddressOf ProcessSyncLog

            If Not IO.File.Exists(filename) Then Return

            Dim _unZip As ICSharpCode.SharpZipLib.Zip.FastZip = New ICSharpCode.SharpZipLib.Zip.FastZip()
            ' The extraction folder is named after the archive. For example, ...\abc123.zip
            ' extracts to gCOMMON_APPLICATION_DATA\abc123.
            Dim unzipFolder As String = IO.Path.Combine(gCOMMON_APPLICATION_DATA, IO.Path.GetFileNameWithoutExtension(filename))
            Dim companyLog As CompanyLog = CsvLog.GetCompanyLogIfNotCreate(companyID)

            ' Empty file and directory filters extract every entry. Overwrite.Always replaces
            ' files left from an earlier extraction into the same folder, and the final True
            ' restores entry timestamps.
            _unZip.ExtractZip(filename, unzipFolder, FastZip.Overwrite.Always, Nothing, String.Empty, String.Empty, True)

            If Not IO.Directory.Exists(unzipFolder) Then Return

            If companyLog.IsSaveLog Then
                ' Save client log files to server
                Dim clientLogFullPath As String = IO.Path.Combine(unzipFolder, "ClientLogs")

                ProcessDirectory(companyID, from, [to], clientLogFullPath, IO.Path.Combine(companyLog.LogPath, companyID))
            End If

            'Send offline message to User
            Dim offlineMsgPath As String = IO.Path.Combine(unzipFolder, "OfflineMessages")

            ' Passing True also copies each user's File folder and asks for that user to be found
            ' online.
            ProcessDirectory(companyID, from, [to], offlineMsgPath, IO.Path.Combine(gOFFLINEPATH, companyID), True)

            ' Delete files
            IO.File.Delete(filename)
            ' Cleanup is reached only when both folders are processed without an exception;
            ' otherwise the archive and the extracted folder remain on disk.
            IO.Directory.Delete(unzipFolder, True) ' Delete extracted folder

        Catch ex As Exception
            Func.AppendFile("SyncLog", ex)
        End Try
    End Sub

    Private Shared Sub ProcessDirectory(companyId As Short, from As String, [to] As String, sourceFolder As String, destLogPath As String, Optional isOffline As Boolean = False)
        Dim fileEntries As String()
        Dim destFilepath As String
        Dim username As String
        Dim userJid As BELREDOR.Packet.Jid
        Dim sender As MultiUser

        Try
            If Not IO.Directory.Exists(sourceFolder) Then Return

            Dim subdirEntries As String() = IO.Directory.GetDirectories(sourceFolder)

            For Each subdir As String In subdirEntries
                fileEntries = IO.Directory.GetFiles(subdir)
                ' The folder name is taken as the user name and used for both the destination path
                ' and the JID.
                username = New IO.DirectoryInfo(subdir).Name
                ' Loop through files in a folder
                For Each fileName As String In fileEntries
                    destFilepath = IO.Path.Combine(destLogPath, username, IO.Path.GetFileName(fileName))
                    ProcessFile(fileName, destFilepath)

                    'Send offline message to each user
                    userJid = CreateJID(username, ServerKey([to]), "om")

                    If isOffline Then
                        ' Create folder to contain logs
                        Dim logFilesPath As String = IO.Path.Combine(IO.Path.GetDirectoryName(fileName), "File")
                        Dim destLogFilesPath As String = IO.Path.Combine(destLogPath, username, "File")

                        If IO.Directory.Exists(logFilesPath) Then CopyDirectory(logFilesPath, destLogFilesPath)

                        ' After moving completed, process to send PRI to user
                        SSActions.SendRequestToFindOnlineUser(companyId, userJid.ToString, String.Empty, False, "", Nothing, False, "")
                    End If

                    ' Does not upload a file back to the user who sent the archive; the comparison
                    ' uses the bare JID.
                    If from = userJid.Bare Then Continue For

                    sender = LSUserCollection.GetUser(userJid.Bare)

                    ' Uploads only to users that are known and have at least one connection.
                    If sender IsNot Nothing AndAlso sender.GetConnectionCount("") > 0 Then
                        UploadLogFileToUser(userJid.ToString, fileName)
                    End If
                Next

            Next
        Catch ex As Exception
            Func.AppendFile("ProcessDirectory")
        End Try
    End Sub

    Private Shared Sub UploadLogFileToUser(key As String, logF As String)
        Try
            Dim userJid As BELREDOR.Packet.Jid = CreateJID(key)
            Dim folderName As String = userJid.Bare & Now.ToString("ddMMHHmmss")
            Dim logFilePath As String = IO.Path.Combine(gTEMPPATH, folderName)
            Dim zipFilePath As String = String.Empty

            zipFilePath = IO.Path.Combine(gTEMPPATH, String.Format("{0}.zip", folderName))
            ' Deleting and then recreating the folder means the zip holds only this one file.
            DeleteDir(logFilePath)
            CreateDir(logFilePath)

            IO.File.Copy(logF, IO.Path.Combine(logFilePath, IO.Path.GetFileName(logF)))

            Dim _zip As FastZip = New FastZip()

            ' True recurses into subfolders, and the empty filters include every file.
            _zip.CreateZip(zipFilePath, logFilePath, True, String.Empty, String.Empty)

            If Not IO.File.Exists(zipFilePath) Then Return

            Dim sendTo As SApplicationServer = SASCollection.GetApplicationServer(ServerKey(key))

            ' The stream is opened only to supply FileLength; it is closed when the Using block
            ' ends.
            Using stream As IO.Stream = IO.File.OpenRead(zipFilePath)
                SSActions.SendSiIq(sendTo, New OfflineFileSIInfo With {.FromJid = userJid,
                                                                        .ToJid = userJid,
                                                                        .SilentMode = True,
                                                                        .Filename = IO.Path.GetFileName(zipFilePath),
                                                                        .FullPath = zipFilePath,
                                                                        .OfflineEvent = False,
                                                                        .FileLength = stream.Length,
                                                                        .IsDownloadLog = True,
                                                                        .CustomFolder = "Temp\DownloadLogs"
                                                                        }, Nothing)
            End Using
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Merges a source log into a destination log in the order of the date in the first CSV field.
    ''' A missing destination is simply copied. Otherwise the whole source is inserted directly
    ''' after the last dated destination line that is not later than the source's first date, or
    ''' appended when no later line exists. Lines with four or fewer fields are ignored when
    ''' searching for the position.
    ''' </summary>
    Public Shared Sub ProcessFile(sourceFile As String, destFile As String)
        Try
            ' The whole source is held in memory, because it is written in one block by either the
            ' append or the insert.
            Dim bytes As Byte() = IO.File.ReadAllBytes(sourceFile)
            ' Read file in cache folder and get the byte ready to insert
            Dim aLine As String() = Nothing
            Dim nextPosition As Integer
            Dim position As Integer
            Dim foundDate As Boolean

            CreateDir(IO.Path.GetDirectoryName(destFile))

            If Not IO.File.Exists(destFile) Then
                IO.File.Copy(sourceFile, destFile)
                Return
            End If

            ' Read file and find the position to insert
            Dim logFileSize As Long = New IO.FileInfo(destFile).Length
            Dim revlreader As New BELREDOR.FileReader.ReverseLineReader(destFile)
            Dim scriptDate As DateTime

            scriptDate = GetFirstLineDate(sourceFile)

            Try
                ' CurrentPosition after each ReadLine gives the offset just past that line, which
                ' is used as the insertion offset.
                Using srLogFile As New StreamLineReader(IO.File.OpenRead(destFile))
                    Dim sline As String = String.Empty

                    While (Not (InlineAssignHelper(sline, srLogFile.ReadLine())) Is Nothing)
                        aLine = sline.Split(",")

                        If aLine.Length > 4 Then
                            Dim createdDate As DateTime = GetCreatedDate(aLine)

                            ' position takes the end of the previous dated line before
                            ' nextPosition moves on. Example: destination lines dated 10:00, 11:00
                            ' and 12:00 with a source first date of 11:30. The 12:00 line stops
                            ' the loop with position at the end of the 11:00 line, so the source
                            ' lands between 11:00 and 12:00.
                            position = nextPosition

                            nextPosition = srLogFile.CurrentPosition

                            ' First check if the file comes first
                            If createdDate > scriptDate Then
                                foundDate = True
                                Exit While
                            End If
                        End If
                    End While
                End Using

            Catch ex As Exception
                ' If reading fails partway, whatever foundDate and position were reached so far
                ' decide between appending and inserting.
                Func.AppendFile(ex)
            End Try

            If Not foundDate Then position = nextPosition
            ' End of get position

            If Not foundDate OrElse (Not foundDate AndAlso nextPosition = logFileSize) Then
                Using str As New IO.FileStream(destFile, IO.FileMode.Append)
                    str.Write(bytes, 0, bytes.Length)
                End Using

            Else
                ' Insert bytes in cache to log file
                FileOps.FileHelper.InsertBytes(bytes, destFile, position, logFileSize, FileOps.InsertStrategies.UseTransposeReverse)
            End If
        Catch ex As Exception
            Func.AppendFile("SyncLog-ProcessFile", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Parses the first field as a date. The default DateTime is returned when the field is empty,
    ''' when conversion leaves the value unset, or when an exception occurs.
    ''' </summary>
    Private Shared Function GetCreatedDate(aLine As String()) As DateTime
        Dim sd As String
        Dim cd As DateTime

        Try
            sd = aLine(0)

            If Not String.IsNullOrEmpty(sd) Then
                ConvertDateTimeStringAndAssign(sd, cd)

                ' A year of 1 means no date was parsed, so the default value is returned
                ' unconverted.
                If cd.Year > 1 Then
                    cd = cd.ToLocalTime.ToUniversalTime
                End If
            End If

        Catch ex As Exception
            Func.AppendFile("SyncLog-GetCreatedDate", ex)
        End Try

        Return cd
    End Function

    ''' <summary>
    ''' Returns the date of the first non-empty line with more than four fields, or the default
    ''' DateTime if none is found or the read fails. A default date is earlier than any real date,
    ''' so ProcessFile then inserts such a source at offset 0 of the destination.
    ''' </summary>
    Private Shared Function GetFirstLineDate(sourceFile As String) As DateTime
        Dim aLine As String()
        Dim sLine As String
        Dim cd As DateTime

        Try
            Using sr As New IO.StreamReader(sourceFile)
                While (sr.EndOfStream = False)
                    sLine = sr.ReadLine()

                    If Not String.IsNullOrEmpty(sLine) Then
                        aLine = sLine.Split(",")

                        If aLine.Length > 4 Then
                            cd = GetCreatedDate(aLine)

                            Exit While
                        End If
                    End If
                End While
            End Using
        Catch ex As Exception
            ' Do nothing here as we didn't find date
        End Try

        Return cd
    End Function

    ''' <summary>
    ''' Recursively copies a folder tree, overwriting files with the same name. An exception is
    ''' logged and stops the rest of the copy at that level.
    ''' </summary>
    Private Shared Sub CopyDirectory(sourceDir As String, destinationDir As String)
        Try
            If gTrace Then TraceLog.Write("CopyDirectory: " & sourceDir & "," & destinationDir)

            CreateDir(destinationDir)

            Dim dir As IO.DirectoryInfo = New IO.DirectoryInfo(sourceDir)
            Dim dirdestination As String

            'Copy all the files & Replaces any files with the same name
            For Each file As IO.FileInfo In dir.GetFiles()
                dirdestination = IO.Path.Combine(destinationDir, file.Name)

                file.CopyTo(dirdestination, True)
            Next

            'Loop through the Folders 
            For Each direc As IO.DirectoryInfo In dir.GetDirectories()
                CopyDirectory(IO.Path.Combine(sourceDir, direc.Name), IO.Path.Combine(destinationDir, direc.Name))
            Next
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Assigns and returns the value in one expression, so a While condition can read a line and
    ''' test it for Nothing in a single step.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
        target = value
        Return value
    End Function
End Class

''' <summary>
''' A StreamReader whose ReadLine also counts the characters it consumes. A CR or LF followed by
''' another CR, another LF or the end of the stream is skipped, while a CR or LF followed by any
''' other character ends the line. For example, "a\r\n\r\nb" reads as "a" and then "b", so blank
''' lines are never returned, and Nothing is returned only when no characters are left.
''' </summary>
Class ExStreamReader
    Inherits IO.StreamReader
    Private _pos As UInteger

    Public Sub New(ByVal path As String, ByVal enc As System.Text.Encoding)
        MyBase.New(path, enc)
    End Sub

    Public Overrides Function ReadLine() As String
        Dim nextChar As Integer
        Dim currChar As Char
        Dim output As String = Nothing

        While ((InlineAssignHelper(nextChar, Read())) <> -1)
            currChar = System.Convert.ToChar(nextChar)

            ' Counts characters read, including line breaks and the skipped feeds.
            _pos += 1

            If (IsFeed(currChar)) Then

                If ((InlineAssignHelper(nextChar, Peek())) = -1 _
                            OrElse IsFeed(System.Convert.ToChar(nextChar))) Then
                    Continue While
                Else
                    Exit While
                End If
            End If

            output += currChar
        End While

        Return output
    End Function

    Private Function IsFeed(ByVal c As Char) As Boolean
        If (c = ControlChars.Cr OrElse c = ControlChars.Lf) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Counts characters, not bytes, so Pos differs from the stream's byte offset under multi-byte
    ''' encodings.
    ''' </summary>
    Public ReadOnly Property Pos() As UInteger
        Get
            Return _pos
        End Get
    End Property

    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function
End Class

''' <summary>
''' A MultiUser that is marked as a temporary user when it is created.
''' </summary>
Public Class SyncUser
    Inherits MultiUser

    Public Sub New()
        MyBase.IsTempUser = True
    End Sub
End Class
