Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports BELREDOR.Common.Func

''' <summary>
''' ComVisible exposes this class's public members to COM callers, and the FullTrust demand requires
''' every caller on the stack to hold full trust before a member runs.
''' </summary>
<ComVisible(True)> _
<PermissionSet(SecurityAction.Demand, Name:="FullTrust")> _
Public NotInheritable Class EmojiScriptHelper

    ''' <summary>
    ''' The Emoji owner; its chat form receives inserted text and it receives the reported IE
    ''' version.
    ''' </summary>
    Private ff As Emoji

    Public Sub New(ByVal cMaster As Emoji)
        ff = cMaster
    End Sub

    ''' <summary>
    ''' Returns the whole recent-emoji file, or "" when it is absent; if reading throws, the error
    ''' is logged and the function returns Nothing.
    ''' </summary>
    Public Function getStorge() As String
        Try
            If System.IO.File.Exists(RECENTEMOJIPATH) Then
                Using sr As StreamReader = New StreamReader(RECENTEMOJIPATH)
                    Return sr.ReadToEnd()
                End Using
            Else
                Return ""
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the file in full; with no Try here, I/O errors reach the caller.
    ''' </summary>
    Public Sub setStorge(ByVal str As String)
        System.IO.File.WriteAllText(RECENTEMOJIPATH, str)
    End Sub

    Public Sub ConvertEmoji(ByVal data As String, ByVal chatKey As String)
        Try
            ' The selected text is replaced by itself plus the new text, so the emoji lands after
            ' any selection; before Windows 10 it is converted first by ReplaceEmojiToCode.
            If IS_WINDOWS_10 Then
                ff.fchat.txtMail.SelectedText = ff.fchat.txtMail.SelectedText & data
            Else
                ff.fchat.txtMail.SelectedText = ff.fchat.txtMail.SelectedText & ff.fchat.ReplaceEmojiToCode(data)
            End If

            ff.fchat.txtMail.SelectionStart = ff.fchat.txtMail.SelectionStart
            ff.fchat.txtMail.Focus()
            ff.fchat.HideEmojiwindow()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Passes the script-supplied value straight to the owner; failures are only logged.
    ''' </summary>
    Public Sub GetIEVersion(ByVal data As String)
        Try
            ff.SetIEVersion(data)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
