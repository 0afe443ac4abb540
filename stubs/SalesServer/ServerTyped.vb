' Sales Server stand-in: the typed client's commands ("Typed.<Method>", sent by the stand-in of
' visVSSProxy.VSSProxy / VSSClient in stubs/Vss/VssProxy.vb with the call's arguments as
' parameters). Replies: the return code, and for calls that return data an XML
' <Reply><Field>value</Field>...</Reply> (repeated fields for lists).
Imports System.Globalization

Namespace Calrevel.Stubs.SalesServer

    Partial Public Class SalesServerCore

        ''' <summary>
        ''' Routes a typed command name, matched without regard to case, to a handler that reads its
        ''' string parameters and answers with a CommandResult whose code is 0 on success and whose
        ''' data is a Reply element built by XmlReply, or built by TypedFail with an
        ''' ErrorDescription on failure. TRANSCANCEL, GetPaymentTotal, PaymentOkEx,
        ''' GetTicketPrintData and RemoveElements look up the transaction by the temporary id t
        ''' through OpenTxn, and GetTicketPrintData falls back to a completed booking that holds
        ''' that id. Batch parses its XML and pads each call's Param values to six with PadParams,
        ''' so a handler can index p(0) to p(5). It runs every call back through DispatchTyped,
        ''' turns an exception into code 5, and wraps each outcome as a Result with a code
        ''' attribute. The refund-status handler serialises bookings and their refund transactions
        ''' through TransactionXml, TicketXml, ItemXml and PaymentXml, and each entry travels as the
        ''' text of one TransactionData document.
        ''' </summary>
        Private Function XmlReply(ParamArray content As Object()) As String
            Return New XElement("Reply", content).ToString(SaveOptions.DisableFormatting)
        End Function

        Private Function TypedFail(code As Integer, message As String) As CommandResult
            Return New CommandResult(code, XmlReply(New XElement("ErrorDescription", message)))
        End Function

        Private Function DispatchTyped(c As String, t As String, method As String, p As String()) As CommandResult
            Select Case method.ToUpperInvariant()
                Case "GETLAYOUTDATA" : Return TypedGetLayoutData(t, p)
                Case "GETSESSIONSEATDATA" : Return TypedGetSessionSeatData(t, p)
                Case "GETPAYMENTTOTAL" : Return TypedGetPaymentTotal(t, p)
                Case "PAYMENTOKEX" : Return TypedPaymentOkEx(t, p)
                Case "PAYMENTREQUEST" : Return TypedPaymentRequest(t, p)
                Case "GETTICKETPRINTDATA" : Return TypedGetTicketPrintData(t, p)
                Case "REMOVEELEMENTS" : Return TypedRemoveElements(t, p)
                Case "TRANSCANCEL"
                    Dim txn As Txn = OpenTxn(t)
                    If txn Is Nothing Then Return TypedFail(99, "Transaction not found: " & t)
                    CancelTxn(txn)
                    Return New CommandResult(0, "")
                Case "ADDSURCHARGE"
                    Dim r As CommandResult = CmdAddSurcharge(c, t, p(0), p(1))
                    Return New CommandResult(r.Code, If(r.Code = 0, "", XmlReply(New XElement("ErrorDescription", "AddSurcharge failed"))))
                Case "GETBOOKINGSPICKUPPRINTSTREAM" : Return TypedGetBookingsPickupPrintStream(p)
                Case "GETTRANSACTIONREFUNDSTATUS" : Return TypedGetTransactionRefundStatus(p)
                Case "BATCH" : Return TypedBatch(c, t, p)
                Case Else
                    Return TypedFail(1, "Unknown typed command: " & method)
            End Select
        End Function

        ''' <summary>Batch(&lt;Batch&gt;&lt;Call method transidtemp&gt;&lt;Param/&gt;...): runs each call; reply &lt;Reply&gt;&lt;Result code&gt;data&lt;/Result&gt;...</summary>
        Private Function TypedBatch(c As String, t As String, p As String()) As CommandResult
            Dim doc As XElement
            Try
                doc = XElement.Parse(p(0))
            Catch ex As Exception
                Return TypedFail(5, "Batch not readable: " & ex.Message)
            End Try
            Dim results As New List(Of XElement)
            For Each callElement In doc.Elements("Call")
                Dim args As String() = callElement.Elements("Param").Select(Function(e) e.Value).ToArray()
                Dim trans As String = If(CStr(callElement.Attribute("transidtemp")), t)
                If trans = "" Then trans = t
                Dim r As CommandResult
                Try
                    r = DispatchTyped(c, trans, If(CStr(callElement.Attribute("method")), ""), PadParams(args))
                Catch ex As Exception
                    r = TypedFail(5, ex.Message)
                End Try
                _log(String.Format("  batch {0} -> {1}", CStr(callElement.Attribute("method")), r.Code))
                results.Add(New XElement("Result", New XAttribute("code", r.Code), r.Data))
            Next
            Return New CommandResult(0, XmlReply(results.ToArray()))
        End Function

        Private Shared Function PadParams(args As String()) As String()
            Dim p(5) As String
            For i As Integer = 0 To 5
                p(i) = If(i < args.Length, args(i), "")
            Next
            Return p
        End Function

        ''' <summary>GetLayoutData(session, "|IncludeSeatPlan=Y|", "|IncludeBrokenSeats=Y|...|AdvanceSeatingExtraMinutes=n"). 159 when the session is sold out to this transaction.</summary>
        Private Function TypedGetLayoutData(t As String, p As String()) As CommandResult
            Dim session As SessionInfo = FindSession(ToInt(p(0)))
            If session Is Nothing Then Return TypedFail(18, "Session not found: " & p(0))
            If Not session.AllocatedSeating Then Return TypedFail(5, "Session has no seat plan")
            Dim o = Options(p(2))
            Dim m As SeatMap = Map(session)
            If m.SeatsAvailable = 0 AndAlso Not m.Seats.Any(Function(s) s.HeldBy <> "" AndAlso s.HeldBy = t) Then Return TypedFail(159, "Session sold out")
            Dim seatData As String = "", areaSummary As String = ""
            BuildSeatData(session, t, Opt(o, "IncludeBrokenSeats") = "Y", Opt(o, "IncludeHouseSpecial") = "Y", Opt(o, "IncludeSeatNumbers") = "Y",
                          Opt(o, "IncludePriority") = "Y", seatData, areaSummary)
            Return New CommandResult(0, XmlReply(New XElement("SeatData", seatData), New XElement("AreaSummary", areaSummary)))
        End Function

        ''' <summary>GetSessionSeatData(session, broken, house, priority, sold categories only, seat numbers).</summary>
        Private Function TypedGetSessionSeatData(t As String, p As String()) As CommandResult
            Dim session As SessionInfo = FindSession(ToInt(p(0)))
            If session Is Nothing Then Return TypedFail(18, "Session not found: " & p(0))
            If Not session.AllocatedSeating Then Return TypedFail(5, "Session has no seat plan")
            Dim seatData As String = "", areaSummary As String = ""
            BuildSeatData(session, t, p(1) = "Y", p(2) = "Y", p(5) = "Y", p(3) = "Y", seatData, areaSummary)
            Return New CommandResult(0, XmlReply(New XElement("SeatData", seatData), New XElement("AreaSummary", areaSummary)))
        End Function

        ''' <summary>GetPaymentTotal(booking type All/Paid/Unpaid/ZeroValue, fee sales channel, points Y, freight Y, ticket fees Y).</summary>
        Private Function TypedGetPaymentTotal(t As String, p As String()) As CommandResult
            Dim txn As Txn = OpenTxn(t)
            If txn Is Nothing Then Return TypedFail(99, "Transaction not found: " & t)
            Dim includeFreight As Boolean = p(3) = "Y"
            Dim fields As New List(Of XElement) From {
                New XElement("OrderTotalInCents", OrderTotal(txn, includeFreight)),
                New XElement("TicketTotalInCents", txn.TicketTotal),
                New XElement("ConcessionsTotalInCents", txn.ConcessionTotal),
                New XElement("BookingFeeTotalInCents", txn.BookingFeeTotal)}
            If includeFreight Then fields.Add(New XElement("FreightValueInCents", Freight(txn)))
            If p(4) = "Y" Then fields.Add(New XElement("TicketFeesTotalInCents", txn.ActiveItems.Where(Function(i) i.IsTicketFee).Sum(Function(i) i.Value)))
            If p(2) = "Y" Then
                fields.Add(New XElement("LoyaltyTicketsPointsTotal", CInt(txn.ActiveTickets.Sum(Function(x) x.PointsCost))))
                fields.Add(New XElement("LoyaltyConcessionsPointsTotal", CInt(txn.ActiveItems.Where(Function(i) Not i.IsBookingFee).Sum(Function(i) i.PointsCost))))
                ' A ticket whose booking fee converts to points pays its share of the fees at its rate.
                Dim feeEach As Decimal = If(txn.ActiveTickets.Any(), txn.BookingFeeTotal / 100D / txn.ActiveTickets.Count(), 0D)
                fields.Add(New XElement("LoyaltyBookingFeePointsTotal", CInt(txn.ActiveTickets.Sum(Function(x) x.BookingFeePointsRate * feeEach))))
            End If
            Return New CommandResult(0, XmlReply(fields.ToArray()))
        End Function

        ''' <summary>
        ''' PaymentOkEx(value in cents, booking type Paid/Unpaid/ConfirmedUnpaid, "|PAYTYPECODE|..|
        ''' CARDNUMBER|..|CARDTYPE|..|CARDNAME|..|CARDEXPIRY|yyyy/MM|...|AUTHCODE|..|", voucher
        ''' flag): records the payment taken; the booking counts as paid once the payments cover
        ''' the order.
        ''' </summary>
        Private Function TypedPaymentOkEx(t As String, p As String()) As CommandResult
            Dim txn As Txn = OpenTxn(t)
            If txn Is Nothing Then Return TypedFail(99, "Transaction not found: " & t)
            Dim value As Integer = ToInt(p(0), -1)
            If value < 0 Then Return TypedFail(5, "Payment value not readable: " & p(0))
            Dim bookingType As String = p(1).Trim()
            Dim o As Dictionary(Of String, String) = PaymentHost.ParsePairs(p(2))
            Dim g = Function(k As String) If(o.ContainsKey(k), o(k), "")
            If g("BOOKINGPICKUPNAME") <> "" Then txn.PickupName = g("BOOKINGPICKUPNAME")
            If g("BOOKINGCOMMENTS") <> "" Then txn.Comments = g("BOOKINGCOMMENTS")
            If g("EMAIL") <> "" Then txn.CustomerEmail = g("EMAIL")
            If g("CUSTPHONE") <> "" Then txn.CustomerPhone = g("CUSTPHONE")
            If g("CARDNAME") <> "" Then txn.CustomerName = g("CARDNAME")
            If String.Equals(bookingType, "Unpaid", StringComparison.OrdinalIgnoreCase) Then
                txn.BookingMode = "Y"
            ElseIf String.Equals(bookingType, "ConfirmedUnpaid", StringComparison.OrdinalIgnoreCase) Then
                txn.BookingMode = "UC"
            Else
                txn.BookingMode = "N"
            End If
            If value > 0 Then
                Dim card As String = g("CARDNUMBER")
                Dim expiry As String = g("CARDEXPIRY").Replace("/", "")
                txn.Payments.Add(New TxnPayment With {
                    .Sequence = txn.NewSequence(), .TypeCode = If(g("PAYTYPECODE") <> "", g("PAYTYPECODE"), g("PAYMENTCATEGORY")),
                    .Description = If(g("CARDTYPE") <> "", g("CARDTYPE"), "Payment"), .CardNumber = If(card = "CASH", "", card),
                    .CardToken = If(g("CARD_TOKEN") <> "", g("CARD_TOKEN"), If(PaymentHost.LuhnValid(card), PaymentHost.CardToken(card), "")),
                    .CardType = g("CARDTYPE"), .CardExpiry = expiry, .CardName = g("CARDNAME"), .AmountCents = value,
                    .AuthCode = g("AUTHCODE"), .Workstation = txn.Workstation})
            End If
            txn.PaymentConfirmed = txn.BookingMode <> "N" OrElse AmountDue(txn) = 0
            Return New CommandResult(0, XmlReply(New XElement("AmountDueInCents", AmountDue(txn)), New XElement("BookingNumber", txn.BookingNumber)))
        End Function

        ''' <summary>PaymentRequest(request type, source, data): the payment host's reply as &lt;PaymentResponse&gt;.</summary>
        Private Function TypedPaymentRequest(t As String, p As String()) As CommandResult
            Dim reply As String = ""
            Dim code As Integer = _host.Handle(p(0), p(1), p(2), t, reply)
            Dim txn As Txn = OpenTxn(t)
            If txn IsNot Nothing Then txn.PaymentLog.Add(p(0) & " " & reply)
            If code = 0 Then
                Dim pairs = PaymentHost.ParsePairs(reply)
                Dim rc As String = If(pairs.ContainsKey("RESPONSE_CODE"), pairs("RESPONSE_CODE"), "00")
                If rc <> "00" Then code = 5
            End If
            Return New CommandResult(code, XmlReply(New XElement("PaymentResponse", reply)))
        End Function

        ''' <summary>GetTicketPrintData(concession items only Y/N, print template): ticket streams, or one voucher stream per concession unit.</summary>
        Private Function TypedGetTicketPrintData(t As String, p As String()) As CommandResult
            Dim txn As Txn = OpenTxn(t)
            If txn Is Nothing Then
                ' After TransComplete the transaction is a booking; its print data stays available.
                Dim b As Booking = _bookings.Values.FirstOrDefault(Function(x) x.Txn.TransIdTemp = t)
                If b Is Nothing Then Return TypedFail(99, "Transaction not found: " & t)
                txn = b.Txn
            End If
            Dim streams As List(Of String) = If(p(0) = "Y", ConcessionVoucherStreams(txn), TicketStreams(txn, p(1)))
            Return New CommandResult(0, XmlReply(streams.Select(Function(s) New XElement("TicketPrintStream", s)).ToArray()))
        End Function

        ''' <summary>
        ''' RemoveElements("|OT|seq|BD|seq|BI|seq|...|", remove booking fee Y/N): OT removes an
        ''' ordered ticket of the transaction (its seat is freed); BD/BI mark a ticket/item of the
        ''' booking being edited for removal when the edit completes.
        ''' </summary>
        Private Function TypedRemoveElements(t As String, p As String()) As CommandResult
            Dim txn As Txn = OpenTxn(t)
            If txn Is Nothing Then Return TypedFail(99, "Transaction not found: " & t)
            Dim f As String() = p(0).Trim("|"c).Split("|"c)
            If f.Length < 2 OrElse f.Length Mod 2 <> 0 Then Return TypedFail(5, "Element list not readable")
            Dim booking As Booking = Nothing
            If txn.EditBookingNumber <> 0 Then _bookings.TryGetValue(txn.EditBookingNumber, booking)
            ' Check everything first.
            For i As Integer = 0 To f.Length - 2 Step 2
                Dim kind As String = f(i).ToUpperInvariant(), seq As Integer = ToInt(f(i + 1), -1)
                Select Case kind
                    Case "OT"
                        If Not txn.ActiveTickets.Any(Function(x) x.Sequence = seq) Then Return TypedFail(5, "Ticket not in the transaction: " & seq)
                    Case "BD"
                        If booking Is Nothing OrElse Not booking.Txn.ActiveTickets.Any(Function(x) x.Sequence = seq) Then Return TypedFail(5, "Ticket not in the booking: " & seq)
                    Case "BI"
                        If booking Is Nothing OrElse Not booking.Txn.ActiveItems.Any(Function(x) x.Sequence = seq) Then Return TypedFail(5, "Item not in the booking: " & seq)
                    Case Else
                        Return TypedFail(5, "Unknown element kind: " & f(i))
                End Select
            Next
            For i As Integer = 0 To f.Length - 2 Step 2
                Dim kind As String = f(i).ToUpperInvariant(), seq As Integer = ToInt(f(i + 1), -1)
                If kind = "OT" Then
                    Dim tk As TxnTicket = txn.ActiveTickets.First(Function(x) x.Sequence = seq)
                    ReleaseTicket(txn, tk)
                    txn.Tickets.Remove(tk)
                    If tk.ParentTicketTypeCode <> "" AndAlso Not txn.Tickets.Any(Function(x) x.PackageGroupNo = tk.PackageGroupNo AndAlso x.ParentTicketTypeCode = tk.ParentTicketTypeCode) Then
                        txn.Items.RemoveAll(Function(x) x.ParentTicketTypeCode = tk.ParentTicketTypeCode AndAlso x.PackageGroupNo = tk.PackageGroupNo)
                    End If
                ElseIf Not txn.PendingBookingRemovals.Contains(seq) Then
                    txn.PendingBookingRemovals.Add(seq)
                End If
            Next
            If p(1) = "Y" Then
                txn.Items.RemoveAll(Function(x) x.IsBookingFee AndAlso x.Status = "")
            Else
                RecalculateTicketFees(txn)
            End If
            Return New CommandResult(0, "")
        End Function

        ''' <summary>
        ''' GetBookingsPickupPrintStream(print options, transaction number, booking number, tickets
        ''' Y/N, receipt Y/N, booking id): ReceiptPrintStream(0) is the booking's ticket stream (its
        ''' tickets' records joined by "|"), or with "|VouchersOnly|Y|" its concession vouchers;
        ''' TicketPrintStream lists the ticket streams one by one.
        ''' </summary>
        Private Function TypedGetBookingsPickupPrintStream(p As String()) As CommandResult
            Dim b As Booking = FindBooking(If(p(2) <> "", p(2), p(5)))
            If b Is Nothing AndAlso p(1) <> "" Then b = FindBookingByTrans(ToInt(p(1)))
            If b Is Nothing Then Return TypedFail(10, "Booking not found")
            If b.Status = "C" OrElse b.Status = "R" Then Return TypedFail(77, "Booking refunded or cancelled")
            Dim template As String = p(0)
            Dim vouchersOnly As Boolean = False
            If template.StartsWith("|") Then
                Dim o = PaymentHost.ParsePairs(template)
                vouchersOnly = o.ContainsKey("VouchersOnly") AndAlso o("VouchersOnly").ToUpperInvariant() = "Y"
                template = If(o.ContainsKey("PrinterType"), o("PrinterType"), "")
            End If
            Dim fields As New List(Of XElement)
            If vouchersOnly Then
                Dim vouchers As List(Of String) = ConcessionVoucherStreams(b.Txn)
                If vouchers.Count > 0 Then fields.Add(New XElement("ReceiptPrintStream", String.Join("|", vouchers)))
            Else
                Dim tickets As List(Of String) = TicketStreams(b.Txn, template)
                If p(3) <> "N" AndAlso tickets.Count > 0 Then fields.Add(New XElement("ReceiptPrintStream", String.Join("|", tickets)))
                If p(4) = "Y" Then fields.Add(New XElement("ReceiptPrintStream", ReceiptOf(b.Txn, template)))
                fields.AddRange(tickets.Select(Function(s) New XElement("TicketPrintStream", s)))
            End If
            Return New CommandResult(0, XmlReply(fields.ToArray()))
        End Function

        ''' <summary>
        ''' GetTransactionRefundStatus(transaction number, first six digits, last four digits,
        ''' start yyyyMMddHHmmss, end, voucher status Y/N): the transactions (with their prior-day
        ''' refund transactions), one XML each in the shape that Transaction(String) reads.
        ''' </summary>
        Private Function TypedGetTransactionRefundStatus(p As String()) As CommandResult
            Dim found As New List(Of Booking)
            If p(0).Trim() <> "" Then
                Dim b As Booking = FindBookingByTrans(ToInt(p(0)))
                If b IsNot Nothing Then found.Add(b)
            Else
                Dim startDate As DateTime = ParseVssDate(p(3), DateTime.MinValue)
                Dim endDate As DateTime = ParseVssDate(p(4), DateTime.MaxValue)
                Dim first6 As String = p(1).Trim(), last4 As String = p(2).Trim()
                found.AddRange(_bookings.Values.Where(Function(b) b.BookedAt >= startDate AndAlso b.BookedAt < endDate AndAlso
                    b.Txn.Payments.Any(Function(x) x.CardNumber <> "" AndAlso (first6 = "" OrElse x.CardNumber.StartsWith(first6)) AndAlso (last4 = "" OrElse x.CardNumber.EndsWith(last4)))).
                    OrderBy(Function(b) b.TransNumber))
            End If
            Dim xml As New List(Of XElement)
            For Each b In found
                ' Each transaction travels as the text of one XML document (root TransactionData).
                xml.Add(New XElement("Transaction", New XElement("TransactionData", TransactionXml(b)).ToString(SaveOptions.DisableFormatting)))
                For Each rt In _refundTxns.Where(Function(r) r.Reference = b.TransNumber)
                    xml.Add(New XElement("Transaction", New XElement("TransactionData", RefundTransactionXml(rt)).ToString(SaveOptions.DisableFormatting)))
                Next
            Next
            Return New CommandResult(0, XmlReply(xml.ToArray()))
        End Function

        Private Shared Function ParseVssDate(s As String, fallback As DateTime) As DateTime
            Dim d As DateTime
            If DateTime.TryParseExact(If(s, "").Trim(), "yyyyMMddHHmmss", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            Return fallback
        End Function

        Private Function TicketXml(tk As TxnTicket) As XElement
            Dim s As SessionInfo = FindSession(tk.SessionId)
            Return New XElement("Ticket",
                New XElement("Film_strTitle", If(s Is Nothing, "", s.FilmTitle)),
                New XElement("Screen_strNum", If(s Is Nothing, "", CStr(s.ScreenNumber))),
                New XElement("Session_dtmRealShow", If(s Is Nothing, "00000000000000", s.StartTime.ToString("yyyyMMddHHmmss"))),
                New XElement("TType_strDescription", tk.Description),
                New XElement("TransT_curValueEach", tk.PriceCents),
                New XElement("TransT_intNoOfSeats", 1),
                New XElement("TransT_strStatus", If(tk.Status = "R", "R", "")),
                New XElement("TransT_strReportCode", tk.DiscountRptCode),
                New XElement("TransT_intSequence", tk.Sequence),
                New XElement("TransT_strHistoricalRefundType", tk.HistoricalRefundType),
                New XElement("Session_lngSessionId", tk.SessionId),
                New XElement("Price_strCode", tk.TicketTypeCode),
                New XElement("ScreenD_strPhyRowId", If(tk.Seat Is Nothing, "", tk.Seat.RowName)),
                New XElement("ScreenD_strSeatId", If(tk.Seat Is Nothing, "", tk.Seat.SeatNumber)))
        End Function

        Private Function ItemXml(it As TxnItem) As XElement
            Return New XElement("Concession",
                New XElement("Item_strItemDescription", it.Description),
                New XElement("TransI_decNoOfItems", it.Quantity),
                New XElement("TransI_curValueEach", it.PriceEach),
                New XElement("TransI_strStatus", If(it.Status = "R", "R", "")),
                New XElement("TransI_intSequence", it.Sequence),
                New XElement("TransI_strHistoricalRefundType", it.HistoricalRefundType),
                New XElement("Item_strBookingFee", If(it.IsBookingFee, "Y", "N")),
                New XElement("Item_strItemId", it.ItemId),
                New XElement("Item_strBarcode", it.Barcode),
                New XElement("Item_strValidateOnline", "N"))
        End Function

        Private Shared Function PaymentXml(pay As TxnPayment) As XElement
            Return New XElement("Payment",
                New XElement("PayType_strDescription", pay.Description),
                New XElement("TransC_strType", pay.TypeCode),
                New XElement("TransC_dtmDateTime", pay.Stamp.ToString("yyyyMMddHHmmss")),
                New XElement("TransC_strBKCardNo", pay.CardNumber),
                New XElement("TransC_strPaymentTransRef", pay.AuthCode),
                New XElement("Workstation_strCode", pay.Workstation),
                New XElement("TransC_curValue", pay.AmountCents))
        End Function

        Private Function TransactionXml(b As Booking) As XElement()
            Dim txn As Txn = b.Txn
            Dim paid As Integer = txn.Payments.Where(Function(x) x.AmountCents > 0).Sum(Function(x) x.AmountCents)
            Dim refunded As Integer = txn.Payments.Where(Function(x) x.AmountCents < 0).Sum(Function(x) x.AmountCents)
            Return {New XElement("Transaction",
                        New XElement("TransNo", b.TransNumber),
                        New XElement("TransDate", b.BookedAt.ToString("yyyyMMddHHmmss")),
                        New XElement("Workstation", txn.Workstation),
                        New XElement("SalesChannel", txn.SalesChannel),
                        New XElement("Amount", If(paid > 0, paid, b.ValueCents)),
                        New XElement("Refunded", refunded),
                        New XElement("TransC_strRefNo", ""),
                        New XElement("BookingH_strComments", txn.Comments),
                        New XElement("BookingH_strPickup", txn.PickupName)),
                    New XElement("tblTrans_Ticket", txn.Tickets.Where(Function(x) x.Status <> "C").OrderBy(Function(x) x.Sequence).Select(AddressOf TicketXml)),
                    New XElement("tblTrans_Inventory", txn.Items.Where(Function(x) x.Status <> "C").OrderBy(Function(x) x.Sequence).Select(AddressOf ItemXml)),
                    New XElement("tblTrans_Cash", txn.Payments.Select(AddressOf PaymentXml))}
        End Function

        Private Function RefundTransactionXml(rt As RefundTransaction) As XElement()
            Return {New XElement("Transaction",
                        New XElement("TransNo", rt.TransNumber),
                        New XElement("TransDate", rt.Stamp.ToString("yyyyMMddHHmmss")),
                        New XElement("Workstation", rt.Workstation),
                        New XElement("SalesChannel", rt.SalesChannel),
                        New XElement("Amount", 0),
                        New XElement("Refunded", rt.Payments.Sum(Function(x) x.AmountCents)),
                        New XElement("TransC_strRefNo", rt.Reference),
                        New XElement("BookingH_strComments", ""),
                        New XElement("BookingH_strPickup", "")),
                    New XElement("tblTrans_Ticket", rt.Tickets.Select(AddressOf TicketXml)),
                    New XElement("tblTrans_Inventory", rt.Items.Select(AddressOf ItemXml)),
                    New XElement("tblTrans_Cash", rt.Payments.Select(AddressOf PaymentXml))}
        End Function

    End Class

End Namespace
