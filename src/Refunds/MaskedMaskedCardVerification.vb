Namespace Refunds
''' <summary>
''' Checks only that the declared masked number has the shape 6:4 or 6:2 and agrees with the full
''' number at both ends. It never validates the card number itself.
''' </summary>
Public Class MaskedMaskedCardVerification
    Implements IMaskedCardVerification

    Private ReadOnly _logger As Web.ILogger

    Public Sub New(logger As Web.ILogger)
        _logger = logger
    End Sub

    Public Function IsMaskedCardNumberMatchToFullCardNumber(maskedCardNumber As String, fullCardNumber As String) As Boolean Implements IMaskedCardVerification.IsMaskedCardNumberMatchToFullCardNumber
        'At this stage we do not need to do luhn mod 10 check - IPay has already validated it
        'Here we ensure the delachared masked number matches the full number when it is masked
        'Because the Masked Number has been provided via a different channel to the full card number, we do a "loose" check,
        'just to ensure the masked number conforms to the 6:4 format, or the 6:2 format
        Dim maskArray As String() = maskedCardNumber.Split(New [Char]() {"."c}, StringSplitOptions.RemoveEmptyEntries)
        ' RemoveEmptyEntries merges runs of dots, so "123456....7890" gives exactly two segments.
        ' A number with no dot, or with a dot inside either digit group, fails here.
        If maskArray.Length() <> 2 Then
            _logger.LogMessage(String.Format("{0} Card number is either not masked, or contains too many masking segments.", InvalidDeclaredMaskedCardNumber))
            Return False
        End If

        Dim start As String = maskArray(0)
        Dim finish As String = maskArray(1)

        ' Group lengths are minimums only, so 6:4, 6:2 and longer groups all pass.
        If start.Length < 6 Then
            _logger.LogMessage(String.Format("{0} First set of masked card number digits is too short, must be at least 6 characters in length.", InvalidDeclaredMaskedCardNumber))
            Return False
        End If

        If finish.Length < 2 Then
            _logger.LogMessage(String.Format("{0} Second set of masked card number digits is too short, must be at least 2 characters in length.", InvalidDeclaredMaskedCardNumber))
            Return False

        End If

        ' A prefix or suffix mismatch returns False with no log entry; only format failures are
        ' logged.
        If Not fullCardNumber.StartsWith(start) OrElse Not fullCardNumber.EndsWith(finish) Then
            Return False
        End If

        Return True
    End Function

    Private Const InvalidDeclaredMaskedCardNumber As String = "Masked card number does not conform to 6.4, or 6.2 format."
End Class
End Namespace
