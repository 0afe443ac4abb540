' Declares the types nested in the partial Order class: a surcharge that pairs a ticket type with
' an untyped ticket object, and a record of per-ticket price, discount and loyalty changes. It
' also declares enums for how a loyalty member is looked up, the kind of booking, and whether
' payment data is sorted for payment or for void.
Imports System.Web.HttpContext
Imports System.Xml.XPath
Imports Calrevel.Payments
Imports Calrevel.Payments.OrderList
Imports Calrevel.Loyalty.Interpreter
Imports Calrevel.Connect.WebClient.Helpers
Imports Calrevel.Connect.WebClient.Interfaces
Imports Calrevel.Connect.WebClient.Enums
Imports Calrevel.Connect.WebClient.ServiceClient.Contracts
Imports Calrevel.Connect.WebClient.ServiceClient.Converters
Imports Calrevel.Connect.WebClient.Exceptions
Imports Calrevel.Connect.WebClient.ServiceClient.WCFClients
Imports Calrevel.Connect.WebClient.ServiceClient.Responses
Imports Calrevel.Connect.WebClient.ServiceClient

Partial Public Class Order
    Implements IDisposable

    Private Class Surcharge

        Public Property TicketType As String
        Public Property Ticket As Object

    End Class

    Public Class TicketUpdate
        Public TicketId As Integer
        Public SequenceNo As Integer
        Public PriceEach As Long?
        Public LoyaltyRecognitionId As String
        Public LoyaltyBalanceTypeId As String
        Public LoyaltyPointsCost As Decimal?
        Public DiscountRptCode As String
        Public DiscountAmount As Long?
        Public LoyaltyRecognitionSequence As Integer
    End Class

    Public Enum ValidateLoyaltyMemberMode
        MemberID = 1
        CardNumber = 2
        Username = 3
        Email = 4
    End Enum

    ''' <summary>
    ''' No member has an explicit value, so Legacy is 0 and each later member counts up by one,
    ''' ending with ConfirmedUnpaidBooking at 4.
    ''' </summary>
    Public Enum BookingType As Integer
        Legacy
        PaidBooking
        UnpaidBooking
        ZeroValueBooking
        ConfirmedUnpaidBooking
    End Enum

    Friend Enum SortPaymentDataMode As Integer
        Payment = 1
        Void = 2
    End Enum
End Class
