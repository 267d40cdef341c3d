''' <summary>
''' Holds process-wide connection settings as Shared properties, so every caller reads and writes
''' one copy with no instance to create. Listen ports, remote server endpoints, the license key,
''' proxy details and a custom encryption key are stored exactly as assigned, with no validation or
''' range checks, and the last write wins.
''' </summary>
Public Class LSConfigure
    ''' <summary>
    ''' Auto-implemented Shared ports read 0 until something assigns them.
    ''' </summary>
    Public Shared Property ListenApplicationServerPort As Long
    Public Shared Property ListenContactServerPort As Long
    Public Shared Property ListenSwitchingServerPort As Long
    Public Shared Property ListenFullSSLApplicationServerPort As Long
    Public Shared Property ListenSwitchingSSLServerPort As Long
    Public Shared Property ListenSwitchingFullSSLServerPort As Long
    Public Shared Property ListenNotificationServerPort As Long

    Public Shared Property ListenWebServerIP As String
    Public Shared Property ListenWebServerPort As Long
    Public Shared Property ListenWebServerSSLPort As Long

    Public Shared Property ListenLogServerPort As Long
    Public Shared Property ListenWebAPIServerPort As Long

    ''' <summary>
    ''' The UDP port is an Integer, while the other listen ports are Long.
    ''' </summary>
    Public Shared Property ListenUDPServerPort As Integer
    Public Shared Property ContactServer As String
    ''' <summary>
    ''' Remote server ports are kept as text, unlike the numeric listen ports, so nothing here
    ''' checks that they hold a number.
    ''' </summary>
    Public Shared Property ContactServerPort As String
    Public Shared Property SwitchingServer As String
    Public Shared Property SwitchingServerPort As String
    Public Shared Property LogServer As String
    Public Shared Property LogServerPort As String
    Private Shared _licenseKey As String = ""

    Public Shared Property LicenseKey As String
        Set(ByVal value As String)
            _licenseKey = value
        End Set
        Get
            Return _licenseKey
        End Get
    End Property

    ''' <summary>
    ''' With no initializer, Server returns Nothing until it is first set.
    ''' </summary>
    Private Shared _server As String


    Public Shared Property Server As String
        Set(value As String)
            _server = value
        End Set
        Get
            Return _server
        End Get
    End Property


    ''' <summary>
    ''' The proxy starts switched off, with port 1180 and empty host and credentials, and these
    ''' defaults stay until a setter replaces them.
    ''' </summary>
    Private Shared _useProxy As Boolean = False
    Private Shared _proxyServer As String = String.Empty
    Private Shared _proxyPort As Integer = 1180
    Private Shared _proxyUname As String = String.Empty
    Private Shared _proxyPwd As String = String.Empty


    Public Shared Property UseProxy As Boolean
        Get
            Return _useProxy
        End Get
        Set(value As Boolean)
            _useProxy = value
        End Set
    End Property


    Public Shared Property ProxyServer As String
        Get
            Return _proxyServer
        End Get
        Set(value As String)
            _proxyServer = value
        End Set
    End Property

    Public Shared Property ProxyPort As Integer
        Get
            Return _proxyPort
        End Get
        Set(value As Integer)
            _proxyPort = value
        End Set
    End Property

    Public Shared Property ProxyUname As String
        Get
            Return _proxyUname
        End Get
        Set(value As String)
            _proxyUname = value
        End Set
    End Property


    Public Shared Property ProxyPwd As String
        Get
            Return _proxyPwd
        End Get
        Set(value As String)
            _proxyPwd = value
        End Set
    End Property

    ''' <summary>
    ''' CustomEncryptKey reads and writes this field; the field's name differs from the property's.
    ''' </summary>
    Private Shared _encryptKey As String = String.Empty
    Public Shared Property CustomEncryptKey As String
        Get
            Return _encryptKey
        End Get
        Set(value As String)
            _encryptKey = value
        End Set
    End Property


End Class
