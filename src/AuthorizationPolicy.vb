' Builds the request principal. Evaluate takes the first identity from the evaluation context's
' "Identities" list, wraps it in a CustomPrincipal and stores that under "Principal". GetIdentity
' turns any lookup or cast failure into Nothing, so a principal is stored even when no identity
' was found, and that principal reports no roles.
Imports System.IdentityModel.Policy
Imports System.IdentityModel.Claims
Imports System.Linq

Public Class AuthorizationPolicy : Implements IAuthorizationPolicy

    Private _id As Guid = New Guid()
    Public ReadOnly Property Id() As String Implements IAuthorizationPolicy.Id
        Get
            Return _id.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Holds the IsAuthenticated flag of the last identity this instance found; a call that finds
    ''' no identity leaves it unchanged.
    ''' </summary>
    Dim lastIsAuthenticated As Boolean

    Public Function Evaluate(evaluationContext As System.IdentityModel.Policy.EvaluationContext, ByRef state As Object) As Boolean Implements System.IdentityModel.Policy.IAuthorizationPolicy.Evaluate
        Dim identity As System.Security.Principal.IIdentity = GetIdentity(evaluationContext)

        If identity IsNot Nothing Then
            lastIsAuthenticated = identity.IsAuthenticated
        End If

        ' This runs even when identity is Nothing, so after Evaluate the "Principal" entry always
        ' holds a CustomPrincipal.
        evaluationContext.Properties("Principal") = New CustomPrincipal(identity)

        ' Returning True tells the framework that this policy is finished and need not be
        ' evaluated again.
        Return True

    End Function

    Private Function GetIdentity(evaluationcontext As EvaluationContext) As System.Security.Principal.IIdentity
        Dim identity As System.Security.Principal.IIdentity
        Try
            Dim obj As Object
            ' Both Throw statements land in the empty Catch, as does a failed CType. With a
            ' Nothing list, Or still reads Count, and that exception is caught too, so every
            ' failure returns Nothing.
            If Not evaluationcontext.Properties.TryGetValue("Identities", obj) Then
                Throw New Exception("No Identity Found 1 " & lastIsAuthenticated.ToString)
            End If
            Dim identities As IList(Of System.Security.Principal.IIdentity) = CType(obj, IList(Of System.Security.Principal.IIdentity))
            If identities Is Nothing Or identities.Count <= 0 Then
                Throw New Exception("No Identity Found 2")
            End If
            ' Only the first identity is used; any others in the list are ignored.
            identity = identities(0)
        Catch ex As Exception

        End Try
        Return identity
    End Function

    Public ReadOnly Property Issuer() As System.IdentityModel.Claims.ClaimSet Implements System.IdentityModel.Policy.IAuthorizationPolicy.Issuer
        Get
            ' Claims from this policy are attributed to the system claim set.
            Return ClaimSet.System
        End Get
    End Property
End Class
