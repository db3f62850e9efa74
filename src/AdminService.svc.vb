Imports System.Security.Permissions
Imports System.Security.Principal
Imports System.ServiceModel

Public Class AdminService
    Inherits FenvaRelBaseRespository
    Implements IAdminService
    ''' <summary>
    ''' mrp supplies the role lists and user details looked up by identity name, while every write
    ''' goes through MainFenvaRel, which this class inherits from its base class.
    ''' </summary>
    Dim mrp As New MainRepository
    ''' <summary>
    ''' The attribute demand throws a SecurityException before the body runs if the caller's
    ''' principal lacks GreatUser. The body then checks again against mrp's role list, and returns
    ''' False only when that second check fails. The new role is saved as active, stamped with the
    ''' caller's name and the current time, and keyed by a fresh GUID string.
    ''' </summary>
    <PrincipalPermission(SecurityAction.Demand, Role:="GreatUser")>
    Public Function AddNewRole(ByVal Role As String) As Boolean Implements IAdminService.AddNewRole
        ' The identity name is the key mrp uses for every role and detail lookup in this class.
        Dim principal As IIdentity = ServiceSecurityContext.Current.PrimaryIdentity
        If mrp.GetUserRoles(principal.Name).Contains("GreatUser") = True Then
            Dim rolenew As New Role
            rolenew.Active = True
            rolenew.Addedby = principal.Name
            rolenew.DateAdded = Now
            rolenew.RoleString = Role
            rolenew.Id = Guid.NewGuid.ToString
            MainFenvaRel.Role.Add(rolenew)
            MainFenvaRel.SaveChanges()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the new user's GUID Id, or an empty string when an active user already holds the
    ''' name. Unlike most members, the body makes no second role check through mrp; only the Super
    ''' demand guards it.
    ''' </summary>
    <PrincipalPermission(SecurityAction.Demand, Role:="Super")>
    Public Function AddNewUser(ByVal UserName As String, ByVal Password As String, ByVal firstname As String, ByVal lastname As String, ByVal emailaddress As String, ByVal sex As String) As String Implements IAdminService.AddNewUser
        Dim principal As IIdentity = ServiceSecurityContext.Current.PrimaryIdentity
        ' Only active users count as taken. For example, after DeleteUserByUserID sets Active to
        ' False on "ann", AddNewUser("ann", ...) succeeds and gives the name a new Id.
        If CheckUserNameIsExist(UserName) = False Then
            Dim newuser As New User
            newuser.Active = True
            newuser.Username = UserName
            newuser.addedby = principal.Name
            newuser.dateadded = Now
            newuser.emailaddress = emailaddress
            newuser.Id = Guid.NewGuid.ToString
            ' Only the output of PasswordHash.CreateHash is stored, never the plain password.
            newuser.password = PasswordHash.CreateHash(Password)
            MainFenvaRel.User.Add(newuser)
            ' The user row is committed in its own SaveChanges before the detail row is built, and
            ' the detail row points back to it through newuser.Id.
            MainFenvaRel.SaveChanges()

            'insert userdetails
            Dim newuserdetail As New UserDetail
            newuserdetail.Firstname = firstname
            newuserdetail.Id = Guid.NewGuid.ToString
            newuserdetail.Lastname = lastname
            newuserdetail.Sex = sex
            newuserdetail.userid = newuser.Id
            MainFenvaRel.UserDetail.Add(newuserdetail)
            MainFenvaRel.SaveChanges()
            Return newuser.Id
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Returns True when an active user already has the name, so True here means the name is taken.
    ''' </summary>
    <PrincipalPermission(SecurityAction.Demand, Role:="NormalUser")>
    Public Function CheckUsernameAvailability(ByVal UserName As String) As Boolean Implements IAdminService.CheckUsernameAvailability
        If CheckUserNameIsExist(UserName) = True Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Function CheckUserNameIsExist(ByVal username As String) As Boolean
        ' FirstOrDefault gives Nothing when no active row matches, and that becomes False below.
        Dim exist = (From u In MainFenvaRel.User Where u.Username = username And u.Active = True).FirstOrDefault
        If exist Is Nothing = False Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' With no As clause the return type is Object, and the value handed back is the new link row's
    ''' Id string.
    ''' </summary>
    Private Function AddUserToRole(ByVal RoleID As String, ByVal UserID As String)
        Dim userRole As New UserRole
        userRole.Roleid = RoleID
        userRole.Userid = UserID
        userRole.Id = Guid.NewGuid.ToString
        MainFenvaRel.UserRole.Add(userRole)
        MainFenvaRel.SaveChanges()
        Return userRole.Id
    End Function
    Private Function GetRoleByName(ByVal Role As String) As Role
        ' No Active filter is applied. The first role with that exact string wins, and Nothing
        ' comes back when none matches.
        Return (From r In MainFenvaRel.Role Where r.RoleString = Role).FirstOrDefault
    End Function
    ''' <summary>
    ''' Changes only the caller's own password: the Id mrp returns for the caller must equal UserID.
    ''' Success returns 1. Any failed check falls off the end without a Return, so the caller gets
    ''' Integer's default, 0.
    ''' </summary>
    <PrincipalPermission(SecurityAction.Demand, Role:="NormalUser")>
    Public Function ChangePassword(ByVal UserID As String, ByVal NewPassword As String) As Integer Implements IAdminService.ChangePassword
        Dim principal As IIdentity = ServiceSecurityContext.Current.PrimaryIdentity
        If mrp.GetUserRoles(principal.Name).Contains("NormalUser") = True Then
            Dim user = (From u In MainFenvaRel.User Where u.Active = True And u.Id = UserID).FirstOrDefault
            If mrp.GetUserDetails(principal.Name).Id = UserID Then
                user.password = PasswordHash.CreateHash(NewPassword)
                MainFenvaRel.SaveChanges()
                Return 1
            End If

        End If
    End Function
    ''' <summary>
    ''' Deletion is soft: the row stays and only Active becomes False, which hides the user from
    ''' every Active-filtered query here. A second call with the same Id returns False, because the
    ''' user no longer matches Active = True.
    ''' </summary>
    <PrincipalPermission(SecurityAction.Demand, Role:="Super")>
    Public Function DeleteUserByUserID(ByVal UserID As String) As Boolean Implements IAdminService.DeleteUserByUserID
        Dim principal As IIdentity = ServiceSecurityContext.Current.PrimaryIdentity
        If mrp.GetUserRoles(principal.Name).Contains("Super") = True Then
            Dim user = (From u In MainFenvaRel.User Where u.Active = True And u.Id = UserID).FirstOrDefault
            If user Is Nothing Then Return False
            user.Active = False
            MainFenvaRel.SaveChanges()
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns Nothing when mrp's role list lacks GreatUser, and otherwise a list that may be
    ''' empty. Only account fields are copied; the password hash and the UserDetail fields are never
    ''' exposed.
    ''' </summary>
    <PrincipalPermission(SecurityAction.Demand, Role:="GreatUser")>
    Public Function GetAllActiveUsers() As List(Of UserData) Implements IAdminService.GetAllActiveUsers
        Dim principal As IIdentity = ServiceSecurityContext.Current.PrimaryIdentity
        If mrp.GetUserRoles(principal.Name).Contains("GreatUser") = True Then
            Dim alluser = (From u In MainFenvaRel.User Where u.Active = True).ToList
            If alluser Is Nothing = False Then
                Dim usr As New List(Of UserData)
                Dim udata As UserData
                For Each user In alluser
                    udata = New UserData
                    udata.Active = user.Active
                    udata.AddedByUser = user.addedby
                    udata.DateAdded = user.dateadded
                    udata.EmailAddress = user.emailaddress
                    udata.UserID = user.Id
                    udata.UserName = user.Username
                    usr.Add(udata)
                Next

                Return usr
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns Nothing both when the caller fails the Super check and when no active user has that
    ''' Id, so a soft-deleted user looks the same as an unknown one.
    ''' </summary>
    <PrincipalPermission(SecurityAction.Demand, Role:="Super")>
    Public Function GetUserByID(ByVal UserID As String) As UserData Implements IAdminService.GetUserByID
        Dim principal As IIdentity = ServiceSecurityContext.Current.PrimaryIdentity
        If mrp.GetUserRoles(principal.Name).Contains("Super") = True Then
            Dim user = (From u In MainFenvaRel.User Where u.Active = True And u.Id = UserID).FirstOrDefault
            If user Is Nothing = False Then
                Dim udata As New UserData
                udata.Active = user.Active
                udata.AddedByUser = user.addedby
                udata.DateAdded = user.dateadded
                udata.EmailAddress = user.emailaddress
                udata.UserID = user.Id
                udata.UserName = user.Username
                Return udata
            End If

        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Username, email and Active must all match the same row; any mismatch returns False with
    ''' nothing changed.
    ''' </summary>
    <PrincipalPermission(SecurityAction.Demand, Role:="NormalUser")>
    Public Function ResetPassword(ByVal emailaddress As String, ByVal username As String) As Boolean Implements IAdminService.ResetPassword
        Dim principal As IIdentity = ServiceSecurityContext.Current.PrimaryIdentity
        If mrp.GetUserRoles(principal.Name).Contains("NormalUser") = True Then
            Dim user = (From u In MainFenvaRel.User Where u.Username = username And u.Active = True And u.emailaddress = emailaddress).FirstOrDefault
            If user Is Nothing Then Return False
            Dim password As String
            password = Helper.GeneratePassword
            user.password = PasswordHash.CreateHash(password)
            ' The new hash is saved before the mail is sent. If SendMsg throws after this point,
            ' the old password has already stopped working.
            MainFenvaRel.SaveChanges()
            ' The plain generated password goes only into the mail body; the database holds just
            ' its hash.
            Helper.SendMsg("New Password is " + password, user.emailaddress, Helper.NewPasswordEmailAddress, "NEW PASSWORD")
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Follows UserRole link rows to their users with no Active filter, so deactivated users are
    ''' included. A user appears once for every link row tying them to the role.
    ''' </summary>
    <PrincipalPermission(SecurityAction.Demand, Role:="Super")>
    Public Function ViewAllUsersByRoleID(ByVal RoleID As String) As List(Of UserData) Implements IAdminService.ViewAllUsersByRoleID
        Dim principal As IIdentity = ServiceSecurityContext.Current.PrimaryIdentity
        If mrp.GetUserRoles(principal.Name).Contains("Super") = True Then
            Dim users = (From ur In MainFenvaRel.UserRole Where ur.Role.Id = RoleID).Select(Function(ur As UserRole) ur.User).ToList
            If users Is Nothing = False Then
                Dim userDataList As New List(Of UserData)
                Dim udata As UserData
                For Each user In users
                    udata = New UserData
                    udata.Active = user.Active
                    udata.AddedByUser = user.addedby
                    udata.DateAdded = user.dateadded
                    udata.EmailAddress = user.emailaddress
                    udata.UserID = user.Id
                    udata.UserName = user.Username
                    userDataList.Add(udata)
                Next
                Return userDataList
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Only the GreatUser attribute guards this; the body adds no mrp check. It returns True
    ''' whenever SaveChanges does not throw, and it always adds a new link row with a fresh GUID Id.
    ''' </summary>
    <PrincipalPermission(SecurityAction.Demand, Role:="GreatUser")>
    Public Function AddUserToRole1(ByVal RoleID As String, ByVal UserID As String) As Boolean Implements IAdminService.AddUserToRole
        Dim userRole As New UserRole
        userRole.Id = Guid.NewGuid.ToString
        userRole.Userid = UserID
        userRole.Roleid = RoleID
        MainFenvaRel.UserRole.Add(userRole)
        MainFenvaRel.SaveChanges()
        Return True
    End Function
    ''' <summary>
    ''' Returns True only when mrp also lists NormalUser for the caller, so a caller with the
    ''' principal role but no stored role link gets False.
    ''' </summary>
    <PrincipalPermission(SecurityAction.Demand, Role:="NormalUser")>
    Public Function Confirmlogin() As Boolean Implements IAdminService.Confirmlogin
        Dim principal As IIdentity = ServiceSecurityContext.Current.PrimaryIdentity
        If mrp.GetUserRoles(principal.Name).Contains("NormalUser") = True Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' This is the one public member here with no PrincipalPermission demand. It returns Nothing
    ''' when mrp finds no user for the name. Otherwise it returns every role linked to that user,
    ''' inactive ones included, with the Active flag copied so the caller can tell them apart.
    ''' </summary>
    Public Function GetUserRoles(ByVal Username As String) As List(Of RoleData) Implements IAdminService.GetUserRoles
        Dim user = mrp.GetUserDetails(Username)
        If user Is Nothing Then Return Nothing
        Dim roles = (From ur In MainFenvaRel.UserRole Where ur.User.Id = user.Id).Select(Function(ur) ur.Role).ToList
        If roles Is Nothing = False Then
            Dim udata As New List(Of RoleData)
            Dim data As RoleData
            For Each role In roles
                data = New RoleData
                data.Active = role.Active
                data.AddedByUser = role.Addedby
                data.Role1 = role.RoleString
                data.RoleID = role.Id
                udata.Add(data)
            Next
            Return udata
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns mrp's full details for the calling identity, or Nothing when the NormalUser check
    ''' fails. Every exception leaves as a FaultException(Of LoginFault).
    ''' </summary>
    <PrincipalPermission(SecurityAction.Demand, Role:="NormalUser")>
    Public Function ConfirmloginReturnUserDetails() As UserDetailsData Implements IAdminService.ConfirmloginReturnUserDetails
        Try
            Dim principal As IIdentity = ServiceSecurityContext.Current.PrimaryIdentity
            If mrp.GetUserRoles(principal.Name).Contains("NormalUser") = True Then
                Return mrp.GetFullUserDetails(principal.Name)
            Else
                Return Nothing
            End If
        Catch ex As FaultException(Of LoginFault)
            Dim nfault As New LoginFault
            nfault.ScMessage = ex.Message
            Throw New FaultException(Of LoginFault)(nfault)
        Catch ex As Exception
            ' Any other exception is wrapped using ex.ToString, so the fault text includes the
            ' exception type and stack trace.
            Dim nfault As New LoginFault
            nfault.ScMessage = ex.ToString
            Throw New FaultException(Of LoginFault)(nfault)
        End Try
    End Function
End Class
