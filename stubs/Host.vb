' Stand-in for IIS, which hosted AdminService and Activation, and for the part of WCF's security that
' Mono's System.ServiceModel lacks. It opens a ServiceHost for each service from src/Web.config and
' runs until stopped. Mono checks the password through UserAuthentication but never fills in the
' caller, so for every call this host does what .NET Framework's WCF does: it takes the user name
' from the Basic credentials, evaluates the registered authorization policy
' (RalteVia.AuthorizationPolicy) with that identity under "Identities", sets Thread.CurrentPrincipal
' to the principal the policy puts under "Principal", makes ServiceSecurityContext.Current carry the
' identity, and demands the operation's PrincipalPermission attributes.
Imports Mono.Cecil
Imports System.Collections.ObjectModel
Imports System.IdentityModel.Claims
Imports System.IdentityModel.Policy
Imports System.Reflection
Imports System.Security
Imports System.Security.Permissions
Imports System.Security.Principal
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports System.Text
Imports System.Threading

Public Module Host
    Sub Main()
        Open()
        Console.WriteLine("AdminService and Activation are open.")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Function Open() As List(Of ServiceHost)
        Dim hosts As New List(Of ServiceHost)
        Dim metadata = ModuleDefinition.ReadModule(GetType(AdminService).Module.FullyQualifiedName)
        For Each service In {GetType(AdminService), GetType(Activation)}
            Dim serviceHost As New ServiceHost(service)
            serviceHost.Authorization.ExternalAuthorizationPolicies = New ReadOnlyCollection(Of IAuthorizationPolicy)({New AuthorizationPolicy})
            For Each endpoint In serviceHost.Description.Endpoints
                Dim map = service.GetInterfaceMap(endpoint.Contract.ContractType)
                For Each operation In endpoint.Contract.Operations
                    Dim method = map.TargetMethods(Array.IndexOf(map.InterfaceMethods, operation.SyncMethod))
                    operation.Behaviors.Add(New CallerSecurity(serviceHost.Authorization.ExternalAuthorizationPolicies, DemandedPermissions(metadata, method)))
                Next
            Next
            serviceHost.Open()
            hosts.Add(serviceHost)
        Next
        Return hosts
    End Function

    ''' <summary>
    ''' Reflection leaves out declarative security, so the method's PrincipalPermission attributes are
    ''' read from the assembly's metadata.
    ''' </summary>
    Private Function DemandedPermissions(metadata As ModuleDefinition, method As MethodInfo) As List(Of IPermission)
        Dim permissions As New List(Of IPermission)
        For Each declaration In CType(metadata.LookupToken(method.MetadataToken), MethodDefinition).SecurityDeclarations
            For Each attribute In declaration.SecurityAttributes.Where(Function(a) a.AttributeType.FullName = GetType(PrincipalPermissionAttribute).FullName)
                Dim permission As New PrincipalPermissionAttribute(CType(declaration.Action, System.Security.Permissions.SecurityAction))
                For Each setting In attribute.Properties
                    GetType(PrincipalPermissionAttribute).GetProperty(setting.Name).SetValue(permission, setting.Argument.Value)
                Next
                permissions.Add(permission.CreatePermission())
            Next
        Next
        Return permissions
    End Function

    ''' <summary>
    ''' Wraps an operation's invoker so that the caller is filled in before the service method runs.
    ''' </summary>
    Private Class CallerSecurity : Implements IOperationBehavior, IOperationInvoker
        ' Mono keeps ServiceSecurityContext.Current in one static field, so calls run one at a time.
        Private Shared ReadOnly CallLock As New Object
        Private Shared ReadOnly CurrentField As FieldInfo = GetType(ServiceSecurityContext).GetField("current", BindingFlags.NonPublic Or BindingFlags.Static)
        Private Shared ReadOnly PrimaryIdentityField As FieldInfo = GetType(ServiceSecurityContext).GetField("primary_identity", BindingFlags.NonPublic Or BindingFlags.Instance)
        Private ReadOnly Policies As ReadOnlyCollection(Of IAuthorizationPolicy)
        Private ReadOnly Permissions As List(Of IPermission)
        Private Inner As IOperationInvoker

        Public Sub New(policies As ReadOnlyCollection(Of IAuthorizationPolicy), permissions As List(Of IPermission))
            Me.Policies = policies
            Me.Permissions = permissions
        End Sub

        Public Sub ApplyDispatchBehavior(operationDescription As OperationDescription, dispatchOperation As DispatchOperation) Implements IOperationBehavior.ApplyDispatchBehavior
            Inner = dispatchOperation.Invoker
            dispatchOperation.Invoker = Me
        End Sub

        Public Function Invoke(instance As Object, inputs() As Object, ByRef outputs() As Object) As Object Implements IOperationInvoker.Invoke
            Dim request = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
            Dim credentials = Encoding.UTF8.GetString(Convert.FromBase64String(request.Headers("Authorization").Substring("Basic ".Length)))
            Dim identity As New GenericIdentity(credentials.Substring(0, credentials.IndexOf(":"c)), "Basic")
            Dim evaluation As New CallEvaluationContext
            evaluation.Properties("Identities") = New List(Of IIdentity) From {identity}
            For Each authorizationPolicy In Policies
                authorizationPolicy.Evaluate(evaluation, Nothing)
            Next
            Dim security As New ServiceSecurityContext(Policies)
            PrimaryIdentityField.SetValue(security, identity)
            SyncLock CallLock
                CurrentField.SetValue(Nothing, security)
                Thread.CurrentPrincipal = CType(evaluation.Properties("Principal"), IPrincipal)
                Permissions.ForEach(Sub(permission) permission.Demand())
                Return Inner.Invoke(instance, inputs, outputs)
            End SyncLock
        End Function

        Public Function AllocateInputs() As Object() Implements IOperationInvoker.AllocateInputs
            Return Inner.AllocateInputs()
        End Function

        Public ReadOnly Property IsSynchronous As Boolean Implements IOperationInvoker.IsSynchronous
            Get
                Return True
            End Get
        End Property

        Public Function InvokeBegin(instance As Object, inputs() As Object, callback As AsyncCallback, state As Object) As IAsyncResult Implements IOperationInvoker.InvokeBegin
            Throw New NotSupportedException()
        End Function

        Public Function InvokeEnd(instance As Object, ByRef outputs() As Object, result As IAsyncResult) As Object Implements IOperationInvoker.InvokeEnd
            Throw New NotSupportedException()
        End Function

        Public Sub AddBindingParameters(operationDescription As OperationDescription, bindingParameters As BindingParameterCollection) Implements IOperationBehavior.AddBindingParameters
        End Sub

        Public Sub ApplyClientBehavior(operationDescription As OperationDescription, clientOperation As ClientOperation) Implements IOperationBehavior.ApplyClientBehavior
        End Sub

        Public Sub Validate(operationDescription As OperationDescription) Implements IOperationBehavior.Validate
        End Sub
    End Class

    ''' <summary>
    ''' The evaluation context that WCF hands to authorization policies.
    ''' </summary>
    Private Class CallEvaluationContext : Inherits EvaluationContext
        Private ReadOnly _properties As New Dictionary(Of String, Object)
        Private ReadOnly _claimSets As New List(Of ClaimSet)

        Public Overrides ReadOnly Property Properties As IDictionary(Of String, Object)
            Get
                Return _properties
            End Get
        End Property

        Public Overrides ReadOnly Property ClaimSets As ReadOnlyCollection(Of ClaimSet)
            Get
                Return _claimSets.AsReadOnly
            End Get
        End Property

        Public Overrides ReadOnly Property Generation As Integer
            Get
                Return _claimSets.Count
            End Get
        End Property

        Public Overrides Sub AddClaimSet(policy As IAuthorizationPolicy, claimSet As ClaimSet)
            _claimSets.Add(claimSet)
        End Sub

        Public Overrides Sub RecordExpirationTime(expirationTime As Date)
        End Sub
    End Class
End Module
