Imports System.IO
Imports Calrevel.Connect.WebClient
Imports Calrevel.Connect.WebClient.Interfaces
Imports Calrevel.Connect.WebClient.Services.Requests
Imports Calrevel.SalesServer.Client.Seating
Imports Calrevel.ServiceLocation

''' <summary>
''' The web site's part, in short: a user's order for two tickets with seats and a concession,
''' paid by card, and the print-at-home PDF of its tickets.
''' Usage: Example.exe CARDNUMBER MM/YYYY [PDF file]
''' Settings: CALREVEL_CONNECTION (the project's database; default the SQL Server stand-in on
''' 127.0.0.1,14330), CALREVEL_ROOT (where Calrevel.ini and Logs are; default the program's folder).
''' </summary>
Module Program

    ''' <summary>
    ''' Passed as the application id to every DataServices instance, to the
    ''' WebClientSessionTicketTypeRepository and to the Order.
    ''' </summary>
    Private Const AppId As String = "CalrevelWebClient"
    ' The web site's workstation at the cinema.
    Private Const ClientId As String = "WEBCLIENT01"

    ''' <summary>
    ''' Returns the process exit code: 2 for missing arguments, 1 for a failed step or a declined
    ''' payment, and 0 after the PDF is written. An exception thrown by FirstRow or by the seat
    ''' search is not caught here.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: Example.exe CARDNUMBER MM/YYYY [PDF file]")
            Return 2
        End If
        Dim cardNumber As String = args(0)
        ' "12/2030" splits into {"12", "2030"}. A value without a slash gives one element, so the
        ' expiry year sent with the payment is "".
        Dim expiry As String() = args(1).Split("/"c)
        ' If with two arguments uses the environment variable when it is set, and the built-in
        ' connection string only when it is Nothing.
        Dim connectionString As String = If(Environment.GetEnvironmentVariable("CALREVEL_CONNECTION"),
                                            "Data Source=127.0.0.1,14330;Initial Catalog=calrevel;User ID=calrevel;Password=calrevel")

        ' What the web site registers at its start.
        Dim logger As New Logger(AppId)
        ' These registrations are made before any data call or Order, so anything that looks these
        ' services up through ServiceLocator.Current finds them.
        ServiceLocator.Current.Register(Of Calrevel.Web.ILogger)(logger)
        ServiceLocator.Current.Register(Of IWebClientSessionTicketTypeRepository)(New WebClientSessionTicketTypeRepository(AppId, connectionString))
        ServiceLocator.Current.Register(Of IWebClientLoyaltyCommunicationSettings)(New WebClientLoyaltyCommunicationSettings())
        ServiceLocator.Current.Register(Of ICinemaBookingService)(New CinemaBookingService(connectionString))

        ' A cinema, a film, its first session, a ticket type and a concession item.
        Dim outcome As String = ""
        Dim cinemaId, movieName, ticketType, itemId As String
        Dim sessionId, ticketPrice As Integer
        ' A fresh DataServices is used for each query. GetPrintStream, for example, calls Dispose
        ' in its Finally, so one instance serves one call.
        Using data As New DataServices(AppId, connectionString)
            ' FirstRow throws when the list is empty. The outcome text goes into the exception
            ' message.
            cinemaId = CStr(FirstRow(data.GetCinemaList("", outcome), outcome)("Cinema_strID"))
        End Using
        Using data As New DataServices(AppId, connectionString)
            Dim movie = FirstRow(data.GetMovieList(cinemaId, outcome), outcome)
            movieName = CStr(movie("Movie_strName"))
            ' Sessions use their own instance because the outer one has already served
            ' GetMovieList.
            Using sessions As New DataServices(AppId, connectionString)
                sessionId = CInt(FirstRow(sessions.GetSessionList(cinemaId, CStr(movie("Movie_strID")), outcome), outcome)("Session_intID"))
            End Using
        End Using
        Using data As New DataServices(AppId, connectionString)
            Dim price = FirstRow(data.GetTicketTypeList(cinemaId, sessionId, outcome), outcome)
            ticketType = CStr(price("Price_strCode"))
            ' The unit price is the ticket price plus the surcharge, so 1200 and 150 give 1350
            ' cents for each ticket.
            ticketPrice = CInt(price("Price_intTicket_Price")) + CInt(price("Price_intSurcharge"))
        End Using
        Using data As New DataServices(AppId, connectionString)
            itemId = CStr(FirstRow(data.GetConcessionItemsList(cinemaId, ClientId, outcome), outcome)("Item_strID"))
        End Using
        Console.WriteLine("Cinema {0}, film ""{1}"", session {2}, ticket type {3} at {4} cents, item {5}", cinemaId, movieName, sessionId, ticketType, ticketPrice, itemId)

        ' A new 32-digit hex id without hyphens identifies this order's user. The same id is used
        ' later to fetch the order's print data.
        Dim userId As String = Guid.NewGuid().ToString("N")
        Using order As New Order(userId, AppId, outcome, connectionString, "N")
            ' The constructor reports through outcome rather than by throwing, and anything other
            ' than "OK" stops the run.
            If outcome <> "OK" Then Return Failed("New Order", -1, outcome)
            order.CinemaID = cinemaId
            order.ClientID = ClientId

            ' Two tickets, ordered at the cinema, then two seats side by side.
            Dim session = order.Sessions.Add(sessionId)
            ' The count of 2 and the unit price make up the ticket line. A False return is
            ' reported with code -1 because there is no outcome text.
            If Not session.Tickets.Add(ticketType, 2, ticketPrice) Then Return Failed("Tickets.Add", -1, "")
            ' The tickets are ordered before the seating plan is read and seats are set.
            Dim rc As Integer = order.OrderTickets(sessionId, outcome)
            If rc <> 0 Then Return Failed("OrderTickets", rc, outcome)
            Dim plan = session.GetSeatingModel(New GetLayoutDataRequest(False, False, False, False, True, False, False))
            Dim free = plan.Seats.Where(Function(s) s.IsAvailable).ToList()
            ' Picks the first available seat whose right-hand neighbour (same row, next column) is
            ' also available. With free seats at columns 4 and 5 of one row, the seat at column 4
            ' is chosen. First throws if no such pair exists.
            Dim first = free.First(Function(s) free.Any(Function(n) n.RowIndex = s.RowIndex AndAlso n.ColumnIndex = s.ColumnIndex + 1))
            ' Both seats are copied into SeatData with only their area and position fields, in the
            ' form SetSelectedSeatsEx takes.
            Dim seats As IEnumerable(Of SeatData) = {first, free.First(Function(n) n.RowIndex = first.RowIndex AndAlso n.ColumnIndex = first.ColumnIndex + 1)}.
                Select(Function(s) New SeatData With {.AreaCategoryCode = s.AreaCategoryCode, .AreaNumber = s.AreaNumber, .RowIndex = s.RowIndex, .ColumnIndex = s.ColumnIndex}).ToList()
            rc = order.SetSelectedSeatsEx(sessionId, seats, outcome)
            If rc <> 0 Then Return Failed("SetSelectedSeatsEx", rc, outcome)
            ' Read after SetSelectedSeatsEx, because the tickets then carry the seats they were
            ' given. Each name is the row id followed directly by the seat number.
            Dim seatNames As String = String.Join(", ", session.Tickets.Cast(Of Ticket)().Select(Function(t) t.SeatRowId & t.SeatNum))

            ' A concession, then the value to pay.
            If Not order.Concessions.Add(itemId, 1) Then Return Failed("Concessions.Add", -1, "")
            rc = order.OrderConcessions(False, outcome)
            If rc <> 0 Then Return Failed("OrderConcessions", rc, outcome)
            ' Must run after the tickets and the concession are ordered, because the payment below
            ' takes its amount from OrderValueinCents.
            rc = order.ProcessOrderValue(outcome)
            If rc <> 0 Then Return Failed("ProcessOrderValue", rc, outcome)

            ' Payment by card, with the tickets' print data (no receipt in it).
            Dim payment As New PaymentData With {.CardNumber = cardNumber, .CardType = "VISA", .NameOnCard = "Example Customer",
                                                 .CardExpiryMonth = expiry(0), .CardExpiryYear = If(expiry.Length > 1, expiry(1), ""),
                                                 .PaymentValueinCents = order.OrderValueinCents}
            Dim payments As PaymentData() = {payment}
            ' These are filled by ActionCalrevelPayment through its ByRef parameters.
            Dim receiptOk, ticketsOk, vouchersOk As Boolean
            Dim historyId As String = ""
            Dim request As New ActionCalrevelPaymentRequest("Example Customer", UnpaidBooking:=False, SetMemberOnPayment:=False, SplitPaymentProcess:=False,
                                                            GetPrintData:=True, PrintTemplate:="", LoyaltyViaSalesServer:=False, LoyaltyLocalSettings:=Nothing,
                                                            BrowserSession:=Nothing, PrintTickets:=True, GenerateConcessionVoucherPrintStream:=False, PrintReceipt:=False)
            rc = order.ActionCalrevelPayment(request, payments, receiptOk, ticketsOk, vouchersOk, historyId, outcome)
            If rc <> 0 Then
                ' The card error code and description are read from the payment object itself
                ' after the call.
                Console.WriteLine("Payment declined: code {0}, {1} {2}", rc, payment.PaymentErrorCode, payment.PaymentErrorDescription)
                Return 1
            End If
            ' The booking number is also used for the print stream and the default PDF name.
            Console.WriteLine("Booking number: {0} ({1})", order.CalrevelBookingNumber, order.BookingRef)
            Console.WriteLine("Order value: {0} cents (tickets {1}, concessions {2}, booking fee {3})", order.OrderValueinCents, order.TicketValueinCents,
                              order.ConcessionValueinCents, order.BFeeValueinCents)
            Console.WriteLine("Seats: {0}", seatNames)

            ' The print-at-home PDF from the tickets' print data.
            Dim printData As DataSet
            Using data As New DataServices(AppId, connectionString)
                ' Looks up the print data by the same userId the Order was created with.
                printData = data.GetPrintStream(userId, "V", outcome)
            End Using
            ' The column name is used as the stored procedure returns it.
            Dim stream As New PrintStream With {.Data = CStr(FirstRow(printData, outcome)("OrderP_strPrintSteam")), .IsTicketStream = True,
                                                .CinemaId = cinemaId, .BookingNumber = CStr(order.CalrevelBookingNumber), .CustomerName = "Example Customer"}
            ' The application's base directory is passed as the folder the generator works from. A
            ' Nothing result is reported with a pointer to the Logs folder.
            Dim pdf = New PrintAtHomePdfGenerator(logger).CreatePdf(AppDomain.CurrentDomain.BaseDirectory, New Calrevel.Web.Language.UserLanguageContext(), stream)
            If pdf Is Nothing Then Return Failed("PrintAtHomePdfGenerator.CreatePdf", -1, "no document (see the Logs folder)")
            ' Without a third argument the file is tickets-<booking number>.pdf in the current
            ' directory. Either way the path is made absolute before it is printed.
            Dim pdfFile As String = Path.GetFullPath(If(args.Length > 2, args(2), "tickets-" & order.CalrevelBookingNumber & ".pdf"))
            pdf.Draw(pdfFile)
            Console.WriteLine("Tickets PDF: {0}", pdfFile)
        End Using
        Return 0
    End Function

    ''' <summary>
    ''' Only the first row of the first table is used. The outcome text only feeds the exception
    ''' message.
    ''' </summary>
    Private Function FirstRow(data As DataSet, outcome As String) As DataRow
        If data Is Nothing OrElse data.Tables.Count = 0 OrElse data.Tables(0).Rows.Count = 0 Then
            Throw New InvalidOperationException("Nothing found: " & outcome)
        End If
        Return data.Tables(0).Rows(0)
    End Function

    ''' <summary>
    ''' Always returns 1, so callers can return its result directly as the exit code.
    ''' </summary>
    Private Function Failed(stepName As String, code As Integer, outcome As String) As Integer
        Console.WriteLine("{0} failed: code {1}, {2}", stepName, code, outcome)
        Return 1
    End Function

End Module
