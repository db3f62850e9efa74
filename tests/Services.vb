''' <summary>
''' Opens the services once for all tests, the way the host does, and makes clients that sign in with
''' a user name and password.
''' </summary>
Public Class ServicesFixture : Implements IDisposable
    Private ReadOnly Hosts As List(Of ServiceHost) = Host.Open()

    Public Sub Dispose() Implements IDisposable.Dispose
        Hosts.ForEach(Sub(serviceHost) serviceHost.Close())
    End Sub
End Class

<CollectionDefinition("Services")>
Public Class ServicesCollection : Implements ICollectionFixture(Of ServicesFixture)
End Class

Public Module Services
    Public Const FirstUser As String = "firstadmin"
    Public Const FirstPassword As String = "FirstAdmin2026"
    Public Const Password As String = "Pass-1234"

    Public Function AdminClient(Optional user As String = FirstUser, Optional userPassword As String = FirstPassword) As IAdminService
        Return Client(Of IAdminService)("http://localhost:8731/AdminService", user, userPassword)
    End Function

    Public Function ActivationClient(Optional user As String = FirstUser, Optional userPassword As String = FirstPassword) As IActivation
        Return Client(Of IActivation)("http://localhost:8732/Activation", user, userPassword)
    End Function

    Private Function Client(Of T)(address As String, user As String, userPassword As String) As T
        Dim binding As New BasicHttpBinding(BasicHttpSecurityMode.TransportCredentialOnly)
        binding.Security.Transport.ClientCredentialType = HttpClientCredentialType.Basic
        Dim factory As New ChannelFactory(Of T)(binding, New EndpointAddress(address))
        factory.Credentials.UserName.UserName = user
        factory.Credentials.UserName.Password = userPassword
        Return factory.CreateChannel()
    End Function

    ''' <summary>
    ''' A Mono client sees a refused sign-in as a WebException for HTTP 401.
    ''' </summary>
    Public Sub AssertSignInRefused(serviceCall As Func(Of Object))
        Assert.Contains("401", Assert.Throws(Of Net.WebException)(serviceCall).Message)
    End Sub

    Public Function UniqueName(prefix As String) As String
        Return prefix & Guid.NewGuid.ToString("N").Substring(0, 12)
    End Function

    ''' <summary>
    ''' Adds a user with Password through AdminService and links it to the given roles of the schema.
    ''' </summary>
    Public Function NewUser(ParamArray roleIds As String()) As (Id As String, Name As String)
        Dim name = UniqueName("user")
        Dim id = AdminClient().AddNewUser(name, Password, "Ada", "Lovelace", name & "@example.test", "F")
        For Each roleId In roleIds
            AdminClient().AddUserToRole(roleId, id)
        Next
        Return (id, name)
    End Function
End Module
