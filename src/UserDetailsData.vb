' Data-contract object carrying a user's profile together with the user name and a list of role
' names, gathered into one serializable shape. Each member is a plain get/set over a private
' field, except Sex, which is auto-implemented.
Option Strict Off
Option Explicit On

Imports System.Runtime.Serialization

<DataContract()> Public Class UserDetailsData
    Private _firstname As String

    <DataMember()>
    Public Property FirstName() As String
        Get
            Return _firstname
        End Get
        Set(ByVal value As String)
            _firstname = value
        End Set
    End Property

    ''' <summary>
    ''' The field is named _surname, but the contract member is LastName because it takes the
    ''' property name.
    ''' </summary>
    Private _surname As String

    <DataMember()>
    Public Property LastName() As String
        Get
            Return _surname
        End Get
        Set(ByVal value As String)
            _surname = value
        End Set
    End Property

    ''' <summary>
    ''' Auto-implemented with a hidden backing field, yet it serializes under the name Sex like the
    ''' explicit properties.
    ''' </summary>
    <DataMember()>
    Public Property Sex As String

    Private _LastLoginAttemptedDate As Date

    ''' <summary>
    ''' Non-nullable, unlike UserDetail.LastloginDate, so it cannot hold Nothing and an unset value
    ''' serializes as Date.MinValue.
    ''' </summary>
    <DataMember()>
    Public Property LastLoginAttemptedDate() As Date
        Get
            Return _LastLoginAttemptedDate
        End Get
        Set(ByVal value As Date)
            _LastLoginAttemptedDate = value
        End Set
    End Property

    Private _LastLoginAttemptDevice As String

    <DataMember()>
    Public Property LastLoginAttemptDevice() As String
        Get
            Return _LastLoginAttemptDevice
        End Get
        Set(ByVal value As String)
            _LastLoginAttemptDevice = value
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
    ''' Starts as Nothing rather than an empty list, so a list must be assigned before roles are
    ''' added.
    ''' </summary>
    Private _roles As List(Of String)

    <DataMember()>
    Public Property Roles() As List(Of String)
        Get
            Return _roles
        End Get
        Set(ByVal value As List(Of String))
            _roles = value
        End Set
    End Property
End Class
