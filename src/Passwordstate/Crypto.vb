Imports System.IO
Imports System.Text
Imports System.Security.Cryptography


Namespace Passwordstate

	Public Class Crypto

#Region "Functions"

        Public Function CheckNullByte(ByVal myObject As Object) As Byte()
            '***************************************************************************
            ' Routine:  CheckNullByte
            ' Description:  Returns an empty array if a database field contains a null value 
            '
            '***************************************************************************
            Dim myValue(-1) As Byte

            If myObject IsNot DBNull.Value Then
                myValue = myObject
            End If

            Return myValue
        End Function

        Public Shared Function ToHexString(ByVal hex As Byte()) As String
            '************************************
            ' Function:    ToHexString
            ' Description: Returns HexSting from Byte Array
            '************************************
            If (hex Is Nothing) Then
                Return Nothing
            End If

            If (hex.Length = 0) Then
                Return [String].Empty
            End If

            Dim _sb As New StringBuilder()

            For Each h As Byte In hex
                _sb.Append(h.ToString("x2"))
            Next

            Return _sb.ToString()

        End Function

        Public Shared Function ToHexBytes(ByVal HexString As String) As Byte()
            '************************************
            ' Function:    ToHexBytes
            ' Description: Returns Byte Array from HexString
            '************************************ 
            Dim hexLen As Integer = HexString.Length
            Dim ba() As Byte = New Byte(hexLen / 2 - 1) {}
            For i As Integer = 0 To hexLen - 1 Step 2
                ba(i / 2) = Convert.ToByte(HexString.Substring(i, 2), 16)
            Next
            Return ba
        End Function

        Public Shared Function Combine(ByVal ParamArray arrays As Byte()()) As Byte()

            Dim rv(arrays.Sum(Function(a) a.Length) - 1) As Byte
            Dim offset As Integer = 0
            For Each array As Byte() In arrays
                System.Buffer.BlockCopy(array, 0, rv, offset, array.Length)
                offset += array.Length
            Next
            Return rv
        End Function

        Public Shared Function AES_Encrypt(ByVal myString As String) As Byte()
            '************************************
            ' Function:    AES_Encrypt
            ' Description: Used to Encrypt Data Before Storage in the Database 
            '************************************
            Dim myByte(-1) As Byte


            If FIPSMode = False Then
                Dim myenc As New RijndaelManaged

                myenc.KeySize = 256
                myenc.BlockSize = 256
                myenc.Key = EncryptionKey
                myenc.GenerateIV()
                myByte = encryptStringToBytes_AES(myString, myenc.Key, myenc.IV)
                myByte = Combine(myByte, myenc.IV)
                myenc.Dispose()
                myenc = Nothing
            Else
                Dim myenc As New AesCryptoServiceProvider
                myenc.BlockSize = 128
                myenc.KeySize = 256
                myenc.Key = EncryptionKey
                myenc.GenerateIV()
                myenc.Mode = CipherMode.CBC
                myenc.Padding = PaddingMode.PKCS7
                Dim plainText As Byte() = Encoding.Default.GetBytes(myString)
                Using transform As ICryptoTransform = myenc.CreateEncryptor()
                    Dim cipherText As Byte() = transform.TransformFinalBlock(plainText, 0, plainText.Length)
                    cipherText = Combine(cipherText, myenc.IV)
                    myByte = cipherText
                End Using
                myenc.Dispose()
                myenc = Nothing
            End If

            Return myByte
        End Function

        Public Shared Function AES_Decrypt(myByte As Byte()) As String
            '************************************
            ' Function:    AES_Decrypt
            ' Description: Used to Decrypt Data from the Database for Viewing
            '************************************
            Dim DecryptedString As String = ""

            If Encoding.Default.GetString(myByte) <> "" Then

                If FIPSMode = False Then

                    Dim myenc As New RijndaelManaged

                    myenc.KeySize = 256
                    myenc.BlockSize = 256

                    ' The ciphertext is followed by the 32-byte IV (see AES_Encrypt); both are
                    ' split off as bytes, which no text encoding may alter.
                    Dim tempIV As Byte() = myByte.Skip(myByte.Length - 32).ToArray()

                    Dim cipherText As Byte() = myByte.Take(myByte.Length - 32).ToArray()

                    myenc.Key = EncryptionKey
                    myenc.IV = tempIV

                    DecryptedString = decryptStringFromBytes_AES(cipherText, myenc.Key, myenc.IV)

                    myenc.Dispose()
                    myenc = Nothing
                    tempIV = Nothing
                Else

                    ' The ciphertext is followed by the 16-byte IV, split off as bytes.
                    Dim tempIV As Byte() = myByte.Skip(myByte.Length - 16).ToArray()

                    Using myenc As New AesCryptoServiceProvider
                        myenc.BlockSize = 128
                        myenc.KeySize = 256
                        myenc.Key = EncryptionKey
                        myenc.Mode = CipherMode.CBC
                        myenc.Padding = PaddingMode.PKCS7
                        myenc.IV = tempIV

                        myByte = myByte.Take(myByte.Length - 16).ToArray()

                        Using transform As ICryptoTransform = myenc.CreateDecryptor()
                            Dim plainText As Byte() = transform.TransformFinalBlock(myByte, 0, myByte.Length)
                            DecryptedString = Encoding.Default.GetString(plainText)
                        End Using
                    End Using

                    myByte = Nothing
                    tempIV = Nothing
                End If
            End If
            Return DecryptedString
        End Function

        Public Shared Function encryptStringToBytes_AES(ByVal plainText As String, ByVal Key As Byte(), ByVal IV As Byte()) As Byte()
            '************************************
            ' Function:    encryptStringToBytes_AES
            ' Description: Encrypts the String
            '************************************

            ' Check arguments.
            If plainText Is Nothing OrElse plainText.Length <= 0 Then
                Throw New ArgumentNullException("plainText")
            End If

            If Key Is Nothing OrElse Key.Length <= 0 Then
                Throw New ArgumentNullException("Key")
            End If

            If IV Is Nothing OrElse IV.Length <= 0 Then
                Throw New ArgumentNullException("IV")
            End If

            Dim msEncrypt As MemoryStream = Nothing
            Dim csEncrypt As CryptoStream = Nothing
            Dim swEncrypt As StreamWriter = Nothing
            Dim aesAlg As RijndaelManaged = Nothing

            Try
                ' Create a RijndaelManaged object
                ' with the specified key and IV.
                aesAlg = New RijndaelManaged
                aesAlg.KeySize = 256
                aesAlg.BlockSize = 256
                aesAlg.Key = Key
                aesAlg.IV = IV

                ' Create an encryptor to perform the stream transform.
                Dim encryptor As ICryptoTransform = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV)

                ' Create the streams used for encryption.
                msEncrypt = New MemoryStream
                csEncrypt = New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)
                swEncrypt = New StreamWriter(csEncrypt)

                'Write all data to the stream.
                swEncrypt.Write(plainText)
            Finally
                ' Clean things up.

                If Not (swEncrypt Is Nothing) Then
                    swEncrypt.Close()
                    swEncrypt.Dispose()
                End If

                ' Clean things up.
                If Not (csEncrypt Is Nothing) Then
                    csEncrypt.Close()
                    csEncrypt.Dispose()
                End If

                ' Clean things up.
                If Not (msEncrypt Is Nothing) Then
                    msEncrypt.Close()
                    msEncrypt.Dispose()
                End If

                ' Clean things up.
                If Not (aesAlg Is Nothing) Then
                    aesAlg.Clear()
                    aesAlg.Dispose()
                End If

            End Try

            ' Return the encrypted bytes from the memory stream.
            Return msEncrypt.ToArray()

        End Function

        Public Shared Function decryptStringFromBytes_AES(ByVal cipherText As Byte(), ByVal Key As Byte(), ByVal IV As Byte()) As String
            '************************************
            ' Function:    decryptStringFromBytes_AES
            ' Description: Decrypts the String
            '************************************

            ' Check arguments.
            If cipherText Is Nothing OrElse cipherText.Length <= 0 Then
                Throw New ArgumentNullException("cipherText")
            End If

            If Key Is Nothing OrElse Key.Length <= 0 Then
                Throw New ArgumentNullException("Key")
            End If

            If IV Is Nothing OrElse IV.Length <= 0 Then
                Throw New ArgumentNullException("IV")
            End If

            ' Declare the streams used to decrypt to.  
            Dim msDecrypt As MemoryStream = Nothing
            Dim csDecrypt As CryptoStream = Nothing
            Dim srDecrypt As StreamReader = Nothing
            Dim aesAlg As RijndaelManaged = Nothing

            ' Holds the decrypted bytes from the decrypting stream in a string.
            Dim plaintext As String = Nothing

            Try
                aesAlg = New RijndaelManaged
                aesAlg.KeySize = 256
                aesAlg.BlockSize = 256
                aesAlg.Key = Key
                aesAlg.IV = IV

                ' Create a decryptor 
                Dim decryptor As ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)

                ' Create the streams 
                msDecrypt = New MemoryStream(cipherText)
                csDecrypt = New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)
                srDecrypt = New StreamReader(csDecrypt)

                ' Read 
                plaintext = srDecrypt.ReadToEnd()

            Finally
                ' Clean things up.

                If Not (srDecrypt Is Nothing) Then
                    srDecrypt.Close()
                    srDecrypt.Dispose()
                End If

                ' Clean things up.
                If Not (csDecrypt Is Nothing) Then
                    csDecrypt.Close()
                    csDecrypt.Dispose()
                End If

                ' Clean things up.
                If Not (msDecrypt Is Nothing) Then
                    msDecrypt.Close()
                    msDecrypt.Dispose()
                End If

                ' Clean things up.
                If Not (aesAlg Is Nothing) Then
                    aesAlg.Clear()
                    aesAlg.Dispose()
                End If

            End Try

            Return plaintext

        End Function

        Public Function XORDecryption(ByVal CodeKey As String, ByVal DataIn As String) As String
            ' ****************************************************************
            ' FUNCTION:     XORDecryption()
            ' PURPOSE:      This function performs the decryption functions based
            '               BitWise exclusive or truth table.
            ' PARAMETER(S): ByVal DataIn As String = Data to be decrypted
            '               ByVal CodeKey As String = Key used for decryption
            ' RETURNS:      (function name) = Decrypted String 
            ' ****************************************************************

            Dim i As Long
            Dim TempData As String = "" ' Initialize the TempData variable
            Dim X As Integer
            Dim Y As Integer

            For i = 1 To Len(DataIn) / 2
                X = Val("&H" & Mid(DataIn, (2 * i) - 1, 2)) ' Convert two hex bytes to asc
                Y = Asc(Mid(CodeKey, i Mod Len(CodeKey) + 1, 1)) ' Convert code key character to asc
                TempData = TempData & Chr(X Xor Y) ' Append one char at a time to TempData
            Next
            Return TempData ' Return the decrypted string

        End Function

        Public Function XOREncryption(ByVal CodeKey As String, ByVal DataIn As String) As String
            ' ****************************************************************
            ' FUNCTION:     XOREncryption()
            ' PURPOSE:      This function performs the encryption functions based
            '               on BitWise exclusive or truth table.
            ' PARAMETER(S): ByVal DataIn As String = Data to be encrypted
            '               ByVal CodeKey As String = Key used for encryption
            ' RETURNS:      (function name) = Encrypted String 
            ' ****************************************************************

            Dim i As Long
            Dim TempData As String = "" ' Initialize the output variable
            Dim PtrData As String
            Dim X As Integer
            Dim Y As Integer

            For i = 1 To Len(DataIn)
                X = Asc(Mid(DataIn, i, 1)) ' Convert char to asc
                Y = Asc(Mid(CodeKey, i Mod Len(CodeKey) + 1, 1)) ' Convert code key character to asc
                PtrData = Hex(X Xor Y) ' Perform the bitwise exclusive or
                ' Make sure that the string lenght of PtrData is correct otherwise
                ' pad the PtrData with a zero.
                If Len(PtrData) = 1 Then
                    PtrData = "0" & PtrData
                End If
                TempData = TempData & PtrData ' Append one hex char at a time to TempData
            Next
            Return TempData ' Return the encrypted Data

        End Function

#End Region

    End Class

End Namespace
