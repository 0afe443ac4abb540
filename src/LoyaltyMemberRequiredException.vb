' Defines an ApplicationException subtype whose constructor only forwards the caller's message to
' its base.
Option Strict On

Public Class LoyaltyMemberRequiredException
    Inherits ApplicationException

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class
