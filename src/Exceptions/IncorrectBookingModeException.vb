' Defines an Exception subtype whose only constructor passes the caller's message to its base.
Namespace Exceptions
    Public Class IncorrectBookingModeException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

    End Class
End Namespace
