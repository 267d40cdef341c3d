' Reads one named option from the XML file ls.cfg in the application's directory through
' late-bound MSXML. The value is the text of a child of the root ConfigOpt element. A missing file
' or element, or any logged exception, returns the caller's default. ConfigMasterOptTypes holds
' option names to pass in.
Imports System
Public Class ConfigMaster

    Public Shared Function GetPath() As String
        Return IO.Path.Combine(My.Application.Info.DirectoryPath, "ls.cfg")
    End Function

    ''' <summary>
    ''' Búsqueda de una opción específica por el nombre
    ''' </summary>
    Public Overloads Shared Function ReadByName(ByVal name As String, Optional ByVal defaultValue As String = "") As String
        Dim result As String = defaultValue
        Try
            If (IO.File.Exists(GetPath())) Then
                Dim domDocument As Object = CreateObject("Msxml2.DOMDocument")
                ' External definitions such as DTDs are not resolved while loading.
                domDocument.resolveExternals = False
                domDocument.Load(GetPath)

                Dim eltConfigOpt As Object = domDocument.selectSingleNode("ConfigOpt")
                If (eltConfigOpt IsNot Nothing) Then
                    ' The name is evaluated as an XPath expression relative to ConfigOpt, and only
                    ' the first match is read.
                    Dim eltName As Object = eltConfigOpt.selectSingleNode(name)
                    If (eltName IsNot Nothing) Then
                        result = eltName.Text
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return result
    End Function
End Class

Public Class ConfigMasterOptTypes
    Public Const VoiceCodec As String = "VoiceCodec"
    Public Const VoiceRecord As String = "VoiceRecord"
End Class
