Namespace BELREDOR.VelneLix
    ''' <summary>The value of a setting (SettingsType) of the server's company; Nothing when none is stored.</summary>
    Public NotInheritable Class SettingsHelper
        Public Shared Function GetSettingValue(type As String) As String
            Dim s = modCommon.gLS.GetSettings(type)
            Return If(s Is Nothing, Nothing, s.Value)
        End Function
    End Class
End Namespace
