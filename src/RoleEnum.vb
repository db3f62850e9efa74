''' <summary>
''' String role names, compared against Role.RoleString; the SuperUser constant's value is "Super".
''' </summary>
Public Class RoleEnum
    Public Const GreatUser As String = "GreatUser"
    Public Const Admin As String = "Admin"
    Public Const SuperUser As String = "Super"
    Public Const NormalUser As String = "NormalUser"
End Class
