Imports System.Runtime.Serialization

''' <summary>
''' Data contract copy of a loaded serial for service replies.
''' </summary>
<DataContract()> _
Public Class SerialData
    <DataMember()> Public Property id As String
    <DataMember()> Public Property Serial As String
    <DataMember()> Public Property BatchNumber As String
    <DataMember()> Public Property LicenseType As String
    <DataMember()> Public Property DateLoaded As Date
End Class
