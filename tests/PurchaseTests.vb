Imports Calrevel.Connect.WebClient
Imports Calrevel.Connect.WebClient.Services.Requests
Imports Calrevel.SalesServer.Client.Seating

''' <summary>
''' Ordering tickets at the Sales Server, changing them, seats, concessions,
''' the order value, vouchers and member tickets, payment and the connectivity check.
''' </summary>
Public Class PurchaseTests

    Private Const SeniorTicket As String = "S001"
    Private Const Popcorn As String = "0001"
    Private Const SoftDrink As String = "0002"
    ''' <summary>
    ''' Price of one SoftDrink in cents; the concession test expects it twice, both in the order
    ''' value and in ConcessionValueinCents.
    ''' </summary>
    Private Const SoftDrinkCents As Integer = 450
    ''' <summary>
    ''' Card number that the payments in these tests accept; the declined-card test uses the same
    ''' digits with a different last digit and gets -14.
    ''' </summary>
    Private Const GoodCard As String = "4111111111111111"

    ''' <summary>An order holding adult tickets for a session, ordered at the Sales Server.</summary>
    Private Function OrderWithTickets(sessionId As Integer, quantity As Integer) As Order
        ' OrderTickets needs a String to write its outcome to, which this helper does not read; a
        ' non-zero return fails the calling test here, before that test's own asserts run.
        Dim outcome As String = ""
        Dim order = NewOrder()
        ' Tickets.Add returns whether the tickets were added; they stay in the order object until
        ' OrderTickets sends them for that session.
        Assert.True(order.Sessions.Add(sessionId).Tickets.Add(AdultTicket, quantity, AdultPriceCents))
        Assert.Equal(0, order.OrderTickets(sessionId, outcome))
        Return order
    End Function

    ''' <summary>
    ''' The value is read only after ProcessOrderValue has returned 0, so each check sees it worked
    ''' out after the latest change to the order.
    ''' </summary>
    Private Function OrderValue(order As Order) As Long
        Dim outcome As String = ""
        Assert.Equal(0, order.ProcessOrderValue(outcome))
        Return order.OrderValueinCents
    End Function

    ''' <summary>
    ''' Seat numbers are switched on and every other layout option is off; the seat tests compare
    ''' RowName &amp; SeatNumber with the tickets' SeatRowId &amp; SeatNum, so they need the
    ''' numbers.
    ''' </summary>
    Private Function SeatPlan(session As Session) As Theatre
        Return session.GetSeatingModel(New GetLayoutDataRequest(includeBrokenSeats:=False, includeHouseSpecial:=False, includePriority:=False,
                                                                soldCategoriesOnly:=False, includeSeatNumbers:=True, isSeatFirstOrder:=False,
                                                                includeCompanionSeats:=False))
    End Function

    ''' <summary>
    ''' VISA payment for a value in cents; the expiry year is two years after today's, so the card
    ''' is never out of date when the tests run.
    ''' </summary>
    Private Function Card(number As String, valueInCents As Long) As PaymentData
        Return New PaymentData With {.CardNumber = number, .CardType = "VISA", .CardExpiryMonth = "12",
                                     .CardExpiryYear = CStr(Date.Today.Year + 2), .NameOnCard = "A Customer",
                                     .PaymentValueinCents = valueInCents}
    End Function

    ''' <summary>
    ''' Pays the order with the one card and returns the result code the tests check (0 paid, -14
    ''' declined, -35 membership not activated); the receipt, ticket and voucher flags and the
    ''' history id are passed but never read here.
    ''' </summary>
    Private Function Pay(order As Order, payment As PaymentData, ByRef outcome As String) As Integer
        Dim receiptOk, ticketsOk, vouchersOk As Boolean
        Dim historyId As String = ""
        Return order.ActionCalrevelPayment("A Customer", False, {payment}, False, False, True, "", receiptOk, ticketsOk, vouchersOk, historyId,
                                           False, Nothing, Nothing, True, outcome)
    End Function

    ' ---------------------------------------------------------------- ordering tickets

    <Fact>
    Public Sub OrderedTicketsGetSeatsAndAPriceAtTheCinema()
        Using order = OrderWithTickets(102, 2)
            ' Row and seat number are joined into one label per ticket.
            Dim seats = order.Sessions.Session(102).Tickets.Cast(Of Ticket)().Select(Function(t) t.SeatRowId & t.SeatNum).ToList()
            ' Two distinct labels means no two tickets share a seat; the value is then two adult
            ' prices with nothing else added.
            Assert.Equal(2, seats.Distinct().Count())
            Assert.DoesNotContain("", seats)
            Assert.Equal(2 * AdultPriceCents, OrderValue(order))
        End Using
    End Sub

    ' ---------------------------------------------------------------- changing tickets and sessions

    <Fact>
    Public Sub RemovedTicketsAndCancelledSessionsLeaveOnlyTheRestToPay()
        ' userId is kept outside the Using so the order can be loaded again after this one is
        ' disposed.
        Dim outcome As String = ""
        Dim userId As String
        Using order = OrderWithTickets(102, 2)
            userId = order.UserId
            ' A second session joins the same order, so it holds three tickets worth 3 *
            ' AdultPriceCents before anything is taken out.
            Assert.True(order.Sessions.Add(103).Tickets.Add(AdultTicket, 1, AdultPriceCents))
            Assert.Equal(0, order.OrderTickets(103, outcome))
            Assert.Equal(3 * AdultPriceCents, OrderValue(order))

            ' The cinema releases the removed ticket and cancels the session in the same transaction.
            Assert.Equal(0, order.RemoveTickets({order.Sessions.Session(102).Tickets.Item(0)}, outcome, False))
            ' One of session 102's two tickets is left; cancelling 103 removes that session, so
            ' Session(103) returns Nothing.
            Assert.Single(order.Sessions.Session(102).Tickets)
            Assert.Equal(0, order.CancelSession(103, False, outcome))
            Assert.Null(order.Sessions.Session(103))
            ' Three adult prices, less the removed ticket and the cancelled session's ticket,
            ' leave one adult price.
            Assert.Equal(AdultPriceCents, OrderValue(order))
        End Using
        ' Loading by user id shows the change was kept and not only held in the disposed order:
        ' one ticket in all.
        Using reloaded = ReloadOrder(userId)
            Assert.Single(reloaded.AllTickets)
        End Using
    End Sub

    <Fact>
    Public Sub TicketUpdateChangesThePriceTheCinemaCharges()
        Using order = OrderWithTickets(102, 2)
            ' The Sales Server numbers the tickets of a transaction; the order keeps the number.
            Dim sequence As Integer
            ' TicketUpdate names a ticket by its sequence number, so the lowest one stored for
            ' this order's user id is read from tblOrderTicket.
            Using cn As New SqlClient.SqlConnection(ConnectionString)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand("SELECT MIN(OrderT_intSequence) FROM tblOrderTicket WHERE Order_strUserId = @UserId", cn)
                    cmd.Parameters.AddWithValue("@UserId", order.UserId)
                    sequence = CInt(cmd.ExecuteScalar())
                End Using
            End Using
            ' One ticket's price becomes 1000 cents: 2 * AdultPriceCents - AdultPriceCents + 1000
            ' = AdultPriceCents + 1000.
            Dim updates As New List(Of Order.TicketUpdate) From {New Order.TicketUpdate With {.SequenceNo = sequence, .PriceEach = 1000}}
            Assert.Equal(0, order.UpdateTickets(updates, ""))
            Assert.Equal(AdultPriceCents + 1000, OrderValue(order))

            ' The same list is reused with a sequence number no ticket has, and UpdateTickets must
            ' then return a non-zero code.
            updates(0).SequenceNo = 9999
            Assert.NotEqual(0, order.UpdateTickets(updates, ""))
        End Using
    End Sub

    ' ---------------------------------------------------------------- seat layout

    <Fact>
    Public Sub SeatPlanShowsTheOrdersOwnSeats()
        Using order = OrderWithTickets(103, 2)
            Dim session = order.Sessions.Session(103)
            Dim plan = SeatPlan(session)
            ' Session 103's plan has 50 seats, and the seats marked Selected must be exactly this
            ' order's two tickets, compared as sorted labels.
            Assert.Equal(50, plan.Seats.Count())
            Dim mine = plan.Seats.Where(Function(s) s.Status = TheatreSeatStatus.Selected).Select(Function(s) s.RowName & s.SeatNumber)
            Assert.Equal(session.Tickets.Cast(Of Ticket)().Select(Function(t) t.SeatRowId & t.SeatNum).OrderBy(Function(x) x), mine.OrderBy(Function(x) x))

            Dim counts(,) As String = Nothing, outcome As String = ""
            ' Returns the number of seats left and fills counts, whose cell (1, 0) holds the same
            ' number as text.
            Dim left = order.GetSessionSeatAvailability(103, counts, outcome)
            ' The plan shows this order's two seats as Selected and not as available, so the upper
            ' bound adds 2 to SeatsAvailable.
            Assert.InRange(left, 1, plan.SeatsAvailable + 2)
            Assert.Equal(CStr(left), counts(1, 0))
        End Using
    End Sub

    <Fact>
    Public Sub SessionAddedBeforeTheCinemaTransactionOrdersInIt()
        Dim counts(,) As String = Nothing, outcome As String = ""
        Using order = NewOrder()
            ' The session and ticket exist only in the order object here; availability is asked
            ' before OrderTickets, and ordering afterwards must still succeed.
            Assert.True(order.Sessions.Add(101).Tickets.Add(AdultTicket, 1, AdultPriceCents))
            ' outcome is the assert message, so a failure shows the cinema's text.
            Assert.True(order.GetSessionSeatAvailability(101, counts, outcome) > 0, outcome)
            Assert.Equal(0, order.OrderTickets(101, outcome))
        End Using
    End Sub

    ' ---------------------------------------------------------------- seat selection

    <Fact>
    Public Sub ChosenSeatsMoveTheTicketsAndAreTakenForOthers()
        Dim outcome As String = ""
        ' Two orders on session 201, this one with two tickets and other with one, so other can
        ' try for a seat this order takes.
        Using order = OrderWithTickets(201, 2), other = OrderWithTickets(201, 1)
            Dim session = order.Sessions.Session(201)
            Dim free = SeatPlan(session).Seats.Where(Function(s) s.IsAvailable).ToList()
            ' The first free seat whose right-hand neighbour (same RowIndex, ColumnIndex + 1) is
            ' also free; First throws if no two free seats are side by side.
            Dim pair = free.First(Function(s) free.Any(Function(n) n.RowIndex = s.RowIndex AndAlso n.ColumnIndex = s.ColumnIndex + 1))
            Dim chosen = {pair, free.First(Function(n) n.RowIndex = pair.RowIndex AndAlso n.ColumnIndex = pair.ColumnIndex + 1)}
            ' Each seat is given to SetSelectedSeatsEx only as area category, area number, row
            ' index and column index.
            Dim seats As IEnumerable(Of SeatData) = chosen.Select(Function(s) New SeatData With {.AreaCategoryCode = s.AreaCategoryCode, .AreaNumber = s.AreaNumber,
                                                                                                .RowIndex = s.RowIndex, .ColumnIndex = s.ColumnIndex}).ToList()
            Assert.Equal(0, order.SetSelectedSeatsEx(201, seats, outcome))
            ' After the move the tickets' labels equal the chosen seats' labels; both sides are
            ' sorted so the order of the lists does not matter.
            Assert.Equal(chosen.Select(Function(s) s.RowName & s.SeatNumber).OrderBy(Function(x) x),
                         session.Tickets.Cast(Of Ticket)().Select(Function(t) t.SeatRowId & t.SeatNum).OrderBy(Function(x) x))

            ' One of the seats this order now holds is asked for by other, and the refusal comes
            ' back as code 4.
            Dim taken As IEnumerable(Of SeatData) = seats.Take(1).ToList()
            Assert.Equal(4, other.SetSelectedSeatsEx(201, taken, outcome))
        End Using
    End Sub

    ' ---------------------------------------------------------------- concessions and delivery

    <Fact>
    Public Sub ConcessionsAndPostageAddToTheOrderValue()
        Dim outcome As String = ""
        Using order = OrderWithTickets(202, 1)
            ' The POST row's freight is read from the delivery method data rather than written
            ' into the test.
            Dim methods = order.GetDeliveryMethods(CinemaId, AppId, ConnectionString, outcome).Tables(0).Rows.Cast(Of DataRow)()
            Dim post = methods.First(Function(r) CStr(r("DelMethod_strCode")) = "POST")
            Assert.True(order.Concessions.Add(SoftDrink, 2))
            ' An item that the cinema does not sell is not added at no price.
            Assert.False(order.Concessions.Add("9999", 1))
            order.SetDeliveryMethod("POST", CLng(post("DelMethod_intFreightInCents")))
            Assert.Equal(0, order.OrderConcessions(False, outcome))
            ' With POST freight of 500: one adult price + 2 * 450 for the drinks + 500 postage,
            ' while ConcessionValueinCents holds only the 900 for the drinks.
            Assert.Equal(AdultPriceCents + 2 * SoftDrinkCents + 500, OrderValue(order))
            Assert.Equal(2 * SoftDrinkCents, order.ConcessionValueinCents)

            Assert.Equal(0, order.CancelConcessions(outcome))
            ' After CancelConcessions the value is the ticket alone, so the postage is no longer
            ' counted either.
            Assert.Equal(AdultPriceCents, OrderValue(order))
        End Using
    End Sub

    ' ---------------------------------------------------------------- order value and fees

    <Fact>
    Public Sub BookingFeeOverrideIsChargedOnceForTheOrder()
        Using order = OrderWithTickets(202, 2)
            ' The order-level override is charged once whatever the ticket count: 150 cents, also
            ' shown in BFeeValueinCents.
            order.BookingFeeOverride = 150
            Assert.True(order.AddSurcharge())
            Assert.Equal(2 * AdultPriceCents + 150, OrderValue(order))
            Assert.Equal(150, order.BFeeValueinCents)
        End Using
    End Sub

    <Fact>
    Public Sub TicketBookingFeeOverridesAreChargedPerTicket()
        Using order = OrderWithTickets(202, 2)
            ' The override set on each ticket is charged per ticket, so two tickets add 2 * 100 =
            ' 200 to two adult prices.
            For Each t As Ticket In order.Sessions.Session(202).Tickets
                t.BookingFeeOverride = 100
            Next
            Assert.True(order.AddSurcharge())
            Assert.Equal(2 * AdultPriceCents + 200, OrderValue(order))
        End Using
    End Sub

    ' ---------------------------------------------------------------- vouchers and member tickets

    <Fact>
    Public Sub VoucherValidationNamesTheVouchersTicketType()
        Dim outcome As String = "", ticketType As String = ""
        Using order = NewOrder()
            ' A known voucher returns 0 and writes the ticket type it buys into ticketType.
            Assert.Equal(0, order.ValidateVoucher(True, "VCH0001", CStr(SessionId), True, ticketType, outcome))
            Assert.Equal("V001", ticketType)
            ' An unknown voucher returns 45.
            Assert.Equal(45, order.ValidateVoucher(True, "NOSUCHVOUCHER", CStr(SessionId), True, ticketType, outcome))
        End Using
    End Sub

    <Fact>
    Public Sub MemberTicketsNeedAMemberCard()
        Dim outcome As String = ""
        ' Senior ticket for the MOVIECLUB provider with an empty card number: it is refused with
        ' code 5 and an outcome naming the member card, then accepted once a card number is set.
        Dim ticket As New TicketData With {.TicketType = SeniorTicket, .Qty = 1, .MMCProviderName = "MOVIECLUB", .MemberTicketCardNumber = "", .TicketPriceCents = 1200}
        Using order = NewOrder()
            Assert.Equal(5, order.ValidateMemberTickets(SessionId, {ticket}, outcome))
            Assert.Contains("member card", outcome)
            ticket.MemberTicketCardNumber = "MC12345"
            Assert.Equal(0, order.ValidateMemberTickets(SessionId, {ticket}, outcome))
        End Using
    End Sub

    ' ---------------------------------------------------------------- payment

    <Fact>
    Public Sub PaidBookingGetsItsNumberAndTicketPrintData()
        Dim outcome As String = ""
        Using order = OrderWithTickets(SessionId, 2)
            Assert.True(order.Concessions.Add(Popcorn, 1))
            Assert.Equal(0, order.OrderConcessions(False, outcome))
            ' Seat labels are taken before payment so the print data can be checked against them
            ' afterwards.
            Dim seats = order.Sessions.Session(SessionId).Tickets.Cast(Of Ticket)().Select(Function(t) t.SeatRowId & t.SeatNum).ToList()
            Dim payment = Card(GoodCard, OrderValue(order))
            Assert.Equal(0, Pay(order, payment, outcome))

            ' After payment the order holds a booking number above zero.
            Assert.True(order.CalrevelBookingNumber > 0)
            ' "VSS": charged, then confirmed at the Sales Server.
            Assert.Equal("VSS", payment.PaymentStatus)
            ' The amount billed equals the amount asked on the card.
            Assert.Equal(CInt(payment.PaymentValueinCents), payment.BillingValueInCents)
            Using data As New DataServices(AppId, ConnectionString)
                ' The print data for the order's user id is asked with "V", and its single row's
                ' text must hold the booking number and one SeatLabel entry for each booked seat.
                Dim printed = data.GetPrintStream(order.UserId, "V", outcome)
                Assert.True(printed IsNot Nothing, outcome)
                Dim stream = CStr(printed.Tables(0).Rows.Cast(Of DataRow)().Single()("OrderP_strPrintSteam"))
                Assert.Contains("BookingNumber=" & order.CalrevelBookingNumber, stream)
                For Each seat In seats
                    Assert.Contains("SeatLabel=" & seat, stream)
                Next
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DeclinedCardLeavesTheOrderOpenForAnotherCard()
        Dim outcome As String = ""
        Using order = OrderWithTickets(SessionId, 1)
            Dim value = OrderValue(order)
            Dim declined = Card("4111111111111112", value)
            ' The decline comes back as -14, with status "D" and an error description on the
            ' payment.
            Assert.Equal(-14, Pay(order, declined, outcome))
            Assert.Equal("D", declined.PaymentStatus)
            Assert.NotEqual("", declined.PaymentErrorDescription)

            ' A second card on the same order is then paid, so the decline left the order payable.
            Dim accepted = Card(GoodCard, value)
            Assert.Equal(0, Pay(order, accepted, outcome))
            Assert.Equal("VSS", accepted.PaymentStatus)
        End Using
    End Sub

    <Fact>
    Public Sub PaymentForAMembershipThatCannotBeActivatedIsVoided()
        Dim outcome As String = ""
        Using order = NewOrder()
            Assert.True(order.Concessions.Add(Popcorn, 1))
            Assert.Equal(0, order.OrderConcessions(False, outcome))
            ' No member waits on this order to be activated.
            order.Concessions(0).IsLoyaltyMembershipActivation = True
            Dim payment = Card(GoodCard, OrderValue(order))
            ' The popcorn is flagged as a loyalty membership activation with no member to
            ' activate, so the payment returns -35 instead of 0.
            Assert.Equal(-35, Pay(order, payment, outcome))
        End Using
    End Sub

    ' ---------------------------------------------------------------- connectivity check

    <Fact>
    Public Sub ConnectivityCheckOpensATransaction()
        Dim outcome As String = ""
        Dim check As New Test(AppId)
        ' The check runs for one cinema; a return of 0 and the "TransNew executed correctly" text
        ' mean a Sales Server transaction was opened.
        Assert.Equal(0, check.Invoke(CinemaId, outcome))
        Assert.Contains("TransNew executed correctly", outcome)
    End Sub

End Class
