''' <summary>
''' Questions about a booking that only the cinema can answer.
''' </summary>
Public Interface ICinemaBookingService
    Function AllItemsRefunded(ByVal request As CinemaBookingRequest) As Boolean
End Interface

''' <summary>
''' Asks the cinema for the booking's refund status (Order.GetBookingRefundStatus) and answers
''' whether every ticket and concession of it is refunded.
''' </summary>
Public Class CinemaBookingService
    Implements ICinemaBookingService

    Private ReadOnly _connectionString As String

    Public Sub New(ByVal connectionString As String)
        _connectionString = connectionString
    End Sub

    Public Function AllItemsRefunded(ByVal request As CinemaBookingRequest) As Boolean Implements ICinemaBookingService.AllItemsRefunded
        Dim outcome As String = ""
        Dim bookingXml As String = ""
        Dim tickets As Ticket() = Nothing
        Dim concessions As Concession() = Nothing
        Dim status As Integer = Order.GetBookingRefundStatus(CInt(request.BookingNumber), request.CinemaId, request.ClientId, request.AppId, outcome,
                                                             bookingXml, tickets, concessions, _connectionString, request.CheckVoucherStatus)
        ' 77: the cinema has the booking as refunded or cancelled, nothing of it is left.
        If status = 77 Then Return True
        If status <> 0 Then Return False
        Return (tickets Is Nothing OrElse tickets.All(Function(t) t.IsRefunded)) AndAlso
               (concessions Is Nothing OrElse concessions.All(Function(c) c.IsRefunded))
    End Function
End Class
