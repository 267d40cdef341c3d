''' <summary>
''' The attribute names of the mail packets (SetAttribute(Command.mt, ...)); MailModule reads the
''' same names back from the received packets.
''' </summary>
Public NotInheritable Class Command
    Public Const mt As String = "mt"
    Public Const dest As String = "dest"
    Public Const tou As String = "tou"
    Public Const cmd As String = "cmd"
    Public Const pluginid As String = "pluginid"
    Public Const files As String = "files"
    Public Const mdate As String = "mdate"
    Public Const mail As String = "mail"
    Public Const msgid As String = "msgid"
    Public Const tname As String = "tname"
End Class
