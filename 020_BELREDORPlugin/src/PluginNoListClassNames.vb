Namespace BELREDOR.Plugin
Public Class PluginNoListClassNames
    ''' <summary>
    ''' Being a Const, this value is compiled into any referencing assembly, so those assemblies
    ''' must be rebuilt after it changes.
    ''' </summary>
    Public Const OUTPUT_OBO As String = "BELREDOR.Report.TempList"
End Class
End Namespace
