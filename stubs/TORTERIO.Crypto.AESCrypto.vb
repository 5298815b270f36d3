' Stand-in for the host platform's TORTERIO.Crypto.AESCrypto: real AES with a key and IV derived
' (Rfc2898DeriveBytes) from a caller-given password and salt; the cipher text is Base64.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace TORTERIO.Crypto

    Public Class AESCrypto

        Public Shared Function EncryptByPassword(text As String, password As String, salt As String) As String
            Using alg As Aes = CreateAes(password, salt), ms As New MemoryStream()
                Using cs As New CryptoStream(ms, alg.CreateEncryptor(), CryptoStreamMode.Write)
                    Dim data As Byte() = Encoding.UTF8.GetBytes(If(text, ""))
                    cs.Write(data, 0, data.Length)
                End Using
                Return Convert.ToBase64String(ms.ToArray())
            End Using
        End Function

        Public Shared Function DecryptByPassword(cipherBase64 As String, password As String, salt As String) As String
            Using alg As Aes = CreateAes(password, salt), ms As New MemoryStream()
                Using cs As New CryptoStream(ms, alg.CreateDecryptor(), CryptoStreamMode.Write)
                    Dim data As Byte() = Convert.FromBase64String(cipherBase64)
                    cs.Write(data, 0, data.Length)
                End Using
                Return Encoding.UTF8.GetString(ms.ToArray())
            End Using
        End Function

        ''' <summary>AES-256/CBC; key and IV from password and salt. A salt shorter than the
        ''' 8 bytes Rfc2898DeriveBytes needs is replaced by its SHA-256 hash.</summary>
        Private Shared Function CreateAes(password As String, salt As String) As Aes
            Dim saltBytes As Byte() = Encoding.UTF8.GetBytes(If(salt, ""))
            If saltBytes.Length < 8 Then
                Using sha As SHA256 = SHA256.Create()
                    saltBytes = sha.ComputeHash(saltBytes)
                End Using
            End If
            Dim alg As Aes = Aes.Create()
            Using kdf As New Rfc2898DeriveBytes(If(password, ""), saltBytes)
                alg.Key = kdf.GetBytes(32)
                alg.IV = kdf.GetBytes(16)
            End Using
            Return alg
        End Function
    End Class

End Namespace
