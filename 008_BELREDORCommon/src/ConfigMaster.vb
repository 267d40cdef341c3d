' Reads named option values from an XML file called ls.cfg in the application's directory.
' ReadByName reloads the file on every call and returns the text of the matching child element
' under the ConfigOpt root, or the default. ConfigMasterOptTypes holds option names meant to be
' passed as that name.
Imports System.IO

Public Class ConfigMaster
    Public Shared Function GetPath() As String
        Return Path.Combine(My.Application.Info.DirectoryPath, "ls.cfg")
    End Function

    ''' <summary>
    ''' Read config option by name
    ''' </summary>
    Public Shared Function ReadByName(ByVal name As String, Optional ByVal defaultValue As String = "") As String
        Dim OValue As String = defaultValue
        Try
            If File.Exists(ConfigMaster.GetPath) Then
                ' A null XmlResolver keeps the loader from fetching external DTDs or entities.
                Dim O As New Xml.XmlDocument With {.XmlResolver = Nothing}
                O.Load(ConfigMaster.GetPath)

                Dim NODE As Xml.XmlNode = O.SelectSingleNode("ConfigOpt")
                If Not NODE Is Nothing Then
                    Dim OPTVALUE As Xml.XmlNode
                    ' The name is evaluated as an XPath expression, so an invalid expression
                    ' throws, is logged below and yields the default.
                    OPTVALUE = NODE.SelectSingleNode(name)
                    If Not OPTVALUE Is Nothing Then
                        OValue = OPTVALUE.InnerText
                    End If
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

        Return OValue
    End Function
End Class

Public Class ConfigMasterOptTypes
    Public Const VoiceCodec As String = "VoiceCodec"
    Public Const VoiceRecord As String = "VoiceRecord"
End Class
