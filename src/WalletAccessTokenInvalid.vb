''' <summary>
''' Exception thrown when a request has specified a wallet access Token but the Token is not valid
''' </summary>
Public Class WalletAccessTokenInvalid
    Inherits ApplicationException
End Class
