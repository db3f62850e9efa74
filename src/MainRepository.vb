' Queries users, roles and user details through the MainFenvaRel context, which the base class
' creates on first use and disposes with the repository. AuthenticateUser looks up an active user
' and checks the password with PasswordHash. GetUserRoles walks a user's role links and resolves
' each one through GetRolesById. GetFullUserDetails copies a detail row into a UserDetailsData.
Imports System.Security.Cryptography
Imports System.Text.ASCIIEncoding

Public Class MainRepository
    Inherits FenvaRelBaseRespository
    Public Function AuthenticateUser(ByVal UserName As String, ByVal Password As String) As Boolean
        ' Only the first active user with this name is checked; an unknown or inactive name
        ' returns False without any password check.
        Dim result = (From u As User In MainFenvaRel.User
                      Where u.Username = UserName And u.Active = True
                      Select u).FirstOrDefault

        If result IsNot Nothing Then
            If PasswordHash.ValidatePassword(Password, result.password) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    Public Function GetRolesById(ByVal Roleid As String) As Role
        ' Returns Nothing both for an unknown id and for an inactive role, which is how
        ' GetUserRoles drops inactive roles.
        Dim result = (From r As Role In MainFenvaRel.Role
                      Where (r.Active = True) And (r.Id = Roleid)
                      Select r).FirstOrDefault

        Return result
    End Function
    ''' <summary>
    ''' Returns only the four names in RoleEnum, for an active user. A role that is inactive, or
    ''' whose RoleString is anything else, is dropped. A role linked twice appears twice.
    ''' </summary>
    Public Function GetUserRoles(ByVal UserName As String) As List(Of String)
        ' ToList runs the query immediately and never yields Nothing, so an unknown or inactive
        ' user gives an empty list.
        Dim result = (From ur As UserRole In MainFenvaRel.UserRole
                      Where ur.User.Username = UserName And ur.User.Active = True
                      Select ur).ToList

        Dim roleslist As New List(Of String)

        If result IsNot Nothing Then
            For Each userRole In result
                ' Each link costs one more query: a user with three role links causes three
                ' lookups after the first query.
                Dim rs = GetRolesById(userRole.Roleid)
                If rs Is Nothing Then Continue For
                ' For example, a RoleString of "Super" matches RoleEnum.SuperUser and adds
                ' "Super", while a RoleString of "Manager" matches no branch and adds nothing.
                If rs.RoleString = RoleEnum.Admin Then
                    roleslist.Add(RoleEnum.Admin)
                ElseIf rs.RoleString = RoleEnum.GreatUser Then
                    roleslist.Add(RoleEnum.GreatUser)
                ElseIf rs.RoleString = RoleEnum.NormalUser Then
                    roleslist.Add(RoleEnum.NormalUser)
                ElseIf rs.RoleString = RoleEnum.SuperUser Then
                    roleslist.Add(RoleEnum.SuperUser)
                End If
            Next
        End If

        Return roleslist

    End Function
    ''' <summary>
    ''' Returns the User entity itself, or Nothing when the name is unknown or inactive.
    ''' </summary>
    Public Function GetUserDetails(ByVal Username As String) As User
        Dim rt = (From u As User In MainFenvaRel.User
                    Where u.Username = Username And u.Active = True
                    Select u).FirstOrDefault

        If rt IsNot Nothing Then
            Return rt
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Same filter as GetUserDetails. Returns Nothing for an unknown or inactive user.
    ''' </summary>
    Public Function GetFullUserDetails(ByVal username As String) As UserDetailsData
        Dim detail = (From ud In MainFenvaRel.UserDetail
                      Where ud.User.Username = username And ud.User.Active = True
                      Select ud).FirstOrDefault

        If detail IsNot Nothing Then
            Dim rdata As New UserDetailsData
            With rdata
                .FirstName = detail.Firstname
                .LastLoginAttemptDevice = detail.LastDevicesignup
                ' A missing last-login date becomes Date.MinValue, so callers get a date and never
                ' Nothing.
                .LastLoginAttemptedDate = If(detail.LastloginDate, Date.MinValue)
                .LastName = detail.Lastname
                .Sex = detail.Sex
                ' Echoes the requested name rather than reading the stored one.
                .UserName = username
            End With

            Return rdata

        Else
            Return Nothing
        End If
    End Function
End Class
