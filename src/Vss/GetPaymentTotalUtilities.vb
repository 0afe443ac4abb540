' Maps the web client's order booking type to the PaymentTotals booking type that the VSS proxy
' expects.
Namespace Vss
Public Class GetPaymentTotalUtilities

    Public Shared Function GetPaymentTotalsBookingTypeFromWebClientBookingMode(ByVal bookingType As Order.BookingType) As visVSSProxy.PaymentTotals.PaymentTotalsBookingType
        Select Case bookingType
            Case Order.BookingType.PaidBooking
                Return visVSSProxy.PaymentTotals.PaymentTotalsBookingType.Paid
            Case Order.BookingType.UnpaidBooking
                Return visVSSProxy.PaymentTotals.PaymentTotalsBookingType.Unpaid
            Case Order.BookingType.ZeroValueBooking
                Return visVSSProxy.PaymentTotals.PaymentTotalsBookingType.ZeroValue
            ' Legacy and any value not listed map to All, so only the paid, unpaid and zero-value
            ' cases get a specific type.
            Case Order.BookingType.Legacy
                Return visVSSProxy.PaymentTotals.PaymentTotalsBookingType.All
            Case Else
                Return visVSSProxy.PaymentTotals.PaymentTotalsBookingType.All
        End Select
    End Function

End Class
End Namespace
