Imports System.Runtime.Serialization

''' <summary>
''' Data contract with no members, so it serializes to its type alone.
''' </summary>
<DataContract()> _
Public Class DatabaseFault
End Class
