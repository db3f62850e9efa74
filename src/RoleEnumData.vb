' Publishes the RoleEnum names as a data contract. Each getter returns its constant, and each
' setter discards its value, so a deserialized instance still reports the same names.
Imports System.Runtime.Serialization

<DataContract()> _
Public Class RoleEnumData
    <DataMember()> Public Property GreatUser() As String
        Get
            Return RoleEnum.GreatUser
        End Get
        Set(ByVal value As String)

        End Set
    End Property
    <DataMember()> Public Property Admin() As String
        Get
            Return RoleEnum.Admin
        End Get
        Set(ByVal value As String)

        End Set
    End Property
    ''' <summary>
    ''' Serialized as Super, the same text as the SuperUser constant's value.
    ''' </summary>
    <DataMember()> Public Property Super() As String
        Get
            Return RoleEnum.SuperUser
        End Get
        Set(ByVal value As String)

        End Set
    End Property
    <DataMember()> Public Property NormalUser() As String
        Get
            Return RoleEnum.NormalUser
        End Get
        Set(ByVal value As String)

        End Set
    End Property
End Class
