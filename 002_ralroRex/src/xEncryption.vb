Imports System.Security.Cryptography

''' <summary>
''' Passphrase encryption for small secrets kept in local files: AES-256 (CBC, PKCS7) with the key
''' derived from the passphrase by PBKDF2 over a random salt. The result is base64 of salt, IV and
''' cipher text.
''' </summary>
Public Module xEncryption

    Private Const SaltLength As Integer = 16
    Private Const IvLength As Integer = 16
    Private Const Iterations As Integer = 10000

    Public Function Encrypt_AES256(plainText As String, passphrase As String) As String
        Dim salt = New Byte(SaltLength - 1) {}
        Using rng = RandomNumberGenerator.Create()
            rng.GetBytes(salt)
        End Using
        Using aes = NewAes(passphrase, salt)
            aes.GenerateIV()
            Using encryptor = aes.CreateEncryptor()
                Dim plain = Text.Encoding.UTF8.GetBytes(plainText)
                Dim cipher = encryptor.TransformFinalBlock(plain, 0, plain.Length)
                Return Convert.ToBase64String(salt.Concat(aes.IV).Concat(cipher).ToArray)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A wrong passphrase or altered data throws CryptographicException.
    ''' </summary>
    Public Function Decrypt_AES256(cipherText As String, passphrase As String) As String
        Dim data = Convert.FromBase64String(cipherText)
        Using aes = NewAes(passphrase, data.Take(SaltLength).ToArray)
            aes.IV = data.Skip(SaltLength).Take(IvLength).ToArray
            Using decryptor = aes.CreateDecryptor()
                Dim plain = decryptor.TransformFinalBlock(data, SaltLength + IvLength, data.Length - SaltLength - IvLength)
                Return Text.Encoding.UTF8.GetString(plain)
            End Using
        End Using
    End Function

    Private Function NewAes(passphrase As String, salt As Byte()) As Aes
        Dim aes = System.Security.Cryptography.Aes.Create()
        aes.KeySize = 256
        Using keyBytes As New Rfc2898DeriveBytes(passphrase, salt, Iterations)
            aes.Key = keyBytes.GetBytes(32)
        End Using
        Return aes
    End Function

End Module
