Imports System.Security.Cryptography

''' <summary>Byte helpers of ISICrypto.</summary>
Friend NotInheritable Class Utilities

    ''' <summary>Reads the text EncryptRijndael returns (Base64) back into bytes.</summary>
    Public Shared Function StringToByteArray(ByVal text As String) As Byte()
        Return Convert.FromBase64String(text)
    End Function

    Public Shared Function RSAEncryption(ByVal rsa As RSACryptoServiceProvider, ByVal data As Byte(), ByVal useOaep As Boolean) As Byte()
        Return rsa.Encrypt(data, useOaep)
    End Function

    Public Shared Function RSADecryption(ByVal rsa As RSACryptoServiceProvider, ByVal data As Byte(), ByVal useOaep As Boolean) As Byte()
        Return rsa.Decrypt(data, useOaep)
    End Function

End Class
