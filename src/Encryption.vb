Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Module Encryption

    ''' <summary>
    ''' Decrypts base64 text enciphered with AES-128 in CBC mode. The SHA-256 hash of the password
    ''' gives the key (first 16 bytes) and the IV (last 16 bytes).
    ''' </summary>
    Public Function DecryptString128Bit(ByVal cipherText As String, ByVal password As String) As String
        Dim hash As Byte()
        Using sha As SHA256 = SHA256.Create()
            hash = sha.ComputeHash(Encoding.UTF8.GetBytes(password))
        End Using
        Using aes As Aes = Aes.Create()
            aes.KeySize = 128
            aes.Key = hash.Take(16).ToArray()
            aes.IV = hash.Skip(16).ToArray()
            Using decryptor = aes.CreateDecryptor()
                Dim cipherBytes As Byte() = Convert.FromBase64String(cipherText)
                Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(cipherBytes, 0, cipherBytes.Length))
            End Using
        End Using
    End Function

End Module
