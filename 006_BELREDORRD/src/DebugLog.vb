' Appends timestamped lines to a log file in the product folder under the LocalAppDataLow known
' folder. Every overload ends in the string-and-file-name writer. That writer holds the named
' mutex from LogMutex while it opens, writes and closes the file, so processes sharing the log
' take turns.
Imports System.Text
Imports System.Globalization
Imports System.IO
Imports System.Threading

Friend NotInheritable Class DebugLog

    Private Shared mutexFile As Mutex 'specifies our mutex for "LogMutex"

    Public Shared Sub Write(ByVal s As String)
        Write(s, My.Application.Info.ProductName & ".log")
    End Sub

    Public Shared Sub Write(ByVal ex As Exception)
        Write("", ex)
    End Sub

    ''' <summary>
    ''' Builds the message, the inner exception text and the stack trace on separate lines, prefixed
    ''' by the title and a colon. A null exception, or any failure while formatting, is silently
    ''' dropped.
    ''' </summary>
    Public Shared Sub Write(ByVal title As String, ByVal ex As Exception)
        Try
            If ex Is Nothing Then
                Exit Sub
            End If
            Dim msg As New StringBuilder
            msg.Append(ex.Message)
            If ex.InnerException IsNot Nothing Then
                msg.Append(vbCrLf).Append(ex.InnerException)
            End If
            If ex.StackTrace IsNot Nothing Then
                msg.Append(vbCrLf).Append(ex.StackTrace)
            End If
            Write(String.Format("{0}: {1}", title, msg.ToString))
        Catch exc As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each call opens the file in append mode and writes one line: timestamp, product name, a
    ''' colon, then the text. It then closes the file; failures are swallowed and the mutex is
    ''' released in Finally.
    ''' </summary>
    Public Shared Sub Write(ByVal s As String, ByVal fname As String)
        Dim fpath As String = IO.Path.Combine(KnownFolders.GetPath(KnownFolder.LocalAppDataLow), PRODUCT_FOLDER_NAME, fname)
        Dim ifile As FileStream
        Dim file As StreamWriter = Nothing
        Try
            mutexFile = LogMutex.mutexFile
            mutexFile.WaitOne()
            ifile = New FileStream(fpath, FileMode.Append, FileAccess.Write)
            file = New StreamWriter(ifile)

            'create the append option here
            file.BaseStream.Seek(0, SeekOrigin.End)
            file.WriteLine(String.Format("{0}{1}:{2}", Now.ToString("MM/dd/yyyy hh:mm:ss.fff tt", CultureInfo.InvariantCulture), My.Application.Info.ProductName, s))
            file.Close()
        Catch ex As Exception
            If file IsNot Nothing Then
                file.Close()
            End If
        Finally
            mutexFile.ReleaseMutex()
        End Try
    End Sub
End Class
Class LogMutex
    ''' <summary>
    ''' Not initially owned; because it is named, every process that opens "LogMutex" waits on the
    ''' same lock.
    ''' </summary>
    Public Shared mutexFile As New Mutex(False, "LogMutex") 'define a public and shared mutex between processes
End Class
