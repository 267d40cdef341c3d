' Catches Ctrl+Tab on the note form to move the plugin host to its next tab, and holds expand
' method name constants.
Option Strict On
Imports BELREDOR.Common.Func

Partial Public Class frmAddNote
    Inherits BELREDOR.Plugin.Details

    ''' <summary>
    ''' Here we are trying to check if check the keypressed by user and perform coreesponding action
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, keyData As System.Windows.Forms.Keys) As Boolean


        Try

            ' Back (8) Or LButton (1) equals Tab (9), so this matches exactly Ctrl+Tab.
            If keyData = (Keys.Control Or Keys.Back Or Keys.LButton) Then


                PLUGIN_HOST.MoveToNextTab()

                ' True marks the key handled, skipping base processing.
                Return True

            End If


        Catch ex As Exception

            LogData(ex)

        End Try


        ' Unmatched keys, and failures after logging, get default handling.
        Return MyBase.ProcessCmdKey(msg, keyData)

    End Function

    Friend NotInheritable Class WebbrowserExpandMethodType

        Public Const CHARACTER As String = "character"

        Public Const WORD As String = "word"

        Public Const SENTENCE As String = "sentence"
        Public Const TEXTEDIT As String = "textedit"

    End Class

End Class
