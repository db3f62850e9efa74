''' <summary>
''' Role row whose RoleString is matched against RoleEnum; UserRole starts as an empty set.
''' </summary>
Public Class Role
    Public Property Id As String
    Public Property Active As Boolean
    Public Property RoleString As String
    Public Property DateAdded As Date
    Public Property Addedby As String
    Public Overridable Property UserRole As ICollection(Of UserRole) = New HashSet(Of UserRole)
End Class
