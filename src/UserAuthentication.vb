' Checks user name and password credentials against the database. Any failure reaches the client
' as a FaultException carrying a LoginFault.
Imports System.IdentityModel.Selectors
Imports System.ServiceModel
Imports System.Security
Imports System.Security.Cryptography
Public Class UserAuthentication : Inherits UserNamePasswordValidator

    Public Overrides Sub Validate(ByVal userName As String, ByVal password As String)
        Dim mrepo As New MainRepository
        ' A Nothing string equals "" in VB, so it is rejected too. OrElse short-circuits, so
        ' AuthenticateUser runs only when both values are non-empty.
        If userName = "" OrElse password = "" OrElse Not mrepo.AuthenticateUser(userName, password) Then
            Dim fault As New LoginFault
            fault.ScMessage = "Invalid Username or password"
            Throw New FaultException(Of LoginFault)(fault)
        End If

    End Sub
End Class
