' Declares the WCF service contract for user accounts, logins, passwords and roles. Sessions are
' not allowed, so each call stands alone and the binding used for this endpoint must work without
' a session. Every operation declares DatabaseFault and SystemFaults as fault contracts, which
' lets the implementation raise either as a typed fault that clients can catch as
' FaultException(Of T).
Imports System.ServiceModel

<ServiceContract(SessionMode:=SessionMode.NotAllowed)>
Public Interface IAdminService
    ''' <summary>
    ''' A typed fault is only part of an operation's contract when it is listed on that operation,
    ''' so a new fault type needs its own FaultContract attribute on each operation that throws it.
    ''' </summary>
    <OperationContract()>
    <FaultContract(GetType(DatabaseFault))>
    <FaultContract(GetType(SystemFaults))>
    Function AddNewUser(ByVal UserName As String, ByVal Password As String, ByVal firstname As String,
                        ByVal lastname As String, ByVal emailaddress As String, ByVal sex As String) As String

    ''' <summary>
    ''' This operation takes no arguments, so whatever the login check relies on is not carried as
    ''' an operation parameter.
    ''' </summary>
    <OperationContract()>
    <FaultContract(GetType(DatabaseFault))>
    <FaultContract(GetType(SystemFaults))>
    Function Confirmlogin() As Boolean

    <OperationContract()>
    <FaultContract(GetType(DatabaseFault))>
    <FaultContract(GetType(SystemFaults))>
    Function ConfirmloginReturnUserDetails() As UserDetailsData

    <OperationContract()>
    <FaultContract(GetType(DatabaseFault))>
    <FaultContract(GetType(SystemFaults))>
    Function ChangePassword(ByVal UserID As String, ByVal NewPassword As String) As Integer

    <OperationContract()>
    <FaultContract(GetType(DatabaseFault))>
    <FaultContract(GetType(SystemFaults))>
    Function ResetPassword(ByVal emailaddress As String, ByVal username As String) As Boolean

    <OperationContract()>
    <FaultContract(GetType(DatabaseFault))>
    <FaultContract(GetType(SystemFaults))>
    Function GetUserByID(ByVal UserID As String) As UserData

    <OperationContract()>
    <FaultContract(GetType(DatabaseFault))>
    <FaultContract(GetType(SystemFaults))>
    Function CheckUsernameAvailability(ByVal UserName As String) As Boolean

    <OperationContract()>
    <FaultContract(GetType(DatabaseFault))>
    <FaultContract(GetType(SystemFaults))>
    Function GetAllActiveUsers() As List(Of UserData)

    <OperationContract()>
    <FaultContract(GetType(DatabaseFault))>
    <FaultContract(GetType(SystemFaults))>
    Function DeleteUserByUserID(ByVal UserID As String) As Boolean

    <OperationContract()>
    <FaultContract(GetType(DatabaseFault))>
    <FaultContract(GetType(SystemFaults))>
    Function ViewAllUsersByRoleID(ByVal RoleID As String) As List(Of UserData)
    ' Roles
    <OperationContract()>
    <FaultContract(GetType(DatabaseFault))>
    <FaultContract(GetType(SystemFaults))>
    Function AddNewRole(ByVal Role As String) As Boolean

    <OperationContract()>
    <FaultContract(GetType(DatabaseFault))>
    <FaultContract(GetType(SystemFaults))>
    Function AddUserToRole(ByVal RoleID As String, ByVal UserID As String) As Boolean

    <OperationContract()>
    <FaultContract(GetType(DatabaseFault))>
    <FaultContract(GetType(SystemFaults))>
    Function GetUserRoles(ByVal Username As String) As List(Of RoleData)
End Interface
