' Sends Ctrl+Tab to the plugin host so it switches to its next tab, and holds the string values
' used as web browser expand methods.
Imports BELREDOR.Notes.frmAddNote.WebbrowserExpandMethodType
Imports BELREDOR.Notes.NotesModule
Imports BELREDOR.Plugin
Imports BELREDOR.OMDB
Imports BELREDOR
Imports BELREDOR.Common.Func

Partial Public Class frmAddNote
    Inherits Details

#Region " PUBLIC "

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Try
            ' Only exact Ctrl+Tab matches; Ctrl+Shift+Tab has an extra modifier bit and goes to
            ' base handling.
            If keyData = (Keys.Control Or Keys.Tab) Then
                PLUGIN_HOST.MoveToNextTab()
                ' Returning True marks the key as handled.
                Return True
            End If
        Catch ex As Exception
            ' If switching tabs fails, the error is logged and the key goes to the base handler.
            LogData(ex)
        End Try
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

#End Region

#Region " PRIVATE STRUCT "

    Friend NotInheritable Class WebbrowserExpandMethodType

        Public Const CHARACTER As String = "character"

        Public Const WORD As String = "word"

        Public Const SENTENCE As String = "sentence"

        Public Const TEXTEDIT As String = "textedit"

    End Class

#End Region

End Class
