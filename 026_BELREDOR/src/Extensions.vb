' Provides small file helpers that append, read and delete text files, plus builders for two paths
' under the assembly's client folder. One shared lock serializes these file operations within the
' process. Errors are logged and swallowed; reads return an empty string.
Imports System.IO

Public Class Extensions
    Public Shared Function ToStandardDateString(ByVal dt As Date) As String
        ' The "s" pattern gives a culture-independent sortable form, year-month-day then T and
        ' 24-hour time, with no offset.
        Return dt.ToString("s")
    End Function
    Private Shared ReadOnly _lock As New Object()
    Private Shared _rootPath As String
    Public Shared Sub WriteToFile(ByVal fileFullPath As String, ByVal content As String)
        Try
            SyncLock _lock
                ' True opens in append mode and creates the file if it is absent.
                Using writer As TextWriter = New StreamWriter(fileFullPath, True)
                    writer.WriteLine(content)
                End Using
            End SyncLock
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Function ReadFile(ByVal fileFullPath As String) As String

        Try
            ' The existence check sits outside the lock, so a file deleted in between ends in the
            ' catch and an empty result.
            If Not IO.File.Exists(fileFullPath) Then Return String.Empty

            SyncLock _lock
                Return File.ReadAllText(fileFullPath)
            End SyncLock

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return String.Empty
    End Function

    Public Shared Sub DeleteFile(ByVal fileFullPath As String)
        Try

            If Not File.Exists(fileFullPath) Then Return

            SyncLock _lock
                File.Delete(fileFullPath)
            End SyncLock
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' With no declared type this returns Object; if building the path throws, it returns Nothing.
    ''' The root folder is worked out once and cached in _rootPath.
    ''' </summary>
    Public Shared Function GetUserLoginTimeFile()
        Try
            If String.IsNullOrEmpty(_rootPath) Then _rootPath = New Uri(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.CodeBase)).LocalPath
            Return IO.Path.Combine(_rootPath, "client/UserLoginTimes.txt")
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Shares the cached _rootPath with GetUserLoginTimeFile and, like it, returns Nothing on
    ''' failure.
    ''' </summary>
    Public Shared Function GetUserStatusFile()
        Try
            If String.IsNullOrEmpty(_rootPath) Then _rootPath = New Uri(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.CodeBase)).LocalPath
            Return IO.Path.Combine(_rootPath, "client/UserStatus.txt")
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function
End Class
