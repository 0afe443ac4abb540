' Defines an Exception subtype whose single constructor forwards the caller's message to
' Exception.
Namespace Exceptions
    Public Class NoRowFoundException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

    End Class
End Namespace
