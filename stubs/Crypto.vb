' Stand-in for the host's library ISH.Crypto, on System.Security.Cryptography: AES-CBC over
' Base64 text whose first 16 bytes are the IV, and a key derived from a password and a salt.
Imports System.Security.Cryptography
Imports System.Text

Namespace ISH.Crypto

    Public Class AESCrypto

        Public Shared Function Decrypt(ByVal cipherText As String, ByVal key As String) As String
            Dim data As Byte() = Convert.FromBase64String(cipherText)
            Using algorithm As Aes = Aes.Create()
                algorithm.Key = Convert.FromBase64String(key)
                algorithm.IV = data.Take(16).ToArray()
                Using decryptor As ICryptoTransform = algorithm.CreateDecryptor()
                    Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(data, 16, data.Length - 16))
                End Using
            End Using
        End Function

    End Class

    Public Class PasswordDeriveBytes

        ''' <summary>
        ''' PBKDF2 over the password, salted with the SHA-256 hash of the salt text.
        ''' </summary>
        Public Shared Function DeriveBytes(ByVal count As Integer, ByVal password As String, ByVal salt As String) As Byte()
            Using sha As SHA256 = SHA256.Create(), kdf As New Rfc2898DeriveBytes(password, sha.ComputeHash(Encoding.UTF8.GetBytes(salt)), 10000)
                Return kdf.GetBytes(count)
            End Using
        End Function

    End Class

End Namespace
