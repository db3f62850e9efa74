' Entity recording one usage of a serial, with a Pry field set and a matching Sec field set for
' graph, phone, buddy number, examination, computer, device flag, activation mode and date.
Option Strict On
Option Explicit On


Partial Public Class UsedGraph
    Public Property Id As String
    Public Property SerialID As String
    Public Property PryActivatorGraph As String
    Public Property SecActivatorGraph As String
    Public Property PryPhoneNumber As String
    Public Property PrySuppliedBuddyNumber As String
    Public Property DateofPryActivation As Date
    ''' <summary>
    ''' The Sec date and IsSecDevice are nullable while their Pry counterparts are not, so a row can
    ''' exist with only its Pry side filled.
    ''' </summary>
    Public Property DateofSecondActivation As Nullable(Of Date)
    Public Property SecPhoneNumber As String
    Public Property SecSuppliedBuddyNumber As String
    Public Property Active As Boolean
    Public Property PryExaminationName As String
    Public Property SecExaminationName As String
    Public Property PryComputerName As String
    Public Property SecComputerName As String
    Public Property IsPryDevice As Boolean
    Public Property IsSecDevice As Nullable(Of Boolean)
    Public Property PryActivationMode As String
    Public Property SecActivationMode As String

    ''' <summary>
    ''' Navigation to the owning Serial, the counterpart of that entity's UsedGraph collection.
    ''' </summary>
    Public Overridable Property Serial As Serial

End Class
