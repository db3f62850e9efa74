' Entity for a serial record: its text, status, who added it, batch and license type, plus the
' usage rows linked to it.
Option Strict On
Option Explicit On


Partial Public Class Serial
    Public Property Id As String
    Public Property SerialText As String
    Public Property Active As Boolean
    Public Property DateAdded As Date
    Public Property Addedbyusername As String
    Public Property Batch As String
    Public Property LicenseType As String

    ''' <summary>
    ''' Starts as an empty set, so usages can be added to a new Serial without a null check.
    ''' </summary>
    Public Overridable Property UsedGraph As ICollection(Of UsedGraph) = New HashSet(Of UsedGraph)

End Class
