Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Encrypts the text the program stores (the login password). AES-256 in CBC mode with PKCS7 padding; the key is
''' derived from the key string by PBKDF2 (Rfc2898DeriveBytes, HMAC-SHA1, 10000 iterations) with a random salt.
''' The result is Base64 of salt (16 bytes) + IV (16 bytes) + cipher text.
''' </summary>
Public Class Encryption

#Region "Constants"
    Private Const SaltSize As Integer = 16
    Private Const Iterations As Integer = 10000
#End Region

#Region "Methods"
    Public Shared Function Encrypt(ByVal plainText As String, ByVal key As String) As String
        Dim salt(SaltSize - 1) As Byte
        Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            rng.GetBytes(salt)
        End Using

        Using derive As New Rfc2898DeriveBytes(If(key, ""), salt, Iterations),
              aes As Aes = Aes.Create()
            aes.Key = derive.GetBytes(32)
            aes.GenerateIV()
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7

            Using output As New MemoryStream()
                output.Write(salt, 0, salt.Length)
                output.Write(aes.IV, 0, aes.IV.Length)
                Using encryptor As ICryptoTransform = aes.CreateEncryptor(),
                      crypto As New CryptoStream(output, encryptor, CryptoStreamMode.Write)
                    Dim data As Byte() = Encoding.UTF8.GetBytes(If(plainText, ""))
                    crypto.Write(data, 0, data.Length)
                    crypto.FlushFinalBlock()
                    Return Convert.ToBase64String(output.ToArray())
                End Using
            End Using
        End Using
    End Function
#End Region

End Class
