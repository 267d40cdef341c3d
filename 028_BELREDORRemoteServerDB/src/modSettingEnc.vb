Imports System
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Public Module modSettingEnc
    Private _encKey As String = "ENCRYPTION_KEY_PLACEHOLDER"

    Sub Main()

    End Sub

    Public Function EncryptStr(ByVal vstrTextToBeEncrypted As String) As String
        Return EncryptStr(vstrTextToBeEncrypted, _encKey)
    End Function


    Public Function EncryptStr(ByVal vstrTextToBeEncrypted As String, ByVal vstrEncryptionKey As String) As String

        Dim bytValue() As Byte
        Dim intTemp As Integer
        Dim intTemp2 As Integer
        Dim stmMemoryStream As MemoryStream
        Dim objCryptoStream As CryptoStream
        Dim objRijndaelManaged As RijndaelManaged

        'Intitialization Vector.  16 digits minimum. Can be anything
        Dim bytIV() As Byte = {&H79, &HF1, &HA, 1, &H84, &H4A, &HB, &H27, &HFF, &H5B, &H2D, &H4E, &HE, &HD3, &H16, &H3E}
        Dim bytInput() As Byte
        Dim strReturnValue As String
        Dim bytEncryptKey() As Byte

        stmMemoryStream = New MemoryStream

        Try

            'Strip any null characters from string 
            vstrTextToBeEncrypted = StripNullCharacters(vstrTextToBeEncrypted)

            'convert the text to a byte array -- Also
            'ENCODING BOX: if the text is going to be 
            'exchanged between computers of different 
            'cultures, be sure to stick with one 
            'encoding (UTF8 is best) so that an 
            'exchange between unlike computers uses 
            'the same encoding.
            bytInput = Encoding.UTF8.GetBytes(vstrTextToBeEncrypted.ToCharArray)

            'Make sure key is exact length as required
            intTemp = Len(vstrEncryptionKey)
            If intTemp >= 32 Then
                vstrEncryptionKey = Left(vstrEncryptionKey, 32)
            Else
                intTemp = Len(vstrEncryptionKey)
                intTemp2 = 32 - intTemp
                vstrEncryptionKey = vstrEncryptionKey & StrDup(intTemp2, "X")
            End If

            'go from standard string to byte array (it 
            'truncates any extra character off the 
            'end automatically)
            bytEncryptKey = Encoding.UTF8.GetBytes(vstrEncryptionKey.ToCharArray)

            objRijndaelManaged = New RijndaelManaged()

            objCryptoStream = New CryptoStream(stmMemoryStream,
            objRijndaelManaged.CreateEncryptor(bytEncryptKey, bytIV),
                CryptoStreamMode.Write)

            'take the converted text and encrypt it
            With objCryptoStream
                .Write(bytInput, 0, bytInput.Length)
                .FlushFinalBlock()
            End With

            'Convert encrypted data from a memory 
            'stream to a byte array.These are the 
            'encrypted bytes you want to store.
            bytValue = stmMemoryStream.ToArray()

            'take the byte array of encrypted bytes and
            'convert it into a string and return that 
            'string
            stmMemoryStream.Close()
            objCryptoStream.Close()

            strReturnValue = Convert.ToBase64String(bytValue)

        Catch
            strReturnValue = ""
        End Try

        Return strReturnValue

    End Function


    Public Function DecryptStr(ByVal vstrStringToBeDecrypted As String) As String
        Return DecryptStr(vstrStringToBeDecrypted, _encKey)
    End Function


    Public Function DecryptStr(ByVal vstrStringToBeDecrypted As String, ByVal vstrDecryptionKey As String) As String

        Dim bytDataToBeDecrypted() As Byte
        Dim bytTemp() As Byte
        Dim intTemp1 As Integer
        Dim intTemp2 As Integer
        Dim memoryStream As MemoryStream
        Dim bytDecryptionKey() As Byte
        Dim bytIV() As Byte = {&H79, &HF1, &HA, 1, &H84, &H4A, &HB, &H27, &HFF, &H5B, &H2D, &H4E, &HE, &HD3, &H16, &H3E}
        Dim objRijndaelManaged As New RijndaelManaged
        Dim objCryptoStream As CryptoStream
        Dim strReturnValue As String = String.Empty

        Try

            'convert from Base64 to binary
            bytDataToBeDecrypted = Convert.FromBase64String(vstrStringToBeDecrypted)

            'Make sure key is exact length as required
            intTemp1 = Len(vstrDecryptionKey)
            If intTemp1 >= 32 Then
                vstrDecryptionKey = Left(vstrDecryptionKey, 32)
            Else
                intTemp1 = Len(vstrDecryptionKey)
                intTemp2 = 32 - intTemp1
                vstrDecryptionKey = vstrDecryptionKey & StrDup(intTemp2, "X")
            End If

            'go from standard string to byte array (it 
            'truncates any extra character off the 
            'end automatically)
            bytDecryptionKey = Encoding.UTF8.GetBytes(vstrDecryptionKey.ToCharArray)

            'since decrypted text will always be smaller 
            'than encrypted data byte array, we know
            'a buffer that size is enough
            ReDim bytTemp(bytDataToBeDecrypted.Length)
            memoryStream = New MemoryStream(bytDataToBeDecrypted)

            objCryptoStream = New CryptoStream(memoryStream,
                objRijndaelManaged.CreateDecryptor(bytDecryptionKey, bytIV),
                    CryptoStreamMode.Read)

            'Use objCryptoStream to conversion
            objCryptoStream.Read(bytTemp, 0, bytTemp.Length)
            memoryStream.Close()
            objCryptoStream.Close()

            'convert the now decrypted data to a string
            'ENCODING BOX: if the text is going to be 
            'exchanged between computers of different 
            'cultures, be sure to stick with one 
            'encoding (UTF8 is best) so that an 
            'exchange between unlike computers uses 
            'the same encoding.
            strReturnValue = Encoding.UTF8.GetString(bytTemp)
            'Strip any null characters from string 
            strReturnValue = StripNullCharacters(strReturnValue)
        Catch
            strReturnValue = ""
        End Try
        Return strReturnValue

    End Function


    Public Function StripNullCharacters(ByVal vstrStringWithNulls As String) As String
        Dim intPos As Integer
        Dim strReturnValue As String

        intPos = 1
        strReturnValue = vstrStringWithNulls

        While intPos > 0
            intPos = InStr(intPos, vstrStringWithNulls, vbNullChar)
            If intPos > 0 Then
                strReturnValue = Left(strReturnValue, intPos - 1) &
                        Right(strReturnValue, Len(strReturnValue) - intPos)
            End If
            If intPos > strReturnValue.Length Then Exit While
        End While

        Return strReturnValue
    End Function

    Public Function GenerateUniqueUnmber(ByVal data As String) As String
        If String.IsNullOrEmpty(data) Then Return ""

        Dim i As Integer
        Dim ch As String = ""
        Dim str As Char() = data.ToCharArray()
        Dim total As Integer
        For i = 0 To str.Length - 1
            total += AscW(str(i))
        Next
        Return CStr(total)

    End Function

End Module
