' Data-contract class that DataContractSerializer can carry, holding a user's account summary.
' Each public property is marked DataMember and only reads or writes its own private backing
' field, with no validation or shared state. Unlike the User entity, it has no password field and
' adds modification fields.
Option Strict Off
Option Explicit On

Imports System.Runtime.Serialization

''' <summary>
''' Only members marked DataMember are serialized, so a property added without the attribute is left
''' out of the contract.
''' </summary>
<DataContract()> Public Class UserData
    Private _active As Boolean

    <DataMember()>
    Public Property Active() As Boolean
        Get
            Return _active
        End Get
        Set(ByVal value As Boolean)
            _active = value
        End Set
    End Property

    Private _EmailAddress As String

    <DataMember()>
    Public Property EmailAddress() As String
        Get
            Return _EmailAddress
        End Get
        Set(ByVal value As String)
            _EmailAddress = value
        End Set
    End Property

    ''' <summary>
    ''' UserID is a String, matching the String Id keys of the entities.
    ''' </summary>
    Private _userid As String

    <DataMember()>
    Public Property UserID() As String
        Get
            Return _userid
        End Get
        Set(ByVal value As String)
            _userid = value
        End Set
    End Property

    Private _username As String

    <DataMember()>
    Public Property UserName() As String
        Get
            Return _username
        End Get
        Set(ByVal value As String)
            _username = value
        End Set
    End Property

    ''' <summary>
    ''' Date is a value type, so an unset DateAdded or DateModified cannot hold Nothing and
    ''' serializes as Date.MinValue.
    ''' </summary>
    Private _dateadded As Date

    <DataMember()>
    Public Property DateAdded() As Date
        Get
            Return _dateadded
        End Get
        Set(ByVal value As Date)
            _dateadded = value
        End Set
    End Property

    Private _datemodified As Date

    <DataMember()>
    Public Property DateModified() As Date
        Get
            Return _datemodified
        End Get
        Set(ByVal value As Date)
            _datemodified = value
        End Set
    End Property

    ''' <summary>
    ''' Backing-field names differ from the property names. The contract member takes the property
    ''' name, so renaming a field leaves the wire format alone, while renaming a property changes
    ''' it.
    ''' </summary>
    Private _addedbyuseridstring As String

    <DataMember()>
    Public Property AddedByUser() As String
        Get
            Return _addedbyuseridstring
        End Get
        Set(ByVal value As String)
            _addedbyuseridstring = value
        End Set
    End Property

    Private _modifiedbyuseridstring As String

    <DataMember()>
    Public Property ModifiedByUser() As String
        Get
            Return _modifiedbyuseridstring
        End Get
        Set(ByVal value As String)
            _modifiedbyuseridstring = value
        End Set
    End Property
End Class
