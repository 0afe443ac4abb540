Imports Calrevel.Connect.WebClient
Imports Calrevel.Connect.WebClient.Services

''' <summary>
''' Refunding a paid booking (Order.QueryBookingRefund / RefundBooking and the
''' TransactionService over them) and finding transactions, against the stand-ins. Its bookings
''' are made on session 202, apart from the other test classes.
''' </summary>
Public Class RefundTests

    Private Const RefundSession As Integer = 202

    ''' <summary>
    ''' Books on session 202 through BookingTests.Book and returns the booking number; the
    ''' transaction number and booking id are copied out before the order is disposed.
    ''' </summary>
    Private Shared Function PaidBooking(ByRef transNumber As Integer, Optional ByRef bookingId As String = Nothing) As Integer
        Using order = NewOrder()
            BookingTests.Book(order, sessionId:=RefundSession)
            transNumber = order.CalrevelTransNumber
            bookingId = order.CalrevelBookingId
            Return order.CalrevelBookingNumber
        End Using
    End Function

    ''' <summary>
    ''' Refund payment with a card number (masked, or empty for a refund at the counter) and a value
    ''' in cents; no expiry is set.
    ''' </summary>
    Private Shared Function RefundPayment(card As String, cents As Long) As PaymentData
        Return New PaymentData With {.CardNumber = card, .CardType = "VISA", .PaymentValueinCents = cents, .NameOnCard = "A Customer", .PaymentTypeCode = "VISA"}
    End Function

    <Fact>
    Public Sub RefundPaysTheCardBackAndCancelsTheBookingAtTheCinemaAndLocally()
        Dim outcome As String = ""
        Dim transNumber As Integer
        Dim bookingNumber = PaidBooking(transNumber)
        Dim refundable As Long
        ' QueryBookingRefund writes the refundable amount, which for this booking equals one adult
        ' price.
        Assert.Equal(0, Order.QueryBookingRefund(transNumber, True, True, refundable, CinemaId, ClientId, AppId, outcome, ConnectionString))
        Assert.Equal(AdultPriceCents, refundable)

        ' The masked number has the same first six and last four digits as the booking's card, so
        ' the refund goes through with outcome "OK".
        Assert.Equal(0, Order.RefundBooking(transNumber, True, True, True, "A Customer", CinemaId, Nothing, False, "", ClientId, False,
                                            RefundPayment("411111......1111", refundable), AppId, outcome, ConnectionString, True, bookingNumber))
        Assert.Equal("OK", outcome)
        ' After the refund the status is 77, and the booking's CancelledStatus is 1.
        Assert.Equal(77, Order.GetBookingRefundStatus(bookingNumber, CinemaId, ClientId, AppId, outcome))
        Assert.Equal(1, BookingTests.FindBooking(bookingNumber, False).CancelledStatus)
        ' Asked again, the cinema says it is cancelled already.
        Order.QueryBookingRefund(transNumber, True, True, refundable, CinemaId, ClientId, AppId, outcome, ConnectionString)
        ' The return code of this second query is not checked, only its outcome text.
        Assert.Equal("The Booking Has Already Been Cancelled", outcome)
    End Sub

    <Fact>
    Public Sub PartialRefundsAddUpInTheHistoryUntilTheBookingIsCancelled()
        Dim outcome As String = ""
        Dim transNumber, bookingNumber As Integer
        Using order = NewOrder()
            ' Three tickets and one item, so the booking can be refunded in parts.
            BookingTests.Book(order, tickets:=3, items:=1, sessionId:=RefundSession)
            transNumber = order.CalrevelTransNumber
            bookingNumber = order.CalrevelBookingNumber
        End Using
        ' The sequence numbers of the booking's tickets, as strings, name which tickets each
        ' refund covers.
        Dim ticketSequences = BookingTests.FindBooking(bookingNumber, True).Tickets.Select(Function(t) CStr(t.TicketSequenceNumber)).ToArray()
        ' Reads the transaction's history row as "refund value,cancelled flag", for example
        ' "1500,N".
        Dim history = Function()
                          Using cn As New SqlClient.SqlConnection(ConnectionString)
                              cn.Open()
                              Using cmd As New SqlClient.SqlCommand("SELECT OrderH_intRefundValueinCents, OrderH_strCancelled FROM tblOrderHistory WHERE OrderH_intCalrevelTransNumber = @Trans", cn)
                                  cmd.Parameters.AddWithValue("@Trans", transNumber)
                                  Using rdr = cmd.ExecuteReader()
                                      rdr.Read()
                                      Return rdr.GetValue(0).ToString() & "," & rdr.GetValue(1).ToString()
                                  End Using
                              End Using
                          End Using
                      End Function
        ' Two tickets one at a time, then the rest: the third ticket and the item (650 cents).
        For Each refund In {({ticketSequences(0)}, AdultPriceCents, "1500,N"), ({ticketSequences(1)}, AdultPriceCents, "3000,N"),
                            (CType(Nothing, String()), AdultPriceCents + 650, "5150,Y")}
            ' Each pass refunds, then checks the running total: 1500, then 3000, then 3000 + 1500
            ' + 650 = 5150, when a ticket list of Nothing refunds what is left and the flag turns
            ' to Y.
            Assert.Equal(0, Order.RefundBooking(transNumber, True, True, True, "A Customer", CinemaId, refund.Item1, False, "", ClientId, False,
                                                RefundPayment("411111......1111", refund.Item2), AppId, outcome, ConnectionString, True, bookingNumber))
            Assert.Equal(refund.Item3, history())
        Next
        ' The last part also cancels the local booking.
        Assert.Equal(1, BookingTests.FindBooking(bookingNumber, False).CancelledStatus)
    End Sub

    <Fact>
    Public Sub RefundToAnotherCardThanTheBookingsIsRefused()
        Dim outcome As String = ""
        Dim transNumber As Integer
        Dim bookingNumber = PaidBooking(transNumber)
        ' The last four digits, 2222, differ from the booking's card, so RefundBooking returns -3,
        ' the refund status stays 0 and the booking is not cancelled.
        Assert.Equal(-3, Order.RefundBooking(transNumber, True, True, True, "A Customer", CinemaId, Nothing, False, "", ClientId, False,
                                             RefundPayment("411111......2222", AdultPriceCents), AppId, outcome, ConnectionString, True, bookingNumber))
        Assert.Equal(0, Order.GetBookingRefundStatus(bookingNumber, CinemaId, ClientId, AppId, outcome))
        Assert.Equal(2, BookingTests.FindBooking(bookingNumber, False).CancelledStatus)   ' 2: not cancelled
    End Sub

    <Fact>
    Public Sub TransactionServiceRefundsTheRefundableItemsAndRecordsTheRefund()
        Dim outcome As String = ""
        Dim transNumber As Integer
        Dim bookingNumber = PaidBooking(transNumber)
        Dim service As New TransactionService(ClientId, AppId, CinemaId)

        ' GetByNumber takes the number as a string and returns the transaction with its refundable
        ' tickets, one here.
        Dim transaction = service.GetByNumber(CStr(transNumber))
        Assert.Equal(transNumber, transaction.Number)
        Assert.Single(transaction.RefundableTickets)
        Dim value As Long
        ' QueryRefund writes the refundable value, one adult price.
        Assert.Equal(0, service.QueryRefund(Nothing, transaction, True, value, False, outcome))
        Assert.Equal(AdultPriceCents, value)

        ' The money goes back at the counter (an offline payment of the value the cinema gave).
        Dim pay = RefundPayment("", value)
        Assert.Equal(0, service.Refund(Nothing, transaction, True, pay, False, "", True, outcome))
        ' RecordRefund adds the refund to the order history, which is read back below by booking
        ' number.
        service.RecordRefund(transaction, pay, "callcentre", False, "CHANGE", "customer asked")
        Dim recorded = New DataServices(AppId, ConnectionString).GetOrderHistoryRefundDetail(CinemaId, bookingNumber, outcome)
        Assert.NotEmpty(recorded.Tables(0).Rows)
        ' Loaded again, the transaction has no refundable tickets left.
        Assert.Empty(service.GetByNumber(CStr(transNumber)).RefundableTickets)
    End Sub

    <Fact>
    Public Sub TransactionsAreFoundByNumberByCardAndInTheHistory()
        Dim outcome As String = ""
        Dim transNumber As Integer, bookingId As String = ""
        PaidBooking(transNumber, bookingId)
        Dim service As New TransactionService(ClientId, AppId, CinemaId)

        ' Found by transaction number, then by the first six and last four card digits with today
        ' as the date range; a different last four must not find it.
        Assert.Contains(service.Find(New TransactionSearchCriteria(CStr(transNumber))), Function(t) t.Number = transNumber)
        Assert.Contains(service.Find(New TransactionSearchCriteria("411111", "1111", Date.Today, Date.Today, False)), Function(t) t.Number = transNumber)
        Assert.DoesNotContain(service.Find(New TransactionSearchCriteria("411111", "2222", Date.Today, Date.Today, False)), Function(t) t.Number = transNumber)

        Dim rows As Integer
        ' Paged lookups starting at 0 with 10 rows a page; rows reports the total matches, 1 both
        ' by transaction number and by booking id.
        Dim byNumber = New DataServices(AppId, ConnectionString).GetTransactionsByCinemaAndTransactionId(CinemaId, transNumber, 0, 10, rows, outcome)
        Assert.Equal(1, rows)
        Assert.Equal(1, byNumber.Tables(0).Rows.Count)
        Dim byBooking = New DataServices(AppId, ConnectionString).GetTransactionsByBookingId(bookingId, 0, 10, rows, outcome)
        Assert.Equal(1, rows)
    End Sub

End Class
