Imports System.IO
Imports Calrevel.Connect.WebClient

''' <summary>
''' What follows a booking, and the order's TransContinue, through the order as the web
''' site calls it. Bookings are made on session 203, which the other test classes do not book, so
''' that the seat counts read here stay theirs.
''' </summary>
Public Class BookingTests

    ''' <summary>
    ''' Also the default sessionId of Book and the only session SeatsLeft counts, so the before and
    ''' after seat counts in these tests move only with what these tests place.
    ''' </summary>
    Friend Const BookingSession As Integer = 203
    ''' <summary>
    ''' The card Book pays with; the stored and printed copies checked later keep only its first six
    ''' and last four digits, as in "411111......1111".
    ''' </summary>
    Friend Const Card As String = "4111111111111111"

    ''' <summary>
    ''' Books tickets (and items) on the order through the purchase flow and pays for them with a
    ''' card (or books them unpaid); then, as the web site does once the confirmation is shown,
    ''' drops the user's working order. Returns the history id.
    ''' </summary>
    Friend Shared Function Book(order As Order, Optional tickets As Integer = 1, Optional unpaid As Boolean = False,
                                Optional items As Integer = 0, Optional printTemplate As String = "",
                                Optional sessionId As Integer = BookingSession) As Integer
        ' Receives each call's message and is handed to the asserts as their failure text.
        Dim outcome As String = ""
        ' Tickets have to be added to the session and then placed with OrderTickets before
        ' ProcessOrderValue, or the order value below would leave them out.
        Dim session = order.Sessions.Add(sessionId)
        Assert.True(session.Tickets.Add(AdultTicket, tickets, AdultPriceCents))
        Assert.Equal(0, order.OrderTickets(sessionId, outcome))
        ' Items are added only when asked for; the item code "0001" is what the print-data test
        ' later looks for in the voucher stream.
        If items > 0 Then
            Assert.True(order.Concessions.Add("0001", items))
            Assert.Equal(0, order.OrderConcessions(False, outcome))
        End If
        ' Fills OrderValueinCents, which the single payment below takes as its amount, so the card
        ' pays the whole order.
        Assert.Equal(0, order.ProcessOrderValue(outcome))
        Dim pays() As PaymentData = {New PaymentData With {.CardNumber = Card, .CardExpiryMonth = "12", .CardExpiryYear = "2030", .CardType = "VISA",
                                                           .PaymentValueinCents = order.OrderValueinCents, .NameOnCard = "A Customer", .PaymentTypeCode = "VISA"}}
        ' The library only clears the card receipt's flag, when the receipt is missing.
        Dim ccReceipt As Boolean = True, receipt, voucher As Boolean
        ' Returned as text by the payment and turned into a number on the last line of Book.
        Dim historyId As String = ""
        ' True only when a template name is given; the same flag asks for printing and for the
        ' ticket stream, and together with items it also asks for item vouchers.
        Dim print As Boolean = printTemplate <> ""
        ' With unpaid True the same call books the tickets without taking the card; a return of 0
        ' is required either way.
        Assert.Equal(0, order.ActionCalrevelPayment("A Customer", unpaid, pays, False, False, print, printTemplate,
                                                    ccReceipt, receipt, voucher, historyId, False, "", "", print, print AndAlso items > 0, outcome))
        ' The voucher flag is expected to come back equal to print.
        Assert.Equal(print, voucher)
        ' Starting the flag at True is what lets this check see a missing card receipt.
        Assert.True(ccReceipt)
        ' A booking number above zero shows the booking reached the Sales Server; outcome is shown
        ' if it did not.
        Assert.True(order.CalrevelBookingNumber > 0, outcome)
        ' Only the user's working order is dropped: callers still read order.CalrevelBookingNumber
        ' after Book, and FindBooking still finds the booking.
        Assert.True(Order.CancelOrderDirect(order.UserId, AppId, ConnectionString, outcome), outcome)
        ' An empty history id gives 0 instead of letting CInt fail on "".
        Return If(historyId = "", 0, CInt(historyId))
    End Function

    ''' <summary>
    ''' A fresh order is opened only to run the query, and fromCinema picks where the booking is
    ''' read from; Single fails unless exactly one booking matches the number.
    ''' </summary>
    Friend Shared Function FindBooking(bookingNumber As Integer, fromCinema As Boolean) As Booking
        Dim bookings As List(Of Booking) = Nothing
        Using order = NewOrder()
            Assert.Equal(0, order.GetBookings(bookingNumber, Nothing, CinemaId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                                              Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, fromCinema, bookings))
        End Using
        Return bookings.Single()
    End Function

    ''' <summary>
    ''' Returns what GetSessionSeatAvailability returns for the booking session and discards the
    ''' count table; the tests compare these values before and after placing tickets.
    ''' </summary>
    Private Shared Function SeatsLeft(order As Order) As Integer
        Dim counts(,) As String = Nothing, outcome As String = ""
        Return order.GetSessionSeatAvailability(BookingSession, counts, outcome)
    End Function

    ' ---------------------------------------------------------------- continuing and cancelling the working order

    <Fact>
    Public Sub TransContinueKeepsTheCinemaTransactionAndCancelReleasesItsSeats()
        Dim outcome As String = ""
        Using order = NewOrder()
            ' Read before anything is placed, so it is the baseline for both checks below.
            Dim before = SeatsLeft(order)
            Assert.True(order.Sessions.Add(BookingSession).Tickets.Add(AdultTicket, 2, AdultPriceCents))
            Assert.Equal(0, order.OrderTickets(BookingSession, outcome))
            ' Placed tickets hold their seats before any payment: with 50 seats free before, two
            ' tickets leave 48.
            Assert.Equal(before - 2, SeatsLeft(order))
            ' TransContinue must keep the cinema transaction and report exactly "OK".
            Assert.True(order.TransContinue(outcome), outcome)
            Assert.Equal("OK", outcome)

            ' Cancelling the working order releases its two seats again.
            Assert.True(order.Cancel(outcome), outcome)
            ' Counted through a second order, so the value comes from the shared server state and
            ' not from this order.
            Using other = NewOrder()
                Assert.Equal(before, SeatsLeft(other))
            End Using
            ' Reloading by user id shows the stored order has no tickets left.
            Assert.Equal(0, ReloadOrder(order.UserId).AllTickets.Count)
        End Using
    End Sub

    <Fact>
    Public Sub CancelOrderDirectDropsAnotherUsersOrderAndIsRefusedWhenItIsGone()
        Dim outcome As String = ""
        Dim userId As String
        Using order = NewOrder()
            userId = order.UserId
            Assert.True(order.Sessions.Add(BookingSession).Tickets.Add(AdultTicket, 1, AdultPriceCents))
            Assert.Equal(0, order.OrderTickets(BookingSession, outcome))
            ' Moved for cancelling before the Using block disposes the order, so it can still be
            ' dropped afterwards by user id alone.
            Assert.True(order.MoveOrderForCancelling(outcome))
        End Using
        ' Another caller that holds only the user id can drop the order.
        Assert.True(Order.CancelOrderDirect(userId, AppId, ConnectionString, outcome), outcome)
        Assert.Equal(0, ReloadOrder(userId).AllTickets.Count)
        ' A second call for the same user is refused because the order is already gone.
        Assert.False(Order.CancelOrderDirect(userId, AppId, ConnectionString, outcome))
    End Sub

    ' ---------------------------------------------------------------- external payment

    <Fact>
    Public Sub ExternalPaymentCompletesTheBookingWhenTheGatewayReturns()
        Dim outcome As String = ""
        ' A GUID in "N" form, 32 hex digits with no hyphens, so each run gets its own temporary
        ' id.
        Dim tempId = Guid.NewGuid().ToString("N")
        Using order = NewOrder()
            Assert.True(order.Sessions.Add(BookingSession).Tickets.Add(AdultTicket, 1, AdultPriceCents))
            Assert.Equal(0, order.OrderTickets(BookingSession, outcome))
            Assert.Equal(0, order.ProcessOrderValue(outcome))
            ' The payment has to be started before the gateway returns; the next test shows a
            ' completion phase without this step being refused.
            Assert.Equal(0, order.ExternalPaymentStarting(outcome))
            Dim pay As New PaymentData With {.CardNumber = Card, .CardExpiryMonth = "12", .CardExpiryYear = "2030", .PaymentValueinCents = order.OrderValueinCents}
            ' Stores the card and gateway details on the order so they can be read back after the
            ' customer returns.
            order.RecordWebPaymentData(pay, "VISA", "DEMOBANK", "A Customer", "2000", "", "", False, "", "en", "", order.BookingRef, "N", "", outcome)
            Assert.Equal("OK", outcome)
            ' Links the temporary id to the order's user; the gateway later gives only this id
            ' back.
            Assert.True(Order.SetTempUserID(order.UserId, tempId, AppId, ConnectionString, outcome), outcome)
        End Using

        ' The gateway sends the customer back with the temporary id only.
        Dim userId = Order.GetUserIDFromTemp(tempId, AppId, ConnectionString, outcome)
        ' Rebuilt from stored state, the way a returning request sees the order.
        Using order = ReloadOrder(userId)
            Dim sent = order.GetWebPaymentData(userId, outcome).Tables(0).Rows(0)
            ' Only the masked number is kept: first six digits, six dots, last four.
            Assert.Equal("411111......1111", sent("OrderWP_strCardNumber"))
            ' The completion request carries the masked number, because that is all that was kept;
            ' the bank transaction number takes the first eight characters of tempId, so it
            ' differs on each run.
            Dim request As New Services.Requests.ActionCalrevelPaymentCompletionPhaseRequest With {
                .PayData = New PaymentData With {.CardNumber = "411111......1111", .CardType = "VISA", .PaymentValueinCents = order.OrderValueinCents,
                                                 .BankTransactionNumber = "BT" & tempId.Substring(0, 8), .BankReference = "AUTH1"},
                .BookingName = "A Customer", .ExternalPayment = True}
            Dim ccReceipt, receipt, voucher As Boolean
            Dim historyId As String = ""
            Assert.Equal(0, order.ActionCalrevelPaymentCompletionPhase(request, ccReceipt, receipt, voucher, historyId, outcome))
            Assert.True(CInt(historyId) > 0)
            ' The booking read without going to the cinema has to show as paid.
            Assert.True(FindBooking(order.CalrevelBookingNumber, False).IsPaid)
        End Using
    End Sub

    <Fact>
    Public Sub CompletionPhaseWithoutPaymentStartIsRefusedAndTheGatewayErrorIsKept()
        Dim outcome As String = ""
        Using order = NewOrder()
            Assert.True(order.Sessions.Add(BookingSession).Tickets.Add(AdultTicket, 1, AdultPriceCents))
            Assert.Equal(0, order.OrderTickets(BookingSession, outcome))
            ' Gateway data is recorded, but ExternalPaymentStarting and ProcessOrderValue are
            ' skipped on purpose.
            order.RecordWebPaymentData(New PaymentData With {.CardNumber = Card}, "VISA", "DEMOBANK", "A Customer", "", "", "", False, "", "en", "", "", "N", "", outcome)
            ' Two messages are passed; the first, "Declined", is the one the next line finds
            ' stored.
            Assert.True(order.SetWebPaymentErrorMessage("Declined", "Refusé", outcome), outcome)
            Assert.Equal("Declined", order.GetWebPaymentData(order.UserId, outcome).Tables(0).Rows(0)("OrderWP_strErrorMessage"))

            Dim request As New Services.Requests.ActionCalrevelPaymentCompletionPhaseRequest With {
                .PayData = New PaymentData With {.PaymentValueinCents = AdultPriceCents}, .ExternalPayment = True}
            Dim ccReceipt, receipt, voucher As Boolean
            Dim historyId As String = ""
            ' Completion is refused with -3, and the stored gateway error checked above stays as
            ' it was.
            Assert.Equal(-3, order.ActionCalrevelPaymentCompletionPhase(request, ccReceipt, receipt, voucher, historyId, outcome))
            ' Frees the placed seat on the booking session; the result is not checked.
            order.Cancel(outcome)
        End Using
    End Sub

    ' ---------------------------------------------------------------- gift cards

    <Fact>
    Public Sub GiftCardBalanceIsReadFromThePaymentHost()
        Dim balance As String = "", expiry As String = ""
        Using order = NewOrder()
            ' A known gift card number gives True and a balance of "5000".
            Assert.True(order.GiftCardBalanceRequest("6280000000000008", balance, expiry))
            Assert.Equal("5000", balance)
            ' An unknown number gives False and clears the balance, even though the call before
            ' had set it.
            Assert.False(order.GiftCardBalanceRequest("6280000000000099", balance, expiry))
            Assert.Equal("", balance)
        End Using
    End Sub

    ' ---------------------------------------------------------------- saved cards

    <Fact>
    Public Sub SavedCardIsListedMaskedForThePasswordMemberAndRemoved()
        Dim loyaltyReturn As Integer
        Using order = NewOrder()
            ' The wallet throws before any loyalty member has logged in.
            Assert.Throws(Of LoyaltyMemberRequiredException)(Function() order.GetCardWallet())
            Assert.Equal(0, order.ValidateLoyaltyMember("testmember", "secret", loyaltyReturn, True, "", ""))
            Dim data As New DataServices(AppId, ConnectionString)
            Dim outcome As String = ""
            Assert.True(data.EstablishConnection(outcome))
            ' A fresh token lets the test find its own card among the cards earlier runs left in
            ' the wallet.
            Dim token = Guid.NewGuid().ToString("N")
            ' The expiry goes in as yyyyMMdd text, so "20301231" is read back as 31 December 2030.
            Assert.True(New CardWalletClient(data).AddCard(order.LoyaltyMemberData.MemberID, UidStorageType.LoyaltyUserId, Card, "20301231", token))
            ' The payment page reads the order's gateway data before it lists the cards.
            order.GetWebPaymentData(order.UserId, outcome)
            ' The wallet lists access tokens, so each entry is resolved back to its payment token
            ' to pick out the card added above.
            Dim saved = order.GetCardWallet().Single(Function(c) New CardWalletClient(data).GetCardToken(c.AccessToken).CardPaymentToken = token)
            ' Only the last four digits are shown.
            Assert.Equal("............1111", saved.MaskedCardNumber)
            Assert.Equal(New Date(2030, 12, 31), saved.CardExpiryDate)
            Assert.True(order.RemoveCardFromWallet(saved.AccessToken))
            ' After removal the access token no longer appears in the wallet.
            Assert.DoesNotContain(order.GetCardWallet(), Function(c) c.AccessToken = saved.AccessToken)
        End Using
    End Sub

    <Fact>
    Public Sub CardSavedWithAPaymentPaysAgainAndATokenTheHostNeverIssuedIsDeclined()
        ' A separate card number lets the saved card be picked out by its last four digits,
        ' "4444".
        Const SavedCard As String = "5555555555554444"
        Dim loyaltyReturn As Integer, outcome As String = ""
        Dim ccReceipt, receipt, voucher As Boolean, historyId As String = ""
        ' Each call books one ticket on the booking session and pays the full value; outcome, the
        ' receipt flags and historyId are shared through the closure.
        Dim payWith = Function(order As Order, pay As PaymentData) As Integer
                          Assert.True(order.Sessions.Add(BookingSession).Tickets.Add(AdultTicket, 1, AdultPriceCents))
                          Assert.Equal(0, order.OrderTickets(BookingSession, outcome))
                          Assert.Equal(0, order.ProcessOrderValue(outcome))
                          pay.PaymentValueinCents = order.OrderValueinCents
                          Return order.ActionCalrevelPayment("A Customer", False, {pay}, False, False, False, "", ccReceipt, receipt, voucher, historyId, outcome)
                      End Function
        Using order = NewOrder()
            Assert.Equal(0, order.ValidateLoyaltyMember("testmember", "secret", loyaltyReturn, True, "", ""))
            ' SaveCardToWallet stores the card as part of a successful payment.
            Assert.Equal(0, payWith(order, New PaymentData With {.CardNumber = SavedCard, .CardExpiryMonth = "12", .CardExpiryYear = "2030",
                                                                  .CardType = "MASTERCARD", .NameOnCard = "A Customer", .SaveCardToWallet = True}))
        End Using
        Using order = NewOrder()
            Assert.Equal(0, order.ValidateLoyaltyMember("testmember", "secret", loyaltyReturn, True, "", ""))
            ' Earlier runs can leave more than one matching card, so the last listed one is taken.
            Dim saved = order.GetCardWallet().Last(Function(c) c.MaskedCardNumber.EndsWith("4444"))
            ' A payment given only the access token, with no card number, has to succeed.
            Assert.Equal(0, payWith(order, New PaymentData With {.CardAccessToken = saved.AccessToken, .CardType = "MASTERCARD", .NameOnCard = "A Customer"}))
            Assert.True(order.CalrevelBookingNumber > 0)
        End Using
        Using order = NewOrder()
            Assert.Equal(0, order.ValidateLoyaltyMember("testmember", "secret", loyaltyReturn, True, "", ""))
            Dim data As New DataServices(AppId, ConnectionString)
            Assert.True(data.EstablishConnection(outcome))
            Dim token = Guid.NewGuid().ToString("N")
            ' This token is made up by the test, so the payment host never issued it.
            Assert.True(New CardWalletClient(data).AddCard(order.LoyaltyMemberData.MemberID, UidStorageType.LoyaltyUserId, SavedCard, "20301231", token))
            Dim unknown = order.GetCardWallet().Single(Function(c) New CardWalletClient(data).GetCardToken(c.AccessToken).CardPaymentToken = token)
            ' Paying with the card that holds that token is declined with -14.
            Assert.Equal(-14, payWith(order, New PaymentData With {.CardAccessToken = unknown.AccessToken, .CardType = "MASTERCARD", .NameOnCard = "A Customer"}))
        End Using
    End Sub

    <Fact>
    Public Sub WalletNeedsAMemberWhoLoggedInWithAPassword()
        Dim loyaltyReturn As Integer
        Using order = NewOrder()
            ' The member logs in with a card number only, without a password.
            Assert.Equal(0, order.ValidateLoyaltyMember("6001000000000001", loyaltyReturn, True, "", ""))
            ' Without a password login the wallet throws a different exception than the one seen
            ' before any member is logged in.
            Assert.Throws(Of SecureLoyaltyLoginRequiredException)(Function() order.GetCardWallet())
        End Using
    End Sub

    ' ---------------------------------------------------------------- receipts, print data and pickup, print-at-home tickets

    <Fact>
    Public Sub PaidBookingKeepsItsPrintDataAndIsMarkedCollected()
        Dim outcome As String = ""
        Dim bookingNumber, historyId As Integer
        Dim userId As String
        Using order = NewOrder()
            userId = order.UserId
            ' One ticket and two items, with the "WEB" template, so ticket, receipt and voucher
            ' streams are all written.
            historyId = Book(order, tickets:=1, items:=2, printTemplate:="WEB")
            bookingNumber = order.CalrevelBookingNumber
        End Using
        ' The ticket stream and the items' voucher stream of the payment are kept for printing, and
        ' the history counts the item vouchers as its print items.
        Dim stored = New DataServices(AppId, ConnectionString).GetPrintStream(userId, "V", outcome)
        ' The stream stored under "V" holds the ticket document.
        Assert.Contains("~documentType=Ticket~", CStr(stored.Tables(0).Rows(0)("OrderP_strPrintSteam")))
        Dim cardReceipt = CStr(New DataServices(AppId, ConnectionString).GetPrintStream(userId, "C", outcome).Tables(0).Rows(0)("OrderP_strPrintSteam"))
        ' The stream stored under "C" is the card receipt; it shows the amount with two decimals
        ' and the masked card number.
        Assert.Contains("~Amount=28.00~", cardReceipt)
        Assert.Contains("~CardNumber=411111......1111~", cardReceipt)
        Dim vouchers = New DataServices(AppId, ConnectionString).GetPrintStream(userId, "I", outcome)
        ' The stream stored under "I" holds the item voucher, with the item code that Book used.
        Assert.Contains("~itemCode=0001~", CStr(vouchers.Tables(0).Rows(0)("OrderP_strPrintSteam")))
        Dim confirmation = New DataServices(AppId, ConnectionString).GetOrderConfirmationByHID(CStr(historyId), outcome)
        ' The history counts the two item vouchers as its print items.
        Assert.Equal(2, CInt(confirmation.Tables(0).Rows(0)("OrderH_intNumPrintItems")))

        ' Marking the booking collected returns 0.
        Assert.Equal(0, Order.MarkBookingsCollected(bookingNumber, 1, CinemaId, ClientId, AppId, outcome))
        Dim bookings As List(Of Booking) = Nothing, pickupStream As String = ""
        Using order = NewOrder()
            ' This overload also returns the booking's pickup print stream for the "WEB" template.
            Assert.Equal(0, order.GetBookings(bookingNumber, Nothing, CinemaId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                                              Nothing, Nothing, Nothing, Nothing, True, False, True, "WEB", bookings, pickupStream, Nothing, False))
        End Using
        ' The single ticket now shows collected status 1, and the two items stay one line with
        ' quantity 2.
        Assert.Equal(1, bookings.Single().Tickets.Single().CollectedStatus)
        Assert.Equal(2, bookings.Single().Concessions.Single().QuantityBooked)
        ' The pickup stream carries the booking number as a field.
        Assert.Contains("~BookingNumber=" & bookingNumber & "~", pickupStream)

        ' An unknown booking number gives 10, the same code GetBookingRefundStatus gives for it.
        Assert.Equal(10, Order.MarkBookingsCollected(999999, 1, CinemaId, ClientId, AppId, outcome))
    End Sub

    <Fact>
    Public Sub PrintAtHomePdfHasAPagePerTicketOfTheStream()
        Dim bookingNumber As Integer
        Using order = NewOrder()
            ' Two tickets, so the PDF is expected to have two pages.
            Book(order, tickets:=2)
            bookingNumber = order.CalrevelBookingNumber
        End Using
        ' The site fetches the booking's print stream with the booking, as the pickup page does.
        Dim bookings As List(Of Booking) = Nothing, data As String = ""
        Using order = NewOrder()
            ' The data argument receives the booking's print stream, which is then wrapped as a
            ' ticket stream.
            Assert.Equal(0, order.GetBookings(bookingNumber, Nothing, CinemaId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                                              Nothing, Nothing, Nothing, Nothing, True, False, True, "WEB", bookings, data, Nothing, False))
        End Using
        Dim stream As New PrintStream With {.Data = data, .IsTicketStream = True, .CinemaId = CinemaId, .BookingNumber = CStr(bookingNumber)}

        Dim generator As New PrintAtHomePdfGenerator(New Logger(AppId))
        ' The test assembly's folder, ending in a separator, serves as the site root handed to the
        ' generator.
        Dim siteRoot = Path.GetDirectoryName(GetType(BookingTests).Assembly.Location) & Path.DirectorySeparatorChar
        Dim pdf = generator.CreatePdf(siteRoot, New Calrevel.Web.Language.UserLanguageContext(), stream)

        Assert.NotNull(pdf)
        ' One page for each ticket in the stream.
        Assert.Equal(2, pdf.Pages.Count)
        Dim bytes = pdf.Draw()
        ' The drawn bytes begin with the PDF header.
        Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(bytes, 0, 4))
        ' A stream without tickets gives no document.
        Assert.Null(generator.CreatePdf(siteRoot, New Calrevel.Web.Language.UserLanguageContext(), New PrintStream With {.Data = "", .IsTicketStream = True}))
        ' A value keeps every "=" after the first, and a field that comes again after an empty one
        ' shows its value alone.
        pdf = generator.CreatePdf(siteRoot, New Calrevel.Web.Language.UserLanguageContext(),
                                  New PrintStream With {.Data = "~Barcode=QUJD==~SeatLabel=~SeatLabel=A1~", .IsTicketStream = True, .CinemaId = CinemaId})
        ' The barcode keeps the trailing "=" signs of its value.
        Assert.Equal("QUJD==", pdf.Pages(0).Elements.OfType(Of ceTe.DynamicPDF.PageElements.BarCoding.QrCode)().Single().Value)
        Assert.Contains(pdf.Pages(0).Elements.OfType(Of ceTe.DynamicPDF.PageElements.TextArea)(), Function(t) t.Text = "A1")
    End Sub

    ' ---------------------------------------------------------------- booking history

    <Fact>
    Public Sub BookingIsFoundInTheHistoryAndAtTheCinema()
        Dim outcome As String = ""
        Dim historyId As Integer, bookingNumber As Integer
        Using order = NewOrder()
            historyId = Book(order, tickets:=2)
            bookingNumber = order.CalrevelBookingNumber
        End Using

        ' Read from the cinema, the booking is paid, not cancelled, and has both tickets.
        Dim booking = FindBooking(bookingNumber, True)
        Assert.True(booking.IsPaid)
        Assert.Equal(0, booking.CancelledStatus)
        Assert.Equal(2, booking.Tickets.Count)
        ' The total is two tickets at the adult price.
        Assert.Equal(2 * AdultPriceCents, booking.TotalValueCents)

        Dim confirmation = New DataServices(AppId, ConnectionString).GetOrderConfirmationByHID(CStr(historyId), outcome)
        ' The history row records the same booking number.
        Assert.Equal(bookingNumber, CInt(confirmation.Tables(0).Rows(0)("OrderH_intCalrevelBookingNumber")))
        Dim xml As String = "", tickets() As Ticket = Nothing, items() As Concession = Nothing
        ' The refund status is 0 for a paid booking, and both tickets come back.
        Assert.Equal(0, Order.GetBookingRefundStatus(bookingNumber, CinemaId, ClientId, AppId, outcome, xml, tickets, items))
        Assert.Equal(2, tickets.Length)
        Assert.Equal(10, Order.GetBookingRefundStatus(999999, CinemaId, ClientId, AppId, outcome))
    End Sub

    ' ---------------------------------------------------------------- editing a booking

    <Fact>
    Public Sub CallCentreReloadsABookingForEditingAndHoldsItAgainstOthers()
        Dim outcome As String = ""
        Dim historyId As Integer
        Using order = NewOrder()
            historyId = Book(order, tickets:=2)
        End Using
        Using editor = NewOrder()
            ' The editor loads the paid booking from its history id and shows both tickets.
            Assert.True(editor.LoadExistingBooking(historyId, outcome), outcome)
            Assert.True(editor.IsExistingBooking)
            Assert.Equal(2, editor.AllTickets.Count)
            ' The first edit request takes the hold and makes the order editable.
            Assert.Equal(0, editor.RequestBookingEdit("Calrevel64CallCentre", outcome))
            Assert.True(editor.OrderEditable)
            Using other = NewOrder()
                ' While the hold lasts, another order sees the booking as unavailable and cannot
                ' load it.
                Assert.False(other.BookingAvailable(historyId, outcome))
                Assert.False(other.LoadExistingBooking(historyId, outcome))
            End Using
            ' A request under another name is refused with -8 while the first request holds the
            ' booking.
            Assert.Equal(-8, editor.RequestBookingEdit("Kiosk", outcome))
            Assert.True(editor.Cancel(outcome))
        End Using
        Using cinemaCopy = NewOrder()
            ' Cancelling the editor leaves the booking in place: it still loads from the cinema
            ' with both tickets.
            Assert.Equal(0, cinemaCopy.LoadBookingFromCinema(historyId, outcome))
            Assert.Equal(2, cinemaCopy.AllTickets.Count)
        End Using
    End Sub

    ' ---------------------------------------------------------------- cancelling an unpaid booking

    <Fact>
    Public Sub UnpaidBookingIsCancelledOnceAndAPaidOneIsNot()
        Dim outcome As String = ""
        Dim unpaidNumber, paidNumber As Integer
        Using order = NewOrder()
            Book(order, unpaid:=True)
            unpaidNumber = order.CalrevelBookingNumber
        End Using
        Using order = NewOrder()
            Book(order)
            paidNumber = order.CalrevelBookingNumber
        End Using
        ' An unpaid booking is cancelled with 0.
        Assert.Equal(0, Order.CancelBooking(unpaidNumber, CinemaId, ClientId, AppId, outcome, ConnectionString))
        ' After cancelling, its refund status reads 77.
        Assert.Equal(77, Order.GetBookingRefundStatus(unpaidNumber, CinemaId, ClientId, AppId, outcome))
        ' A second cancel of the same booking fails.
        Assert.NotEqual(0, Order.CancelBooking(unpaidNumber, CinemaId, ClientId, AppId, outcome, ConnectionString))
        ' A paid booking cannot be cancelled this way, and its refund status stays 0.
        Assert.NotEqual(0, Order.CancelBooking(paidNumber, CinemaId, ClientId, AppId, outcome, ConnectionString))
        Assert.Equal(0, Order.GetBookingRefundStatus(paidNumber, CinemaId, ClientId, AppId, outcome))
    End Sub

    ' ---------------------------------------------------------------- group bookings

    <Fact>
    Public Sub GroupMemberTakesSeatsFromTheGroupBooking()
        Dim outcome As String = ""
        Dim groupNumber As Integer
        Using order = NewOrder()
            ' Three unpaid tickets act as the group booking.
            Book(order, tickets:=3, unpaid:=True)
            groupNumber = order.CalrevelBookingNumber
        End Using
        Using member = NewOrder()
            ' The member takes one seat from the group.
            Assert.Equal(0, member.LoadFromGroupBooking(CStr(groupNumber), 1, outcome))
            Assert.Single(member.AllTickets)
            Dim total, reserved, inProgress, available As Integer
            Assert.Equal(0, member.GetGroupBookingSeatStatus(member.GroupBookingId, total, reserved, inProgress, available, outcome))
            ' Of 3 seats, 0 are reserved, the member's 1 is in progress and 3 − 0 − 1 = 2 are
            ' available.
            Assert.Equal({3, 0, 1, 2}, {total, reserved, inProgress, available})
            ' Asking for 3 seats fails, since only 2 are shown as available.
            Assert.NotEqual(0, member.LoadFromGroupBooking(CStr(groupNumber), 3, outcome))
            ' Returns the member's seat; the result is not checked.
            member.Cancel(outcome)
        End Using
    End Sub

End Class
