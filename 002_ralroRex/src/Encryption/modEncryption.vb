Imports System.Security.Cryptography

Namespace Encryption
''' <summary>
''' Card data encrypted with the merchant's public key ("RSA v2"), so that only the gateway can read
''' it. The text is "RSAv2:" and then, base64 and joined by ":", the AES key encrypted with the
''' RSA key (OAEP), the AES IV, and the card data encrypted with AES-256 (CBC, PKCS7).
''' </summary>
Public Module modEncryption

    Public Const RSAv2Prefix As String = "RSAv2:"

    Public Function RSA_IsEncryptedV2CardData(data As String) As Boolean
        Return Nz(data, "").StartsWith(RSAv2Prefix)
    End Function

    ''' <summary>
    ''' True for card data in the clear: track data or a card number that is neither masked,
    ''' reader-encrypted, a token nor already RSA v2.
    ''' </summary>
    Public Function RequiresRSAv2Encryption(data As String) As Boolean
        data = Nz(data, "").Trim
        If data = "" OrElse RSA_IsEncryptedV2CardData(data) Then Return False
        If solvodexParse.solvodexParse.Encrypted(data) OrElse solvodexParse.solvodexParse.EncryptedSwipe(data) Then Return False
        If solvodexParse.solvodexParse.IsMagstripe(data) Then Return True
        Return IsNumeric_0to9(data) AndAlso data.Length >= 13 AndAlso solvodexValidate.CreditCard.LuhnCheck(data)
    End Function

    ''' <summary>
    ''' Encrypts data with the merchant's public key, given as RSA key XML or as base64 of it.
    ''' </summary>
    Public Function RSAv2_EncryptTransactionData(publicKey As String, data As String) As String
        If publicKey.IsNullOrWhiteSpace Then Throw New MissingRequiredValueException("Missing Encryption Key (L3)")
        Dim keyXml = If(publicKey.TrimStart.StartsWith("<"), publicKey, Text.Encoding.UTF8.GetString(Convert.FromBase64String(publicKey)))
        Using aes = System.Security.Cryptography.Aes.Create()
            aes.KeySize = 256
            aes.GenerateKey()
            aes.GenerateIV()
            Dim plain = Text.Encoding.UTF8.GetBytes(data)
            Dim cipher As Byte()
            Using encryptor = aes.CreateEncryptor()
                cipher = encryptor.TransformFinalBlock(plain, 0, plain.Length)
            End Using
            Using rsa As New RSACryptoServiceProvider
                rsa.FromXmlString(keyXml)
                Return RSAv2Prefix & String.Join(":", Convert.ToBase64String(rsa.Encrypt(aes.Key, True)), Convert.ToBase64String(aes.IV), Convert.ToBase64String(cipher))
            End Using
        End Using
    End Function

End Module
End Namespace
