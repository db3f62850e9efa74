Imports System.Runtime.Serialization

''' <summary>
''' Data contract copy of the two activations of a serial for service replies.
''' </summary>
<DataContract()> _
Public Class SerialUsage
    <DataMember()> Public Property Serialid As String
    <DataMember()> Public Property Serial As String
    <DataMember()> Public Property ActivationType As String
    <DataMember()> Public Property pryFingerPrint As String
    <DataMember()> Public Property pryDeviceType As String
    <DataMember()> Public Property PryActivationMode As String
    <DataMember()> Public Property PrimaryActivationDate As Date
    <DataMember()> Public Property PrimaryComputerName As String
    <DataMember()> Public Property PrimaryUserPhoneNumber As String
    <DataMember()> Public Property BuddyUserPhoneNumber As String
    <DataMember()> Public Property SecFingerPrint As String
    <DataMember()> Public Property SecDeviceType As String
    ''' <summary>
    ''' Nullable, as UsedGraph.DateofSecondActivation is Nothing until a second activation.
    ''' </summary>
    <DataMember()> Public Property SecctivationDate As Nullable(Of Date)
    <DataMember()> Public Property SecComputerName As String
    <DataMember()> Public Property SecUserPhoneNumber As String
    <DataMember()> Public Property SecSuppliedBuddyNumber As String
End Class
