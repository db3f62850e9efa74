Imports System.Security.Cryptography

''' <summary>
''' Salted PBKDF2 password hashes, stored as one string "salt:hash", both in Base64.
''' </summary>
Public Class PasswordHash
    Private Const SaltBytes As Integer = 24
    Private Const HashBytes As Integer = 24
    Private Const Iterations As Integer = 1000

    Public Shared Function CreateHash(ByVal password As String) As String
        Dim salt(SaltBytes - 1) As Byte
        Using random As New RNGCryptoServiceProvider
            random.GetBytes(salt)
        End Using
        Return Convert.ToBase64String(salt) & ":" & Convert.ToBase64String(Pbkdf2(password, salt))
    End Function

    ''' <summary>
    ''' Hashes the password again with the stored salt and compares the result in constant time.
    ''' </summary>
    Public Shared Function ValidatePassword(ByVal password As String, ByVal correctHash As String) As Boolean
        Dim parts = correctHash.Split(":"c)
        Dim expected = Convert.FromBase64String(parts(1))
        Dim actual = Pbkdf2(password, Convert.FromBase64String(parts(0)))
        Dim diff = expected.Length Xor actual.Length
        For i = 0 To Math.Min(expected.Length, actual.Length) - 1
            diff = diff Or (expected(i) Xor actual(i))
        Next
        Return diff = 0
    End Function

    Private Shared Function Pbkdf2(ByVal password As String, ByVal salt As Byte()) As Byte()
        Using derive As New Rfc2898DeriveBytes(password, salt, Iterations)
            Return derive.GetBytes(HashBytes)
        End Using
    End Function
End Class
