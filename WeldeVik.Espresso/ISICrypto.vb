Public Class ISICrypto
    'local enum to distinguish between encryption and decryption
    Friend Enum CryptoMode
        Encrypt2 = 1
        Decrypt2 = 2
        Encrypt = Encrypt2
        Decrypt = Decrypt2
        Rijndael = 3
        Base64x2 = 4
    End Enum

    ''' <summary>
    ''' Encrypts or decrypts the specified file.
    ''' </summary>
    ''' <param name="inFile">The file that is to be encrypted or decrypted.</param>
    ''' <param name="outFile">The file where the encrypted or decrypted data should go in.</param>
    ''' <param name="encryptedPassword">The password that was used to encrypt the data with.</param>
    ''' <param name="salt">The salt to use with the decryption.</param>
    Friend Shared Sub ProcessFiles( _
                ByVal [inFile] As String, _
                ByVal [outFile] As String, _
                ByVal [encryptedPassword] As Byte(), _
                ByVal [salt] As Byte(), _
                ByVal [cryptProvider] As CryptoMode)
        'try to open the files
        Dim inStream, outStream As IO.FileStream
        Dim inException, inRetryException, outException, outRetryException As Exception
        Try
            inStream = New IO.FileStream(inFile, IO.FileMode.Open, IO.FileAccess.Read)
        Catch eIn As Exception
            inException = eIn
            Try
                inStream = New IO.FileStream(inFile, IO.FileMode.Open, IO.FileAccess.Read)
            Catch eIn2 As Exception
                inRetryException = eIn2
                Throw inException
            End Try
        End Try
        Try
            outStream = New IO.FileStream(outFile, IO.FileMode.OpenOrCreate, IO.FileAccess.Write)
        Catch eOut As Exception
            outException = eOut
            Try
                outStream = New IO.FileStream(outFile, IO.FileMode.OpenOrCreate, IO.FileAccess.Write)
            Catch eOut2 As Exception
                outRetryException = eOut2
                Throw outException
            End Try
        End Try

        Try
            ProcessStreams(inStream, outStream, [encryptedPassword], [salt], [cryptProvider])
        Finally
            inStream.Close()
            inStream = Nothing
            outStream.Flush()
            outStream.Close()
            outStream = Nothing
        End Try
    End Sub

    Friend Shared Function TransformText( _
                ByVal [inText] As String, _
                ByVal [ID] As String, _
                ByVal [C] As String, _
                ByVal [cryptProvider] As CryptoMode) As String
        'get the key and IV
        Dim textBytes() As Byte
        Dim key() As Byte
        Dim IV() As Byte
        Dim outBytes() As Byte
        Dim unicodeEncoding As New System.Text.UnicodeEncoding()
        ' Cipher text travels as Base64, so a decryption reads it back from Base64.
        textBytes = If([cryptProvider] = CryptoMode.Decrypt2, Convert.FromBase64String(inText), unicodeEncoding.GetBytes(inText))
        key = FitBytesToLength(ID, 8, New System.Text.UTF8Encoding())
        IV = FitBytesToLength(C, 8, New System.Text.UTF8Encoding())

        Dim fOut As New System.IO.MemoryStream
        Dim ct As Security.Cryptography.ICryptoTransform
        Dim cry As New System.Security.Cryptography.DESCryptoServiceProvider
        Dim cs As System.Security.Cryptography.CryptoStream

        Select Case [cryptProvider]
            Case CryptoMode.Encrypt2
                ct = cry.CreateEncryptor(key, IV)
            Case CryptoMode.Decrypt2
                ct = cry.CreateDecryptor(key, IV)
        End Select

        cs = New System.Security.Cryptography.CryptoStream(fOut, ct, System.Security.Cryptography.CryptoStreamMode.Write)

        cs.Write(textBytes, 0, textBytes.Length)
        cs.FlushFinalBlock()

        outBytes = fOut.ToArray
        Return If([cryptProvider] = CryptoMode.Decrypt2, unicodeEncoding.GetString(outBytes), Convert.ToBase64String(outBytes))

    End Function

    Friend Shared Function TransformBytes( _
                ByVal [inFile] As Byte(), _
                ByVal [ID] As String, _
                ByVal [C] As String, _
                ByVal [cryptProvider] As CryptoMode) As Byte()
        'get the key and IV

        Dim salt() As Byte
        Dim IV() As Byte
        salt = FitBytesToLength(ID, 8, New System.Text.UTF8Encoding())
        IV = FitBytesToLength(C, 8, New System.Text.UTF8Encoding())

        Dim outStream As New System.IO.MemoryStream

        Dim cry As New System.Security.Cryptography.DESCryptoServiceProvider
        Dim ct As Security.Cryptography.ICryptoTransform

        Select Case [cryptProvider]
            Case CryptoMode.Encrypt2
                ct = cry.CreateEncryptor(salt, IV)
            Case CryptoMode.Decrypt2
                ct = cry.CreateDecryptor(salt, IV)
        End Select


        Dim cs As Security.Cryptography.CryptoStream = New Security.Cryptography.CryptoStream(outStream, ct, Security.Cryptography.CryptoStreamMode.Write)
        cs.Write(inFile, 0, inFile.Length)
        cs.FlushFinalBlock()

        Return outStream.ToArray

    End Function

    Friend Shared Sub ProcessStreams(ByVal instream As System.IO.Stream, ByVal outstream As System.IO.Stream, _
        ByVal password() As Byte, ByVal salt() As Byte, ByVal provider As CryptoMode)

        outstream.Position = 0
        Dim bData(4095) As Byte
        Dim cs As Security.Cryptography.CryptoStream
        Dim BytesRead As Integer
        Dim totalBytesWritten As Long = 0

        Dim cry As New Security.Cryptography.DESCryptoServiceProvider
        Dim padLength As Integer
        Dim err As String
        Select Case provider
            Case CryptoMode.Encrypt2
                cs = New Security.Cryptography.CryptoStream(outstream, _
                cry.CreateEncryptor(password, salt), _
                Security.Cryptography.CryptoStreamMode.Write)
                err = Register.GetString(1528)
            Case CryptoMode.Decrypt2
                cs = New Security.Cryptography.CryptoStream(outstream, _
                    cry.CreateDecryptor(password, salt), _
                    Security.Cryptography.CryptoStreamMode.Write)
                err = Register.GetString(1529)
        End Select
        'must pad the stream to an 8 byte boundary
        padLength = 8 - CInt(instream.Length) Mod 8

        instream.Position = 0
        outstream.Position = 0
        Do While totalBytesWritten < (instream.Length + padLength)
            If instream.Position < instream.Length Then
                BytesRead = instream.Read(bData, 0, bData.Length)
            Else
                BytesRead = padLength
                Array.Clear(bData, 0, BytesRead)
            End If
            If instream.Position = instream.Length Then
                Array.Clear(bData, BytesRead, bData.Length - BytesRead)
                If bData.Length > BytesRead + padLength Then
                    If totalBytesWritten <> instream.Length Then BytesRead += padLength
                End If
            End If

            cs.Write(bData, 0, BytesRead)
            totalBytesWritten += BytesRead
        Loop

    End Sub

    Friend Const pad As Integer = 128
    Friend Shared Function FitBytesToLength(ByVal txt As String, ByVal length As Integer, ByRef encoding As System.Text.Encoding) As Byte()
        If Len(txt) = 0 Then
            Throw New Exception(Register.GetString(1530))
        End If

        Dim charFactor As Single
        Select Case True
            Case TypeOf encoding Is System.Text.UnicodeEncoding
                charFactor = 2
            Case TypeOf encoding Is System.Text.UTF7Encoding, TypeOf encoding Is System.Text.UTF8Encoding
                charFactor = 1.5
            Case Else
                charFactor = 1
        End Select

        Do While Len(txt) * charFactor < length
            txt = txt & Asc(txt).ToString(Register.GetString(1531))
        Loop

        Dim returnArray(length - 1) As Byte

        Dim retData() As Byte
        retData = encoding.GetBytes(txt)

        Dim counter As Integer
        If retData.Length > length Then
            For counter = 0 To length - 1
                returnArray(counter) = retData(counter)
            Next
        ElseIf retData.Length < length Then
            For counter = retData.Length To length - 1
                returnArray(counter) = retData(counter - retData.Length)
            Next
        Else
            returnArray = retData
        End If

        Return returnArray

    End Function

    Public Shared Function EncryptRijndael(ByVal plainText As String, ByVal passPhrase As String, ByVal saltValue As String, ByVal hashAlgorithm As RijndaelHashAlgorithm, ByVal passwordIterations As Int32, ByVal initVector As String, ByVal keySize As RijndaelKeySize) As String

        ' Convert strings into byte arrays. 
        Dim initVectorBytes() As Byte
        initVectorBytes = System.Text.Encoding.ASCII.GetBytes(initVector)

        Dim saltValueBytes() As Byte
        saltValueBytes = System.Text.Encoding.ASCII.GetBytes(saltValue)

        ' Convert our plaintext into a byte array.  
        Dim plainTextBytes() As Byte
        plainTextBytes = System.Text.Encoding.UTF8.GetBytes(plainText)

        Dim password As New Security.Cryptography.PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm.ToString(), passwordIterations)

        Dim keyBytes() As Byte
        keyBytes = password.GetBytes(keySize \ 8)

        Dim symmetricKey As New Security.Cryptography.RijndaelManaged()
        symmetricKey.Mode = Security.Cryptography.CipherMode.CBC

        Dim encryptor As Security.Cryptography.ICryptoTransform = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)

        Dim cipherTextStream As New IO.MemoryStream()
        Dim cryptoStream As New Security.Cryptography.CryptoStream(cipherTextStream, encryptor, Security.Cryptography.CryptoStreamMode.Write)

        cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
        cryptoStream.FlushFinalBlock()

        Dim cipherTextBytes() As Byte
        cipherTextBytes = cipherTextStream.ToArray

        cipherTextStream.Close()
        cryptoStream.Close()

        Return Convert.ToBase64String(cipherTextBytes)

    End Function

    Public Shared Function DecryptRijndael(ByVal cipherText As String, ByVal passPhrase As String, ByVal saltValue As String, ByVal hashAlgorithm As RijndaelHashAlgorithm, ByVal passwordIterations As Int32, ByVal initVector As String, ByVal keySize As RijndaelKeySize) As String

        ' Convert strings defining encryption key characteristics into byte arrays. 
        Dim initVectorBytes() As Byte
        initVectorBytes = System.Text.Encoding.ASCII.GetBytes(initVector)

        Dim saltValueBytes() As Byte
        saltValueBytes = System.Text.Encoding.ASCII.GetBytes(saltValue)

        ' Convert our ciphertext into a byte array. 
        Dim cipherTextBytes() As Byte
        cipherTextBytes = Convert.FromBase64String(cipherText)

        ' First, we must create a password, from which the key will 
        ' be derived.  This password will be generated from the specified 
        ' passphrase and salt value.  The password will be created using 
        ' the specified hash algorithm.  Password creation can be done in 
        ' several iterations.   
        Dim password As New Security.Cryptography.PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm.ToString(), passwordIterations)

        ' Use the password to generate pseudo-random bytes for the encryption key.  
        ' Specify the size of the key in bytes (instead of bits).  
        Dim keyBytes() As Byte
        keyBytes = password.GetBytes(keySize \ 8)

        ' Create uninitialized Rijndael encryption object.  
        Dim symmetricKey As New Security.Cryptography.RijndaelManaged()

        ' It is reasonable to set encryption mode to Cipher Block Chaining  
        ' (CBC). Use default options for other symmetric key parameters.  
        symmetricKey.Mode = Security.Cryptography.CipherMode.CBC

        ' Generate decryptor from the existing key bytes and initialization  
        ' vector. Key size will be defined based on the number of the key  
        ' bytes.  
        Dim decryptor As Security.Cryptography.ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)

        ' Define memory stream which will be used to hold encrypted data.  
        Dim memoryStream As New IO.MemoryStream(cipherTextBytes)

        ' Define the stream used to decrypt the data.  
        Dim cryptoStream As New Security.Cryptography.CryptoStream(memoryStream, decryptor, Security.Cryptography.CryptoStreamMode.Read)

        ' Since at this point we don't know what the size of decrypted data  
        ' will be, allocate the buffer long enough to hold ciphertext;  
        ' plaintext is never longer than ciphertext.  
        Dim plainTextBytes(cipherTextBytes.Length) As Byte

        ' Start decrypting.  
        Dim decryptedByteCount As Int32 = cryptoStream.Read(plainTextBytes, 0, plainTextBytes.Length)

        ' Close both streams.  
        memoryStream.Close()
        cryptoStream.Close()

        ' Convert decrypted data into a string.  
        ' Let us assume that the original plaintext string was UTF8-encoded.  

        ' Return decrypted string.  
        Return System.Text.Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)
    End Function

    ''' <summary>
    ''' Encrypt - encrypts a text string with a key phrase
    ''' </summary>
    ''' <param name="stringToEncrypt">text string to encrypt</param>
    ''' <param name="key">key phrase to encrypt the text with</param>
    ''' <returns>An encrypted string</returns>
    ''' <remarks>The encrypted text string can be decrypted using the Decrypt method</remarks>
    Public Shared Function Encrypt(ByVal stringToEncrypt As String, ByVal key As String, ByVal iv As String) As String
        Dim su As New System.Text.UTF8Encoding
        Dim text() As Byte = su.GetBytes(stringToEncrypt)

        'string to be returned to application 
        Dim cryptedPass As String

        'set up work area for encryption  
        Dim ms As New IO.MemoryStream
        Try

            'create the symmetric algorithm
            Dim cry As Security.Cryptography.SymmetricAlgorithm = Security.Cryptography.SymmetricAlgorithm.Create(Register.GetString(1532))
            Try
                'set the key and IV 
                cry.KeySize = ISICrypto.pad
                cry.Key = Convert.FromBase64String(key)
                cry.IV = Convert.FromBase64String(iv)
                cry.Mode = Security.Cryptography.CipherMode.ECB
                cry.Padding = Security.Cryptography.PaddingMode.PKCS7

                'encrypt the text we are passed - put result in memory stream we created above 
                Dim cs As New Security.Cryptography.CryptoStream(ms, cry.CreateEncryptor(cry.Key, cry.IV), Security.Cryptography.CryptoStreamMode.Write)

                cs.Write(text, 0, text.Length)
                cs.Close()

                'Get the ciphertext that was created 
                Dim outString() As Byte
                outString = ms.ToArray
                cryptedPass = Convert.ToBase64String(outString)

            Finally
                cry.Clear()
            End Try

        Finally
            If (ms IsNot Nothing) Then
                ms.Close()
            End If
        End Try

        Return cryptedPass
    End Function

    ''' <summary>
    ''' Decrypt - Decrypts text that was encrypted using the Encrypt method
    ''' </summary>
    ''' <param name="stringToEncrypt">text string to decrypt</param>
    ''' <param name="key">key to use in decrypting the text</param>
    Public Shared Function Decrypt(ByVal stringToEncrypt As String, ByVal key As String, ByVal iv As String) As String
        'convert the Base64 string that Encrypt returns to a byte array
        Dim su As New System.Text.UTF8Encoding
        Dim text() As Byte = Convert.FromBase64String(stringToEncrypt)

        'string to be returned to application 
        Dim uncryptedPass As String

        'set up work area for decryption ... let's re-use memory streams 
        Dim ms As New IO.MemoryStream
        Try

            'create the symmetric algorithm
            Dim cry As Security.Cryptography.SymmetricAlgorithm = Security.Cryptography.SymmetricAlgorithm.Create(Register.GetString(1532))
            Try
                'set the key and IV 
                cry.KeySize = ISICrypto.pad
                cry.Key = Convert.FromBase64String(key)
                cry.IV = Convert.FromBase64String(iv)
                cry.Mode = Security.Cryptography.CipherMode.ECB
                cry.Padding = Security.Cryptography.PaddingMode.PKCS7

                'decrypt the text.we are passed - put result in memory stream 
                Dim cs As New Security.Cryptography.CryptoStream(ms, cry.CreateDecryptor(cry.Key, cry.IV), Security.Cryptography.CryptoStreamMode.Write)

                cs.Write(text, 0, text.Length)
                cs.Close()

                'create result 
                Dim outString() As Byte
                outString = ms.ToArray
                uncryptedPass = su.GetString(outString)

            Finally
                cry.Clear()
            End Try
        Finally
            If (ms IsNot Nothing) Then
                ms.Close()
            End If
        End Try

        Return uncryptedPass
    End Function

    ''' <summary>
    ''' Gets the byte from a string.
    ''' </summary>
    Public Shared Function GetByteArray(ByVal Data As String) As Byte()
        Dim ret(Data.Length - 1) As Byte
        Dim counter As Integer
        For counter = 0 To Data.Length - 1
            ret(counter) = CType(AscW(Data.Substring(counter, 1)), Byte)
        Next
        Return ret
    End Function


    Friend Shared Sub ProcessFileWithKey( _
        ByVal inFile As String, _
        ByVal outFile As String, _
        ByVal encryptedPassword() As Byte, _
        ByVal salt() As Byte, _
        ByVal cryptProvider As CryptoMode, _
        ByVal PublicDataString As String)

        Dim inStream As New IO.FileStream(inFile, IO.FileMode.Open, IO.FileAccess.Read)
        Dim outStream As New IO.FileStream(outFile, IO.FileMode.OpenOrCreate, IO.FileAccess.Write)

        ISICrypto.ProcessStreamsRsa(inStream, outStream, encryptedPassword, salt, cryptProvider, PublicDataString)

        inStream.Close()
        inStream = Nothing
        outStream.Flush()
        outStream.Close()
        outStream = Nothing

    End Sub

    Friend Shared Sub ProcessStreamsRsa( _
        ByVal instream As System.IO.Stream, _
        ByVal outstream As System.IO.Stream, _
        ByVal encryptedPassword() As Byte, _
        ByVal saltValue() As Byte, _
        ByVal cryptProvider As CryptoMode, _
        ByVal publicData As String)

        outstream.Position = 0
        Dim bData(4096) As Byte
        Dim BytesRead As Integer
        Dim totalBytesWritten As Integer = 0
        Dim totalBytesLength As Long = instream.Length

        Dim RSAObj As New Security.Cryptography.RSACryptoServiceProvider

        Dim prov As String
        Select Case cryptProvider
            Case CryptoMode.Encrypt2
                prov = Register.GetString(1528)
                RSAObj.PersistKeyInCsp = False
            Case CryptoMode.Decrypt2
                prov = Register.GetString(1529)
        End Select

        Do While totalBytesWritten < totalBytesLength
            BytesRead = instream.Read(bData, 0, 4096)

            Select Case cryptProvider
                Case CryptoMode.Encrypt2
                    bData = RSAObj.Encrypt(bData, False)
                Case CryptoMode.Decrypt2
                    bData = RSAObj.Decrypt(bData, False)
            End Select

            outstream.Write(bData, totalBytesWritten, BytesRead)

            totalBytesWritten += BytesRead

        Loop

        RSAObj.Clear()
        RSAObj = Nothing

    End Sub

    Public Function Create256bitKeyFromPassword(ByVal password As String) As String
        Dim sha As Security.Cryptography.SHA256Managed
        Dim hash() As Byte
        Dim passwordBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(password)
        sha = New Security.Cryptography.SHA256Managed()
        hash = sha.ComputeHash(passwordBytes)
        Return Convert.ToBase64String(hash)
    End Function

    Friend Shared Sub EncryptFile(ByVal inFile As String, ByVal outFile As String, ByVal key As Byte(), ByVal salt As Byte(), ByVal mode As CryptoMode)
        ProcessFiles(inFile, outFile, key, salt, mode)
    End Sub

    Friend Shared Function DeriveKey(ByVal txt As String, ByVal length As Integer, ByVal encoding As System.Text.Encoding) As Byte()
        Return FitBytesToLength(txt, length, encoding)
    End Function

    ''' <summary>Decrypts bytes with Rijndael, key and IV fitted from the given texts.</summary>
    Friend Shared Function Decrypt(ByVal data As Byte(), ByVal key As String, ByVal iv As String, ByVal mode As CryptoMode) As Byte()
        Using cry As New Security.Cryptography.RijndaelManaged()
            Dim transform As Security.Cryptography.ICryptoTransform = cry.CreateDecryptor(FitBytesToLength(key, 32, System.Text.Encoding.UTF8), FitBytesToLength(iv, 16, System.Text.Encoding.UTF8))
            Return transform.TransformFinalBlock(data, 0, data.Length)
        End Using
    End Function

    Friend Shared Sub LoadKeys(ByVal password As String, ByRef key As String, ByRef iv As String)
        Routines.GetEncryptionKeys(password, key, iv)
    End Sub

    Friend Shared Function GetKeyBytes(ByVal txt As String, ByVal length As Integer, ByVal encoding As System.Text.Encoding) As Byte()
        Return FitBytesToLength(txt, length, encoding)
    End Function

    ''' <summary>Decrypts inFile into outFile (the DES stream of ProcessFiles).</summary>
    Friend Shared Sub Decrypt3DESFile(ByVal inFile As String, ByVal outFile As String, ByVal key As Byte(), ByVal salt As Byte(), ByVal mode As CryptoMode)
        ProcessFiles(inFile, outFile, key, salt, CryptoMode.Decrypt2)
    End Sub

    Public Enum RijndaelHashAlgorithm As Integer
        SHA1 = 0
        MD5 = 1
    End Enum

    Public Enum RijndaelKeySize As Integer
        Small = 128
        Medium = 192
        Large = 256
    End Enum

End Class
