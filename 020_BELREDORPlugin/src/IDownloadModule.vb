Namespace BELREDOR.Plugin
''' <summary>
''' Contract for a download module: queries about what it needs, download, plugin enable/disable,
''' configuration and SQL actions, plus events for status, errors, progress and completion.
''' </summary>
Public Interface IDownloadModule
    Function NeedApache() As Boolean
    Function NeedMySQL() As Boolean
    Function NeedObo() As Boolean
    Function IsDownloaded() As Boolean
    Function NewVersionAvailable() As Boolean
    Function NewVersionMessage() As String
    Sub Download()
    Sub EnablePlugin()
    Sub DisablePlugin()
    Sub UpdateNow()
    Function NeedExecuteDB() As Boolean
    Function GetDownloadsPath() As String
    ''' <summary>
    ''' When needStartService is omitted it is True; callers pass False explicitly to skip that
    ''' behaviour.
    ''' </summary>
    Sub Init(Optional needStartService As Boolean = True)
    ''' <summary>
    ''' Takes the same optional flag, and the five connection strings in the same order as
    ''' UpdateDbConfig and ExecuteSQL.
    ''' </summary>
    Sub Init(server As String, port As String, database As String, username As String, passw As String, Optional needStartService As Boolean = True)
    Sub StartServices()
    Sub UpdateDbConfig(server As String, port As String, database As String, username As String, passw As String)
    Sub UpdateWallConfig()
    Sub UpdateApplicationConfig()
    Sub ExecuteSQL(server As String, port As String, database As String, username As String, passw As String)

    Event StatusChange(ByVal text As String)
    Event ErrorMessage(ByVal err As String)
    ''' <summary>
    ''' Progress values are Short, so they cannot exceed 32767. A 100,000-byte download must be
    ''' scaled, for example to percent 0 to 100.
    ''' </summary>
    Event SetMaxProgressValue(ByVal val As Short)
    ''' <summary>
    ''' Also a Short, so it has the same 32767 ceiling.
    ''' </summary>
    Event SetMinProgressValue(ByVal val As Short)
    Event SetProgressValue(ByVal val As Short)
    Event Completed()

End Interface
End Namespace
