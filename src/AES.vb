' Encrypts strings with AES in counter mode through BouncyCastle and carries ciphertext as
' uppercase hex. encrypt encodes the text, runs bouncycastlecrypto and hex-encodes the result;
' decrypt reverses each step.
Imports System.Text
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Engines
Imports Org.BouncyCastle.Crypto.Modes
Imports Org.BouncyCastle.Crypto.Paddings
Imports Org.BouncyCastle.Crypto.Parameters
Public Class AES
    Private ReadOnly Encoding As System.Text.Encoding
    ''' <summary>
    ''' One cipher object serves every call and is re-initialised each time, so calls on one
    ''' instance share it.
    ''' </summary>
    Private mode As Org.BouncyCastle.Crypto.Modes.SicBlockCipher
    Public Sub New(ByVal encoding As System.Text.Encoding)
        Me.Encoding = encoding
        mode = New Org.BouncyCastle.Crypto.Modes.SicBlockCipher(New Org.BouncyCastle.Crypto.Engines.AesFastEngine())
    End Sub
    Public Shared Function Stringtobytearray(ByVal hex As String) As Byte()
        Dim i As Integer = hex.Length
        ' Odd lengths round up (3 gives 2 bytes), and the last Substring then throws.
        Dim NumberChars As Integer = CInt(i / 2)
        Dim bytes As Byte() = New Byte(NumberChars - 1) {}
        Dim loop1 As Integer
        For loop1 = 0 To i - 1 Step 2
            ' Two hex digits make one byte: "0AFF" gives {10, 255}.
            bytes(loop1 \ 2) = Convert.ToByte(hex.Substring(loop1, 2), 16)
        Next loop1
        Return bytes
    End Function
    Public Shared Function byteaaraytostring(ByVal bytes As Byte()) As String
        ' "0A-FF" becomes "0AFF", the form Stringtobytearray reads.
        Return BitConverter.ToString(bytes).Replace("-", "")
    End Function
    Public Function encrypt(ByVal plain As String, ByVal iv As Byte(), ByVal key As Byte()) As String
        Dim input As Byte() = Encoding.GetBytes(plain)
        Dim output As Byte() = bouncycastlecrypto(True, input, key, iv)
        Return byteaaraytostring(output)
    End Function
    Public Function decrypt(ByVal cipher As String, ByVal iv As Byte(), ByVal key As Byte()) As String
        Dim output As Byte() = bouncycastlecrypto(False, Stringtobytearray(cipher), key, iv)
        Return Encoding.GetString(output)
    End Function
    Public Function bouncycastlecrypto(ByVal forencrypt As Boolean, ByVal input As Byte(), ByVal key As Byte(), ByVal iv As Byte()) As Object
        ' The same key and iv regenerate the same keystream, so decryption needs the values used
        ' to encrypt.
        mode.Init(forencrypt, New Org.BouncyCastle.Crypto.Parameters.ParametersWithIV(New Org.BouncyCastle.Crypto.Parameters.KeyParameter(key), iv))
        Dim cipher As New BufferedBlockCipher(mode)
        ' Typed Object; callers convert it to Byte() on assignment.
        Return cipher.DoFinal(input)
    End Function

End Class
