' Data contract that carries a role's fields over the service. Each property marked DataMember is
' serialized by the DataContractSerializer, and each one only reads and writes its own backing
' field, without any checks.
Imports System.Runtime.Serialization

<DataContract()> _
Public Class RoleData
    Private _active As Boolean
    ''' <summary>
    ''' DataMember has no Name here, so the serialized name is the property name. Renaming any
    ''' property in this class changes the element names that clients see.
    ''' </summary>
    <DataMember()> Public Property Active() As Boolean
        Get
            Return Me._active
        End Get
        Set(ByVal value As Boolean)
            Me._active = value
        End Set
    End Property

    Private _roleid As String
    ''' <summary>
    ''' A String, the same type as Role.Id.
    ''' </summary>
    <DataMember()> Public Property RoleID() As String
        Get
            Return Me._roleid
        End Get
        Set(ByVal value As String)
            Me._roleid = value
        End Set
    End Property

    Private _role1 As String
    <DataMember()> Public Property Role1() As String
        Get
            Return Me._role1
        End Get
        Set(ByVal value As String)
            Me._role1 = value
        End Set
    End Property

    Private _dateadded As DateTime
    ''' <summary>
    ''' A DateTime that is never set stays at DateTime.MinValue, and that value is still serialized.
    ''' </summary>
    <DataMember()> Public Property DateAdded() As DateTime
        Get
            Return Me._dateadded
        End Get
        Set(ByVal value As DateTime)
            Me._dateadded = value
        End Set
    End Property

    Private _datemodified As DateTime
    ''' <summary>
    ''' Role has no modified-date field, so this value does not come from that entity.
    ''' </summary>
    <DataMember()> Public Property DateModified() As DateTime
        Get
            Return Me._datemodified
        End Get
        Set(ByVal value As DateTime)
            Me._datemodified = value
        End Set
    End Property

    Private _addedbyuseridstring As String
    ''' <summary>
    ''' Holds a string, not a user object; the field name says it is a user id.
    ''' </summary>
    <DataMember()> Public Property AddedByUser() As String
        Get
            Return Me._addedbyuseridstring
        End Get
        Set(ByVal value As String)
            Me._addedbyuseridstring = value
        End Set
    End Property

    Private _modifiedbyuseridstring As String
    <DataMember()> Public Property ModifiedByUser() As String
        Get
            Return Me._modifiedbyuseridstring
        End Get
        Set(ByVal value As String)
            Me._modifiedbyuseridstring = value
        End Set
    End Property
End Class
