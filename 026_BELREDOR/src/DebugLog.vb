' Appends timestamped lines to log files in the executing assembly's folder. A machine-wide named
' mutex makes separate processes take turns on the file. The exception overloads fold the message,
' inner exception and stack trace into one entry and also echo it to debug output. Failures are
' swallowed, so logging never throws to the caller.
Imports System.Text
Imports System.Threading

Friend NotInheritable Class DebugLog
    Private Shared mutexFile As Mutex
    Public Shared Sub Write(ByVal s As String)
        ' The default file is named after the product name.
        Write(s, My.Application.Info.ProductName & ".log")
    End Sub

    Public Shared Sub Write(ex As Exception)
        Write("", ex)
    End Sub

    Public Shared Sub Write(title As String, ex As Exception)
        Try

            If ex Is Nothing Then

                Return

            End If

            Dim sb As New StringBuilder()
            sb.Append(ex.Message)

            If ex.InnerException IsNot Nothing Then

                sb.Append(vbCrLf).Append(ex.InnerException)

            End If

            If ex.StackTrace IsNot Nothing Then

                sb.Append(vbCrLf).Append(ex.StackTrace)

            End If

            ' Write(ex) passes an empty title, so those entries begin with a colon.
            Dim message As String = String.Format("{0}: {1}", title, sb.ToString())
            Write(message)
            Debug.Print(message)

        Catch

        End Try

    End Sub

    Public Shared Sub Write(ByVal s As String, ByVal fname As String)
        ' CodeBase is a file URI. Uri.LocalPath turns the URI's directory part into a local folder
        ' path.
        Dim LogPath As String = IO.Path.Combine(New Uri(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.CodeBase)).LocalPath, fname)
        Dim fs As IO.FileStream
        Dim stw As IO.StreamWriter = Nothing
        Try
            mutexFile = LogMutex.mutexFile
            ' Waits with no timeout, so a holder that never releases blocks every writer.
            mutexFile.WaitOne()
            fs = New IO.FileStream(LogPath, IO.FileMode.Append, IO.FileAccess.Write)
            stw = New IO.StreamWriter(fs)
            stw.BaseStream.Seek(0, IO.SeekOrigin.[End])
            ' The timestamp runs straight into the product name, followed by a colon and then the
            ' text.
            stw.WriteLine(String.Format("{0}{1}:{2}", Now(), My.Application.Info.ProductName, s))
            stw.Close()
        Catch e As Exception
            If stw IsNot Nothing Then stw.Close()
            'grab the error and do nothing so we don't crash the app.
        Finally
            Try
                ' ReleaseMutex throws if this thread does not own the mutex, for example when an
                ' earlier step failed. The empty catch absorbs that.
                mutexFile.ReleaseMutex()
            Catch ex As Exception
            End Try

        End Try
    End Sub

    Public Shared Sub DebugConsoleLog(ByVal s As String)
        Console.WriteLine(String.Format("**** {0}: {1}", Now().ToString("MM/dd/yyyy hh:mm:ss.fff tt", System.Globalization.CultureInfo.InvariantCulture), s))
    End Sub
    Public Shared Sub TraceLog(ByVal s As String)
        ' The yyyyMMdd suffix gives one trace file per calendar day.
        Write(s, "LSLog_" & Now.ToString("yyyyMMdd") & ".log")
    End Sub

End Class

''' <summary>
''' log file wirte lock
''' </summary>
'''<remarks> may be used by other plugins or programs</remarks>
Friend Class LogMutex
    ''' <summary>
    ''' Created without initial ownership. Any process opening the name LogMutex shares this same
    ''' mutex.
    ''' </summary>
    Public Shared mutexFile As New Mutex(False, "LogMutex")
End Class
