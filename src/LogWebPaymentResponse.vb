''' <summary>
''' Wraps the outcome of logging a web payment, taken either from a sales-server payment response or
''' from explicit success or failure values, behind one uniform view. The constructors are private,
''' so the shared factory methods are the only way to build it. When a response is present, every
''' property reads from it, and the stored flag, code and message are ignored.
''' </summary>
Public Class LogWebPaymentResponse

    Private ReadOnly _errorMessage As String
    Private ReadOnly _paymentRequestVssResponse As visVSSProxy.PaymentRequestVSSResponse
    Private ReadOnly _succeeded As Boolean
    Private ReadOnly _responseCode As Integer

    Private Sub New(succeeded As Boolean, responseCode As Integer, Optional errorMessage As String = "")
        _succeeded = succeeded
        _responseCode = responseCode
        _errorMessage = errorMessage
    End Sub

    ''' <summary>
    ''' Leaves the other fields at their defaults, and no property reads them while the response is
    ''' set.
    ''' </summary>
    Private Sub New(vssResponse As visVSSProxy.PaymentRequestVSSResponse)
        _paymentRequestVssResponse = vssResponse
    End Sub

    Public ReadOnly Property Succeeded As Boolean
        Get
            If _paymentRequestVssResponse Is Nothing Then
                Return _succeeded
            End If

            Return _paymentRequestVssResponse.Succeeded
        End Get
    End Property

    Public ReadOnly Property ErrorMessage As String
        Get
            If _paymentRequestVssResponse IsNot Nothing Then
                ' A failed response yields a fixed message, and a succeeded one yields Nothing
                ' rather than an empty string.
                If Not _paymentRequestVssResponse.Succeeded Then
                    Return "Error Logging Web Payment Request.  Check VISTAIT tblPaymentLog for transaction details."
                End If

                Return Nothing
            End If

            Return _errorMessage
        End Get
    End Property

    Public ReadOnly Property ResponseCode As String
        Get
            If _paymentRequestVssResponse IsNot Nothing Then
                Return _paymentRequestVssResponse.ReturnCode
            End If

            ' The integer code is rendered as text, so Success gives "0".
            Return CStr(_responseCode)
        End Get
    End Property

    Public Overloads Shared Function FromVssResponse(vssResponse As visVSSProxy.PaymentRequestVSSResponse) As LogWebPaymentResponse
        Return New LogWebPaymentResponse(vssResponse)
    End Function


    Public Overloads Shared Function Success() As LogWebPaymentResponse
        Return New LogWebPaymentResponse(True, 0)
    End Function


    Public Overloads Shared Function Failure(responseCode As Integer, errorMessage As String) As LogWebPaymentResponse
        Return New LogWebPaymentResponse(False, responseCode, errorMessage)
    End Function
End Class
