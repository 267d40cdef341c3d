' Stores TicketConfig as XML in a file under the application path. Init must run before Save or
' Load because it sets FileName. It also starts the client's ticket notification when DCLIENT
' exists. SaveSignature does a load, change and save, so the other settings are kept.
Imports BELREDOR.Common
Imports System.IO
Imports System.Xml.Serialization
Public Class TicketConfigHelper

    Public Shared FileName As String

    Public Shared Sub Init(ByVal appPath As String)
        Try
            FileName = Path.Combine(appPath, "Desk.xml")
            If (DCLIENT IsNot Nothing) Then
                DCLIENT.InitTicketNotification()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub Save(ByVal tConfig As TicketConfig)
        ' This overwrites the whole file. Exceptions are not caught here and reach the caller.
        Using writer As New StreamWriter(FileName)
            Dim serializer As New XmlSerializer(tConfig.GetType())
            serializer.Serialize(writer, tConfig)
            writer.Flush()
        End Using
    End Sub

    Public Shared Function Load() As TicketConfig
        If Not File.Exists(FileName) Then
            ' A missing file gives Nothing. TryCast also gives Nothing when the deserialized
            ' object is not a TicketConfig.
            Return Nothing
        End If

        Using stream As FileStream = File.OpenRead(FileName)
            Dim serializer As New XmlSerializer(GetType(TicketConfig))
            Return TryCast(serializer.Deserialize(stream), TicketConfig)
        End Using
    End Function

    Public Shared Sub SaveSignature(ByVal val As Boolean)
        Try
            Dim tConfig As TicketConfig = Load()
            If (tConfig Is Nothing) Then
                ' Starting from defaults when no file exists yet.
                tConfig = New TicketConfig()
            End If
            tConfig.IsSignature = val
            Save(tConfig)
            ' The in-memory flag changes only after the file write succeeds.
            DCLIENT.IsSignature = val
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
