Option Strict On
Option Explicit On


Partial Public Class FailedGraph
    Public Property Id As String
    ''' <summary>
    ''' Holds the serial as supplied, so tests find failures by plain serial.
    ''' </summary>
    Public Property SuppliedSerial As String
    Public Property IsRemote As Boolean
    Public Property IPAddress As String
    Public Property ComputerName As String
    ''' <summary>
    ''' Graph receives the fingerprint sent with the refused activation.
    ''' </summary>
    Public Property Graph As String
    Public Property DateAdded As Date

End Class
