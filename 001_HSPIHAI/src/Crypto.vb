Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Symmetric encryption of settings stored in HAI.ini (the MySQL root password). The text is
''' encrypted with AES under a key derived from the given key string; the random IV leads the
''' cipher text, and the whole is stored as Base64.
''' </summary>
Module Crypto

    Public Function Encrypt(ByVal text As String, ByVal key As String) As String
        Using aes As Aes = Aes.Create()
            aes.Key = DeriveKey(key)
            aes.GenerateIV()
            Using ms As New MemoryStream()
                ms.Write(aes.IV, 0, aes.IV.Length)
                Using cs As New CryptoStream(ms, aes.CreateEncryptor(), CryptoStreamMode.Write)
                    Dim plain() As Byte = Encoding.UTF8.GetBytes(text)
                    cs.Write(plain, 0, plain.Length)
                End Using
                Return Convert.ToBase64String(ms.ToArray())
            End Using
        End Using
    End Function

    Public Function Decrypt(ByVal text As String, ByVal key As String) As String
        Dim data() As Byte = Convert.FromBase64String(text)
        Using aes As Aes = Aes.Create()
            aes.Key = DeriveKey(key)
            Dim iv(aes.BlockSize \ 8 - 1) As Byte
            Array.Copy(data, iv, iv.Length)
            aes.IV = iv
            Using ms As New MemoryStream(data, iv.Length, data.Length - iv.Length)
                Using cs As New CryptoStream(ms, aes.CreateDecryptor(), CryptoStreamMode.Read)
                    Using sr As New StreamReader(cs, Encoding.UTF8)
                        Return sr.ReadToEnd()
                    End Using
                End Using
            End Using
        End Using
    End Function

    Private Function DeriveKey(ByVal key As String) As Byte()
        Using sha As SHA256 = SHA256.Create()
            Return sha.ComputeHash(Encoding.UTF8.GetBytes(key))
        End Using
    End Function

End Module
