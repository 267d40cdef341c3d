''' <summary>
''' Holds two shared service names, each formed by prefixing the local IP address constant; both
''' stay Nothing until Init runs.
''' </summary>
Friend Class ServiceDiscoItems
    ''' <summary>
    ''' conference. ipaddress
    ''' </summary>
    Public Shared Property Conference As String
    ''' <summary>
    ''' streamer. ipaddress
    ''' </summary>
    Public Shared Property Streamer As String

    ''' <summary>
    ''' Call this before reading either property; calling it again rebuilds both names.
    ''' </summary>
    Public Shared Sub Init()
        Conference = String.Format("conference.{0}", Constants.LOCAL_IP_ADDRESS)
        Streamer = String.Format("streamer.{0}", Constants.LOCAL_IP_ADDRESS)
    End Sub
End Class
