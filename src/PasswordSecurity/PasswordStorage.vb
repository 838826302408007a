Namespace PasswordSecurity

''' <summary>
''' Salted PBKDF2 (Rfc2898DeriveBytes) password hashes, stored as one string:
''' "iterations:salt:hash", with salt and hash in Base64.
''' </summary>
Friend Class PasswordStorage

    Private Const Iterations As Integer = 10000
    Private Const SaltBytes As Integer = 24
    Private Const HashBytes As Integer = 24

    ''' <summary>
    ''' A new random salt on every call, so the same password gives a different string each time.
    ''' </summary>
    Public Shared Function CreateHash(password As String) As String
        Dim salt(SaltBytes - 1) As Byte
        Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
            rng.GetBytes(salt)
        End Using
        Dim hash As Byte() = Pbkdf2(password, salt, Iterations, HashBytes)
        Return Iterations & ":" & Convert.ToBase64String(salt) & ":" & Convert.ToBase64String(hash)
    End Function

    ''' <summary>
    ''' Recomputes the hash with the salt and iteration count that storedHash holds.
    ''' </summary>
    Public Shared Function VerifyPassword(password As String, storedHash As String) As Boolean
        Dim parts As String() = storedHash.Split(":"c)
        Dim expected As Byte() = Convert.FromBase64String(parts(2))
        Dim actual As Byte() = Pbkdf2(password, Convert.FromBase64String(parts(1)), CInt(parts(0)), expected.Length)
        Return expected.SequenceEqual(actual)
    End Function

    Private Shared Function Pbkdf2(password As String, salt As Byte(), iterationCount As Integer, length As Integer) As Byte()
        Using derive As New System.Security.Cryptography.Rfc2898DeriveBytes(password, salt, iterationCount)
            Return derive.GetBytes(length)
        End Using
    End Function

End Class

End Namespace
