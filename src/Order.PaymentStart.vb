' Runs the two ends of an order's payment against the cinema sales server. PaymentStart checks
' that ticket, concession, fee and payment totals agree, then obtains a booking reference and
' transaction number, marks payment as starting, picks which payment carries the booking
' reference, and persists the order. ActionCalrevelPaymentCompletionPhase runs only when a booking
' reference and transaction number are present; it records sale history, applies loyalty member
' data, logs and confirms the payment, and hands off to PaymentFinish. Both create their own
' sales-server proxy and dispose it and the shared moData connection on every exit.
' ForceLocalPayments caches a cinema setting in m_strForceLocalPayments.
Imports Calrevel.Connect.WebClient.Loggers
Imports Calrevel.Connect.WebClient.Services
Imports Calrevel.Connect.WebClient.Services.Requests

Partial Public Class Order
    Implements IDisposable

    ''' <summary>
    ''' Returns 0 on success, or whatever PaymentFinish returns. Failures return negative codes: -1
    ''' no cinema, -2 no database, -3 no payment start, -15 sale history or membership failure. A
    ''' non-zero member id from the loyalty step, or a code from the confirmation step, ends the
    ''' method early. Outcome holds the message on each failure path. HistoryID is written only when
    ''' PaymentFinish returns 0. The print flags are passed on to PaymentFinish.
    ''' </summary>
    Public Function ActionCalrevelPaymentCompletionPhase( _
                                        ByVal request As ActionCalrevelPaymentCompletionPhaseRequest, _
                                        ByRef PrintCCReceiptOk As Boolean, _
                                        ByRef PrintReceiptOk As Boolean, _
                                        ByRef PrintVoucherOk As Boolean, _
                                        ByRef HistoryID As String, _
                                        ByRef Outcome As String) As Integer


        'Implementation of ActionCalrevelPayment for client side integration
        'Includes payment and bookign history updates

        Dim oSalesSrvrProxy As ISalesSrvrProxy
        ' A fresh PaymentData built from request.PayData and marked AlreadyPaid. It becomes the
        ' only element of aPayData, so everything downstream sees exactly one payment.
        Dim local_Paydata As New PaymentData

        ' Filled by PersistSale and passed to PaymentFinish. When PersistSale is skipped for
        ' unpaid bookings, it stays 0.
        Dim nPHistoryID As Integer = 0

        Dim sScratchA As String = ""
        Dim aPayData() As PaymentData
        Dim aDeleteQueries(,) As String

        Dim bHasVouchers As Boolean = False
        Dim sDummyOutcome As String = ""
        Dim tempPaidMemberID As Integer


        ' Created before the Try so the Finally can dispose it on every return. Init is still
        ' needed before any call that uses the proxy.
        oSalesSrvrProxy = SalesSrvrProxy.CreateProxy(Me.msConfigUtilAppName, Me.msConnectionString, Me.msUserID, Me._enableSalesServerDecompression)


        Try
            ' A prior payment start is expected to have set both values. Without them the method
            ' goes to the Else branch and returns -3.
            If Me.BookingRef <> "" AndAlso Me.CalrevelTransNumber <> 0 Then
                ' Its Boolean result is not checked here, unlike in PaymentStart, where False
                ' returns -12.
                SetPaymentStatus(True, True, False, False, False, 0, "")

                ' Unlike PaymentStart, a failed Init has no offline fallback here. It returns -1
                ' at once.
                If oSalesSrvrProxy.Init(msCinemaID, msClientID, IsOfflineTransaction, IsOfflineUpload, False, msClientClass) = False Then
                    Outcome = "Could Not Connect To Cinema"
                    Return -1
                End If

                If Not Me.EstablishDataConnection() Then
                    Outcome = "Could Not Connect to DB"
                    Return -2
                End If

                ' Assign local variable
                local_Paydata.AlreadyPaid = True

                local_Paydata.PaymentValueinCents = request.PayData.PaymentValueinCents
                local_Paydata.PaymentWSCode = request.PayData.PaymentWSCode
                local_Paydata.PaymentTenderCategory = request.PayData.PaymentTenderCategory
                local_Paydata.CardNumber = request.PayData.CardNumber

                local_Paydata.CardType = request.PayData.CardType

                local_Paydata.CardExpiryMonth = request.PayData.CardExpiryMonth
                local_Paydata.CardExpiryYear = request.PayData.CardExpiryYear
                local_Paydata.CardValidFromMonth = request.PayData.CardValidFromMonth
                local_Paydata.CardValidFromYear = request.PayData.CardValidFromYear
                local_Paydata.CardIssueNumber = request.PayData.CardIssueNumber

                local_Paydata.CustomerTaxName = request.PayData.CustomerTaxName
                local_Paydata.CustomerTaxNumber = request.PayData.CustomerTaxNumber

                local_Paydata.BankTransactionNumber = request.PayData.BankTransactionNumber
                ' Both arguments are evaluated before Nz is called. So the RETURN_PAYTRANSREF
                ' lookup in PaymentExtraParams runs even when BankReference is already set.
                local_Paydata.BankReference = CStr(Utility.Nz(request.PayData.BankReference, Utility.Nz(request.PayData.PaymentExtraParams.Item("RETURN_PAYTRANSREF"), "")))
                local_Paydata.UseAsBookingRef = True

                ' Each extra parameter is added one at a time into the new object's own
                ' PaymentExtraParams. The loyalty lookups further down read these copied entries,
                ' not the request's.
                For Each key In request.PayData.PaymentExtraParams.Keys
                    local_Paydata.PaymentExtraParams.Add(key, request.PayData.PaymentExtraParams.Item(key))
                Next

                ' The completion phase always works on a single payment. aPayData wraps
                ' local_Paydata so it can be passed to APIs that take a collection.
                ReDim aPayData(0)
                aPayData(0) = local_Paydata

                ' Sale history is written only for paid bookings. If it fails, the message records
                ' that the customer was already charged. The post-charge error is logged, except
                ' for offline uploads. The local order is then deleted through spDeleteOrder for
                ' this user, and -15 is returned.
                If Not request.UnpaidBooking AndAlso Not PersistSale(sDummyOutcome, nPHistoryID, request.PayData.CardNumber, "Y") Then

                    Outcome = "Error Persisting Sales History, Customer Charged"
                    Utility.ErrorMgr(0, Outcome & ": Local Order will be cancelled", "Order.ActionCalrevelPaymentCompletionPhase", Me.msConfigUtilAppName)
                    If Not IsOfflineUpload Then
                        LogPostChargeError("PersistSale", GetPaymentLogDataForTransaction(request.BookingName, request.UnpaidBooking, aPayData))
                    End If
                    ' A 2-by-1 parameter table: row 0 holds the parameter name and row 1 its
                    ' value. ForceLocalPayments uses the same layout.
                    ReDim aDeleteQueries(1, 0)
                    aDeleteQueries(0, 0) = "@UserId"
                    aDeleteQueries(1, 0) = Me.UserId
                    Me.moData.ExecuteCmd("spDeleteOrder", aDeleteQueries, sDummyOutcome)
                    Return -15
                End If

                ' Stored print data is cleared only when print data was requested. A failure
                ' reports as a database connection problem.
                If request.GetPrintData AndAlso Not Me.DeleteOrderPrint() Then
                    Outcome = "Could Not Connect to DB"
                    Return -2
                End If

                ' Set member info from payment fragment
                If oSalesSrvrProxy.CinemaAllowsLoyalty AndAlso Not IsOfflineTransaction AndAlso Not IsOfflineUpload Then

                    If request.SetMemberOnPayment Then

                        ' The member card, id and name come from the extra parameters copied from
                        ' the request. Any non-zero result is returned as this method's result,
                        ' skipping confirmation and finish.
                        tempPaidMemberID = SetMemberInfoOnPayment(oSalesSrvrProxy, CStr(aPayData(0).PaymentExtraParams("LOYALTY_MEMBERCARD")), CStr(aPayData(0).PaymentExtraParams("LOYALTY_MEMBERID")), CStr(aPayData(0).PaymentExtraParams("LOYALTY_MEMBERNAME")))

                        If tempPaidMemberID <> 0 Then
                            Return tempPaidMemberID
                        End If
                    Else

                        ' Set if any ticket in any session has a loyalty balance type. Both loops
                        ' stop at the first match, and the flag is then passed to SetMemberInfo.
                        Dim tickets_have_balance_types As Boolean = False

                        For Each s As Session In Sessions
                            For Each t As Ticket In s.Tickets
                                If t.LoyaltyBalanceTypeId <> "" Then
                                    tickets_have_balance_types = True
                                    Exit For
                                End If
                            Next
                            If tickets_have_balance_types Then Exit For
                        Next

                        ' When the booking mode has changed, SetMemberInfo is not called.
                        ' tempPaidMemberID then stays 0 and processing continues.
                        If Not (request.IsBookingModeChanged) Then
                            tempPaidMemberID = SetMemberInfo(oSalesSrvrProxy, tickets_have_balance_types)
                        End If

                        If tempPaidMemberID <> 0 Then
                            Return tempPaidMemberID
                        End If
                    End If

                End If

                ' Logs and confirms the payment at the cinema. Any non-zero code stops processing
                ' before membership activation and PaymentFinish.
                Dim emoteFailureCode = LogAndConfirmPaymentAtCinema(oSalesSrvrProxy, local_Paydata, request, aPayData, Outcome)

                If emoteFailureCode <> 0 Then
                    Return emoteFailureCode
                End If

                ' If activation succeeds and member data is present, member info is set and the
                ' order is flagged as a membership purchase. If it succeeds without member data,
                ' an error is only logged and processing continues. If it fails, -15 is returned
                ' with the activation's Outcome.
                If OrderRequiresLoyaltyMembershipActivation() Then

                    If ProcessPaidMembershipActivation(request.LoyaltyViaSalesServer, request.LoyaltyLocalSettings, request.BrowserSession, Outcome) Then
                        If LoyaltyMemberData IsNot Nothing Then
                            SetMemberInfo(True)
                            mbIsLoyaltyMembershipPurchase = True
                        Else
                            Utility.ErrorMgr(-1, "Failed to parse loyalty member data for paid membership activation", "ActionCalrevelPaymentCompletionPhase")
                        End If
                    Else
                        Utility.ErrorMgr(-1, Outcome, "ActionCalrevelPaymentCompletionPhase")
                        Return -15
                    End If

                End If

                ' Obtain Voucher Print Stream Data
                Dim nPaymentFinishResult As Integer = Me.PaymentFinish( _
                    request.BookingName, request.UnpaidBooking, aPayData, request.GetPrintData, request.PrintTemplate, _
                    PrintReceiptOk, PrintVoucherOk, sScratchA, nPHistoryID, request.PrintTickets, _
                    request.GenerateConcessionVoucherPrintStream, request.PrintReceipt, Outcome, "", "")

                ' The PaymentFinish result is returned either way. HistoryID becomes the sale
                ' history id only on a 0 result, so callers should not read it after a failure.
                If nPaymentFinishResult = 0 Then
                    HistoryID = nPHistoryID.ToString()
                End If
                Return nPaymentFinishResult
            Else
                ' Payment start has not been called 
                Outcome = "Payment Started has not been called or there was a problem loading the order."
                ' Reached when BookingRef is empty or CalrevelTransNumber is 0.
                Return -3
            End If
        Finally

            ' Runs on every exit, including the early returns above. Clearing the shared field
            ' means the next operation must open its own connection.
            If moData IsNot Nothing Then
                moData.Dispose()
                moData = Nothing
            End If

            ' The proxy belongs to this call alone, so it is released here on every exit path.
            If oSalesSrvrProxy IsNot Nothing Then
                oSalesSrvrProxy.Dispose()
                oSalesSrvrProxy = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Logs an external payment request and sends payment confirmation to the cinema.
    ''' </summary>
    ''' <param name="oSalesSrvr">
    ''' A representation of the connection to the Calrevel CAL
    ''' </param>
    ''' <param name="PayData">
    ''' Details of the payment to confirm
    ''' </param>
    ''' <param name="request">
    ''' Details of the payment completion request
    ''' </param>
    ''' <param name="PayDataCollection">
    ''' The complete collection of payment data, used in a split payment
    ''' </param>
    ''' <param name="Outcome">
    ''' If the payment fails, will be populated with a description of the failure
    ''' </param>
    ''' <returns>An application status code</returns>
    Private Function LogAndConfirmPaymentAtCinema(ByVal oSalesSrvr As ISalesSrvrProxy, ByVal PayData As PaymentData, ByVal request As ActionCalrevelPaymentCompletionPhaseRequest, ByVal PayDataCollection() As PaymentData, ByRef Outcome As String) As Integer

        ' Filled by GetSalesServerBookingType from the payment collection and unpaid flag. Passed
        ' to ConfirmPayment.
        Dim mBookingType As visVSSProxy.DataTypes.BookingType

        Dim emoteFailureCode As Integer
        Dim logPaymentResponse As LogWebPaymentResponse
        Dim paymentConfirmationResult As visVSSProxy.ExtendedVSSResponse
        Dim vssClient As visVSSProxy.IVSSClient

        ' If the client cannot be created, that call supplies both Outcome and the code returned
        ' here. No logging or confirmation is attempted.
        If Not TryCreateVssClient(request.UnpaidBooking, request.BookingName, PayDataCollection, Outcome, vssClient, emoteFailureCode) Then
            Return emoteFailureCode
        End If

        ' The payment log request and the confirmation are both issued between BeginBatch and
        ' SendBatch. Their response objects are examined only after SendBatch returns.
        vssClient.BeginBatch()

        ' The web payment is logged only for offline or external payments not yet confirmed. In
        ' every other case logPaymentResponse stays Nothing and is still passed to
        ' HandleLogWebPaymentResponse.
        If request.PayData.OfflinePayment OrElse request.ExternalPayment Then
            If Not PaymentConfirmed Then
                logPaymentResponse = WebPaymentHistoryService.LogWebPaymentRequest(msTransIdTemp, vssClient, PayData.PaymentValueinCents, CStr(CalrevelTransNumber), PayData.BankTransactionNumber, PayData.BankReference, "External Payment", PayData.CardNumber, ClientID, CStr(0), PayData.CardType, PayData.PaymentExtraParams, PayData.RemotePayment)
            End If

        End If

        ' Computed even when confirmation is skipped. It may write to Outcome.
        mBookingType = GetSalesServerBookingType(PayDataCollection, request.UnpaidBooking, Outcome)

        ' Offline transactions and already-confirmed payments skip confirmation.
        ' paymentConfirmationResult then stays Nothing when handed to HandlePaymentOkResponse.
        If Not IsOfflineTransaction AndAlso Not PaymentConfirmed Then

            ' The diagnostic scope is tagged with the user session and temporary transaction ids.
            ' It covers only the ConfirmPayment call and closes when the Using block ends.
            Using logger = New DiagnosticLogger("PaymentOkEx").WithKeyValue("UserSessionId", UserId).WithKeyValue("TransIdTemp", TransIdTemp)

                paymentConfirmationResult = Vss.PaymentConfirmation.ConfirmPayment(msTransIdTemp, mBookingType, request.BookingName, 0, PayData, oSalesSrvr.CinemaAllowsVoucherRedemption, "", "", "", "", request.PayData.PaymentExtraParams, request.PayData.CardHash, request.UserLanguageTag, vssClient, msCustPhone, CustomerEmail, PickupComments, CustomerPickupName)
            End Using
        End If

        vssClient.SendBatch()

        HandleLogWebPaymentResponse(logPaymentResponse)

        ' The final status code comes from interpreting the confirmation response. A non-zero
        ' value stops the caller before PaymentFinish.
        Return HandlePaymentOkResponse(PayDataCollection, request.UnpaidBooking, Outcome, request.BookingName, paymentConfirmationResult)

    End Function

    ''' <summary>
    ''' Returns 0 on success. It returns -8 when the cinema id, client id or transaction identity is
    ''' missing, and -1, -2, -3, -5 or -12 on connection, parse, persist or status failures. A
    ''' non-zero loyalty member id, or a sales-server code, is also returned as the result. Argument
    ''' and order-consistency checks before the Try throw to the caller; exceptions inside the Try
    ''' become -3 with the exception message in Outcome.
    ''' </summary>
    Private Function PaymentStart(ByVal UnpaidBooking As Boolean, ByRef PayDataCollection() As PaymentData, ByVal SetMemberOnPayment As Boolean, ByVal GetPrintData As Boolean, ByRef Outcome As String) As Integer

        'Enhanced to return effective member id if Calrevel Loyalty enabled - else zero

        ' Camera enabled changes

        If PayDataCollection Is Nothing Then
            ' Checked before anything else, because later steps index PayDataCollection(0)
            ' directly.
            Throw New ArgumentNullException("PayDataCollection")
        End If

        If PayDataCollection.Length = 0 Then
            Throw New ArgumentOutOfRangeException("PayDataCollection", "Payment data is required")
        End If

        Dim Params As Utility.VSSParameters
        Dim sVSSResponse As String
        Dim coParamList As Collection
        Dim excpt As Exception
        Dim nRet As Integer
        Dim nMemberIDout As Integer
        Dim sForceUnpaidBooking As String
        Dim bHonourForceUnpaid As Boolean
        Dim bSplitPaid As Boolean
        Dim moConcession As Concession
        Dim oSalesSrvrProxy As ISalesSrvrProxy

        Params = Nothing
        nRet = 0

        Dim ssn As Session
        Dim tkt As Ticket

        ' Total value of tickets sold
        ' Total value of concessions sold
        Dim nActualConcessionValueinCents As Integer
        Dim nActualTicketValueinCents As Integer

        Dim lPayValue As Long
        Dim bBookingHasLoyaltyTickets As Boolean

        sVSSResponse = ""
        coParamList = Nothing
        nMemberIDout = 0
        bBookingHasLoyaltyTickets = False
        sForceUnpaidBooking = ""
        bSplitPaid = False

        'oate-963
        If PayDataCollection(0) Is Nothing Then PayDataCollection(0) = New PaymentData()

        ' These identity checks run before any order validation, so a missing id returns -8
        ' without throwing.
        If Me.msCinemaID = "" Then
            Return -8
        End If

        If Me.msClientID = "" Then
            Return -8
        End If

        ' Either a temporary transaction id or a positive offline transaction number is enough.
        ' The request fails only when both are missing.
        If Me.msTransIdTemp = "" And Me.mnOfflineTransNo <= 0 Then
            Return -8
        End If

        If Me.mbExistingBooking Then
            excpt = New Exception("CALREVEL: Cannot Order Tickets using an Existing Booking")
            Throw excpt
        End If

        ' Every session must have had its seats requested, and allocated-seating sessions must
        ' have seats chosen. Ticket values are summed in the same pass.
        For Each ssnVar In Me.Sessions
            ssn = CType(ssnVar, Session)
            If Not ssn.SeatsOrdered Then
                excpt = New Exception("CALREVEL: At Least One Session in the Order has not been requested from the Cinema")
                Throw excpt
            End If

            If ssn.AllocatedSeating And Not ssn.SeatsSelected Then
                excpt = New Exception("CALREVEL: At Least One Allocated Seating Session in the Order has not had Seats Allocated")
                Throw excpt
            End If

            For Each tktvar In ssn.Tickets
                tkt = DirectCast(tktvar, Ticket)
                ' For a package, the package's own ApplyDiscount flag decides the price used for
                ' every ticket inside it. Example: two package tickets priced 1000 with a discount
                ' price of 800 add 1600 when the package is discounted, and 2000 otherwise.
                If tkt.IsTicketPackage Then

                    For Each tckItemTKT As Ticket In tkt.PackageTickets
                        'CRQ25749 - Package IsTicket is set to true; hence apply discount check should be done at  Package level rather than individual ticket.
                        If tkt.ApplyDiscount Then
                            nActualTicketValueinCents += tckItemTKT.DiscountPrice
                        Else
                            nActualTicketValueinCents += tckItemTKT.TicketPriceinCents
                        End If

                    Next

                    ' Package concessions are multiplied by their ordered quantity, while each
                    ' ticket counts once. Example: discount price 300 times quantity 2 adds 600.
                    For Each tckItemCONC As Concession In tkt.PackageConcessions
                        If tkt.ApplyDiscount Then
                            nActualConcessionValueinCents += tckItemCONC.DiscountPrice * tckItemCONC.OrderI_intQty
                        Else
                            nActualConcessionValueinCents += tckItemCONC.OrderI_intPriceInCents * tckItemCONC.OrderI_intQty
                        End If
                    Next
                Else
                    If tkt.ApplyDiscount Then
                        nActualTicketValueinCents += tkt.DiscountPrice
                    Else
                        nActualTicketValueinCents += tkt.TicketPriceinCents
                    End If
                End If

                ' Records whether any ticket uses a loyalty balance type. This is passed to
                ' SetMemberInfo later.
                If tkt.LoyaltyBalanceTypeId <> "" Then
                    bBookingHasLoyaltyTickets = True
                End If
            Next
        Next

        ' Stand-alone concessions must all have been requested from the cinema. Discounted ones
        ' multiply by DiscountQty and the rest by OrderI_intQty. Example: price 500 times quantity
        ' 3 adds 1500.
        If Not moConcessions Is Nothing Then

            If Not Me.moConcessions.ItemsOrdered Then
                excpt = New Exception("CALREVEL: At Least One Concession in the Order has not been requested from the Cinema")
                Throw excpt
            End If

            For Each moConcession In Me.moConcessions
                If moConcession.ApplyDiscount Then
                    nActualConcessionValueinCents += moConcession.DiscountPrice * moConcession.DiscountQty
                Else
                    nActualConcessionValueinCents += moConcession.OrderI_intPriceInCents * moConcession.OrderI_intQty
                End If

            Next
        End If

        ' Recomputed totals must equal the stored ticket and concession values exactly, or the
        ' method throws before any server call.
        If nActualTicketValueinCents <> TicketValueinCents Then
            excpt = New Exception(String.Format("CALREVEL: Ticket Value Error. Cinema Ticket Value: {0}, Connect Ticket Value: {1}.", nActualTicketValueinCents, TicketValueinCents))
            Throw excpt
        End If

        If nActualConcessionValueinCents <> ConcessionValueinCents Then
            excpt = New Exception("CALREVEL: Concession Value Error")
            Throw excpt
        End If

        ' Example: tickets 2000, concessions 1500, booking fee 150 and freight 0 must equal an
        ' order value of 3650.
        If (TicketValueinCents + ConcessionValueinCents + Me.BFeeValueinCents + Me.FreightValueinCents) <> OrderValueinCents Then
            excpt = New Exception("CALREVEL: Order Value Error")
            Throw excpt
        End If

        'e.g. Calrevel-27463
        If Me.BookingMode = Order.BookingType.ZeroValueBooking AndAlso Me.OrderValueinCents <> 0 Then
            ' A zero-value booking must have an order value of exactly 0.
            Throw New Exceptions.IncorrectBookingModeException("Zero value bookings can not have a non-zero order value.")
        End If

        Dim i As Integer
        ' Null entries are skipped. An entry with value 0 and BillFullOutstandingAmount set makes
        ' the total the whole order value and stops the loop, discarding amounts already added.
        ' Example: payments [1000, 0 with full-outstanding set] give 3650, not 1000.
        If PayDataCollection(0) IsNot Nothing Then

            For Each pdCol As PaymentData In PayDataCollection

                If pdCol IsNot Nothing Then

                    If pdCol.PaymentValueinCents = 0 And pdCol.BillFullOutstandingAmount Then
                        lPayValue = OrderValueinCents
                        Exit For
                    Else
                        lPayValue += pdCol.PaymentValueinCents
                    End If
                End If
            Next

        End If

        ' The payments must cover the order value exactly; both overpayment and underpayment
        ' throw.
        If lPayValue <> OrderValueinCents Then
            excpt = New Exception("CALREVEL: Payment Value Error")
            Throw excpt
        End If
        'At this point, we know there is no error regarding the order.
        oSalesSrvrProxy = SalesSrvrProxy.CreateProxy(Me.msConfigUtilAppName, Me.msConnectionString, Me.msUserID, Me._enableSalesServerDecompression)

        ' From here on, any exception is caught, returned as -3 with its message in Outcome, and
        ' the proxy and connection are disposed.
        Try

            If Not Me.EstablishDataConnection() Then
                Outcome = "Could Not Connect to DB"
                Return -2
            End If

            If GetPrintData Then
                If Not Me.DeleteOrderPrint() Then
                    Outcome = "Could Not Connect to DB"
                    Return -2
                End If
            End If

            ' If Init fails but the proxy can process offline and an offline transaction number is
            ' obtained, processing continues. Otherwise -1 is returned.
            If Not Me.IsOfflineTransaction Then
                If oSalesSrvrProxy.Init(msCinemaID, msClientID, Me.IsOfflineTransaction, Me.IsOfflineUpload, False, msClientClass) = False Then
                    If oSalesSrvrProxy.ProcessOffline AndAlso SetOfflineTransNo() Then
                        'mnOfflineTransNo is set at this point
                        'mnOfflineTransNo=0 if the call to SetOfflineTransNo() fails
                    Else
                        Outcome = "Could Not Connect To Cinema"
                        Return -1
                    End If
                End If
            End If

            'If called from web site (and not from PPVTM off-line replication method) then
            '   see if supplied card number is recognised as loyalty member card and do a start member job accordingly...

            If oSalesSrvrProxy.CinemaAllowsLoyalty And Not Me.IsOfflineTransaction And Not Me.IsOfflineUpload Then

                ' The member card, id and name are read from the first payment's extra parameters.
                ' Any non-zero member id is returned at once, before a transaction reference is
                ' requested.
                If SetMemberOnPayment Then

                    nMemberIDout = SetMemberInfoOnPayment(oSalesSrvrProxy, CStr(PayDataCollection(0).PaymentExtraParams("LOYALTY_MEMBERCARD")), _
                                                          CStr(PayDataCollection(0).PaymentExtraParams("LOYALTY_MEMBERID")), CStr(PayDataCollection(0).PaymentExtraParams("LOYALTY_MEMBERNAME")))

                    If nMemberIDout = 0 Then
                    Else
                        Return nMemberIDout
                    End If
                Else

                    nMemberIDout = SetMemberInfo(oSalesSrvrProxy, bBookingHasLoyaltyTickets)
                    If nMemberIDout <> 0 Then
                        Return nMemberIDout
                    End If
                End If

            End If

            ' The force-unpaid flag is honoured only for a single payment. With split payments,
            ' bHonourForceUnpaid stays False and CheckForceUnpaidSetting is not called.
            If PayDataCollection.Length = 1 Then
                bHonourForceUnpaid = PayDataCollection(0).HonourForceUnpaidFlag
            End If

            If bHonourForceUnpaid Then
                sForceUnpaidBooking = CheckForceUnpaidSetting(UnpaidBooking, Outcome)
            End If


            Utility.InitVSSParams(Params)

            ' A result of 0 or 1 counts as success. For 45, the reply is parsed and, if it has at
            ' least three items, Outcome becomes message, error code and barcode (Collection items
            ' are 1-based). Any other non-zero value is returned.
            If oSalesSrvrProxy.CinemaAllowsVoucherRedemption AndAlso HasVouchers() Then

                nRet = oSalesSrvrProxy.ExecVSSCmd(Me.msTransIdTemp, "ValidateVouchersInOrder", Params, sVSSResponse, Outcome)

                Select Case nRet
                    Case 0

                    Case 1
                        nRet = 0

                    Case 45

                        oSalesSrvrProxy.ParseVSSReturn(sVSSResponse, coParamList, Outcome)

                        If coParamList.Count >= 3 Then
                            Outcome = coParamList.Item(1) & ". Voucher Error Code - " & coParamList.Item(2) & ", Voucher Barcode = " & coParamList.Item(3)
                        End If

                End Select

                If nRet <> 0 Then
                    Return nRet
                End If

            End If


            ' Params are reset after voucher validation so that none of its values reach
            ' GetTransactionRefEx.
            Utility.InitVSSParams(Params)

            ' When CheckForceUnpaidSetting returned "V", Param1 is left empty. Otherwise it sends
            ' "Y" for unpaid, "UC" for confirmed unpaid and "N" for all other booking modes.
            If sForceUnpaidBooking = "V" Then
                'Do nothing to the Params - CALREVEL Handles Split Payment Force Unpaid Flags in GetTransactionRef
            Else
                If BookingMode = Order.BookingType.UnpaidBooking Then
                    Params.Param1 = "Y"
                ElseIf BookingMode = Order.BookingType.ConfirmedUnpaidBooking Then
                    Params.Param1 = "UC"
                Else
                    Params.Param1 = "N"
                End If
            End If

            ' Param2 is "Y" only when the cinema redeems vouchers, and is otherwise left as
            ' initialised.
            If oSalesSrvrProxy.CinemaAllowsVoucherRedemption Then
                Params.Param2 = "Y"
            End If

            ' Offline transactions skip both GetTransactionRefEx and PaymentStarting. Their
            ' booking reference and transaction numbers are not set here.
            If Not IsOfflineTransaction Then
                ' Call GetTransactionRef() to retrieve the unique transaction number for this proposed order.
                nRet = oSalesSrvrProxy.ExecVSSCmd(Me.msTransIdTemp, "GetTransactionRefEx", Params, sVSSResponse, Outcome)

                ' Codes 15 and 21 replace Outcome with a specific message, and 16 to 20 keep the
                ' Outcome set by ExecVSSCmd. All of them reach the nRet check below and are
                ' returned. Any other non-zero code is returned from Case Else.
                Select Case nRet

                    Case 15
                        Outcome = "Unpaid Bookings are no longer accepted for at least one of the selected sessions - retry using another payment method"

                    Case 21
                        Outcome = "Paid Bookings cannot be accepted when Voucher Ticket Types have been included in the order"

                    Case 16
                        ' Outcome already set in ExecVSSCmd

                    Case 17
                        ' Outcome already set in ExecVSSCmd

                    Case 18
                        ' Outcome already set in ExecVSSCmd

                    Case 19
                        ' Outcome already set in ExecVSSCmd

                    Case 20
                        ' Outcome already set in ExecVSSCmd

                    Case 0
                        ' A reply that cannot be parsed returns -3 before any order fields are
                        ' changed.
                        If oSalesSrvrProxy.ParseVSSReturn(sVSSResponse, coParamList, Outcome) = False Then
                            Return -3
                        End If


                        ' -----------------------------------------------------------------------------------------
                        If (coParamList.Count < 4) Then
                            'Error - GetTransactionRef didn't return anything belonging to us.
                            Throw New InvalidOperationException("Sales server returned unexpected data")
                        Else
                            ' Items 1 to 3 of the 1-based reply are the booking reference, booking
                            ' number and transaction number. The completion phase checks the first
                            ' and third before it proceeds.
                            msBookingRef = CStr(coParamList(1))
                            mnCalrevelBookingNumber = CInt(coParamList(2))
                            mnCalrevelTransNumber = CInt(coParamList(3))

                            ' TransactionRef returned no bookinguid error
                            '               The vss proxy returns an extra parameter which is the GUID identifying the booking
                            For i = 4 To coParamList.Count
                                Select Case i

                                    Case 4
                                        ' Because fewer than four items already threw, item 4 is
                                        ' always present and becomes the booking id. Any items
                                        ' after 4 are ignored.
                                        msCalrevelBookingId = CStr(coParamList(i))

                                End Select
                            Next i

                        End If

                        ' Camera integration changes
                        ' ------------------------------------------------
                        ' For an AlreadyPaid payment we don't need to Pay
                        ' ------------------------------------------------

                        If Not PayDataCollection(0).AlreadyPaid Or PayDataCollection(0) Is Nothing Then
                            ' Set up the payment value for next call after GetTransactionRef
                            ' --------------------------------------------------------------
                            Utility.InitVSSParams(Params)
                            ' Sends the payment total already checked against the order value. The
                            ' PaymentStarting step runs only when the first payment is not marked
                            ' AlreadyPaid.
                            Params.Param1 = CStr(lPayValue)

                            ' ---------------------------------------------------------------------------

                            Using logger = New DiagnosticLogger("PaymentStarting").WithKeyValue("UserSessionId", UserId).WithKeyValue("TransIdTemp", TransIdTemp)

                                nRet = oSalesSrvrProxy.ExecVSSCmd(Me.msTransIdTemp, "PaymentStarting", Params, sVSSResponse, Outcome)
                            End Using


                            ' A non-zero reply replaces Outcome with a generic message and returns
                            ' the server code.
                            If nRet = 0 Then
                                ' Do nothing - Outcome is initialised in ExecVSSCmd and we can carry on the with the function marked OK
                            Else
                                Outcome = "Error Setting Payment Starting at Cinema"
                                Return nRet
                            End If
                        End If

                        ' -----------------------------------------------------------------------------------------

                    Case Else
                        Return nRet

                End Select

                ' Returns codes 15 to 21 that the Select left without an explicit return.
                If nRet <> 0 Then
                    Return nRet
                End If
            End If

            ' Payment status is set only after the transaction reference has been obtained. A
            ' failure returns -12.
            If Not Me.SetPaymentStatus(True, False, False, False, False, 0, "") Then
                Return -12
            End If

            ' Exactly one payment ends up marked as the booking reference. The first pass keeps
            ' the first flagged entry whose tender is blank, DEBIT or CREDIT, and clears the flag
            ' on all later entries. The second pass picks the first such tender if none was kept,
            ' and entry 0 is the last fallback. Example: [GIFT flagged, CREDIT unflagged] leaves
            ' CREDIT as the booking reference.
            If PayDataCollection IsNot Nothing Then
                For Each pdCol As PaymentData In PayDataCollection
                    If pdCol Is Nothing Then Continue For
                    If bSplitPaid Then
                        pdCol.UseAsBookingRef = False
                    Else
                        bSplitPaid = pdCol.UseAsBookingRef
                        If bSplitPaid = True Then
                            Select Case pdCol.PaymentTenderCategory
                                Case "", "DEBIT", "CREDIT"
                                    pdCol.UseAsBookingRef = True
                                Case Else
                                    pdCol.UseAsBookingRef = False
                                    bSplitPaid = False
                            End Select
                        End If
                    End If
                Next

                If bSplitPaid = False Then
                    For Each pdCol As PaymentData In PayDataCollection
                        If pdCol Is Nothing Then Continue For
                        Select Case pdCol.PaymentTenderCategory
                            Case "", "DEBIT", "CREDIT"
                                'continue
                            Case Else
                                Continue For
                        End Select
                        pdCol.UseAsBookingRef = True
                        bSplitPaid = True
                        Exit For
                    Next
                End If

                If bSplitPaid = False Then
                    PayDataCollection(0).UseAsBookingRef = True
                End If
            End If

            ' Failure overwrites any Outcome from PersistOrder with a fixed message and returns
            ' -5.
            If Not PersistOrder(Outcome) Then
                Outcome = "Error Persisting Order Before Making Payment"

                Return -5
            End If

            Outcome = "OK"
            Return 0 'SUCCESS

        Catch ex As Exception
            ' Also catches the InvalidOperationException thrown when GetTransactionRefEx returns
            ' fewer than four items.
            excpt = ex
            Outcome = excpt.Message.ToString
            Return -3
        Finally

            ' Runs on every exit, so the shared connection is disposed and cleared even after a
            ' successful start.
            If moData IsNot Nothing Then
                moData.Dispose()
                moData = Nothing
            End If

            If oSalesSrvrProxy IsNot Nothing Then
                oSalesSrvrProxy.Dispose()
                oSalesSrvrProxy = Nothing
            End If

        End Try


    End Function


    Private Function PersistOrderHistoryPayment( _
                ByVal PaymentName As String, _
                ByVal payData As PaymentData, _
                ByVal HistoryID As Integer) As Boolean

        Return False

    End Function

    ''' <summary>
    ''' Opens its own DataServices in a local variable that shadows the moData field, then delegates
    ''' to the overload below. It returns False when no connection can be made, and always disposes
    ''' the connection.
    ''' </summary>
    Private Function ForceLocalPayments() As Boolean

        Dim moData As DataServices

        moData = New DataServices(msConfigUtilAppName, msConnectionString, msUserID, msTransIdTemp)
        Dim bOK As Boolean
        Dim sOutcome As String = ""
        Try
            If Not moData.EstablishConnection(sOutcome) Then
                bOK = False
            Else
                bOK = ForceLocalPayments(moData)
            End If
        Finally

            If moData IsNot Nothing Then
                moData.Dispose()
                moData = Nothing
            End If
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' The cinema's local payment process setting is read only while m_strForceLocalPayments is
    ''' empty. After that the cached value is reused for the object's lifetime. "Y" in any letter
    ''' case counts as true, and anything else is false.
    ''' </summary>
    Private Function ForceLocalPayments(oDataSvc As DataServices) As Boolean
        ' A 2-by-1 parameter table: row 0 is the parameter name and row 1 is the cinema id.
        Dim asParamNames(1, 0) As String
        Dim sOutcome As String

        sOutcome = ""

        If m_strForceLocalPayments = "" Then

            asParamNames(0, 0) = "Cinema_strID"
            asParamNames(1, 0) = msCinemaID

            ' "N" is supplied as the second argument to Utility.Nz, so an empty database result is
            ' cached as "N" rather than triggering a repeat query.
            m_strForceLocalPayments = CStr(Utility.Nz(oDataSvc.GetScalar("spGetCinemaLocalPayProcess", asParamNames, sOutcome), "N"))
        End If

        Return m_strForceLocalPayments.ToUpper = "Y"

    End Function

End Class
