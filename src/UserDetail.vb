' Entity for a user's profile row: names, sex, last login date and device, tied to its User.
Option Strict On
Option Explicit On


Partial Public Class UserDetail
    Public Property Id As String
    Public Property userid As String
    Public Property Firstname As String
    Public Property Lastname As String
    ''' <summary>
    ''' Nullable, so a profile with no recorded login holds Nothing.
    ''' </summary>
    Public Property LastloginDate As Nullable(Of Date)
    Public Property Sex As String
    Public Property LastDevicesignup As String

    Public Overridable Property User As User

End Class
