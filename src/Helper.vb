Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Serial encryption, new passwords and mail for the services. Settings come from appSettings and
''' system.net/mailSettings.
''' </summary>
Public Class Helper
    Private Const PasswordCharacters As String = "ABCDEFGHJKLMNPQRSTUVWXYZabcdefghijkmnpqrstuvwxyz23456789"

    ''' <summary>
    ''' The key and IV are fixed, so the same serial always gives the same text and stored serials
    ''' can be found by comparing it.
    ''' </summary>
    Public Shared Function EncryptSerial(ByVal serial As String) As String
        Return New AES(Encoding.UTF8).encrypt(serial, Setting("SerialIV"), Setting("SerialKey"))
    End Function

    Public Shared Function DecryptSerial(ByVal serialText As String) As String
        Return New AES(Encoding.UTF8).decrypt(serialText, Setting("SerialIV"), Setting("SerialKey"))
    End Function

    Private Shared Function Setting(ByVal name As String) As Byte()
        Return AES.Stringtobytearray(ConfigurationManager.AppSettings(name))
    End Function

    Public Shared Function GeneratePassword() As String
        Dim bytes(9) As Byte
        Using random As New RNGCryptoServiceProvider
            random.GetBytes(bytes)
        End Using
        Return New String(bytes.Select(Function(b) PasswordCharacters(b Mod PasswordCharacters.Length)).ToArray)
    End Function

    Public Shared Sub SendMsg(ByVal body As String, ByVal toAddress As String, ByVal fromAddress As String, ByVal subject As String)
        Using client As New SmtpClient, message As New MailMessage(fromAddress, toAddress, subject, body)
            client.Send(message)
        End Using
    End Sub

    Public Shared ReadOnly Property NewPasswordEmailAddress As String
        Get
            Return ConfigurationManager.AppSettings("NewPasswordEmailAddress")
        End Get
    End Property
End Class
