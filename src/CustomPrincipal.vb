' Wraps an identity as a principal whose roles come from the database. Each IsInRole call reloads
' the role names through MainRepository.GetUserRoles and keeps them in _roles, which Roles then
' exposes.
Imports System.Security.Principal

Public Class CustomPrincipal : Implements IPrincipal

    Private _identity As IIdentity
    Private _roles() As String
    Public ReadOnly Property Identity As IIdentity Implements IPrincipal.Identity
        Get
            Return _identity
        End Get
    End Property

    Public Sub New(ByVal identity As System.Security.Principal.IIdentity)
        _identity = identity
    End Sub

    Public ReadOnly Property current() As CustomPrincipal
        Get
            ' CType throws InvalidCastException when the thread's principal is another type, and
            ' it returns Nothing when there is no principal.
            Return CType(System.Threading.Thread.CurrentPrincipal, CustomPrincipal)
        End Get
    End Property


    ''' <summary>
    ''' Stays Nothing until IsInRole has been called for a caller with an identity.
    ''' </summary>
    Public ReadOnly Property Roles() As System.Array
        Get
            Return _roles
        End Get
    End Property

    Public Function IsInRole(role As String) As Boolean Implements System.Security.Principal.IPrincipal.IsInRole
        ' A call with no identity is in no role.
        If _identity Is Nothing Then Return False
        ' Roles are fetched again on every call, so a role change in the store shows up on the
        ' next check.
        EnsureRoles()
        Return _roles.Contains(role)
    End Function

    ''' <summary>
    ''' Each call opens a repository and disposes it. The method is overridable, so a subclass can
    ''' replace the lookup.
    ''' </summary>
    Protected Overridable Sub EnsureRoles()
        Using mr As New MainRepository

            _roles = mr.GetUserRoles(_identity.Name).ToArray
        End Using
    End Sub
End Class
