''' <summary>
''' An ApplicationException subtype whose single constructor passes the given message to its base.
''' </summary>
Public Class SecureLoyaltyLoginRequiredException
    Inherits ApplicationException

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class
