' Builds a WCF client setup in code rather than from app.config. GetBinding returns a plain
' BasicHttpBinding, and GetEndpoint returns a fixed local address, so a caller can pass both to a
' ChannelFactory or a generated client constructor.
Imports System.ServiceModel.Channels
Imports System.ServiceModel

Class ProxyHelper

    Friend Shared Function GetBinding() As Channels.Binding

        Dim binding As New ServiceModel.BasicHttpBinding

        ' One three-minute span is reused for the close, open, receive and send timeouts.
        Dim tOut As New TimeSpan(0, 3, 0)


        binding.Name = "NoConfigBinding"

        binding.CloseTimeout = tOut

        binding.OpenTimeout = tOut

        binding.ReceiveTimeout = tOut

        binding.SendTimeout = tOut

        binding.AllowCookies = False

        'default false
        binding.BypassProxyOnLocal = False

        binding.HostNameComparisonMode = HostNameComparisonMode.StrongWildcard

        ' In buffered mode MaxBufferSize must equal MaxReceivedMessageSize, so both are 64 KB, and
        ' larger replies are rejected.
        binding.MaxBufferSize = 65536

        binding.MaxBufferPoolSize = 524288

        binding.MaxReceivedMessageSize = 65536

        binding.MessageEncoding = WSMessageEncoding.Text

        binding.TextEncoding = System.Text.Encoding.UTF8

        binding.TransferMode = TransferMode.Buffered

        binding.UseDefaultWebProxy = True

        ' Reader quotas limit XML depth and the size of strings and arrays in each message; no
        ' single string element may exceed 8192 characters.
        binding.ReaderQuotas = New System.Xml.XmlDictionaryReaderQuotas

        binding.ReaderQuotas.MaxDepth = 32

        binding.ReaderQuotas.MaxStringContentLength = 8192

        binding.ReaderQuotas.MaxArrayLength = 16384

        binding.ReaderQuotas.MaxBytesPerRead = 4096

        binding.ReaderQuotas.MaxNameTableCharCount = 16384


        ' With security mode None, the Message settings below are not applied, and messages travel
        ' as unencrypted HTTP.
        binding.Security.Mode = BasicHttpSecurityMode.None

        binding.Security.Transport.ClientCredentialType = HttpClientCredentialType.None

        binding.Security.Transport.ProxyCredentialType = HttpProxyCredentialType.None

        binding.Security.Transport.Realm = String.Empty

        binding.Security.Message.ClientCredentialType = BasicHttpMessageCredentialType.UserName

        binding.Security.Message.AlgorithmSuite = System.ServiceModel.Security.SecurityAlgorithmSuite.Default

        Return binding

    End Function


    Friend Shared Function GetEndpoint() As EndpointAddress
        Return New EndpointAddress("http://localhost:8012/LinkServer/service/")

    End Function

End Class
