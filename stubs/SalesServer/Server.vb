' Sales Server stand-in: the command processor. Every way of reaching the server (the SOAP
' messages of src/WebVSS/Reference.vb, the COM stand-ins and the typed client in stubs/Vss, all
' over HTTP) ends in Execute(clientId, transIdTemp, cmdName, params), which runs one command
' against the in-memory state under one lock.
'
' Replies of the delimited commands (what SalesSrvrProxy.ParseVSSReturn reads): the delimiter
' "|" first, then element 0 the client id, elements 1-4 a header (command name, transaction id,
' count of data items, server time yyyyMMddHHmmss), data from element 5, and a closing "|".
' "|" inside data values is replaced by "/". Each command's data: see the handler.
'
' Return codes used: 0 OK; 1 unknown command; 2 sold out (OrderTickets); 3 seats unchanged
' (SetSelectedSeats); 4 seat not available; 5 invalid request/data; 8 items printed differ;
' 10 booking not found; 17/18/19 CancelUnpaidBooking (not found / not unpaid / already
' cancelled); 18 session not found (OrderTickets); 20 nothing refundable; 22 booking cancelled;
' 23 booking unpaid; 24 booking collected; 40 session started (refund cut-off); 41 session not
' on sale (started); 45 invalid voucher; 77 booking refunded or cancelled; 99 transaction not
' found (never opened, completed, cancelled or expired); 159 session sold out (GetLayoutData).
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Calrevel.Stubs.SalesServer

    Public Class CommandResult
        Public Code As Integer
        Public Data As String = ""
        Public Sub New(code As Integer, data As String)
            Me.Code = code
            Me.Data = If(data, "")
        End Sub
    End Class

    Partial Public Class SalesServerCore

        Public Const VERSION As String = "Calrevel Sales Server stand-in 1.0"
        Private Const D As String = "|"

        Private ReadOnly _gate As New Object()
        Private _catalogue As Catalogue
        Private ReadOnly _connectionString As String
        Private ReadOnly _log As Action(Of String)
        Private ReadOnly _seatMaps As New Dictionary(Of Integer, SeatMap)
        Private ReadOnly _txns As New Dictionary(Of String, Txn)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _clients As New Dictionary(Of String, ClientInfo)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _bookings As New Dictionary(Of Integer, Booking)
        Private ReadOnly _refundTxns As New List(Of RefundTransaction)
        Private ReadOnly _redeemedVouchers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _groupInProgress As New Dictionary(Of TxnTicket, String)
        Private ReadOnly _host As New PaymentHost(Function() _catalogue.CinemaName)
        Private ReadOnly _random As New Random()
        Private _txnCounter As Integer
        Private ReadOnly _counterFile As String
        Private _nextBookingNumber As Integer = 100001
        Private _nextTransNumber As Integer = 500001
        Private ReadOnly _txnTimeout As TimeSpan
        Private _loyaltyDesk As Object
        Private _loyaltyHandle As Reflection.MethodInfo

        Public Sub New(connectionString As String, dataFolder As String, log As Action(Of String))
            _connectionString = connectionString
            _log = log
            Dim minutes As Integer
            If Not Integer.TryParse(Environment.GetEnvironmentVariable("CALREVEL_SALESSERVER_TXN_MINUTES"), minutes) OrElse minutes <= 0 Then minutes = 20
            _txnTimeout = TimeSpan.FromMinutes(minutes)
            _counterFile = Path.Combine(dataFolder, "salesserver-counters.txt")
            LoadCounters()
            _catalogue = Catalogue.Load(connectionString, log)
            FindLoyaltyDesk()
        End Sub

        Public ReadOnly Property Host As PaymentHost
            Get
                Return _host
            End Get
        End Property

        ' ---------------------------------------------------------------- dispatch

        Public Function Execute(clientId As String, transIdTemp As String, cmdName As String, params As String()) As CommandResult
            clientId = If(clientId, "")
            transIdTemp = If(transIdTemp, "").Trim()
            Dim p(5) As String
            For i As Integer = 0 To 5
                p(i) = If(params IsNot Nothing AndAlso i < params.Length AndAlso params(i) IsNot Nothing, params(i), "")
            Next
            ' "Name|DatabaseName" when the cinema has a database name.
            Dim name As String = If(cmdName, "").Trim()
            Dim bar As Integer = name.IndexOf("|"c)
            If bar >= 0 Then name = name.Substring(0, bar)

            SyncLock _gate
                ExpireIdleTransactions()
                Try
                    Dim r As CommandResult = Dispatch(clientId, transIdTemp, name, p)
                    _log(String.Format("{0} client={1} trans={2} -> {3}", name, clientId, transIdTemp, r.Code))
                    Return r
                Catch ex As Exception
                    _log(String.Format("{0} client={1} trans={2} FAILED: {3}", name, clientId, transIdTemp, ex))
                    Return New CommandResult(5, Reply(clientId, name, transIdTemp, "Sales Server error: " & ex.Message))
                End Try
            End SyncLock
        End Function

        Private Function Dispatch(c As String, t As String, name As String, p As String()) As CommandResult
            If name.StartsWith(visVSSProxy.VSSProxy.COMMAND_PREFIX, StringComparison.OrdinalIgnoreCase) Then
                Return DispatchTyped(c, t, name.Substring(visVSSProxy.VSSProxy.COMMAND_PREFIX.Length), p)
            End If
            Select Case name.ToUpperInvariant()
                Case "REGISTER" : Return CmdRegister(c, t, p)
                Case "TRANSNEW" : Return CmdTransNew(c, t, p)
                Case "TRANSCONTINUE" : Return CmdTransContinue(c, t)
                Case "TRANSCANCEL" : Return CmdTransCancel(c, t)
                Case "TRANSCOMPLETE" : Return CmdTransComplete(c, t, p)
                Case "ORDERTICKETS" : Return CmdOrderTickets(c, t, p)
                Case "ORDERTICKETSEX" : Return CmdOrderTicketsEx(c, t, p)
                Case "UPDATETICKETS" : Return CmdUpdateTickets(c, t, p)
                Case "TICKETCANCEL" : Return CmdTicketCancel(c, t, p)
                Case "SETSELECTEDSEATS", "SETSELECTEDSEATSEX" : Return CmdSetSelectedSeats(c, t, name, p)
                Case "GETSESSIONSEATDATA" : Return CmdGetSessionSeatData(c, t, p)
                Case "GETRESERVEDSEATDATAEX", "GETRESERVEDSEATDATA" : Return CmdGetReservedSeatData(c, t, p)
                Case "GETBOOKINGSEATDATA" : Return CmdGetBookingSeatData(c, t, p)
                Case "GETNUMSEATSLEFTPERAREA" : Return CmdGetNumSeatsLeftPerArea(c, t, p)
                Case "ORDERCONCESSIONSEX" : Return CmdOrderConcessionsEx(c, t, p)
                Case "CANCELCONCESSIONS" : Return CmdCancelConcessions(c, t)
                Case "ADDSURCHARGE" : Return CmdAddSurcharge(c, t, p(0), p(1))
                Case "SETMEMBERINFO" : Return CmdSetMemberInfo(c, t, p)
                Case "VOUCHERVALIDATE" : Return CmdVoucherValidate(c, t, p)
                Case "VALIDATEVOUCHERSINORDER" : Return CmdValidateVouchersInOrder(c, t)
                Case "VALIDATEMEMBERTICKETS" : Return CmdValidateMemberTickets(c, t, p)
                Case "GETTRANSACTIONREFEX", "GETTRANSACTIONREF" : Return CmdGetTransactionRef(c, t, p)
                Case "PAYMENTSTARTING" : Return CmdPaymentStarting(c, t, p)
                Case "PAYMENTREQUEST" : Return CmdPaymentRequest(c, t, p)
                Case "PAYMENTVOIDEX" : Return CmdPaymentVoidEx(c, t, p)
                Case "GETRECEIPTPRINTSTREAM" : Return CmdGetReceiptPrintStream(c, t, p)
                Case "GETTICKETPRINTDATA" : Return CmdGetTicketPrintData(c, t, p)
                Case "BOOKINGSCOLLECTED" : Return CmdBookingsCollected(c, t, p)
                Case "GETBOOKINGDATAXML" : Return CmdGetBookingDataXml(c, t, p)
                Case "CANCELUNPAIDBOOKING" : Return CmdCancelUnpaidBooking(c, t, p)
                Case "GETBOOKINGREFUNDSTATUS" : Return CmdGetBookingRefundStatus(c, t, p)
                Case "GETREFUNDTRANSVALUEEX", "GETREFUNDTRANSVALUE" : Return CmdGetRefundTransValue(c, t, p)
                Case "ACTIONREFUNDTRANS" : Return CmdActionRefund(c, t, p(0), p(1), p(2) = "Y", p(3) = "Y", p(4), p(5), False, "ActionRefundTrans")
                Case "ACTIONREFUNDTRANSEX"
                    Dim o = Options(p(4))
                    Return CmdActionRefund(c, t, p(0), p(1), Opt(o, "RefundBookingFees") = "Y", Opt(o, "RefundInventory") <> "N", p(2), p(3), False, "ActionRefundTransEx")
                Case "ACTIONPRIORDAYREFUNDTRANS" : Return CmdActionRefund(c, t, p(0), p(1), p(2) = "Y", p(3) = "Y", p(4), p(5), True, "ActionPriorDayRefundTrans")
                Case "RELOADGROUPBOOKING" : Return CmdReloadGroupBooking(c, t, p)
                Case "SEATSTATUSGROUPBOOKING" : Return CmdSeatStatusGroupBooking(c, t, p)
                Case "COMPLETEGROUPBOOKING" : Return CmdCompleteGroupBooking(c, t, p)
                Case "LOYALTYREQUEST" : Return CmdLoyaltyRequest(c, t, p)
                Case Else
                    Return New CommandResult(1, Reply(c, name, t, "Unknown command: " & name))
            End Select
        End Function

        ' ---------------------------------------------------------------- helpers

        ''' <summary>The delimited reply: |client|command|trans|count|time|data...|</summary>
        Friend Function Reply(clientId As String, cmd As String, trans As String, ParamArray data As String()) As String
            Return ReplyList(clientId, cmd, trans, data)
        End Function

        Friend Function ReplyList(clientId As String, cmd As String, trans As String, data As IEnumerable(Of String), Optional count As Integer = -1) As String
            Dim items As List(Of String) = If(data, Enumerable.Empty(Of String)()).Select(AddressOf Clean).ToList()
            Dim sb As New StringBuilder(D)
            sb.Append(Clean(clientId)).Append(D).Append(Clean(cmd)).Append(D).Append(Clean(trans)).Append(D)
            sb.Append(If(count >= 0, count, items.Count)).Append(D).Append(DateTime.Now.ToString("yyyyMMddHHmmss")).Append(D)
            For Each s In items
                sb.Append(s).Append(D)
            Next
            Return sb.ToString()
        End Function

        Friend Shared Function Clean(s As String) As String
            Return If(s, "").Replace("|", "/")
        End Function

        ''' <summary>"|Key=Value|Key=Value|" into a dictionary.</summary>
        Friend Shared Function Options(text As String) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each part In If(text, "").Split("|"c)
                Dim eq As Integer = part.IndexOf("="c)
                If eq > 0 Then result(part.Substring(0, eq).Trim()) = part.Substring(eq + 1).Trim()
            Next
            Return result
        End Function

        Friend Shared Function Opt(o As Dictionary(Of String, String), key As String) As String
            Dim v As String = Nothing
            Return If(o.TryGetValue(key, v), v.ToUpperInvariant(), "")
        End Function

        Friend Shared Function ToInt(s As String, Optional fallback As Integer = 0) As Integer
            Dim n As Integer
            If Integer.TryParse(If(s, "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then Return n
            Dim dd As Decimal
            If Decimal.TryParse(If(s, "").Trim(), NumberStyles.Number, CultureInfo.InvariantCulture, dd) Then Return CInt(Math.Round(dd))
            Return fallback
        End Function

        Private Function Fail(code As Integer, c As String, cmd As String, t As String, message As String) As CommandResult
            Return New CommandResult(code, Reply(c, cmd, t, message))
        End Function

        Private Function NoTxn(c As String, cmd As String, t As String) As CommandResult
            Return Fail(99, c, cmd, t, "Transaction not found: " & t)
        End Function

        Private Function OpenTxn(t As String) As Txn
            Dim txn As Txn = Nothing
            If t <> "" AndAlso _txns.TryGetValue(t, txn) AndAlso txn.State = "O" Then
                txn.LastTouched = DateTime.Now
                Return txn
            End If
            Return Nothing
        End Function

        Private Function FindSession(sessionId As Integer) As SessionInfo
            Dim s As SessionInfo = Nothing
            If _catalogue.Sessions.TryGetValue(sessionId, s) Then Return s
            If (DateTime.Now - _catalogue.LoadedAt).TotalSeconds >= 10 Then
                Dim fresh As Catalogue = Catalogue.Load(_connectionString, _log)
                _catalogue = fresh
                ' Seat plans of sessions that still exist keep their state.
                For Each key In _seatMaps.Keys.ToList()
                    Dim ns As SessionInfo = Nothing
                    If fresh.Sessions.TryGetValue(key, ns) Then _seatMaps(key).Session = ns
                Next
                If _catalogue.Sessions.TryGetValue(sessionId, s) Then Return s
            End If
            Return Nothing
        End Function

        Private Function Map(session As SessionInfo) As SeatMap
            Dim m As SeatMap = Nothing
            If Not _seatMaps.TryGetValue(session.Id, m) Then
                Dim screen As ScreenInfo = Nothing
                If Not _catalogue.Screens.TryGetValue(session.ScreenNumber, screen) Then
                    screen = New ScreenInfo With {.Number = session.ScreenNumber, .Name = "Screen " & session.ScreenNumber, .SeatCount = 50}
                End If
                m = New SeatMap(session, screen, _catalogue)
                _seatMaps(session.Id) = m
            End If
            Return m
        End Function

        Private Function TicketDescription(code As String) As TicketTypeInfo
            Dim tt As TicketTypeInfo = Nothing
            If _catalogue.TicketTypes.TryGetValue(code, tt) Then Return tt
            Return New TicketTypeInfo With {.Code = code, .Description = code, .DescriptionAlt = code, .TaxCode = ""}
        End Function

        Private Sub ExpireIdleTransactions()
            For Each txn In _txns.Values.Where(Function(x) x.State = "O" AndAlso DateTime.Now - x.LastTouched > _txnTimeout).ToList()
                _log("Transaction " & txn.TransIdTemp & " expired after " & _txnTimeout.TotalMinutes & " idle minutes")
                CancelTxn(txn)
            Next
            ' Forget finished transactions after a day.
            For Each key In _txns.Where(Function(kv) kv.Value.State <> "O" AndAlso DateTime.Now - kv.Value.LastTouched > TimeSpan.FromDays(1)).Select(Function(kv) kv.Key).ToList()
                _txns.Remove(key)
            Next
        End Sub

        ''' <summary>Releases everything the transaction holds and marks it cancelled.</summary>
        Private Sub CancelTxn(txn As Txn)
            For Each tk In txn.Tickets
                ReleaseTicket(txn, tk)
            Next
            txn.State = "X"
        End Sub

        Private Sub ReleaseTicket(txn As Txn, tk As TxnTicket)
            Dim holder As String = Nothing
            If _groupInProgress.TryGetValue(tk, holder) Then
                ' A ticket taken from a group booking goes back to the group: its seat stays sold to it.
                _groupInProgress.Remove(tk)
                Return
            End If
            If tk.Seat IsNot Nothing Then
                If tk.Seat.HeldBy = txn.TransIdTemp Then tk.Seat.HeldBy = ""
            Else
                Dim s As SessionInfo = FindSession(tk.SessionId)
                If s IsNot Nothing AndAlso Not s.AllocatedSeating AndAlso tk.Status = "" AndAlso txn.State = "O" Then
                    Dim m As SeatMap = Map(s)
                    m.UnallocatedTaken = Math.Max(0, m.UnallocatedTaken - 1)
                End If
            End If
        End Sub

        ' ---------------------------------------------------------------- counters

        Private Sub LoadCounters()
            Try
                If File.Exists(_counterFile) Then
                    Dim f As String() = File.ReadAllText(_counterFile).Split(","c)
                    _nextBookingNumber = Math.Max(_nextBookingNumber, ToInt(f(0)))
                    _nextTransNumber = Math.Max(_nextTransNumber, ToInt(f(1)))
                End If
            Catch ex As Exception
                _log("Counters not read: " & ex.Message)
            End Try
        End Sub

        Private Sub SaveCounters()
            Try
                Directory.CreateDirectory(Path.GetDirectoryName(_counterFile))
                File.WriteAllText(_counterFile, _nextBookingNumber & "," & _nextTransNumber)
            Catch ex As Exception
                _log("Counters not saved: " & ex.Message)
            End Try
        End Sub

        Private Function NewBookingNumber() As Integer
            _nextBookingNumber += 1
            SaveCounters()
            Return _nextBookingNumber - 1
        End Function

        Private Function NewTransNumber() As Integer
            _nextTransNumber += 1
            SaveCounters()
            Return _nextTransNumber - 1
        End Function

        Private Shared Function BookingIdOf(bookingNumber As Integer) As String
            Const digits As String = "0123456789ABCDEFGHJKLMNPQRSTUVWXYZ"
            Dim n As Integer = bookingNumber
            Dim sb As New StringBuilder()
            Do
                sb.Insert(0, digits(n Mod digits.Length))
                n \= digits.Length
            Loop While n > 0
            Return "W" & sb.ToString().PadLeft(5, "0"c)
        End Function

        Private Sub AssignNumbers(txn As Txn)
            If txn.BookingNumber = 0 Then
                If txn.EditBookingNumber <> 0 Then
                    txn.BookingNumber = txn.EditBookingNumber
                Else
                    txn.BookingNumber = NewBookingNumber()
                End If
                txn.BookingId = BookingIdOf(txn.BookingNumber)
                txn.BookingRef = _catalogue.CinemaId & "-" & txn.BookingNumber
            End If
            If txn.TransNumber = 0 Then txn.TransNumber = NewTransNumber()
        End Sub

        ' ---------------------------------------------------------------- Register / transactions

        ''' <summary>Register(workstation, program, -, timezone mode, -, client class): records the workstation. Data: "OK".</summary>
        Private Function CmdRegister(c As String, t As String, p As String()) As CommandResult
            _clients(c) = New ClientInfo With {.ClientId = c, .Workstation = p(0), .Program = p(1), .ClientClass = p(5)}
            Return New CommandResult(0, Reply(c, "Register", t, "OK"))
        End Function

        ''' <summary>
        ''' TransNew(options "|BizPartner|x|OfflineTransNo|n|", booking number, transaction number):
        ''' opens a transaction; with a booking number it edits that booking. Data: (1) TransIdTemp.
        ''' </summary>
        Private Function CmdTransNew(c As String, t As String, p As String()) As CommandResult
            _txnCounter += 1
            Dim id As String = DateTime.Now.ToString("HHmmss") & (_txnCounter Mod 10000).ToString("0000") & _random.Next(100, 999).ToString()
            Dim txn As New Txn With {.TransIdTemp = id, .ClientId = c}
            Dim ci As ClientInfo = Nothing
            If _clients.TryGetValue(c, ci) Then
                txn.Workstation = ci.Workstation
                txn.SalesChannel = ci.ClientClass
            End If
            Dim o As Dictionary(Of String, String) = PaymentHost.ParsePairs(p(0))
            If o.ContainsKey("BizPartner") Then txn.BizPartner = o("BizPartner")
            If o.ContainsKey("OfflineTransNo") Then txn.OfflineTransNo = o("OfflineTransNo")
            Dim editBooking As Integer = ToInt(p(1))
            If editBooking > 0 Then
                Dim b As Booking = Nothing
                If Not _bookings.TryGetValue(editBooking, b) Then Return Fail(10, c, "TransNew", t, "Booking not found: " & editBooking)
                If b.Status = "C" OrElse b.Status = "R" Then Return Fail(22, c, "TransNew", t, "Booking cancelled: " & editBooking)
                txn.EditBookingNumber = editBooking
            End If
            _txns(id) = txn
            Return New CommandResult(0, Reply(c, "TransNew", id, id))
        End Function

        Private Function CmdTransContinue(c As String, t As String) As CommandResult
            If OpenTxn(t) Is Nothing Then Return NoTxn(c, "TransContinue", t)
            Return New CommandResult(0, Reply(c, "TransContinue", t, "OK"))
        End Function

        ''' <summary>TransCancel: releases the transaction's seats and drops it. Data: "OK".</summary>
        Private Function CmdTransCancel(c As String, t As String) As CommandResult
            Dim txn As Txn = OpenTxn(t)
            If txn Is Nothing Then Return NoTxn(c, "TransCancel", t)
            CancelTxn(txn)
            Return New CommandResult(0, Reply(c, "TransCancel", t, "OK"))
        End Function

        ' ---------------------------------------------------------------- tickets

        Private Class TicketRequest
            Public Code As String
            Public Price As Integer = -1
            Public DiscountRptCode As String = ""
            Public DiscountValue As Integer
            Public VoucherBarcode As String = ""
            Public RecognitionId As String = ""
            Public PointsCost As Decimal
            Public BookingFeePointsRate As Decimal
            Public MemberCard As String = ""
            Public PackageTickets As List(Of PackagePart)
            Public PackageItems As List(Of PackagePart)
        End Class

        ''' <summary>
        ''' OrderTicketsEx(session, order XML (visVSSDataContract.Order), seating mode): orders the
        ''' tickets and holds their seats. Data: (1) seats left in the session, (2) seats per row.
        ''' </summary>
        Private Function CmdOrderTicketsEx(c As String, t As String, p As String()) As CommandResult
            Dim txn As Txn = OpenTxn(t)
            If txn Is Nothing Then Return NoTxn(c, "OrderTicketsEx", t)
            Dim requests As New List(Of TicketRequest)
            Try
                Dim doc As XElement = XElement.Parse(p(1))
                Dim packages As New Dictionary(Of String, XElement)(StringComparer.OrdinalIgnoreCase)
                Dim pk As XElement = doc.Element("Packages")
                If pk IsNot Nothing Then
                    For Each pe In pk.Elements("Package")
                        Dim code As String = CStr(pe.Element("TicketTypeCode"))
                        If code IsNot Nothing AndAlso Not packages.ContainsKey(code) Then packages(code) = pe
                    Next
                End If
                Dim tk As XElement = doc.Element("Tickets")
                If tk IsNot Nothing Then
                    For Each te In tk.Elements("Ticket")
                        Dim qty As Integer = Math.Max(1, ToInt(CStr(te.Element("Quantity")), 1))
                        For q As Integer = 1 To qty
                            Dim r As New TicketRequest With {
                                .Code = If(CStr(te.Element("TicketTypeCode")), "").Trim(),
                                .Price = ToInt(CStr(te.Element("Price")), -1),
                                .DiscountRptCode = If(CStr(te.Element("DiscountRptCode")), ""),
                                .DiscountValue = ToInt(CStr(te.Element("DiscountValue"))),
                                .VoucherBarcode = If(CStr(te.Element("VoucherBarcode")), ""),
                                .RecognitionId = If(CStr(te.Element("RecognitionId")), ""),
                                .PointsCost = ToInt(CStr(te.Element("PointsCost"))),
                                .MemberCard = If(CStr(te.Element("ProviderMemberCard")), "")}
                            Decimal.TryParse(CStr(te.Element("BFeeConvRate")), NumberStyles.Number, CultureInfo.InvariantCulture, r.BookingFeePointsRate)
                            Dim pe As XElement = Nothing
                            If packages.TryGetValue(r.Code, pe) Then
                                r.PackageTickets = PackageParts(pe, "PackageTickets", "PackageTicket", "T")
                                r.PackageItems = PackageParts(pe, "PackageItems", "PackageItem", "I")
                            End If
                            requests.Add(r)
                        Next
                    Next
                End If
            Catch ex As Exception
                Return Fail(5, c, "OrderTicketsEx", t, "Order XML not readable: " & ex.Message)
            End Try
            Return OrderTickets(c, t, "OrderTicketsEx", txn, p(0), requests, p(2))
        End Function

        Private Shared Function PackageParts(pe As XElement, listName As String, itemName As String, kind As String) As List(Of PackagePart)
            Dim result As New List(Of PackagePart)
            Dim list As XElement = pe.Element(listName)
            If list Is Nothing Then Return result
            For Each e In list.Elements(itemName)
                result.Add(New PackagePart With {.Kind = kind, .Code = If(CStr(e.Element("Code")), ""), .Quantity = Math.Max(1, ToInt(CStr(e.Element("Qty")), 1)),
                                                 .PriceEach = ToInt(CStr(e.Element("PriceCents")), -1)})
            Next
            Return result
        End Function

        ''' <summary>
        ''' OrderTickets(session[|offline seats], session time, ticket list "|n|type|qty|price|...|",
        ''' seating mode, package list, loyalty/voucher mode): the older delimited form; every
        ''' ticket record has the same length, so the length is the field count / n.
        ''' </summary>
        Private Function CmdOrderTickets(c As String, t As String, p As String()) As CommandResult
            Dim txn As Txn = OpenTxn(t)
            If txn Is Nothing Then Return NoTxn(c, "OrderTickets", t)
            Dim requests As New List(Of TicketRequest)
            Dim f As String() = p(2).Trim("|"c).Split("|"c)
            Dim n As Integer = If(f.Length > 0, ToInt(f(0)), 0)
            If n <= 0 OrElse (f.Length - 1) Mod n <> 0 Then Return Fail(5, c, "OrderTickets", t, "Ticket list not readable")
            Dim len As Integer = (f.Length - 1) \ n
            If len < 3 Then Return Fail(5, c, "OrderTickets", t, "Ticket list not readable")
            For i As Integer = 0 To n - 1
                Dim b As Integer = 1 + i * len
                Dim qty As Integer = Math.Max(1, ToInt(f(b + 1), 1))
                For q As Integer = 1 To qty
                    Dim r As New TicketRequest With {.Code = f(b).Trim(), .Price = ToInt(f(b + 2), -1)}
                    If len >= 5 Then r.RecognitionId = f(b + 3).Split({"^~^"}, StringSplitOptions.None)(0)
                    If len >= 6 Then r.PointsCost = ToInt(f(b + 5))
                    If len >= 7 Then Decimal.TryParse(f(b + 6), NumberStyles.Number, CultureInfo.InvariantCulture, r.BookingFeePointsRate)
                    If len >= 15 Then
                        r.MemberCard = f(b + 11)
                        r.VoucherBarcode = f(b + 14).Split(";"c)(0)
                    End If
                    If len >= 17 Then
                        r.DiscountRptCode = f(b + 15)
                        r.DiscountValue = ToInt(f(b + 16))
                    End If
                    requests.Add(r)
                Next
            Next
            Return OrderTickets(c, t, "OrderTickets", txn, p(0), requests, p(3))
        End Function

        Private Function OrderTickets(c As String, t As String, cmd As String, txn As Txn, sessionParam As String,
                                      requests As List(Of TicketRequest), seatingMode As String) As CommandResult
            Dim sessionId As Integer = ToInt(sessionParam.Split("|"c)(0))
            Dim session As SessionInfo = FindSession(sessionId)
            If session Is Nothing Then Return Fail(18, c, cmd, t, "Session not found: " & sessionId)
            If session.StartTime <= DateTime.Now Then Return Fail(41, c, cmd, t, "Session has started: " & sessionId)
            If requests.Count = 0 Then Return Fail(5, c, cmd, t, "No tickets requested")
            Dim m As SeatMap = Map(session)

            ' Price every ticket first, so nothing changes when one is wrong.
            Dim planned As New List(Of TxnTicket)
            Dim plannedItems As New List(Of TxnItem)
            Dim vouchersInRequest As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each r In requests
                Dim tt As TicketTypeInfo = Nothing
                Dim price As Integer
                If Not _catalogue.TicketTypes.TryGetValue(r.Code, tt) OrElse Not _catalogue.FindPrice(session, r.Code, price) Then
                    Return Fail(5, c, cmd, t, "Ticket type not sold for this session: " & r.Code)
                End If
                If tt.IsRedemption OrElse r.VoucherBarcode <> "" Then
                    Dim message As String = VoucherProblem(r.VoucherBarcode, tt.Code, txn, vouchersInRequest)
                    If message <> "" Then Return New CommandResult(45, Reply(c, cmd, t, message, "45", r.VoucherBarcode))
                    vouchersInRequest.Add(r.VoucherBarcode)
                End If
                ' A discounted or recognised ticket goes at the price sent (never above the list price).
                If r.Price >= 0 AndAlso r.Price < price AndAlso (r.DiscountRptCode <> "" OrElse r.RecognitionId <> "" OrElse r.VoucherBarcode <> "") Then price = r.Price

                Dim parts As List(Of PackagePart) = Nothing
                If tt.IsPackage Then
                    parts = New List(Of PackagePart)
                    If r.PackageTickets IsNot Nothing AndAlso r.PackageTickets.Count > 0 Then
                        parts.AddRange(r.PackageTickets)
                        If r.PackageItems IsNot Nothing Then parts.AddRange(r.PackageItems)
                    ElseIf _catalogue.Packages.ContainsKey(tt.Code) Then
                        parts.AddRange(_catalogue.Packages(tt.Code))
                    End If
                End If
                If parts Is Nothing OrElse parts.Count = 0 Then
                    planned.Add(New TxnTicket With {.SessionId = session.Id, .TicketTypeCode = tt.Code, .Description = tt.Description, .DescriptionAlt = tt.DescriptionAlt,
                                                    .PriceCents = price, .DiscountRptCode = r.DiscountRptCode, .DiscountValue = r.DiscountValue,
                                                    .VoucherBarcode = r.VoucherBarcode, .RecognitionId = r.RecognitionId, .PointsCost = r.PointsCost,
                                                    .BookingFeePointsRate = r.BookingFeePointsRate, .MemberCard = r.MemberCard, .TaxCode = tt.TaxCode})
                Else
                    ' A package: its component tickets (each with a seat) and items, priced by
                    ' its parts; the package price is what the parts add up to.
                    Dim group As Integer = txn.NextPackageGroup
                    txn.NextPackageGroup += 1
                    For Each part In parts
                        For q As Integer = 1 To part.Quantity
                            If part.Kind = "T" Then
                                Dim ct As TicketTypeInfo = TicketDescription(part.Code)
                                Dim priceEach As Integer = part.PriceEach
                                If priceEach < 0 AndAlso Not _catalogue.FindPrice(session, part.Code, priceEach) Then priceEach = 0
                                planned.Add(New TxnTicket With {.SessionId = session.Id, .TicketTypeCode = ct.Code, .Description = ct.Description, .DescriptionAlt = ct.DescriptionAlt,
                                                                .ParentTicketTypeCode = tt.Code, .ParentDescription = tt.Description, .PackageGroupNo = group,
                                                                .PriceCents = priceEach, .TaxCode = ct.TaxCode})
                            Else
                                Dim item As ItemInfo = Nothing
                                If Not _catalogue.Items.TryGetValue(part.Code, item) Then Return Fail(5, c, cmd, t, "Package item unknown: " & part.Code)
                                Dim priceEach As Integer = If(part.PriceEach >= 0, part.PriceEach, item.PriceCents)
                                plannedItems.Add(New TxnItem With {.ItemId = item.Id, .Description = item.Description, .DescriptionAlt = item.DescriptionAlt, .Quantity = 1,
                                                                   .PriceEach = priceEach, .ParentTicketTypeCode = tt.Code, .PackageGroupNo = group, .TaxCode = item.TaxCode})
                            End If
                        Next
                    Next
                End If
            Next

            Dim mode As String = If(seatingMode, "").Trim().ToUpperInvariant()
            If mode = "R" Then
                ' Replace: the transaction's tickets of this session go first.
                For Each old In txn.ActiveTickets.Where(Function(x) x.SessionId = session.Id).ToList()
                    ReleaseTicket(txn, old)
                    txn.Tickets.Remove(old)
                Next
                txn.Items.RemoveAll(Function(i) i.ParentTicketTypeCode <> "" AndAlso Not txn.Tickets.Any(Function(x) x.PackageGroupNo = i.PackageGroupNo AndAlso x.ParentTicketTypeCode = i.ParentTicketTypeCode))
            End If

            ' Seats: every ticket holds one. Allocated sessions get the best free block.
            Dim seats As List(Of SeatState) = Nothing
            If session.AllocatedSeating Then
                seats = AllocateSeats(m, planned.Count)
                If seats Is Nothing Then Return Fail(2, c, cmd, t, CStr(m.SeatsAvailable))
            ElseIf m.SeatsAvailable < planned.Count Then
                Return Fail(2, c, cmd, t, CStr(m.SeatsAvailable))
            End If

            For i As Integer = 0 To planned.Count - 1
                Dim tk As TxnTicket = planned(i)
                tk.Sequence = txn.NewSequence()
                If seats IsNot Nothing Then
                    tk.Seat = seats(i)
                    tk.Seat.HeldBy = txn.TransIdTemp
                Else
                    m.UnallocatedTaken += 1
                End If
                txn.Tickets.Add(tk)
            Next
            For Each it In plannedItems
                it.Sequence = txn.NewSequence()
                txn.Items.Add(it)
            Next
            If _catalogue.BookingFeePerTicket > 0 Then
                AddBookingFee(txn, _catalogue.BookingFeePerTicket, planned.Count, "", True)
            End If
            Return New CommandResult(0, Reply(c, cmd, t, CStr(m.SeatsAvailable), CStr(Catalogue.SEATS_PER_ROW)))
        End Function

        ''' <summary>The best block of free seats: middle rows first, centred; else the best single seats.</summary>
        Private Function AllocateSeats(m As SeatMap, count As Integer) As List(Of SeatState)
            Dim free = m.Seats.Where(Function(s) s.IsFree AndAlso s.GroupHeldBy = "").ToList()
            If free.Count < count Then Return Nothing
            Dim rows As Integer = m.Screen.Rows
            Dim middleRow As Double = (rows - 1) * 0.6
            Dim middleCol As Double = (Catalogue.SEATS_PER_ROW - 1) / 2.0
            Dim best As List(Of SeatState) = Nothing
            Dim bestScore As Double = Double.MaxValue
            For Each rowGroup In free.GroupBy(Function(s) s.RowIndex)
                Dim rowSeats = rowGroup.OrderBy(Function(s) s.ColumnIndex).ToList()
                For start As Integer = 0 To rowSeats.Count - count
                    Dim block = rowSeats.Skip(start).Take(count).ToList()
                    If block.Last().ColumnIndex - block.First().ColumnIndex <> count - 1 Then Continue For
                    Dim centre As Double = (block.First().ColumnIndex + block.Last().ColumnIndex) / 2.0
                    Dim score As Double = Math.Abs(rowGroup.Key - middleRow) * 2 + Math.Abs(centre - middleCol)
                    If score < bestScore Then
                        bestScore = score
                        best = block
                    End If
                Next
            Next
            If best IsNot Nothing Then Return best
            Return free.OrderBy(Function(s) Math.Abs(s.RowIndex - middleRow) * 2 + Math.Abs(s.ColumnIndex - middleCol)).Take(count).ToList()
        End Function

        ''' <summary>"" when the voucher may be used for the ticket type; else what is wrong.</summary>
        Private Function VoucherProblem(barcode As String, ticketType As String, txn As Txn, alsoInRequest As HashSet(Of String)) As String
            If String.IsNullOrEmpty(barcode) Then Return "A voucher barcode is required for ticket type " & ticketType
            Dim v As VoucherInfo = Nothing
            If Not _catalogue.Vouchers.TryGetValue(barcode, v) OrElse Not v.Active Then Return "Voucher not found: " & barcode
            If Not String.Equals(v.TicketTypeCode, ticketType, StringComparison.OrdinalIgnoreCase) Then Return "Voucher " & barcode & " is for ticket type " & v.TicketTypeCode
            If _redeemedVouchers.Contains(barcode) Then Return "Voucher already redeemed: " & barcode
            If alsoInRequest IsNot Nothing AndAlso alsoInRequest.Contains(barcode) Then Return "Voucher used twice: " & barcode
            For Each other In _txns.Values.Where(Function(x) x.State = "O" AndAlso x IsNot txn)
                If other.ActiveTickets.Any(Function(x) String.Equals(x.VoucherBarcode, barcode, StringComparison.OrdinalIgnoreCase)) Then Return "Voucher in use in another order: " & barcode
            Next
            Return ""
        End Function

        ''' <summary>
        ''' UpdateTickets("|n|fields|TICKETID|seq|PRICEEACH|v|...|"): changes price, loyalty and
        ''' discount details of the transaction's tickets. Data: "OK".
        ''' </summary>
        Private Function CmdUpdateTickets(c As String, t As String, p As String()) As CommandResult
            Dim txn As Txn = OpenTxn(t)
            If txn Is Nothing Then Return NoTxn(c, "UpdateTickets", t)
            Dim f As String() = p(0).Trim("|"c).Split("|"c)
            If f.Length < 2 Then Return Fail(5, c, "UpdateTickets", t, "Ticket updates not readable")
            Dim current As TxnTicket = Nothing
            Dim updated As Integer = 0
            For i As Integer = 2 To f.Length - 2 Step 2
                Dim key As String = f(i).ToUpperInvariant(), value As String = f(i + 1)
                Select Case key
                    Case "TICKETID"
                        Dim seq As Integer = ToInt(value)
                        current = txn.ActiveTickets.FirstOrDefault(Function(x) x.Sequence = seq)
                        If current Is Nothing Then Return Fail(5, c, "UpdateTickets", t, "Ticket not in the transaction: " & value)
                        updated += 1
                    Case "PRICEEACH" : If current IsNot Nothing Then current.PriceCents = ToInt(value, current.PriceCents)
                    Case "LOYALTYRECOGNITIONID" : If current IsNot Nothing Then current.RecognitionId = value
                    Case "LOYALTYPOINTSCOST" : If current IsNot Nothing Then current.PointsCost = ToInt(value)
                    Case "DISCOUNTRPTCODE" : If current IsNot Nothing Then current.DiscountRptCode = value
                    Case "DISCOUNTVALUE" : If current IsNot Nothing Then current.DiscountValue = ToInt(value)
                End Select
            Next
            If updated = 0 Then Return Fail(5, c, "UpdateTickets", t, "No ticket named")
            Return New CommandResult(0, Reply(c, "UpdateTickets", t, "OK"))
        End Function

        ''' <summary>TicketCancel(session): drops the transaction's tickets (and package items) of the session. Data: "OK".</summary>
        Private Function CmdTicketCancel(c As String, t As String, p As String()) As CommandResult
            Dim txn As Txn = OpenTxn(t)
            If txn Is Nothing Then Return NoTxn(c, "TicketCancel", t)
            Dim sessionId As Integer = ToInt(p(0))
            Dim gone = txn.Tickets.Where(Function(x) x.SessionId = sessionId).ToList()
            For Each tk In gone
                ReleaseTicket(txn, tk)
                txn.Tickets.Remove(tk)
            Next
            Dim groups = gone.Where(Function(x) x.ParentTicketTypeCode <> "").Select(Function(x) x.PackageGroupNo).ToList()
            txn.Items.RemoveAll(Function(i) i.ParentTicketTypeCode <> "" AndAlso groups.Contains(i.PackageGroupNo))
            ' Per-ticket booking fees follow the tickets.
            RecalculateTicketFees(txn)
            Return New CommandResult(0, Reply(c, "TicketCancel", t, "OK"))
        End Function

        Private Sub RecalculateTicketFees(txn As Txn)
            If _catalogue.BookingFeePerTicket <= 0 Then Return
            txn.Items.RemoveAll(Function(i) i.IsBookingFee AndAlso i.ItemId = Catalogue.BOOKING_FEE_ITEM AndAlso i.Status = "")
            Dim n As Integer = txn.ActiveTickets.Count()
            If n > 0 Then AddBookingFee(txn, _catalogue.BookingFeePerTicket, n, "", True)
        End Sub

        Private Sub AddBookingFee(txn As Txn, feeEach As Integer, quantity As Integer, ticketType As String, Optional ticketFee As Boolean = False)
            txn.Items.Add(New TxnItem With {.Sequence = txn.NewSequence(), .ItemId = Catalogue.BOOKING_FEE_ITEM,
                                            .Description = "Booking Fee" & If(ticketType <> "", " (" & ticketType & ")", ""),
                                            .DescriptionAlt = "Booking Fee", .Quantity = quantity, .PriceEach = feeEach, .IsBookingFee = True, .IsTicketFee = ticketFee})
        End Sub

        ' ---------------------------------------------------------------- seats

        ''' <summary>
        ''' SetSelectedSeats(Ex)(session, "|n|areaCategory|areaNumber|row|column|..." one-based
        ''' grid positions): moves the transaction's seats in the session to the ones chosen.
        ''' 0 done, 2 invalid seat data, 3 the same seats, 4 a seat is taken.
        ''' </summary>
        Private Function CmdSetSelectedSeats(c As String, t As String, cmd As String, p As String()) As CommandResult
            Dim txn As Txn = OpenTxn(t)
            If txn Is Nothing Then Return NoTxn(c, cmd, t)
            Dim session As SessionInfo = FindSession(ToInt(p(0)))
            If session Is Nothing OrElse Not session.AllocatedSeating Then Return Fail(2, c, cmd, t, "Session has no seat plan")
            Dim m As SeatMap = Map(session)
            Dim mine = txn.ActiveTickets.Where(Function(x) x.SessionId = session.Id AndAlso x.Seat IsNot Nothing).OrderBy(Function(x) x.Sequence).ToList()
            Dim f As String() = p(1).Trim("|"c).Split("|"c)
            Dim n As Integer = If(f.Length > 0, ToInt(f(0), -1), -1)
            If n <= 0 OrElse f.Length < 1 + n * 4 Then Return Fail(2, c, cmd, t, "Seat data not readable")
            If n <> mine.Count Then Return Fail(2, c, cmd, t, String.Format("{0} seats chosen for {1} tickets", n, mine.Count))
            Dim chosen As New List(Of SeatState)
            For i As Integer = 0 To n - 1
                Dim b As Integer = 1 + i * 4
                If ToInt(f(b + 1)) <> Catalogue.AREA_NUMBER Then Return Fail(2, c, cmd, t, "No such area: " & f(b + 1))
                Dim seat As SeatState = m.Find(ToInt(f(b + 2)) - 1, ToInt(f(b + 3)) - 1)
                If seat Is Nothing Then Return Fail(2, c, cmd, t, String.Format("No such seat: row {0} column {1}", f(b + 2), f(b + 3)))
                If chosen.Contains(seat) Then Return Fail(2, c, cmd, t, "Seat chosen twice")
                Dim isMine As Boolean = seat.HeldBy = txn.TransIdTemp OrElse mine.Any(Function(x) x.Seat Is seat)
                If Not isMine AndAlso Not (seat.IsFree AndAlso seat.GroupHeldBy = "") Then
                    Return Fail(4, c, cmd, t, String.Format("Seat {0}{1} is not available", seat.RowName, seat.SeatNumber))
                End If
                chosen.Add(seat)
            Next
            If mine.Select(Function(x) x.Seat).OrderBy(Function(s) s.RowIndex * 1000 + s.ColumnIndex).SequenceEqual(chosen.OrderBy(Function(s) s.RowIndex * 1000 + s.ColumnIndex)) Then
                Return New CommandResult(3, Reply(c, cmd, t, "Seats unchanged"))
            End If
            For Each tk In mine
                If _groupInProgress.ContainsKey(tk) Then Return Fail(2, c, cmd, t, "Group booking seats can't be moved")
                If tk.Seat.HeldBy = txn.TransIdTemp Then tk.Seat.HeldBy = ""
            Next
            For i As Integer = 0 To n - 1
                mine(i).Seat = chosen(i)
                chosen(i).HeldBy = txn.TransIdTemp
            Next
            Return New CommandResult(0, Reply(c, cmd, t, "OK"))
        End Function

        ''' <summary>
        ''' The seat data (see stubs/Vss/SeatLayout.vb for its form) and area summary of a
        ''' session as the transaction sees it (its own seats status 5).
        ''' </summary>
        Private Sub BuildSeatData(session As SessionInfo, viewer As String, includeBroken As Boolean, includeHouse As Boolean,
                                  includeSeatNumbers As Boolean, includePriority As Boolean, ByRef seatData As String, ByRef areaSummary As String)
            Dim m As SeatMap = Map(session)
            Dim f As New List(Of String)
            f.Add("1")
            f.AddRange({Catalogue.AREA_CATEGORY, CStr(Catalogue.AREA_NUMBER), Catalogue.AREA_DESCRIPTION, CStr(m.Screen.Rows), CStr(Catalogue.SEATS_PER_ROW)})
            Dim middleCol As Double = (Catalogue.SEATS_PER_ROW - 1) / 2.0
            For Each row In m.Seats.GroupBy(Function(s) s.RowIndex).OrderBy(Function(g) g.Key)
                f.AddRange({CStr(row.Key + 1), row.First().RowName, CStr(row.Count())})
                For Each s In row.OrderBy(Function(x) x.ColumnIndex)
                    f.Add(CStr(s.GridColumn))
                    If includeSeatNumbers Then f.Add(s.SeatNumber)
                    Dim status As Integer
                    If s.HeldBy <> "" AndAlso s.HeldBy = viewer Then
                        status = 5
                    ElseIf s.Broken Then
                        status = If(includeBroken, 3, 1)
                    ElseIf s.House Then
                        status = If(includeHouse, 4, 1)
                    ElseIf s.SoldTo <> 0 OrElse s.GroupHeldBy <> "" Then
                        status = 1
                    ElseIf s.HeldBy <> "" Then
                        status = 2
                    Else
                        status = 0
                    End If
                    f.Add(CStr(status))
                    If includePriority Then f.Add(CStr(CInt(Math.Abs(s.ColumnIndex - middleCol)) + s.RowIndex))
                Next
            Next
            seatData = String.Join("|", f)
            areaSummary = String.Join("|", {"1", Catalogue.AREA_CATEGORY, CStr(Catalogue.AREA_NUMBER), Catalogue.AREA_DESCRIPTION, CStr(m.Capacity), CStr(m.SeatsAvailable)})
        End Sub

        ''' <summary>
        ''' GetSessionSeatData(session, broken Y, house Y, grey/sofa Y, exclude areas Y, seat
        ''' numbers Y). Reply: the header, then "length|seat data|area summary|" (the seat data
        ''' taken by its length).
        ''' </summary>
        Private Function CmdGetSessionSeatData(c As String, t As String, p As String()) As CommandResult
            Dim session As SessionInfo = FindSession(ToInt(p(0)))
            If session Is Nothing Then Return Fail(18, c, "GetSessionSeatData", t, "Session not found: " & p(0))
            If Not session.AllocatedSeating Then Return Fail(5, c, "GetSessionSeatData", t, "Session has no seat plan")
            Dim seatData As String = "", areaSummary As String = ""
            BuildSeatData(session, t, p(1) = "Y", p(2) = "Y", p(5) = "Y", False, seatData, areaSummary)
            Dim header As String = Reply(c, "GetSessionSeatData", t)
            Return New CommandResult(0, header & seatData.Length & D & seatData & D & areaSummary & D)
        End Function

        ''' <summary>
        ''' GetReservedSeatDataEx(session): the transaction's tickets in the session, 12 fields
        ''' each: ticket id, sequence, package group, parent ticket type, area category, area
        ''' number, ticket type, grid row, grid column, row, seat, area description.
        ''' </summary>
        Private Function CmdGetReservedSeatData(c As String, t As String, p As String()) As CommandResult
            Dim txn As Txn = OpenTxn(t)
            If txn Is Nothing Then Return NoTxn(c, "GetReservedSeatDataEx", t)
            Dim sessionId As Integer = ToInt(p(0))
            Dim data As New List(Of String)
            For Each tk In txn.ActiveTickets.Where(Function(x) x.SessionId = sessionId).OrderBy(Function(x) x.Sequence)
                data.AddRange(SeatFields(tk, tk.Sequence, tk.Sequence))
            Next
            Return New CommandResult(0, ReplyList(c, "GetReservedSeatDataEx", t, data, data.Count \ 12))
        End Function

        Private Shared Function SeatFields(tk As TxnTicket, ticketId As Integer, sequence As Integer) As String()
            Dim s As SeatState = tk.Seat
            Return {CStr(ticketId), CStr(sequence), CStr(tk.PackageGroupNo), tk.ParentTicketTypeCode,
                    If(s Is Nothing, "", Catalogue.AREA_CATEGORY), If(s Is Nothing, "0", CStr(Catalogue.AREA_NUMBER)), tk.TicketTypeCode,
                    If(s Is Nothing, "0", CStr(s.GridRowId)), If(s Is Nothing, "0", CStr(s.GridColumn)),
                    If(s Is Nothing, "", s.RowName), If(s Is Nothing, "", s.SeatNumber), If(s Is Nothing, "", Catalogue.AREA_DESCRIPTION)}
        End Function

        ''' <summary>GetBookingSeatData(session): the seats of the booking that the transaction edits, 12 fields each (as GetReservedSeatDataEx).</summary>
        Private Function CmdGetBookingSeatData(c As String, t As String, p As String()) As CommandResult
            Dim txn As Txn = OpenTxn(t)
            If txn Is Nothing Then Return NoTxn(c, "GetBookingSeatData", t)
            Dim b As Booking = Nothing
            If txn.EditBookingNumber = 0 OrElse Not _bookings.TryGetValue(txn.EditBookingNumber, b) Then Return Fail(10, c, "GetBookingSeatData", t, "The transaction edits no booking")
            Dim sessionId As Integer = ToInt(p(0))
            Dim data As New List(Of String)
            For Each tk In b.Txn.ActiveTickets.Where(Function(x) x.SessionId = sessionId).OrderBy(Function(x) x.Sequence)
                data.AddRange(SeatFields(tk, tk.Sequence, tk.Sequence))
            Next
            Return New CommandResult(0, ReplyList(c, "GetBookingSeatData", t, data, data.Count \ 12))
        End Function

        ''' <summary>GetNumSeatsLeftPerArea(session). Data: (1) session, (2) seats left, (3) seats in all, (4) areas, then area code and seats left per area.</summary>
        Private Function CmdGetNumSeatsLeftPerArea(c As String, t As String, p As String()) As CommandResult
            Dim session As SessionInfo = FindSession(ToInt(p(0)))
            If session Is Nothing Then Return Fail(18, c, "GetNumSeatsLeftPerArea", t, "Session not found: " & p(0))
            Dim m As SeatMap = Map(session)
            Return New CommandResult(0, Reply(c, "GetNumSeatsLeftPerArea", t, CStr(session.Id), CStr(m.SeatsAvailable), CStr(m.Capacity), "1",
                                              Catalogue.AREA_CATEGORY, CStr(m.SeatsAvailable)))
        End Function

        ' ---------------------------------------------------------------- concessions, fees, members

        ''' <summary>
        ''' OrderConcessionsEx(order XML &lt;order&gt;&lt;conc&gt;...&lt;delivery&gt;..., "Y" to replace
        ''' what was ordered): concessions at the cinema's prices (a promotion's discount price
        ''' for its quantity), package children, deliveries. Data: (1) concession total.
        ''' </summary>
        Private Function CmdOrderConcessionsEx(c As String, t As String, p As String()) As CommandResult
            Dim txn As Txn = OpenTxn(t)
            If txn Is Nothing Then Return NoTxn(c, "OrderConcessionsEx", t)
            Dim doc As XElement
            Try
                doc = XElement.Parse(p(0))
            Catch ex As Exception
                Return Fail(5, c, "OrderConcessionsEx", t, "Order XML not readable: " & ex.Message)
            End Try
            Dim planned As New List(Of TxnItem)
            For Each ce In doc.Elements("conc")
                Dim item As ItemInfo = Nothing
                Dim id As String = If(CStr(ce.Element("itemid")), "").Trim()
                If Not _catalogue.Items.TryGetValue(id, item) Then Return Fail(5, c, "OrderConcessionsEx", t, "Item not sold: " & id)
                Dim qty As Integer = ToInt(CStr(ce.Element("qty")))
                If qty <= 0 Then Continue For
                Dim deliveryId As String = If(CStr(ce.Element("deliveryid")), "")
                Dim promo As String = If(CStr(ce.Element("promo")), "")
                Dim discountQty As Integer = Math.Min(qty, ToInt(CStr(ce.Element("discountqty"))))
                Dim discountPrice As Integer = ToInt(CStr(ce.Element("discountprice")), item.PriceCents)
                If promo <> "" AndAlso discountQty > 0 AndAlso discountPrice < item.PriceCents Then
                    planned.Add(New TxnItem With {.ItemId = item.Id, .Description = item.Description, .DescriptionAlt = item.DescriptionAlt, .Quantity = discountQty,
                                                  .PriceEach = discountPrice, .PromoCode = promo, .PointsCost = ToInt(CStr(ce.Element("pointscost"))), .DeliveryId = deliveryId, .TaxCode = item.TaxCode, .Barcode = item.Barcode})
                    qty -= discountQty
                End If
                If qty > 0 Then
                    planned.Add(New TxnItem With {.ItemId = item.Id, .Description = item.Description, .DescriptionAlt = item.DescriptionAlt, .Quantity = qty,
                                                  .PriceEach = item.PriceCents, .DeliveryId = deliveryId, .TaxCode = item.TaxCode, .Barcode = item.Barcode})
                End If
                Dim pack As XElement = ce.Element("package")
                If pack IsNot Nothing Then
                    For Each child In pack.Elements("conc")
                        Dim ci As ItemInfo = Nothing
                        Dim cid As String = If(CStr(child.Element("itemid")), "").Trim()
                        If Not _catalogue.Items.TryGetValue(cid, ci) Then Return Fail(5, c, "OrderConcessionsEx", t, "Package item not sold: " & cid)
                        planned.Add(New TxnItem With {.ItemId = ci.Id, .Description = ci.Description, .DescriptionAlt = ci.DescriptionAlt,
                                                      .Quantity = Math.Max(1, ToInt(CStr(child.Element("qty")), 1)) * ToInt(CStr(ce.Element("qty")), 1),
                                                      .PriceEach = 0, .ParentTicketTypeCode = "", .DeliveryId = If(CStr(child.Element("deliveryid")), deliveryId),
                                                      .TaxCode = ci.TaxCode})
                    Next
                End If
            Next
            Dim deliveries As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each de In doc.Elements("delivery")
                Dim did As String = If(CStr(de.Element("deliveryid")), "")
                Dim method As String = If(CStr(de.Element("deliverymethod")), "")
                If method <> "" AndAlso Not _catalogue.DeliveryFreight.ContainsKey(method) Then Return Fail(5, c, "OrderConcessionsEx", t, "Delivery method unknown: " & method)
                If did <> "" Then deliveries(did) = method
            Next
            If p(1) = "Y" Then txn.Items.RemoveAll(Function(i) Not i.IsBookingFee AndAlso i.ParentTicketTypeCode = "" AndAlso i.Status = "")
            For Each it In planned
                it.Sequence = txn.NewSequence()
                txn.Items.Add(it)
            Next
            For Each kv In deliveries
                txn.Deliveries(kv.Key) = kv.Value
            Next
            Return New CommandResult(0, Reply(c, "OrderConcessionsEx", t, CStr(txn.ConcessionTotal)))
        End Function

        ''' <summary>CancelConcessions: drops the transaction's concessions (not package parts, not fees). Data: "OK".</summary>
        Private Function CmdCancelConcessions(c As String, t As String) As CommandResult
            Dim txn As Txn = OpenTxn(t)
            If txn Is Nothing Then Return NoTxn(c, "CancelConcessions", t)
            txn.Items.RemoveAll(Function(i) Not i.IsBookingFee AndAlso i.ParentTicketTypeCode = "" AndAlso i.Status = "")
            txn.Deliveries.Clear()
            Return New CommandResult(0, Reply(c, "CancelConcessions", t, "OK"))
        End Function

        ''' <summary>
        ''' AddSurcharge(list, event): event 2 "|n|fee|quantity|..." (n fee entries), event 3
        ''' "|n|fee|quantity|ticket type|..." (per ticket type). Replaces the transaction's booking
        ''' fees. Data: (1) booking fee total.
        ''' </summary>
        Friend Function CmdAddSurcharge(c As String, t As String, list As String, surchargeEvent As String) As CommandResult
            Dim txn As Txn = OpenTxn(t)
            If txn Is Nothing Then Return NoTxn(c, "AddSurcharge", t)
            Dim f As String() = If(list, "").Trim("|"c).Split("|"c)
            Dim n As Integer = If(f.Length > 0, ToInt(f(0), -1), -1)
            Dim width As Integer = If(surchargeEvent.Trim() = "3", 3, 2)
            If n < 0 OrElse f.Length < 1 + n * width Then Return Fail(5, c, "AddSurcharge", t, "Surcharge list not readable")
            Dim fees As New List(Of Tuple(Of Integer, Integer, String))
            For i As Integer = 0 To n - 1
                Dim b As Integer = 1 + i * width
                Dim fee As Integer = ToInt(f(b), -1), qty As Integer = ToInt(f(b + 1), -1)
                If fee < 0 OrElse qty < 0 Then Return Fail(5, c, "AddSurcharge", t, "Surcharge list not readable")
                fees.Add(Tuple.Create(fee, qty, If(width = 3, f(b + 2), "")))
            Next
            txn.Items.RemoveAll(Function(i) i.IsBookingFee AndAlso i.Status = "")
            For Each fee In fees
                If fee.Item2 > 0 Then AddBookingFee(txn, fee.Item1, fee.Item2, fee.Item3)
            Next
            Return New CommandResult(0, Reply(c, "AddSurcharge", t, CStr(txn.BookingFeeTotal)))
        End Function

        ''' <summary>SetMemberInfo("|MEMBERNO|..|MEMBERCARDNO|..|MEMBERNAME|..|" or "" for a guest). Data: "OK".</summary>
        Private Function CmdSetMemberInfo(c As String, t As String, p As String()) As CommandResult
            Dim txn As Txn = OpenTxn(t)
            If txn Is Nothing Then Return NoTxn(c, "SetMemberInfo", t)
            Dim o As Dictionary(Of String, String) = PaymentHost.ParsePairs(p(0))
            txn.MemberNo = If(o.ContainsKey("MEMBERNO"), o("MEMBERNO"), "")
            txn.MemberCard = If(o.ContainsKey("MEMBERCARDNO"), o("MEMBERCARDNO"), "")
            txn.MemberName = If(o.ContainsKey("MEMBERNAME"), o("MEMBERNAME"), "")
            Return New CommandResult(0, Reply(c, "SetMemberInfo", t, "OK"))
        End Function

        ''' <summary>
        ''' VoucherValidate(barcode, session, individual Y/N, PIN). Data: (1) the voucher's ticket
        ''' type. 45 when the voucher can't be used, with "|TICKETTYPE=..|ERROR=..|".
        ''' </summary>
        Private Function CmdVoucherValidate(c As String, t As String, p As String()) As CommandResult
            Dim v As VoucherInfo = Nothing
            Dim txn As Txn = OpenTxn(t)
            Dim code As String = If(_catalogue.Vouchers.TryGetValue(p(0).Trim(), v), v.TicketTypeCode, "")
            Dim problem As String = VoucherProblem(p(0).Trim(), If(code = "", "?", code), txn, Nothing)
            If problem <> "" Then
                Return New CommandResult(45, D & Clean(c) & "|VoucherValidate|" & Clean(t) & "|0|" & DateTime.Now.ToString("yyyyMMddHHmmss") &
                                         "|TICKETTYPE=" & Clean(code) & "|ERROR=" & Clean(problem) & "|")
            End If
            Return New CommandResult(0, Reply(c, "VoucherValidate", t, code))
        End Function

        ''' <summary>ValidateVouchersInOrder: 0 when every voucher ticket's voucher may be used; else 45 with (1) message, (2) code, (3) barcode.</summary>
        Private Function CmdValidateVouchersInOrder(c As String, t As String) As CommandResult
            Dim txn As Txn = OpenTxn(t)
            If txn Is Nothing Then Return NoTxn(c, "ValidateVouchersInOrder", t)
            Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each tk In txn.ActiveTickets.Where(Function(x) x.VoucherBarcode <> "")
                Dim problem As String = VoucherProblem(tk.VoucherBarcode, tk.TicketTypeCode, txn, seen)
                If problem <> "" Then Return New CommandResult(45, Reply(c, "ValidateVouchersInOrder", t, problem, "45", tk.VoucherBarcode))
                seen.Add(tk.VoucherBarcode)
            Next
            Return New CommandResult(0, Reply(c, "ValidateVouchersInOrder", t, "OK"))
        End Function

        ''' <summary>
        ''' ValidateMemberTickets(session, &lt;MemberTickets&gt; XML, "Y"): each member ticket needs a
        ''' ticket type sold for the session and a member card. 5 with data (3) the reason.
        ''' </summary>
        Private Function CmdValidateMemberTickets(c As String, t As String, p As String()) As CommandResult
            Dim session As SessionInfo = FindSession(ToInt(p(0)))
            If session Is Nothing Then Return Fail(18, c, "ValidateMemberTickets", t, "Session not found: " & p(0))
            Dim doc As XElement
            Try
                doc = XElement.Parse(p(1))
            Catch ex As Exception
                Return New CommandResult(5, Reply(c, "ValidateMemberTickets", t, "5", "", "Member ticket XML not readable"))
            End Try
            For Each mt In doc.Elements("MemberTicket")
                Dim code As String = If(CStr(mt.Element("TicketCode")), "")
                Dim price As Integer
                If Not _catalogue.FindPrice(session, code, price) Then
                    Return New CommandResult(5, Reply(c, "ValidateMemberTickets", t, "5", code, "Ticket type not sold for this session: " & code))
                End If
                Dim provider As String = If(CStr(mt.Element("ProviderName")), "")
                Dim card As String = If(CStr(mt.Element("ProviderMemberCard")), "")
                If provider <> "" AndAlso card.Trim() = "" Then
                    Return New CommandResult(5, Reply(c, "ValidateMemberTickets", t, "5", code, "A member card is required for " & provider))
                End If
            Next
            Return New CommandResult(0, Reply(c, "ValidateMemberTickets", t, "0", "", "OK"))
        End Function

        ' ---------------------------------------------------------------- payment

        ''' <summary>
        ''' GetTransactionRefEx(unpaid "Y"/"UC"/"N", vouchers "Y"): gives the booking its numbers.
        ''' Data: (1) booking reference, (2) booking number, (3) transaction number, (4) booking id.
        ''' </summary>
        Private Function CmdGetTransactionRef(c As String, t As String, p As String()) As CommandResult
            Dim txn As Txn = OpenTxn(t)
            If txn Is Nothing Then Return NoTxn(c, "GetTransactionRefEx", t)
            If Not txn.ActiveTickets.Any() AndAlso Not txn.ActiveItems.Any(Function(i) Not i.IsBookingFee) Then Return Fail(5, c, "GetTransactionRefEx", t, "Nothing ordered")
            Dim mode As String = p(0).Trim().ToUpperInvariant()
            txn.BookingMode = If(mode = "Y" OrElse mode = "UC", mode, "N")
            AssignNumbers(txn)
            Return New CommandResult(0, Reply(c, "GetTransactionRefEx", t, txn.BookingRef, CStr(txn.BookingNumber), CStr(txn.TransNumber), txn.BookingId))
        End Function

        ''' <summary>PaymentStarting(value in cents): records the payment about to be taken. Data: (1) amount due.</summary>
        Private Function CmdPaymentStarting(c As String, t As String, p As String()) As CommandResult
            Dim txn As Txn = OpenTxn(t)
            If txn Is Nothing Then Return NoTxn(c, "PaymentStarting", t)
            Dim value As Integer = ToInt(p(0), -1)
            If value < 0 Then Return Fail(5, c, "PaymentStarting", t, "Payment value not readable: " & p(0))
            txn.PaymentStartingValue = value
            Return New CommandResult(0, Reply(c, "PaymentStarting", t, CStr(AmountDue(txn))))
        End Function

        Friend Function OrderTotal(txn As Txn, includeFreight As Boolean) As Integer
            Return txn.TicketTotal + txn.ConcessionTotal + txn.BookingFeeTotal + If(includeFreight, Freight(txn), 0)
        End Function

        Friend Function Freight(txn As Txn) As Integer
            Dim total As Integer = 0
            For Each method In txn.Deliveries.Values.Distinct(StringComparer.OrdinalIgnoreCase)
                Dim cents As Integer
                If _catalogue.DeliveryFreight.TryGetValue(method, cents) Then total += cents
            Next
            Return total
        End Function

        Friend Function AmountDue(txn As Txn) As Integer
            Return Math.Max(0, OrderTotal(txn, True) - txn.PaidTotal)
        End Function

        ''' <summary>
        ''' PaymentRequest(request type PURCHASE/REFUND/VOID_PURCHASE/CARD_BALANCE/LOGPAYMENTHISTORY,
        ''' source, "|KEY|value|..."): hands the request to the payment host. Reply: the header,
        ''' an empty element, then the host's KEY|value| pairs (RESPONSE_CODE "00" approved); on a
        ''' request that can't be carried out, code 5 with ERROR_CODE/ERROR_DESCRIPTION.
        ''' </summary>
        Private Function CmdPaymentRequest(c As String, t As String, p As String()) As CommandResult
            Dim hostReply As String = ""
            Dim code As Integer = _host.Handle(p(0), p(1), p(2), t, hostReply)
            Dim txn As Txn = OpenTxn(t)
            If txn IsNot Nothing Then txn.PaymentLog.Add(p(0) & " " & hostReply)
            Dim header As String = Reply(c, "PaymentRequest", t)
            Return New CommandResult(code, header & hostReply)
        End Function

        ''' <summary>PaymentVoidEx(value, "|CARDNUMBER|..|CARDTYPE|..|CARDNAME|..|PAYMENTCATEGORY|..|"): records a voided payment. Data: "OK".</summary>
        Private Function CmdPaymentVoidEx(c As String, t As String, p As String()) As CommandResult
            Dim txn As Txn = OpenTxn(t)
            If txn Is Nothing Then Return NoTxn(c, "PaymentVoidEx", t)
            Dim value As Integer = ToInt(p(0), -1)
            If value < 0 Then Return Fail(5, c, "PaymentVoidEx", t, "Value not readable")
            Dim o As Dictionary(Of String, String) = PaymentHost.ParsePairs(p(1))
            Dim g = Function(k As String) If(o.ContainsKey(k), o(k), "")
            txn.Payments.Add(New TxnPayment With {.Sequence = txn.NewSequence(), .TypeCode = g("PAYMENTCATEGORY"), .Description = "Void",
                                                  .CardNumber = g("CARDNUMBER"), .CardType = g("CARDTYPE"), .CardName = g("CARDNAME"),
                                                  .AmountCents = -value, .Workstation = txn.Workstation})
            txn.PaymentConfirmed = txn.PaidTotal >= OrderTotal(txn, True) AndAlso txn.PaidTotal > 0
            Return New CommandResult(0, Reply(c, "PaymentVoidEx", t, "OK"))
        End Function

        ' ---------------------------------------------------------------- loyalty

        Private Sub FindLoyaltyDesk()
            Try
                Dim type As Type = GetType(SalesServerCore).Assembly.GetTypes().FirstOrDefault(Function(x) x.Name = "LoyaltyDesk")
                If type Is Nothing Then
                    _log("Loyalty desk: not built in (LoyaltyRequest answers 1)")
                    Return
                End If
                _loyaltyDesk = Activator.CreateInstance(type)
                _loyaltyHandle = type.GetMethod("Handle", New Type() {GetType(String), GetType(String).MakeByRefType()})
                _log("Loyalty desk: " & type.FullName)
            Catch ex As Exception
                _log("Loyalty desk not started: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' LoyaltyRequest(request type, -, -, request params, request data items): handed to the
        ''' loyalty desk (stubs/SalesServer/Loyalty). Data: (1) the desk's code, (2) the desk's answer.
        ''' </summary>
        Private Function CmdLoyaltyRequest(c As String, t As String, p As String()) As CommandResult
            If _loyaltyDesk Is Nothing OrElse _loyaltyHandle Is Nothing Then Return Fail(1, c, "LoyaltyRequest", t, "No loyalty desk")
            Dim request As String = LoyaltyRequestText(p)
            Dim args As Object() = {request, ""}
            Dim code As Integer = CInt(_loyaltyHandle.Invoke(_loyaltyDesk, args))
            Dim answer As String = If(CStr(args(1)), "")
            Dim header As String = Reply(c, "LoyaltyRequest", t)
            ' Data: (1) the desk's code, (2) its answer (which holds no "|").
            Return New CommandResult(code, header & CStr(code) & D & Clean(answer) & D)
        End Function

        ''' <summary>The text handed to the loyalty desk: the request parameters (param 4) when set, else the request type.</summary>
        Private Shared Function LoyaltyRequestText(p As String()) As String
            If p(3) <> "" Then Return p(3)
            If p(4) <> "" Then Return p(4)
            Return p(0)
        End Function

    End Class

End Namespace
