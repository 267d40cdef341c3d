Imports BELREDOR.OMDB
Imports BELREDOR.Common.Func
Imports System.IO
Imports BELREDOR.Plugin

Namespace BELREDOR.Drive

#Region "Event"

    ''' <summary>
    ''' Plugin init by delegates
    ''' </summary>
    Public Delegate Sub TodDoTimerDelegate(arg1 As String, arg2 As String, arg3 As String)

#End Region

Module ModCommon

#Region "Constant Config & Controll"
    Public APP_TEMP_PATH As String
    ''' <summary>
    ''' Đường dẫn thư mục tạm lưu file Drive
    ''' </summary>
    Public APP_TEMP_DRIVE_PATH As String
    Public APP_TEMP_DRIVE_TEMP_PATH As String

    ''' <summary>
    ''' Tên Plugin 
    ''' </summary>
    Public PLUGIN_ID As String
    Public PLUGIN_HOST As IPluginHost
    Public IS_PLUGIN_ENABLED As Boolean

    Public OMDB As OMRepository

#End Region

    ''' <summary>
    ''' Returns the text unchanged when no host is set; logs and returns Nothing if the host
    ''' conversion throws.
    ''' </summary>
    Public Function ChangeLanguageForText(ByVal str As String) As String
        Try

            If PLUGIN_HOST IsNot Nothing Then
                Return PLUGIN_HOST.ConvertTextLanguage(str)

            Else
                Return str
            End If

        Catch ex As Exception
            LogData("ChangeLanguageForText", ex)
        End Try

    End Function

    ''' <summary>
    ''' No encoding is applied, so the path goes into the query exactly as given. Any failure, such
    ''' as PLUGIN_HOST being Nothing, is logged and Nothing is returned.
    ''' </summary>
    Public Function ConvertDriveFileToLink(ByVal baseStringFilePath As String) As String
        Try
            Return String.Format("{0}/fapi/Drive?fp={1}", PLUGIN_HOST.GetServerIpPort(), baseStringFilePath)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Doubles every backslash, so a\b becomes a\\b. Nothing yields an empty string.
    ''' </summary>
    Public Function ConvertToHtmlPath(ByVal subFolder As String) As String
        If (subFolder Is Nothing) Then
            Return String.Empty
        Else
            Return (subFolder.Replace("\", "\\"))
        End If
    End Function

    ''' <summary>
    ''' Uses only the last path segment, with spaces removed and lowercased, so "C:\x\My Docs" gives
    ''' "mydocs".
    ''' </summary>
    Public Function ConvertToFolderKey(ByVal subFolder As String) As String
        Return Path.GetFileName(subFolder).Replace(" ", "").ToLower()
    End Function

#Region "Key"

    ''' <summary>
    ''' The key is the parent folder's name: "C:\Drive\abc\f.txt" gives "abc".
    ''' </summary>
    Public Function ConvertToFileKey(ByVal fPath As String) As String
        Return Path.GetFileName(Path.GetDirectoryName(fPath))
    End Function
    ''' <summary>
    ''' dựa vào tên file mày có key
    ''' </summary>
    Public Function ConvertToFileKeyFromFileName(ByVal fName As String) As String
        ' Text before the first underscore, so "abc_report.pdf" gives "abc". With no underscore it
        ' returns the whole name.
        Return Split((fName), "_")(0)
    End Function
    ''' <summary>
    ''' Vứt bỏ key đi, lưu giá trị thực cho nó nhá
    ''' </summary>
    Public Function ConvertToFileNameOnly(ByVal fName As String) As String
        ' Text after the first underscore, so "abc_a_b.pdf" gives "a_b.pdf". With no underscore,
        ' IndexOf returns -1 and the whole name comes back.
        Return fName.Substring(fName.IndexOf("_") + 1)
    End Function

    ''' <summary>
    ''' tên thư mục chính là key cho mày rồi,
    ''' nhưng mà nhớ nhá tên thư mục là username phòng ban
    ''' có nghĩa mày chả thêm tên folder làm gì cả
    ''' </summary>
    Public Function ConvertToUserRoomKey(ByVal fPath As String) As String
        ' First segment before a backslash, so "sales\docs\a.txt" gives "sales". A rooted path
        ' gives the drive, such as "C:".
        Return Split(fPath, "\")(0)
    End Function


#End Region


End Module
End Namespace
