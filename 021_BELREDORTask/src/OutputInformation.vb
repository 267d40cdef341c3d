Imports BELREDOR.Plugin

''' <summary>
''' Task plugin information to display in OM client
''' </summary>
Public Class OutputInformation
    Implements IPluginInformation

#Region "Public Methods - Implement IPluginInformation"
    ''' <summary>
    ''' Plug in Title to display in OM client.
    ''' </summary>
    Public Property Title() As String = "Output Task" Implements IPluginInformation.Title

    ''' <summary>
    ''' Plug in Title with Caption, will be display in plug-in update event.
    ''' </summary>
    Public Property TitleWithCaption() As String = "Output Task" Implements IPluginInformation.TitleWithCaption

    ''' <summary>
    ''' Plug-in description to display in OM client.
    ''' </summary>
    Public Property Description() As String = "Helps to track your own private to-do list or assign/share tasks with your teammates." & vbCrLf & "Also manage task related chat discussions in a separate channel." Implements IPluginInformation.Description

    ''' <summary>
    ''' URL of plug-in.
    ''' </summary>
    Public Property URL() As String = "" Implements IPluginInformation.URL

    ''' <summary>
    ''' Plug-in logo, return the plug-in logo as image object.
    ''' </summary>
    Public Property Logo() As System.Drawing.Image = My.Resources.task_n_36 Implements IPluginInformation.Logo

    ''' <summary>
    ''' plug-in logo for chat window.
    ''' </summary>
    Public Property ChatLogo() As System.Drawing.Image = My.Resources.task_n_36 Implements IPluginInformation.ChatLogo

    ''' <summary>
    ''' plug-in version number.
    ''' </summary>
    Public Property Version() As String Implements IPluginInformation.Version

    ''' <summary>
    ''' Decide plug-in configuration dialog should provide or not 
    ''' </summary>
    Public Property ShowConfig() As Boolean = True Implements IPluginInformation.ShowConfig
#End Region

End Class
