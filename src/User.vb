' Entity for a login account with its status, credentials, creator and email, and collections of
' its detail and role-link rows.
Option Strict On
Option Explicit On


Partial Public Class User
    Public Property Id As String
    Public Property Active As Boolean
    Public Property Username As String
    Public Property password As String
    Public Property addedby As String
    Public Property dateadded As Date
    Public Property emailaddress As String

    ''' <summary>
    ''' Both collections start as empty sets, so children can be added to a new User before it is
    ''' saved.
    ''' </summary>
    Public Overridable Property UserDetail As ICollection(Of UserDetail) = New HashSet(Of UserDetail)
    Public Overridable Property UserRole As ICollection(Of UserRole) = New HashSet(Of UserRole)

End Class
