Imports System.Runtime.Serialization

''' <summary>
''' Carries the message of a refused sign-in.
''' </summary>
<DataContract()> _
Public Class LoginFault
    <DataMember()> Public Property ScMessage As String
End Class
