Imports System.Security.Cryptography
Imports System.Text
Imports System.IO

Public Module modSettingEnc

    Sub Main()

    End Sub


    Function EncryptStr(ByVal vstrTextToBeEncrypted As String, ByVal vstrEncryptionKey As String) As String
        '==================================================================
        ' Procedure:  EncryptStr     (Function)
        '
        ' Abstract:   This function accepts a string parameter along with
        '             an encryption key string parameter, removes any null
        '             characters, then encrypts the text based on the
        '             encryption key and returns the encrypted string
        '
        ' Returns:    Encrypted string
        '
        ' Inputs:     vstrTextToBeEncrypted - Text to be encrypted
        '             vstrEncryptionKey - Encryption key
        '
        ' Outputs:    None
        '
        ' Notes:      None
        '
        '==================================================================

        Dim bytValue() As Byte
        Dim bytKey() As Byte
        Dim InitVec() As Byte =
            {&H79, &HF1, &HA, &H1, &H84, &H4A, &HB, &H27, _
             &HFF, &H5B, &H2D, &H4E, &HE, &HD3, &H16, &H3E}
        Dim lngEncryptionKeyLen As Int32
        Dim msEncodedString As New MemoryStream()
        Dim CryptoStream As CryptoStream
        Dim bytEncoded() As Byte
        Try

#Disable Warning BC42016 ' A non-numeric literal was implicitly converted to a numeric constant.
            ' Strip any null characters
            vstrTextToBeEncrypted = StripNullCharacters(vstrTextToBeEncrypted)
            'Value to encrypt
            bytValue = Encoding.UTF8.GetBytes(vstrTextToBeEncrypted.ToCharArray)

            'Check length of encryption key
            lngEncryptionKeyLen = Len(vstrEncryptionKey)
            'Make sure encryption key is 32 characters long
            If lngEncryptionKeyLen < 32 Then
                vstrEncryptionKey = vstrEncryptionKey & StrDup(32 - Len(vstrEncryptionKey), "X")
            Else
                'Truncate the encryption key if it is more than 32 characters long
                vstrEncryptionKey = Left(vstrEncryptionKey, 32)
            End If
            'Get the array of bytes
            bytKey = Encoding.UTF8.GetBytes(vstrEncryptionKey.ToCharArray)

            Dim RMCrypto As New System.Security.Cryptography.RijndaelManaged

            CryptoStream = New CryptoStream(msEncodedString, _
                                            RMCrypto.CreateEncryptor(bytKey, _
                                            InitVec), _
                                            CryptoStreamMode.Write)

            CryptoStream.Write(bytValue, 0, bytValue.Length)

            'Set the final block of data to be encrypted
            CryptoStream.FlushFinalBlock()

            bytEncoded = msEncodedString.ToArray

            msEncodedString.Close()
            CryptoStream.Close()

            'Return the encoded string
            Return Convert.ToBase64String(bytEncoded)
#Enable Warning BC42016 ' A non-numeric literal was implicitly converted to a numeric constant.

        Catch

            'Return empty value
            Return ""

        End Try

    End Function

    Function DecryptStr(ByVal vstrStringToBeDecrypted As String, ByVal vstrDecryptionKey As String) As String
        '==================================================================
        ' Procedure:  DecryptStr     (Function)
        '
        ' Abstract:   This function accepts an encrypted string and a
        '             decryption key, and returns the original (decrypted)
        '             string
        '
        ' Returns:    Decrypted string
        '
        ' Inputs:     vstrStringToBeDecrypted - String to be decrypted
        '             vstrDecryptionKey - Decryption key
        '
        ' Outputs:    None
        '
        ' Notes:      None
        '
        '==================================================================

        Dim bytValue() As Byte
        Dim InitVec() As Byte =
            {&H79, &HF1, &HA, &H1, &H84, &H4A, &HB, &H27, _
             &HFF, &H5B, &H2D, &H4E, &HE, &HD3, &H16, &H3E}
        Dim lngDecryptionKeyLen As Int32
        Dim bytTemp() As Byte
        Dim bytDecryptionKey() As Byte
        Dim RMCrypto As New System.Security.Cryptography.RijndaelManaged
        Dim msDecodedString As MemoryStream
        Dim CryptoStream As CryptoStream
        Dim strReturnString As String = String.Empty
        Try
