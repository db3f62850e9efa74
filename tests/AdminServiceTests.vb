Imports System.IO
Imports System.Text.RegularExpressions

<Collection("Services")>
Public Class AdminServiceTests
    <Fact>
    Public Sub SignInLetsTheRightPasswordInAndRefusesOthers()
        ' Default client signs in as the first admin.
        Assert.True(AdminClient().Confirmlogin())
        ' Wrong password and unknown name both fail at HTTP level with 401, not as a fault.
        AssertSignInRefused(Function() AdminClient(FirstUser, "wrong").Confirmlogin())
        AssertSignInRefused(Function() AdminClient("nobody" & FirstUser, FirstPassword).Confirmlogin())
        ' A client sends no empty name, so the validator is asked directly.
        Assert.Equal("Invalid Username or password", Assert.Throws(Of FaultException(Of LoginFault))(Sub() Call New UserAuthentication().Validate("", FirstPassword)).Detail.ScMessage)
    End Sub

    <Fact>
    Public Sub AddNewUserStoresAUserWhoCanSignInOnce()
        Dim name = UniqueName("user")
        ' AddNewUser returns the new user's id.
        Dim id = AdminClient().AddNewUser(name, Password, "Ada", "Lovelace", EmailOf(name), "F")
        ' A user with no roles may still call GetUserRoles and gets an empty list, although
        ' Confirmlogin refuses such a user.
        Assert.Empty(AdminClient(name, Password).GetUserRoles(name))
        Assert.Equal(EmailOf(name), AdminClient().GetUserByID(id).EmailAddress)
        ' A name already taken is refused with an empty id instead of a fault.
        Assert.Equal("", AdminClient().AddNewUser(name, "other", "", "", "", ""))
        Dim other = UniqueName("user")
        ' A normal user may not add users, so the name other stays free.
        Assert.ThrowsAny(Of FaultException)(Function() AdminClient(NewUser(NormalUserRole).Name, Password).AddNewUser(other, Password, "", "", "", ""))
        ' True means the name is taken, False that it is free.
        Assert.True(AdminClient().CheckUsernameAvailability(name) And Not AdminClient().CheckUsernameAvailability(other))
    End Sub

    <Fact>
    Public Sub AddNewRoleStoresAnActiveRole()
        Dim role = UniqueName("role")
        Assert.True(AdminClient().AddNewRole(role))
        Using entities As New FenvaRelGraphEntities
            ' Reads the row directly to see the Active flag the service set.
            Dim stored = entities.Role.Single(Function(r) r.RoleString = role)
            Assert.True(stored.Active)
            ' A user linked to a role that is later made inactive keeps the other roles.
            Dim user = NewUser(NormalUserRole, stored.Id)
            stored.Active = False
            entities.SaveChanges()
            ' Sign-in still succeeds through the normal-user role.
            Assert.True(AdminClient(user.Name, Password).Confirmlogin())
        End Using
    End Sub

    <Fact>
    Public Sub AddUserToRoleGivesTheUserThatRole()
        Dim user = NewUser()
        ' Role id comes first, user id second.
        Assert.True(AdminClient().AddUserToRole(NormalUserRole, user.Id))
        Assert.True(AdminClient(user.Name, Password).Confirmlogin())
        ' A normal user cannot grant itself a role; the list afterwards is still just NormalUser.
        Assert.ThrowsAny(Of FaultException)(Function() AdminClient(user.Name, Password).AddUserToRole(GreatUserRole, user.Id))
        ' Role1 holds the role name, while the constants hold role ids.
        Assert.Equal({"NormalUser"}, AdminClient().GetUserRoles(user.Name).Select(Function(r) r.Role1))
    End Sub

    <Fact>
    Public Sub GetUserRolesListsThatUsersRoles()
        Dim user = NewUser(NormalUserRole, SuperRole)
        ' Ordered by name so the check does not rest on the service's order.
        Dim roles = AdminClient().GetUserRoles(user.Name).OrderBy(Function(r) r.Role1).ToList
        Assert.Equal({"NormalUser", "Super"}, roles.Select(Function(r) r.Role1))
        Assert.Equal({NormalUserRole, SuperRole}, roles.Select(Function(r) r.RoleID))
        ' AddedByUser reads setup, not the first admin who made the links.
        Assert.All(roles, Sub(r) Assert.True(r.Active And r.AddedByUser = "setup"))
    End Sub

    <Fact>
    Public Sub ConfirmloginReturnUserDetailsGivesTheCallersDetails()
        Dim user = NewUser(NormalUserRole)
        ' No id is passed; the details are found for the signed-in caller.
        Dim details = AdminClient(user.Name, Password).ConfirmloginReturnUserDetails()
        Assert.Equal({"Ada", "Lovelace", "F", user.Name}, {details.FirstName, details.LastName, details.Sex, details.UserName})
    End Sub

    <Fact>
    Public Sub ChangePasswordChangesTheCallersOwnPassword()
        Dim user = NewUser(NormalUserRole)
        ' Afterwards only the new password is accepted.
        AdminClient(user.Name, Password).ChangePassword(user.Id, "Changed-1")
        Assert.True(AdminClient(user.Name, "Changed-1").Confirmlogin())
        AssertSignInRefused(Function() AdminClient(user.Name, Password).Confirmlogin())
    End Sub

    <Fact>
    Public Sub ResetPasswordMailsANewPassword()
        Dim user = NewUser(NormalUserRole)
        ' An address that is not the user's gives False.
        Assert.False(AdminClient(user.Name, Password).ResetPassword(EmailOf(FirstUser), user.Name))
        Assert.True(AdminClient(user.Name, Password).ResetPassword(EmailOf(user.Name), user.Name))
        ' Mail is read back as files; Single needs exactly one message naming this user's address.
        Dim mail = Directory.GetFiles("/tmp/raltevia-mail/new").Select(AddressOf File.ReadAllText).Single(Function(text) text.Contains(EmailOf(user.Name)))
        Assert.Contains("From: passwords@raltevia.localhost", mail)
        ' \w+ captures the whole password, since GeneratePassword uses only letters and digits.
        Dim newPassword = Regex.Match(mail, "New Password is (\w+)").Groups(1).Value
        Assert.True(AdminClient(user.Name, newPassword).Confirmlogin())
        ' The old password stops working after the reset.
        AssertSignInRefused(Function() AdminClient(user.Name, Password).Confirmlogin())
    End Sub

    <Fact>
    Public Sub GetUserByIDGivesThatUser()
        Dim user = NewUser()
        Dim data = AdminClient().GetUserByID(user.Id)
        ' AddedByUser records the first admin, who created the user through the default client.
        Assert.Equal({user.Id, user.Name, FirstUser}, {data.UserID, data.UserName, data.AddedByUser})
        Assert.True(data.Active)
    End Sub

    <Fact>
    Public Sub CheckUsernameAvailabilityIsTrueForANameInUse()
        Dim user = NewUser(NormalUserRole)
        ' Even a normal user may ask, and True means the name is in use.
        Assert.True(AdminClient(user.Name, Password).CheckUsernameAvailability(user.Name))
        Assert.False(AdminClient(user.Name, Password).CheckUsernameAvailability(UniqueName("free")))
    End Sub

    <Fact>
    Public Sub DeletedUserIsNoLongerActiveListedOrSignedIn()
        Dim user = NewUser(NormalUserRole)
        Assert.Contains(AdminClient().GetAllActiveUsers(), Function(u) u.UserID = user.Id)
        ' Deletion removes the user from the active list and makes its sign-in fail with 401.
        Assert.True(AdminClient().DeleteUserByUserID(user.Id))
        Assert.DoesNotContain(AdminClient().GetAllActiveUsers(), Function(u) u.UserID = user.Id)
        AssertSignInRefused(Function() AdminClient(user.Name, Password).Confirmlogin())
        ' The name can be taken again, by a user who gets neither the old roles nor the old details.
        Dim id = AdminClient().AddNewUser(user.Name, Password, "Grace", "Hopper", EmailOf(user.Name), "F")
        ' The new holder of the name has no roles yet, so sign-in fails as a fault, not 401.
        Assert.ThrowsAny(Of FaultException)(Function() AdminClient(user.Name, Password).Confirmlogin())
        AdminClient().AddUserToRole(NormalUserRole, id)
        ' Details belong to the new user, not the deleted one.
        Assert.Equal("Grace", AdminClient(user.Name, Password).ConfirmloginReturnUserDetails().FirstName)
    End Sub

    <Fact>
    Public Sub ViewAllUsersByRoleIDListsTheUsersOfThatRole()
        Dim user = NewUser(AdminRole)
        Dim users = AdminClient().ViewAllUsersByRoleID(AdminRole)
        Assert.Contains(users, Function(u) u.UserID = user.Id)
        ' The first admin holds the admin role too.
        Assert.Contains(users, Function(u) u.UserName = FirstUser)
        Assert.DoesNotContain(AdminClient().ViewAllUsersByRoleID(SuperRole), Function(u) u.UserID = user.Id)
    End Sub

    <Fact>
    Public Sub AUserWithoutTheDemandedRoleIsRefused()
        Dim user = NewUser(NormalUserRole)
        Dim role = UniqueName("role")
        Assert.ThrowsAny(Of FaultException)(Function() AdminClient(user.Name, Password).GetAllActiveUsers())
        Assert.ThrowsAny(Of FaultException)(Function() AdminClient(user.Name, Password).AddNewRole(role))
        ' A user with no roles passes the password check, yet Confirmlogin still faults.
        Assert.ThrowsAny(Of FaultException)(Function() AdminClient(NewUser().Name, Password).Confirmlogin())
        ' Built with Nothing, CustomPrincipal answers False instead of throwing.
        Assert.False(New CustomPrincipal(Nothing).IsInRole(RoleEnum.NormalUser))
        Using entities As New FenvaRelGraphEntities
            ' The refused AddNewRole stored no role.
            Assert.False(entities.Role.Any(Function(r) r.RoleString = role))
        End Using
    End Sub
End Class
