''' <summary>
''' Shortcut characters for command options, each a one-character string.
''' </summary>
Public Class ShortcutConstants
    Public Const SPACE As String = " "         'command option
    Public Const HASH As String = "#"          'command option
End Class
