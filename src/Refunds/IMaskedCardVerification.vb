Namespace Refunds
    ''' <summary>
    ''' Checks a masked card number declared by the customer against the full card number.
    ''' </summary>
    Public Interface IMaskedCardVerification
        Function IsMaskedCardNumberMatchToFullCardNumber(maskedCardNumber As String, fullCardNumber As String) As Boolean
    End Interface
End Namespace
