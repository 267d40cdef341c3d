Imports System.IO
Imports System.Xml.Serialization
Imports BELREDOR.Plugin

''' <summary>
''' Saves a TaskConfig as XML and loads it back, at the path stored by Init, which must run first
''' because both methods use that shared path. SaveDeleteClosedTaskDay loads the current settings,
''' or starts from new ones when none exist, changes the closed-task day count, and writes the whole
''' object back.
''' </summary>
Public Class TaskConfigHelper
    Public Shared FileName As String
    Public Shared Sub Init(appPath As String)
        Try
            FileName = appPath
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Public Shared Sub Save(tConfig As TaskConfig)
        ' StreamWriter replaces any existing file, so each Save writes the complete object.
        Using streamWriter As StreamWriter = New StreamWriter(FileName)
            Dim x As XmlSerializer = New XmlSerializer(tConfig.GetType())
            x.Serialize(streamWriter, tConfig)
            streamWriter.Flush()
        End Using
    End Sub

    Public Shared Function Load() As TaskConfig
        ' A missing file yields Nothing instead of an exception, and callers then choose their own
        ' defaults.
        If File.Exists(FileName) = False Then Return Nothing
        Using fileStream = File.OpenRead(FileName)
            Dim x As XmlSerializer = New XmlSerializer(GetType(TaskConfig))
            Return TryCast(x.Deserialize(fileStream), TaskConfig)
        End Using
    End Function
    Public Shared Sub SaveDeleteClosedTaskDay(day As Short)
        Try
            Dim mdConfig = Load()
            If mdConfig Is Nothing Then
                mdConfig = New TaskConfig()
            End If
            mdConfig.DeleteClosedTask = day
            Save(mdConfig)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

End Class
Public Class TaskConfig
    Public DeleteClosedTask As Short

End Class
