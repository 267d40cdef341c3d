' Persists the drive settings as an XML file named drive.cfg beside the executing assembly. Init
' resolves that path into the shared FileName field. Load calls Init lazily, while Save expects
' FileName to be set already. GetDrivePath wraps Load and gives an empty string when no file
' exists.
Imports BELREDOR.Plugin
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

Namespace BELREDOR.Drive
Public Class DriveConfigHelper

    Public Shared FileName As String

    Public Shared Sub Init()
        Try
            DriveConfigHelper.FileName = GetPath("drive.cfg")

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Shared Function GetPath(ByVal cfgFileName As String)
        Dim directoryName As String

        ' Getting path  
        Dim codeBase As String = System.Reflection.Assembly.GetExecutingAssembly.CodeBase

        Dim codeBaseUri As New UriBuilder(codeBase)
        Dim assemblyPath As String = Uri.UnescapeDataString(codeBaseUri.Path)
        directoryName = Path.GetDirectoryName(assemblyPath)
        Return Path.Combine(directoryName, cfgFileName)
    End Function


    Shared Sub Save(tConfig As DriveConfigArgs)
        Using writer As New System.IO.StreamWriter(DriveConfigHelper.FileName)
            Dim x As New XmlSerializer(tConfig.GetType)
            x.Serialize(writer, tConfig)
            writer.Flush()

        End Using

    End Sub

    Shared Function Load() As DriveConfigArgs
        If String.IsNullOrEmpty(DriveConfigHelper.FileName) = True Then
            Call DriveConfigHelper.Init()
        End If

        If System.IO.File.Exists(DriveConfigHelper.FileName) = False Then
            Return Nothing
        End If

        Using reader = System.IO.File.OpenRead(DriveConfigHelper.FileName)
            Dim x As New XmlSerializer(GetType(DriveConfigArgs))
            ' A DTD in the file makes reading fail instead of being processed, and no external
            ' resource is resolved. Any read or parse exception propagates to the caller.
            Dim settings As New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing}
            Using safeReader = XmlReader.Create(reader, settings)
                Return TryCast(x.Deserialize(safeReader), DriveConfigArgs)
            End Using

        End Using

    End Function

    Shared Function GetDrivePath() As String
        Try
            Dim cPath = String.Empty

            Dim tConfig = DriveConfigHelper.Load()
            If tConfig IsNot Nothing Then
                cPath = tConfig.DrivePath


            End If

            Return cPath

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function


End Class
End Namespace
