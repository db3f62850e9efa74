Option Strict On
Option Explicit On


Partial Public Class Exam
    ''' <summary>
    ''' Key is a plain string; nothing here limits its format.
    ''' </summary>
    Public Property Id As String

End Class
