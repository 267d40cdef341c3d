' Loads, looks up and installs X.509 certificates from PFX files and Windows certificate stores,
' and refreshes two certificate files kept in the working directory. Most helpers build an
' X509Certificate2 from a file and password, then log or show any error and return a default value
' instead of throwing. UpdateAppleCertificate ties these together: it checks the license key's
' expiry and reads the current certificate's expiry through GetCertificateExpireDate. Only when
' that certificate date has passed does it download both files to a temporary folder and copy them
' over the working-directory copies.
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Security
Imports System.Net
Imports BELREDOR.Plugin
Imports BELREDOR.ValvaTec

Public Class CertificateHelper

    ''' <summary>
    ''' Returns the first match, including expired or untrusted certificates, because validOnly is
    ''' False. The Finally closes the store even on the Return paths. Any exception, such as a
    ''' failure to open the store, makes the function fall through and return Nothing.
    ''' </summary>
    Public Shared Function FindCertificate(location As StoreLocation, name As StoreName, findType As X509FindType,
                                           findValue As String) As X509Certificate2
        Try

            Dim store As New X509Store(name, location)

            Try
                store.Open(OpenFlags.ReadWrite)
                Dim matches As X509Certificate2Collection = store.Certificates.Find(findType, findValue, False)
                If matches.Count > 0 Then
                    Return matches(0)
                Else
                    Return Nothing
                End If
            Finally
                store.Close()
            End Try

        Catch ex As Exception
        End Try
    End Function

    Public Shared Function CheckCertificate(fileName As String, password As String) As Boolean
        Try
            ' Constructing the certificate is the whole check: a wrong password or an unreadable
            ' file throws, which shows a message box and returns False.
            Dim cert As New X509Certificate2(fileName, password)

            Return True
        Catch ex As Exception
            MsgBox("Custom Certificate: " & ex.Message)
            Return False
        End Try
    End Function

    Public Shared Sub ImportCert(location As StoreLocation, name As StoreName, fileName As String, password As String)
        Try

            ' MachineKeySet with PersistKeySet stores the private key in the machine key container
            ' and keeps it after this object is released, so the certificate stays usable from the
            ' store.
            Dim cert As New X509Certificate2(fileName, password, X509KeyStorageFlags.MachineKeySet Or X509KeyStorageFlags.PersistKeySet)

            Dim store As New X509Store(name, location)

            Try
                store.Open(OpenFlags.ReadWrite)

                ' Add importCertificate to store
                store.Add(cert)
            Finally
                store.Close()
            End Try

        Catch ex As Exception
            Func.AppendFile("ImportCert", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when the file cannot be loaded.
    ''' </summary>
    Public Shared Function GetCertThumbPrint(fileName As String, password As String) As String
        Try
            Dim cert As New X509Certificate2(fileName, password)
            If (cert IsNot Nothing) Then
                Return cert.Thumbprint
            End If
        Catch ex As Exception
            Func.AppendFile("GetCertThumbPrint", ex)
        End Try
    End Function

    ''' <summary>
    ''' On failure the function returns the default Date, which is earlier than Now. Callers such as
    ''' UpdateAppleCertificate therefore treat an unreadable or missing certificate as expired.
    ''' </summary>
    Public Shared Function GetCertificateExpireDate(fileName As String, password As String) As Date
        Try
            Dim cert As New X509Certificate2(fileName, password)
            If (cert IsNot Nothing) Then
                Return ConvertDateString(cert.GetExpirationDateString)
            End If
        Catch ex As Exception
            Func.AppendFile("GetCertThumbPrint", ex)
        End Try
    End Function

    Public Shared Sub UpdateAppleCertificate(companyName As String, lsKey As String)
        Try
            Dim key As ILSKeyValidation = Nothing

            If (lsKey.StartsWith("OUMS")) Then
                key = New OMNewPerpetualKeyValidation(companyName)
            ElseIf (lsKey.StartsWith("OUMP")) Then
                key = New OMNewAnnualKeyValidation(companyName)
            ElseIf (lsKey.StartsWith("OMP")) Then
                key = New OMPartialKeyValidation()
            ElseIf (lsKey.StartsWith("OMS")) Then
                key = New OMProKeyValidation()
            End If

            ' An unrecognised key prefix leaves key as Nothing and ends the update.
            If (key Is Nothing) Then
                Exit Sub
            End If

            Dim app_expire_date = key.GetExpireDate(lsKey)

            If (Now.Date > app_expire_date) Then
                'License expired
                Exit Sub
            End If

            ' This is a relative file name, so it resolves against the current directory, the same
            ' folder the new files are copied into below.
            Dim apple_cert_expire_date = GetCertificateExpireDate("appleclient.p12", "<certificate-password>")
            If (apple_cert_expire_date > Now) Then
                Exit Sub
            End If

            Dim path = IO.Path.Combine(IO.Path.Combine(KnownFolders.GetPath(KnownFolder.MusicLibrary), "Output Messenger Server"), "Temp")
            If (Not IO.Directory.Exists(path)) Then
                IO.Directory.CreateDirectory(path)
            End If

            ' Files are downloaded to a temporary folder first, so a failed download throws before
            ' the working-directory copy is deleted.
            Dim temp_file = IO.Path.Combine(path, IO.Path.GetFileName("appleclient.p12"))
            Dim bin_path = System.Environment.CurrentDirectory

            SetSecurityProtocol()

            If (IO.File.Exists(temp_file)) Then
                IO.File.Delete(temp_file)
            End If

            Using client_server = New WebClient()
                client_server.DownloadFile(BELREDOR.Plugin.ModCommon.APPLE_CERTIFICATE_URI, temp_file)
            End Using

            Dim client_path = IO.Path.Combine(bin_path, "appleclient.p12")
            ' File.Delete does not throw when the file is absent, so a first install works.
            ' File.Copy would throw if the target still existed, which is why the delete comes
            ' first.
            IO.File.Delete(client_path)
            IO.File.Copy(temp_file, client_path)

            IO.File.Delete(temp_file)

            '################# COPY VOICE FILE ####################
            temp_file = IO.Path.Combine(path, IO.Path.GetFileName("appleclient_v.p12"))

            If (IO.File.Exists(temp_file)) Then
                IO.File.Delete(temp_file)
            End If

            Using client_server_voice = New WebClient()
                client_server_voice.DownloadFile(BELREDOR.Plugin.ModCommon.APPLE_VOICE_CERTIFICATE_URI, temp_file)
            End Using

            client_path = IO.Path.Combine(bin_path, "appleclient_v.p12")
            IO.File.Delete(client_path)
            IO.File.Copy(temp_file, client_path)

            IO.File.Delete(temp_file)
        Catch ex As Exception
            ' Any failure ends the update. If the second download fails, the first certificate has
            ' already been replaced.
            Func.AppendFile(ex)
        End Try
    End Sub

End Class
