''' <summary>
''' Opens the services once for all tests, the way the host does, and makes clients that sign in with
''' a user name and password.
''' </summary>
Public Class ServicesFixture : Implements IDisposable
    Private Hosts As List(Of ServiceHost)

    Public Sub New()
        ' Mono's channel listeners leave a transaction scope on the thread that opens them: the hosts
        ' are opened on a thread of their own, so that the tests' database reads stay outside it.
        Dim opener As New Threading.Thread(Sub() Hosts = Host.Open())
        opener.Start()
        opener.Join()
    End Sub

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
    Public Const GreatUserRole As String = "role-greatuser"
    Public Const AdminRole As String = "role-admin"
    Public Const SuperRole As String = "role-super"
    Public Const NormalUserRole As String = "role-normaluser"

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

    Public Function EmailOf(name As String) As String
        Return name & "@example.test"
    End Function

    ''' <summary>
    ''' Adds a user with Password through AdminService and links it to the given roles of the schema.
    ''' </summary>
    Public Function NewUser(ParamArray roleIds As String()) As (Id As String, Name As String)
        Dim name = UniqueName("user")
        Dim id = AdminClient().AddNewUser(name, Password, "Ada", "Lovelace", EmailOf(name), "F")
        For Each roleId In roleIds
            AdminClient().AddUserToRole(roleId, id)
        Next
        Return (id, name)
    End Function
End Module