#Disable Warning BC42016 ' A non-numeric literal was implicitly converted to a numeric constant.

            ' Convert base64 encoded string to Byte
            bytValue = Convert.FromBase64String(vstrStringToBeDecrypted)
            ' Check length of decryption key
            lngDecryptionKeyLen = Len(vstrDecryptionKey)

            'Make sure decryption key is 32 characters long
            If lngDecryptionKeyLen < 32 Then
                vstrDecryptionKey = vstrDecryptionKey & StrDup(32 - Len(vstrDecryptionKey), "X")
            Else
                'Truncate the decryption key if it is more than 32 characters long
                vstrDecryptionKey = Left(vstrDecryptionKey, 32)
            End If

            'Convert decryption key to byte array
            bytDecryptionKey = Encoding.UTF8.GetBytes(vstrDecryptionKey.ToCharArray)

            'Set buffer size
            ReDim bytTemp(bytValue.Length)

            ' Create memory stream containing encoded string
            msDecodedString = New MemoryStream(bytValue)

            ' Create a CryptoStream and pass it the Rijndael decryptor
            ' Read from it to decode the string
            CryptoStream = New CryptoStream(msDecodedString, _
                                            RMCrypto.CreateDecryptor(bytDecryptionKey, _
                                            InitVec), _
                                            CryptoStreamMode.Read)
            ' Extract the decoded string into byte array
            CryptoStream.Read(bytTemp, 0, bytTemp.Length)

            ' Close stream
            msDecodedString.Close()
            CryptoStream.Close()

            ' Convert to string
            strReturnString = Encoding.UTF8.GetString(bytTemp)

            ' Remove any null characters
            strReturnString = StripNullCharacters(strReturnString)

            ' Return to calling procedure
            DecryptStr = strReturnString
#Enable Warning BC42016 ' A non-numeric literal was implicitly converted to a numeric constant.
        Catch

            Return ""

        End Try

    End Function

    Function StripNullCharacters(ByVal vstrStringWithNulls As String) As String
        '==================================================================
        ' Procedure:  StripNullCharacters     (Function)
        '
        ' Abstract:   This function accepts a string possibly containing
        '             embedded null characters and returns a new string
        '             with all null characters removed
        '
        ' Returns:    New string without null characters
        '
        ' Inputs:     vstrStringWithNulls - Original string
        '
        ' Outputs:    None
        '
        ' Notes:      None
        '
        '==================================================================

        Dim intPosition As Int32
        Dim strReturnString As String
#Disable Warning BC42016 ' A non-numeric literal was implicitly converted to a numeric constant.

        intPosition = 1
        strReturnString = vstrStringWithNulls

        Do While intPosition > 0

            intPosition = InStr(intPosition, vstrStringWithNulls, vbNullChar)

            If intPosition > 0 Then
                strReturnString =
                    Left$(strReturnString, intPosition - 1) & _
                    Right$(strReturnString, Len(strReturnString) - intPosition)
            End If

            If intPosition > strReturnString.Length Then
                Exit Do
            End If

        Loop
#Enable Warning BC42016 ' A non-numeric literal was implicitly converted to a numeric constant.

        ' Return to calling procedure
        StripNullCharacters = strReturnString

    End Function

    Public Function GenerateUniqueUnmber(ByVal data As String) As String
        If String.IsNullOrEmpty(data) Then
            Return ""
        End If
        Dim ret As String = ""
        Dim cArray() As Char = data.ToCharArray
        Dim total As Integer
        Dim intLoopCounter As Integer
        For intLoopCounter = 0 To cArray.Length - 1
            total += AscW(cArray(intLoopCounter))
        Next

        Return total
    End Function

End Module
