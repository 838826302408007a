' Encrypts and decrypts strings with Rijndael, using a key and IV derived by PBKDF2 from the
' EncryptionPassword app setting. Encrypt turns UTF-16 text into Base64 ciphertext and Decrypt
' reverses it. Each call builds a fresh deriver through GetSecretKey.
Imports System.IO
Imports System.Security.Cryptography
Imports System
Imports System.Text

Namespace PasswordSecurity
Friend Class Migrator

    Friend Shared Function Encrypt(ByVal inputText As String) As String
        Using secureKey = GetSecretKey()
            Using algorithm = New RijndaelManaged
                ' Successive GetBytes calls continue one derived stream, so the first 32 bytes are
                ' the key and the next 16 are the IV; Decrypt must request them in this same order
                ' to get the same pair.
                Using encryptor = algorithm.CreateEncryptor(secureKey.GetBytes(32), secureKey.GetBytes(16))
                    Using ms = New MemoryStream
                        Using cs = New CryptoStream(ms, encryptor, CryptoStreamMode.Write)
                            Dim inputBytes() As Byte = Encoding.Unicode.GetBytes(inputText)
                            cs.Write(inputBytes, 0, inputBytes.Length)
                            ' With the default PKCS7 padding, "abc" gives 6 UTF-16 bytes, which
                            ' are padded to one 16-byte block that Base64 renders as 24
                            ' characters.
                            cs.FlushFinalBlock()
                            Dim encrypted() As Byte = ms.ToArray

                            ms.Close()
                            cs.Close()

                            Return Convert.ToBase64String(encrypted)
                        End Using
                    End Using
                End Using
            End Using
        End Using
    End Function

    Friend Shared Function Decrypt(ByVal inputText As String) As String
        Dim bytes() As Byte = Convert.FromBase64String(inputText)
        Using secureKey = GetSecretKey()
            Using algorithm = New RijndaelManaged()
                Using decryptor = algorithm.CreateDecryptor(secureKey.GetBytes(32), secureKey.GetBytes(16))
                    Using ms = New MemoryStream(bytes)
                        Using cs As New CryptoStream(ms, decryptor, CryptoStreamMode.Read)
                            ' VB sizes arrays by upper bound, so this buffer holds bytes.Length +
                            ' 1 bytes, never fewer than the plaintext, and only bytesRead of them
                            ' are decoded.
                            Dim outputBytes(bytes.Length) As Byte
                            Dim bytesRead As Integer = cs.Read(outputBytes, 0, outputBytes.Length)

                            ms.Close()
                            cs.Close()

                            Return Encoding.Unicode.GetString(outputBytes, 0, bytesRead)
                        End Using
                    End Using
                End Using
            End Using
        End Using
    End Function

    Private Shared Function GetSecretKey() As Rfc2898DeriveBytes
        ' The encryption password is the appSetting EncryptionPassword of the application's configuration.
        Dim password = System.Configuration.ConfigurationManager.AppSettings("EncryptionPassword")
        ' The salt is the ASCII text of the password's hash code, so it depends only on the
        ' password.
        Return New Rfc2898DeriveBytes(password, Encoding.ASCII.GetBytes(password.GetHashCode.ToString))
    End Function
End Class
End Namespace
