' Entity linking one User to one Role by id, with an Active flag on the link.
Option Strict On
Option Explicit On


Partial Public Class UserRole
    Public Property Id As String
    Public Property Userid As String
    Public Property Roleid As String
    Public Property Active As Boolean

    Public Overridable Property Role As Role
    Public Overridable Property User As User

End Class
