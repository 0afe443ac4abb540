' Sales Server stand-in: completing transactions into bookings, print streams, booking look-ups,
' unpaid-booking cancellation, refunds and group bookings.
'
' Print streams (the "~key=value~" shape that src/PrintAtHomePdfGenerator.vb and
' src/Vss/ConcessionPrinting.vb read): a ticket stream is one record per ticket, records joined
' by "|" where a reply allows it, fields "~Key=Value~"; a receipt stream is "^"-separated: the
' header record, one record per line, and the totals record. A concession voucher stream is one
' record with ~itemCode=<item id>~documentType=Voucher~. Values hold no "|", "~", "^" or "=".
Imports System.Globalization
Imports System.Text

Namespace Calrevel.Stubs.SalesServer

    Partial Public Class SalesServerCore

        ' ---------------------------------------------------------------- completing

        ''' <summary>
        ''' TransComplete(print items, "Y" unpaid, -, "|LangIETFCode=..|"): turns the transaction
        ''' into a booking (paid when the confirmed payments cover the order, unpaid on request),
        ''' sells its seats and redeems its vouchers. Data: (1) booking number, (2) booking id;
        ''' on failure (1) the reason.
        ''' </summary>
        Private Function CmdTransComplete(c As String, t As String, p As String()) As CommandResult
            Dim txn As Txn = OpenTxn(t)
            If txn Is Nothing Then Return NoTxn(c, "TransComplete", t)
            txn.PrintItems = ToInt(p(0))
            Dim lang = Options(p(3))
            If lang.ContainsKey("LangIETFCode") Then txn.LanguageTag = lang("LangIETFCode")
            Dim unpaid As Boolean = p(1).Trim().ToUpperInvariant() = "Y" OrElse txn.BookingMode = "Y" OrElse txn.BookingMode = "UC"
            Dim problem As String = CompleteTxn(txn, unpaid)
            If problem <> "" Then Return Fail(5, c, "TransComplete", t, problem)
            Return New CommandResult(0, Reply(c, "TransComplete", t, CStr(txn.BookingNumber), txn.BookingId))
        End Function

        ''' <summary>Completes the transaction; "" when done, else why not.</summary>
        Private Function CompleteTxn(txn As Txn, unpaid As Boolean) As String
            If Not txn.ActiveTickets.Any() AndAlso Not txn.ActiveItems.Any(Function(i) Not i.IsBookingFee) AndAlso txn.EditBookingNumber = 0 Then
                Return "Nothing ordered"
            End If
            If Not unpaid AndAlso AmountDue(txn) > 0 Then
                Return String.Format("Payment of {0} cents has not been confirmed", AmountDue(txn))
            End If
            For Each tk In txn.ActiveTickets.Where(Function(x) x.VoucherBarcode <> "")
                Dim problem As String = VoucherProblem(tk.VoucherBarcode, tk.TicketTypeCode, txn, Nothing)
                If problem <> "" Then Return problem
            Next
            For Each tk In txn.ActiveTickets
                If tk.Seat Is Nothing AndAlso Not _groupInProgress.ContainsKey(tk) Then
                    Dim s As SessionInfo = FindSession(tk.SessionId)
                    If s IsNot Nothing AndAlso s.AllocatedSeating Then Return "A ticket has no seat"
                End If
            Next
            AssignNumbers(txn)

            Dim booking As Booking = Nothing
            If txn.EditBookingNumber <> 0 AndAlso _bookings.TryGetValue(txn.EditBookingNumber, booking) Then
                ' Edit of a booking: removals first, then the new elements join the booking.
                For Each seq In txn.PendingBookingRemovals
                    Dim bt As TxnTicket = booking.Txn.ActiveTickets.FirstOrDefault(Function(x) x.Sequence = seq)
                    If bt IsNot Nothing Then
                        bt.Status = "C"
                        If bt.Seat IsNot Nothing AndAlso bt.Seat.SoldTo = booking.BookingNumber Then bt.Seat.SoldTo = 0
                    End If
                    Dim bi As TxnItem = booking.Txn.ActiveItems.FirstOrDefault(Function(x) x.Sequence = seq)
                    If bi IsNot Nothing Then bi.Status = "C"
                Next
                For Each tk In txn.Tickets
                    tk.Sequence = booking.Txn.NewSequence()
                    booking.Txn.Tickets.Add(tk)
                Next
                For Each it In txn.Items
                    it.Sequence = booking.Txn.NewSequence()
                    booking.Txn.Items.Add(it)
                Next
                booking.Txn.Payments.AddRange(txn.Payments)
                If Not unpaid AndAlso booking.Status = "U" Then booking.Status = "P"
            Else
                booking = New Booking With {.BookingNumber = txn.BookingNumber, .BookingId = txn.BookingId, .TransNumber = txn.TransNumber,
                                            .Status = If(unpaid, "U", "P"), .Txn = txn}
                _bookings(booking.BookingNumber) = booking
            End If
            ' Group booking tickets leave the group.
            For Each tk In txn.ActiveTickets.Where(Function(x) _groupInProgress.ContainsKey(x)).ToList()
                Dim groupTicket As TxnTicket = FindGroupSource(tk)
                If groupTicket IsNot Nothing Then groupTicket.Status = "C"
                _groupInProgress.Remove(tk)
            Next
            For Each tk In txn.ActiveTickets
                If tk.Seat IsNot Nothing Then
                    tk.Seat.HeldBy = ""
                    tk.Seat.SoldTo = booking.BookingNumber
                    tk.Seat.GroupHeldBy = ""
                End If
                If tk.VoucherBarcode <> "" Then _redeemedVouchers.Add(tk.VoucherBarcode)
            Next
            txn.State = "C"
            booking.ItemsPrinted = Math.Max(booking.ItemsPrinted, txn.PrintItems)
            Return ""
        End Function

        ' ---------------------------------------------------------------- printing

        Private Shared Function V(s As Object) As String
            Return Convert.ToString(s, CultureInfo.InvariantCulture).Replace("|", "/").Replace("~", "-").Replace("^", " ").Replace("=", ":")
        End Function

        Friend Shared Function Money(cents As Integer) As String
            Return (cents / 100D).ToString("0.00", CultureInfo.InvariantCulture)
        End Function

        Friend Shared Function Fields(ParamArray kv As Object()) As String
            Dim sb As New StringBuilder("~")
            For i As Integer = 0 To kv.Length - 2 Step 2
                sb.Append(V(kv(i))).Append("=").Append(V(kv(i + 1))).Append("~")
            Next
            Return sb.ToString()
        End Function

        Private Function TicketStream(txn As Txn, tk As TxnTicket, printTemplate As String) As String
            Dim s As SessionInfo = FindSession(tk.SessionId)
            Dim screen As ScreenInfo = Nothing
            If s IsNot Nothing Then _catalogue.Screens.TryGetValue(s.ScreenNumber, screen)
            Dim seatLabel As String = If(tk.Seat Is Nothing, "Unallocated", tk.Seat.RowName & tk.Seat.SeatNumber)
            Return Fields("documentType", "Ticket", "PrintTemplate", printTemplate, "pdfTitle", "Tickets " & txn.BookingId, "pdfAuthor", _catalogue.CinemaName,
                          "CinemaID", _catalogue.CinemaId, "CinemaName", _catalogue.CinemaName,
                          "BookingNumber", txn.BookingNumber, "BookingId", txn.BookingId, "TransNumber", txn.TransNumber,
                          "FilmTitle", If(s Is Nothing, "", s.FilmTitle), "FilmRating", If(s Is Nothing, "", s.Rating),
                          "SessionId", tk.SessionId,
                          "SessionDate", If(s Is Nothing, "", s.StartTime.ToString("ddd d MMM yyyy", CultureInfo.InvariantCulture)),
                          "SessionTime", If(s Is Nothing, "", s.StartTime.ToString("HH:mm", CultureInfo.InvariantCulture)),
                          "SessionDateTime", If(s Is Nothing, "", s.StartTime.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture)),
                          "Screen", If(s Is Nothing, "", CStr(s.ScreenNumber)), "ScreenName", If(screen Is Nothing, "", screen.Name),
                          "Area", If(tk.Seat Is Nothing, "", Catalogue.AREA_DESCRIPTION), "Row", If(tk.Seat Is Nothing, "", tk.Seat.RowName),
                          "Seat", If(tk.Seat Is Nothing, "", tk.Seat.SeatNumber), "SeatLabel", seatLabel,
                          "TicketType", tk.Description, "TicketTypeCode", tk.TicketTypeCode, "PackageName", tk.ParentDescription,
                          "Price", Money(tk.PriceCents), "PriceCents", tk.PriceCents, "TicketNumber", tk.Sequence,
                          "Barcode", String.Format("{0}{1:000}", txn.BookingId, tk.Sequence),
                          "CustomerName", txn.CustomerName, "PickupName", txn.PickupName)
        End Function

        Private Function VoucherStream(txn As Txn, it As TxnItem, unit As Integer) As String
            Return Fields("itemCode", it.ItemId, "documentType", "Voucher", "pdfTitle", "Voucher " & txn.BookingId, "pdfAuthor", _catalogue.CinemaName,
                          "CinemaID", _catalogue.CinemaId, "CinemaName", _catalogue.CinemaName,
                          "BookingNumber", txn.BookingNumber, "BookingId", txn.BookingId, "TransNumber", txn.TransNumber,
                          "ItemDescription", it.Description, "ItemDescriptionAlt", it.DescriptionAlt, "Price", Money(it.PriceEach),
                          "VoucherBarcode", String.Format("{0}I{1:000}{2:00}", txn.BookingId, it.Sequence, unit), "Unit", unit, "Units", it.Quantity)
        End Function

        Private Function ReceiptStream(txn As Txn, printTemplate As String) As String
            Dim parts As New List(Of String)
            parts.Add(Fields("documentType", "Receipt", "PrintTemplate", printTemplate, "CinemaID", _catalogue.CinemaId, "CinemaName", _catalogue.CinemaName,
                             "BookingNumber", txn.BookingNumber, "BookingId", txn.BookingId, "TransNumber", txn.TransNumber,
                             "Date", DateTime.Now.ToString("yyyyMMddHHmmss"), "Workstation", txn.Workstation, "CustomerName", txn.CustomerName))
            For Each g In txn.ActiveTickets.GroupBy(Function(x) x.SessionId & "|" & x.TicketTypeCode & "|" & x.PriceCents)
                Dim first As TxnTicket = g.First()
                Dim s As SessionInfo = FindSession(first.SessionId)
                parts.Add(Fields("LineType", "T", "Item", first.Description, "FilmTitle", If(s Is Nothing, "", s.FilmTitle),
                                 "SessionDateTime", If(s Is Nothing, "", s.StartTime.ToString("yyyyMMddHHmmss")),
                                 "Qty", g.Count(), "UnitPrice", Money(first.PriceCents), "Value", Money(g.Sum(Function(x) x.PriceCents)),
                                 "Seats", String.Join(" ", g.Where(Function(x) x.Seat IsNot Nothing).Select(Function(x) x.Seat.RowName & x.Seat.SeatNumber))))
            Next
            For Each it In txn.ActiveItems
                parts.Add(Fields("LineType", If(it.IsBookingFee, "F", "I"), "Item", it.Description, "ItemCode", it.ItemId, "Qty", it.Quantity,
                                 "UnitPrice", Money(it.PriceEach), "Value", Money(it.Value)))
            Next
            parts.Add(Fields("TicketTotal", Money(txn.TicketTotal), "ConcessionTotal", Money(txn.ConcessionTotal), "BookingFee", Money(txn.BookingFeeTotal),
                             "Freight", Money(Freight(txn)), "Total", Money(OrderTotal(txn, True)), "Paid", Money(txn.PaidTotal),
                             "Payments", String.Join(" ", txn.Payments.Select(Function(x) x.CardType & " " & Money(x.AmountCents)))))
            Return String.Join("^", parts)
        End Function

        ''' <summary>GetReceiptPrintStream(print template). Data: (1) the receipt stream.</summary>
        Private Function CmdGetReceiptPrintStream(c As String, t As String, p As String()) As CommandResult
            Dim txn As Txn = OpenTxn(t)
            If txn Is Nothing Then Return NoTxn(c, "GetReceiptPrintStream", t)
            Return New CommandResult(0, Reply(c, "GetReceiptPrintStream", t, ReceiptStream(txn, p(0))))
        End Function

        ''' <summary>
        ''' GetTicketPrintData(print template, -, receipt Y/N, "Y" for no tickets): one stream per
        ''' ticket (and the receipt when asked); the header's element 3 is their number.
        ''' </summary>
        Private Function CmdGetTicketPrintData(c As String, t As String, p As String()) As CommandResult
            Dim txn As Txn = OpenTxn(t)
            If txn Is Nothing Then Return NoTxn(c, "GetTicketPrintData", t)
            Dim streams As New List(Of String)
            If p(3).Trim().ToUpperInvariant() <> "Y" Then
                For Each tk In txn.ActiveTickets.OrderBy(Function(x) x.Sequence)
                    streams.Add(TicketStream(txn, tk, p(0)))
                Next
            End If
            If p(2).Trim().ToUpperInvariant() = "Y" Then streams.Add(ReceiptStream(txn, p(0)))
            Return New CommandResult(0, ReplyList(c, "GetTicketPrintData", t, streams))
        End Function

        Friend Function ConcessionVoucherStreams(txn As Txn) As List(Of String)
            Dim result As New List(Of String)
            For Each it In txn.ActiveItems.Where(Function(x) Not x.IsBookingFee).OrderBy(Function(x) x.Sequence)
                For unit As Integer = 1 To it.Quantity
                    result.Add(VoucherStream(txn, it, unit))
                Next
            Next
            Return result
        End Function

        Friend Function TicketStreams(txn As Txn, printTemplate As String) As List(Of String)
            Return txn.ActiveTickets.OrderBy(Function(x) x.Sequence).Select(Function(x) TicketStream(txn, x, printTemplate)).ToList()
        End Function

        Friend Function ReceiptOf(txn As Txn, printTemplate As String) As String
            Return ReceiptStream(txn, printTemplate)
        End Function

        ' ---------------------------------------------------------------- bookings

        Private Function FindBooking(numberOrId As String) As Booking
            Dim n As Integer = ToInt(numberOrId)
            Dim b As Booking = Nothing
            If n > 0 AndAlso _bookings.TryGetValue(n, b) Then Return b
            Dim key As String = If(numberOrId, "").Trim()
            If key = "" Then Return Nothing
            Return _bookings.Values.FirstOrDefault(Function(x) String.Equals(x.BookingId, key, StringComparison.OrdinalIgnoreCase) OrElse
                                                               String.Equals(x.GroupBookingId, key, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Function FindBookingByTrans(transNumber As Integer) As Booking
            Return _bookings.Values.FirstOrDefault(Function(x) x.TransNumber = transNumber)
        End Function

        ''' <summary>
        ''' BookingsCollected(-, items printed, booking number): marks the booking collected.
        ''' 10 unknown booking, 22 cancelled, 8 when the items printed differ from its tickets.
        ''' </summary>
        Private Function CmdBookingsCollected(c As String, t As String, p As String()) As CommandResult
            Dim b As Booking = FindBooking(p(2))
            If b Is Nothing Then Return Fail(10, c, "BookingsCollected", t, "Booking not found: " & p(2))
            If b.Status = "C" OrElse b.Status = "R" Then Return Fail(22, c, "BookingsCollected", t, "Booking cancelled: " & p(2))
            Dim now As DateTime = DateTime.Now
            b.CollectedAt = now
            For Each tk In b.Txn.ActiveTickets
                If Not tk.Collected.HasValue Then tk.Collected = now
            Next
            For Each it In b.Txn.ActiveItems
                If Not it.Collected.HasValue Then it.Collected = now
            Next
            Dim printed As Integer = ToInt(p(1), -1)
            If printed >= 0 Then b.ItemsPrinted = printed
            If printed > 0 AndAlso printed <> b.Txn.ActiveTickets.Count() Then
                Return Fail(8, c, "BookingsCollected", t, String.Format("{0} items printed for {1} tickets", printed, b.Txn.ActiveTickets.Count()))
            End If
            Return New CommandResult(0, Reply(c, "BookingsCollected", t, CStr(b.BookingNumber)))
        End Function

        Private Shared Function VssDate(d As DateTime?) As String
            If Not d.HasValue Then Return "00000000000000"
            Return d.Value.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The booking as XML (no white space between elements; read node by node by Order.LoadBookingFromCinema and Order.ParseBooking).</summary>
        Friend Function BookingXml(b As Booking) As String
            Dim txn As Txn = b.Txn
            Dim card As TxnPayment = txn.Payments.FirstOrDefault(Function(x) x.AmountCents > 0 AndAlso x.CardNumber <> "")
            Dim header As New XElement("tblBooking_Header",
                New XElement("BookingH_intNextBookingNo", b.BookingNumber),
                New XElement("BookingH_strBookingId", b.BookingId),
                New XElement("BookingH_strName", If(txn.CustomerName <> "", txn.CustomerName, txn.MemberName)),
                New XElement("BookingH_strPhone", txn.CustomerPhone),
                New XElement("BookingH_strEmail", txn.CustomerEmail),
                New XElement("BookingH_strStatus", b.Status),
                New XElement("BookingH_dtmDateBooked", VssDate(b.BookedAt)),
                New XElement("BookingH_dtmDateCollected", VssDate(b.CollectedAt)),
                New XElement("BookingH_curValueOfBooking", b.ValueCents),
                New XElement("TransC_lgnNumber", b.TransNumber),
                New XElement("BookingH_strCardExpiry", If(card Is Nothing, "", card.CardExpiry)),
                New XElement("BookingH_strCardNo", If(card Is Nothing, "", card.CardNumber)),
                New XElement("TransC_strToken", If(card Is Nothing, "", card.CardToken)),
                New XElement("BookingH_strComments", txn.Comments),
                New XElement("BookingH_strPickup", txn.PickupName))
            Dim detail As New XElement("tblBooking_Detail")
            For Each tk In txn.Tickets.OrderBy(Function(x) x.Sequence)
                Dim s As SessionInfo = FindSession(tk.SessionId)
                detail.Add(New XElement("Ticket",
                    New XElement("BookingD_intNextBookingNo", b.BookingNumber),
                    New XElement("BookingD_strStatus", If(tk.Status = "", If(b.Status = "C", "C", "B"), If(tk.Status = "R", "A", "C"))),
                    New XElement("Session_lngSessionId", tk.SessionId),
                    New XElement("Price_strCode", tk.TicketTypeCode),
                    New XElement("PGroup_strCode", If(s Is Nothing, "", s.PriceGroup)),
                    New XElement("AreaCat_strCode", If(tk.Seat Is Nothing, "0", Catalogue.AREA_CATEGORY)),
                    New XElement("ScreenD_strPhyRowId", If(tk.Seat Is Nothing, "", tk.Seat.RowName)),
                    New XElement("ScreenD_strSeatId", If(tk.Seat Is Nothing, "", tk.Seat.SeatNumber)),
                    New XElement("ScreenD_bytGridRowId", If(tk.Seat Is Nothing, 0, tk.Seat.GridRowId)),
                    New XElement("BookingD_bytGridColId", If(tk.Seat Is Nothing, 0, tk.Seat.GridColumn)),
                    New XElement("BookingD_intSequence", tk.Sequence),
                    New XElement("BookingD_strParentTType_strCode", tk.ParentTicketTypeCode),
                    New XElement("BookingD_intPackageGroupNo", tk.PackageGroupNo),
                    New XElement("BookingD_curValue", tk.PriceCents),
                    New XElement("Price_strDescription", tk.Description),
                    New XElement("Price_strDescriptionAlt", tk.DescriptionAlt),
                    New XElement("Price_strParentDescription", tk.ParentDescription),
                    New XElement("Price_strParentDescriptionAlt", tk.ParentDescription),
                    New XElement("BookingD_dtmDateCollected", VssDate(tk.Collected)),
                    New XElement("Session_dtmRealShow", If(s Is Nothing, "", s.StartTime.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture))),
                    New XElement("Film_strTitle", If(s Is Nothing, "", s.FilmTitle)),
                    New XElement("Film_strHOFilmCode", If(s Is Nothing, "", s.HOFilmCode)),
                    New XElement("Film_HOPK", If(s Is Nothing, "", s.FilmHOPK)),
                    New XElement("STax_strCode", tk.TaxCode),
                    New XElement("TransT_strStatus", If(tk.Status = "R", "R", "")),
                    New XElement("TransT_strHistoricalRefundType", tk.HistoricalRefundType)))
            Next
            Dim inv As New XElement("tblBooking_Inv")
            For Each it In txn.Items.OrderBy(Function(x) x.Sequence)
                inv.Add(New XElement("Concession",
                    New XElement("BookingI_intNextBookingNo", b.BookingNumber),
                    New XElement("BookingI_strBookingFee", If(it.IsBookingFee, "Y", "N")),
                    New XElement("BookingI_intQuantity", it.Quantity),
                    New XElement("BookingI_strStatus", If(it.Status = "", If(b.Status = "C", "C", "B"), If(it.Status = "R", "A", "C"))),
                    New XElement("Item_strItemId", it.ItemId),
                    New XElement("BookingI_intSequence", it.Sequence),
                    New XElement("BookingI_strParentTType_strCode", it.ParentTicketTypeCode),
                    New XElement("BookingI_intPackageGroupNo", it.PackageGroupNo),
                    New XElement("BookingI_curValueEach", it.PriceEach),
                    New XElement("Item_strItemDescription", it.Description),
                    New XElement("Item_strItemDescriptionAlt", it.DescriptionAlt),
                    New XElement("BookingI_dtmDateCollected", VssDate(it.Collected)),
                    New XElement("STax_strCode", it.TaxCode),
                    New XElement("TransI_strStatus", If(it.Status = "R", "R", "")),
                    New XElement("TransI_strHistoricalRefundType", it.HistoricalRefundType)))
            Next
            Return New XElement("Booking", header, detail, inv).ToString(SaveOptions.DisableFormatting).Replace("|", "/")
        End Function

        ''' <summary>GetBookingDataXML(booking number). Data: (1) the booking XML. 10 when not found.</summary>
        Private Function CmdGetBookingDataXml(c As String, t As String, p As String()) As CommandResult
            Dim b As Booking = FindBooking(p(0))
            If b Is Nothing Then Return Fail(10, c, "GetBookingDataXML", t, "Booking not found: " & p(0))
            Return New CommandResult(0, Reply(c, "GetBookingDataXML", t, BookingXml(b)))
        End Function

        ''' <summary>
        ''' GetBookingRefundStatus(booking number, "|GetVoucherStatus=Y|"). Data: (1) booking
        ''' number, (2) the booking XML. 10 not found, 77 refunded or cancelled.
        ''' </summary>
        Private Function CmdGetBookingRefundStatus(c As String, t As String, p As String()) As CommandResult
            Dim b As Booking = FindBooking(p(0))
            If b Is Nothing Then Return Fail(10, c, "GetBookingRefundStatus", t, "Booking not found: " & p(0))
            If b.Status = "C" OrElse b.Status = "R" Then Return Fail(77, c, "GetBookingRefundStatus", t, "Booking refunded or cancelled: " & p(0))
            Return New CommandResult(0, Reply(c, "GetBookingRefundStatus", t, CStr(b.BookingNumber), BookingXml(b)))
        End Function

        ''' <summary>CancelUnpaidBooking(booking number): 17 not found, 18 not unpaid, 19 already cancelled; releases its seats. Data: "OK".</summary>
        Private Function CmdCancelUnpaidBooking(c As String, t As String, p As String()) As CommandResult
            Dim b As Booking = FindBooking(p(0))
            If b Is Nothing Then Return Fail(17, c, "CancelUnpaidBooking", t, "Booking not found: " & p(0))
            If b.Status = "C" Then Return Fail(19, c, "CancelUnpaidBooking", t, "Booking already cancelled: " & p(0))
            If b.Status <> "U" Then Return Fail(18, c, "CancelUnpaidBooking", t, "Booking is not unpaid: " & p(0))
            If _groupInProgress.Keys.Any(Function(k) FindGroupSource(k) IsNot Nothing AndAlso b.Txn.Tickets.Contains(FindGroupSource(k))) Then
                Return Fail(5, c, "CancelUnpaidBooking", t, "Group booking seats are being booked")
            End If
            For Each tk In b.Txn.ActiveTickets
                If tk.Seat IsNot Nothing AndAlso tk.Seat.SoldTo = b.BookingNumber Then tk.Seat.SoldTo = 0
                If tk.Seat IsNot Nothing Then tk.Seat.GroupHeldBy = ""
            Next
            For Each tk In b.Txn.ActiveTickets.Where(Function(x) x.Seat Is Nothing).ToList()
                Dim s As SessionInfo = FindSession(tk.SessionId)
                If s IsNot Nothing AndAlso Not s.AllocatedSeating Then Map(s).UnallocatedTaken = Math.Max(0, Map(s).UnallocatedTaken - 1)
            Next
            b.Status = "C"
            Return New CommandResult(0, Reply(c, "CancelUnpaidBooking", t, "OK"))
        End Function

        ' ---------------------------------------------------------------- refunds

        ''' <summary>The elements a refund covers: the sequences named ("|1|2|"), else every refundable one.</summary>
        Private Function RefundElements(b As Booking, ids As String, refundFees As Boolean, refundInventory As Boolean,
                                        ByRef tickets As List(Of TxnTicket), ByRef items As List(Of TxnItem)) As Integer
            Dim named As List(Of Integer) = If(ids, "").Split("|"c).Where(Function(x) x.Trim() <> "").Select(Function(x) ToInt(x, -1)).ToList()
            Dim refundable = Function(status As String, hist As String) status = "" AndAlso hist = ""
            tickets = b.Txn.Tickets.Where(Function(x) refundable(x.Status, x.HistoricalRefundType) AndAlso (named.Count = 0 OrElse named.Contains(x.Sequence))).ToList()
            items = b.Txn.Items.Where(Function(x) refundable(x.Status, x.HistoricalRefundType) AndAlso
                                                  If(x.IsBookingFee, refundFees AndAlso (named.Count = 0 OrElse named.Contains(x.Sequence) OrElse True),
                                                                     refundInventory AndAlso (named.Count = 0 OrElse named.Contains(x.Sequence)))).ToList()
            ' Booking fees go with a partial refund only when every ticket left goes.
            If refundFees AndAlso named.Count > 0 AndAlso tickets.Count < b.Txn.Tickets.Where(Function(x) refundable(x.Status, x.HistoricalRefundType)).Count() Then
                items.RemoveAll(Function(x) x.IsBookingFee AndAlso Not named.Contains(x.Sequence))
            End If
            Return tickets.Sum(Function(x) x.PriceCents) + items.Sum(Function(x) x.Value)
        End Function

        ''' <summary>The code that stops a refund of this booking, or 0.</summary>
        Private Function RefundBlock(b As Booking, tickets As List(Of TxnTicket), priorDay As Boolean) As Integer
            If b.Status = "C" OrElse b.Status = "R" Then Return 22
            If b.Status = "U" Then Return 23
            If Not priorDay AndAlso tickets.Any(Function(x) x.Collected.HasValue) Then Return 24
            For Each tk In tickets
                Dim s As SessionInfo = FindSession(tk.SessionId)
                If s IsNot Nothing AndAlso s.StartTime <= DateTime.Now AndAlso Not priorDay Then Return 40
            Next
            Return 0
        End Function

        ''' <summary>
        ''' GetRefundTransValueEx(transaction number, "|seq|seq|" or "", "|RefundBookingFees=Y|
        ''' RefundInventory=Y|PriorDayRefund=N|..."). Data: (1) the refundable value, then the
        ''' sequences of the elements it covers. 10 unknown, 20 nothing refundable, 22 cancelled,
        ''' 23 unpaid, 24 collected, 40 session started.
        ''' </summary>
        Private Function CmdGetRefundTransValue(c As String, t As String, p As String()) As CommandResult
            Dim b As Booking = FindBookingByTrans(ToInt(p(0)))
            If b Is Nothing Then Return Fail(10, c, "GetRefundTransValueEx", t, "Transaction not found: " & p(0))
            Dim o = Options(p(2))
            Dim tickets As List(Of TxnTicket) = Nothing, items As List(Of TxnItem) = Nothing
            Dim value As Integer = RefundElements(b, p(1), Opt(o, "RefundBookingFees") = "Y", Opt(o, "RefundInventory") <> "N", tickets, items)
            Dim block As Integer = RefundBlock(b, tickets, Opt(o, "PriorDayRefund") = "Y")
            If block <> 0 Then Return Fail(block, c, "GetRefundTransValueEx", t, "Refund not possible")
            If tickets.Count = 0 AndAlso items.Count = 0 Then Return Fail(20, c, "GetRefundTransValueEx", t, "Nothing refundable")
            Dim data As New List(Of String) From {CStr(value)}
            data.AddRange(tickets.Select(Function(x) CStr(x.Sequence)))
            data.AddRange(items.Select(Function(x) CStr(x.Sequence)))
            Return New CommandResult(0, ReplyList(c, "GetRefundTransValueEx", t, data))
        End Function

        ''' <summary>
        ''' ActionRefundTrans(Ex) / ActionPriorDayRefundTrans: refunds the elements (as
        ''' GetRefundTransValueEx chooses them) up to what was paid, releases their seats and
        ''' records the refund payment ("|CARDNUMBER|..|CARDTYPE|..|AUTHCODE|..|"). Data: (1) the
        ''' value refunded at the cinema.
        ''' </summary>
        Private Function CmdActionRefund(c As String, t As String, transParam As String, ids As String, refundFees As Boolean, refundInventory As Boolean,
                                         payReturnParam As String, paymentData As String, priorDay As Boolean, cmd As String) As CommandResult
            Dim b As Booking = FindBookingByTrans(ToInt(transParam))
            If b Is Nothing Then Return Fail(10, c, cmd, t, "Transaction not found: " & transParam)
            Dim tickets As List(Of TxnTicket) = Nothing, items As List(Of TxnItem) = Nothing
            Dim value As Integer = RefundElements(b, ids, refundFees, refundInventory, tickets, items)
            Dim block As Integer = RefundBlock(b, tickets, priorDay)
            If block <> 0 Then Return Fail(block, c, cmd, t, "Refund not possible")
            If tickets.Count = 0 AndAlso items.Count = 0 Then Return Fail(20, c, cmd, t, "Nothing refundable")
            ' Never more than was paid and not yet refunded.
            Dim paidLeft As Integer = Math.Max(0, b.Txn.PaidTotal - _refundTxns.Where(Function(r) r.Reference = b.TransNumber).Sum(Function(r) -r.Payments.Sum(Function(x) x.AmountCents)))
            value = Math.Min(value, paidLeft)
            Dim o As Dictionary(Of String, String) = PaymentHost.ParsePairs(paymentData)
            Dim g = Function(k As String) If(o.ContainsKey(k), o(k), "")
            Dim refund As New TxnPayment With {.TypeCode = If(g("PAYTYPECODE") <> "", g("PAYTYPECODE"), "REFUND"), .Description = "Refund",
                                               .CardNumber = g("CARDNUMBER"), .CardType = g("CARDTYPE"), .CardName = g("CARDNAME"),
                                               .AuthCode = g("AUTHCODE"), .AmountCents = -value}
            Dim txnRefund As TxnPayment = refund
            If priorDay Then
                Dim rt As New RefundTransaction With {.TransNumber = NewTransNumber(), .Reference = b.TransNumber, .Workstation = b.Txn.Workstation,
                                                      .SalesChannel = b.Txn.SalesChannel}
                refund.Sequence = 1
                rt.Payments.Add(refund)
                For Each tk In tickets
                    tk.HistoricalRefundType = If(tk.Collected.HasValue, "C", "NC")
                    rt.Tickets.Add(New TxnTicket With {.Sequence = tk.Sequence, .SessionId = tk.SessionId, .TicketTypeCode = tk.TicketTypeCode, .Description = tk.Description,
                                                       .PriceCents = tk.PriceCents, .Seat = tk.Seat, .Status = "R"})
                Next
                For Each it In items
                    it.HistoricalRefundType = If(it.Collected.HasValue, "C", "NC")
                    rt.Items.Add(New TxnItem With {.Sequence = it.Sequence, .ItemId = it.ItemId, .Description = it.Description, .Quantity = it.Quantity,
                                                   .PriceEach = it.PriceEach, .IsBookingFee = it.IsBookingFee, .Status = "R"})
                Next
                _refundTxns.Add(rt)
            Else
                refund.Sequence = b.Txn.NewSequence()
                b.Txn.Payments.Add(refund)
                For Each tk In tickets
                    tk.Status = "R"
                Next
                For Each it In items
                    it.Status = "R"
                Next
            End If
            For Each tk In tickets
                If tk.Seat IsNot Nothing AndAlso tk.Seat.SoldTo = b.BookingNumber Then tk.Seat.SoldTo = 0
            Next
            If Not b.Txn.Tickets.Any(Function(x) x.Status = "" AndAlso x.HistoricalRefundType = "") AndAlso
               Not b.Txn.Items.Any(Function(x) Not x.IsBookingFee AndAlso x.Status = "" AndAlso x.HistoricalRefundType = "") Then
                b.Status = "R"
            End If
            Return New CommandResult(0, Reply(c, cmd, t, CStr(value)))
        End Function

        ' ---------------------------------------------------------------- group bookings

        ''' <summary>The group booking's ticket that a transaction ticket was taken from.</summary>
        Private ReadOnly _groupSource As New Dictionary(Of TxnTicket, TxnTicket)

        Private Function FindGroupSource(tk As TxnTicket) As TxnTicket
            Dim source As TxnTicket = Nothing
            Return If(_groupSource.TryGetValue(tk, source), source, Nothing)
        End Function

        ''' <summary>An unpaid booking holds a group's seats; its group id is "G" and the booking number.</summary>
        Private Function FindGroup(reference As String) As Booking
            Dim key As String = If(reference, "").Trim()
            If key.StartsWith("G", StringComparison.OrdinalIgnoreCase) AndAlso key.Length > 1 AndAlso ToInt(key.Substring(1)) > 0 Then key = key.Substring(1)
            Dim b As Booking = FindBooking(key)
            If b Is Nothing OrElse b.Status <> "U" Then Return Nothing
            If b.GroupBookingId = "" Then
                b.GroupBookingId = "G" & b.BookingNumber
                For Each tk In b.Txn.ActiveTickets.Where(Function(x) x.Seat IsNot Nothing)
                    tk.Seat.GroupHeldBy = b.GroupBookingId
                Next
            End If
            Return b
        End Function

        Private Function GroupCounts(b As Booking, ByRef total As Integer, ByRef taken As Integer, ByRef inProgress As Integer, ByRef available As Integer) As List(Of TxnTicket)
            Dim sources As List(Of TxnTicket) = b.Txn.Tickets.Where(Function(x) x.Status = "" OrElse x.Status = "C").ToList()
            Dim busy As New HashSet(Of TxnTicket)(_groupSource.Where(Function(kv) _groupInProgress.ContainsKey(kv.Key)).Select(Function(kv) kv.Value))
            total = sources.Count
            taken = sources.Where(Function(x) x.Status = "C").Count()
            inProgress = sources.Where(Function(x) x.Status = "" AndAlso busy.Contains(x)).Count()
            available = total - taken - inProgress
            Return sources.Where(Function(x) x.Status = "" AndAlso Not busy.Contains(x)).OrderBy(Function(x) x.Sequence).ToList()
        End Function

        ''' <summary>SeatStatusGroupBooking(group id or booking number). Data: (1) seats, (2) booked, (3) being booked, (4) available.</summary>
        Private Function CmdSeatStatusGroupBooking(c As String, t As String, p As String()) As CommandResult
            Dim b As Booking = FindGroup(p(0))
            If b Is Nothing Then Return Fail(10, c, "SeatStatusGroupBooking", t, "Group booking not found: " & p(0))
            Dim total, taken, inProgress, available As Integer
            GroupCounts(b, total, taken, inProgress, available)
            Return New CommandResult(0, Reply(c, "SeatStatusGroupBooking", t, CStr(total), CStr(taken), CStr(inProgress), CStr(available)))
        End Function

        ''' <summary>ReloadGroupBooking(group id or booking number, tickets to take): moves that many of the group's tickets into the transaction. Data: (1) group id.</summary>
        Private Function CmdReloadGroupBooking(c As String, t As String, p As String()) As CommandResult
            Dim txn As Txn = OpenTxn(t)
            If txn Is Nothing Then Return NoTxn(c, "ReloadGroupBooking", t)
            Dim b As Booking = FindGroup(p(0))
            If b Is Nothing Then Return Fail(10, c, "ReloadGroupBooking", t, "Group booking not found: " & p(0))
            If txn.GroupBookingId <> "" AndAlso txn.GroupBookingId <> b.GroupBookingId Then Return Fail(5, c, "ReloadGroupBooking", t, "The transaction holds another group")
            Dim want As Integer = ToInt(p(1))
            Dim total, taken, inProgress, available As Integer
            Dim free As List(Of TxnTicket) = GroupCounts(b, total, taken, inProgress, available)
            If want <= 0 OrElse want > available Then Return Fail(5, c, "ReloadGroupBooking", t, String.Format("{0} tickets asked, {1} available", want, available))
            For Each source In free.Take(want)
                Dim tk As New TxnTicket With {.Sequence = txn.NewSequence(), .SessionId = source.SessionId, .TicketTypeCode = source.TicketTypeCode,
                                              .Description = source.Description, .DescriptionAlt = source.DescriptionAlt, .PriceCents = source.PriceCents,
                                              .Seat = source.Seat, .TaxCode = source.TaxCode}
                txn.Tickets.Add(tk)
                _groupSource(tk) = source
                _groupInProgress(tk) = txn.TransIdTemp
            Next
            txn.GroupBookingId = b.GroupBookingId
            Return New CommandResult(0, Reply(c, "ReloadGroupBooking", t, b.GroupBookingId))
        End Function

        ''' <summary>CompleteGroupBooking(group id, print items): completes the transaction's group tickets as a paid booking. Data: (1) group id, (2) booking number, (3) booking id.</summary>
        Private Function CmdCompleteGroupBooking(c As String, t As String, p As String()) As CommandResult
            Dim txn As Txn = OpenTxn(t)
            If txn Is Nothing Then Return NoTxn(c, "CompleteGroupBooking", t)
            If txn.GroupBookingId = "" OrElse Not String.Equals(txn.GroupBookingId, p(0).Trim(), StringComparison.OrdinalIgnoreCase) Then
                Return Fail(5, c, "CompleteGroupBooking", t, "The transaction holds no tickets of group " & p(0))
            End If
            txn.PrintItems = ToInt(p(1))
            Dim problem As String = CompleteTxn(txn, txn.BookingMode = "Y" OrElse txn.BookingMode = "UC")
            If problem <> "" Then Return Fail(5, c, "CompleteGroupBooking", t, problem)
            Return New CommandResult(0, Reply(c, "CompleteGroupBooking", t, txn.GroupBookingId, CStr(txn.BookingNumber), txn.BookingId))
        End Function

    End Class

End Namespace
