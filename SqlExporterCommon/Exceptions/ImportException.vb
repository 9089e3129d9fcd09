' Signals a failed batch while replaying a script, carrying the error message.
Option Strict On
Namespace Exceptions
    Public Class ImportException : Inherits Exception
        Public Sub New(ByVal sMsg As String)
            MyBase.New(sMsg)
        End Sub
    End Class
End Namespace
