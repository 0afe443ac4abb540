''' <summary>
''' Thrown when the Sales Server reports that a session has no seats left (return code 159).
''' </summary>
Public Class SessionSoldOutException
    Inherits ApplicationException

    Public Sub New(ByVal sessionId As Long)
        MyBase.New("Session " & sessionId & " is sold out")
    End Sub

End Class
