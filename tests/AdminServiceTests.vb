<Collection("Services")>
Public Class AdminServiceTests
    <Fact>
    Public Sub SignInLetsTheRightPasswordInAndRefusesOthers()
        Assert.True(AdminClient().Confirmlogin())
        AssertSignInRefused(Function() AdminClient(FirstUser, "wrong").Confirmlogin())
        AssertSignInRefused(Function() AdminClient("nobody" & FirstUser, FirstPassword).Confirmlogin())
        ' A client sends no empty name, so the validator is asked directly.
        Assert.Equal("Invalid Username or password", Assert.Throws(Of FaultException(Of LoginFault))(Sub() Call New UserAuthentication().Validate("", FirstPassword)).Detail.ScMessage)
    End Sub
End Class
