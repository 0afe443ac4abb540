Imports Calrevel.Connect.WebClient.ISO_Messages
Imports Calrevel.Connect.WebClient.CardTokenService

Partial Public Class Order
    Implements IDisposable

#Region "Class Level Variables"

#End Region

#Region "Payment Methods"

    '******************************************************************************************************************
    'Function:      PaymentMakePayRequest()
    'Date Created:  Oct 2009
    '
    'Function Ops:  The make payment request works out the number of payments that will be processed.
    '               It then starts making payment requests one by one through the card processing system.
    '               It receives a response for each request. If any payment is declined then the whole
    '               order will be rolled back. If a payment fails due to a technical issue with the system
    '               payment class then the request is retried again. If this fails then rollback. If payment
    '               is successful, the success is updated in the CalrevelPayments database table and the status
    '               is checked. All payment processing must be completed before the confirmation stage.
    '******************************************************************************************************************
    ''' <summary>
    ''' This method is an early stage method in the payment process. It allows
    ''' user to arange a sequence of payments to be processed on CalrevelPayments.
    ''' </summary>
    ''' <param name="BookingName">Booking member name if it is an unpaid
    ''' transaction, else empty string is returned</param>
    ''' <param name="UnpaidBooking">Check for unpaid transaction
    ''' (3 step payment, not currently necessary), true for Unpaid,
    ''' false for Paid Transaction</param>
    ''' <param name="PayDataCollection">Collection of PaymentData clases
    ''' supplied from the web server</param>
    ''' <param name="ConfirmPaymentResultAtCinema">If true, when a payment is made in the payment process,
    ''' send a payment confirm to the cinema.  If false, do not send any 
    ''' messages to the cinema.</param>
    ''' <param name="GetPrintData">Flag to get print stream
    ''' information back from SalesServer</param>
    ''' <param name="PrintCCReceiptOk">If true print cc receipt is Ok.
    ''' This is ultimately controlled within the lines of code.</param>
    ''' <param name="CardNumber">This is the card number passed back from the
    ''' SQL database, each time different.</param>
    ''' <param name="HistoryID"></param>
    ''' <param name="Outcome">Outcome string of operation</param>
    ''' <param name="MoveOrderToHistoryTables">Flag used to move an order to either the
    ''' history (or the expired) table once a payment has been made.</param>
    ''' <returns>Record set of the operation including an outcome
    ''' flag and a outcome string</returns>
    ''' <remarks>
    ''' This method will move data from the SQL and will enable the payment process to
    ''' complete with the lower lines of code.
    ''' </remarks>
    Private Function PaymentMakePayRequest(ByVal BookingName As String, ByVal UnpaidBooking As Boolean, _
        ByRef PayDataCollection() As PaymentData, ByVal ConfirmPaymentResultAtCinema As Boolean, ByVal GetPrintData As Boolean, _
        ByVal userLanguageTag As String, _
        ByRef PrintCCReceiptOk As Boolean, ByRef CardNumber As String, ByRef HistoryID As Integer, ByRef Outcome As String, _
        Optional ByVal MoveOrderToHistoryTables As Boolean = True) As Integer

        Dim extraParams As Hashtable
        Dim oISalesSrvrProxy As ISalesSrvrProxy
        Dim vssParams As Utility.VSSParameters                        'PURCHASE TICKET Parameter collection
        Dim paymentOk, forceLocal As Boolean
        Dim blnForceUnpaid As Boolean
        Dim blnSuccess As Boolean
        Dim i, i2 As Integer
        Dim paymentResult As Integer = 0
        Dim PaymentCardNumber, CardExpiryMonth, CardType, CardExpiryYear, CardValidFromMonth, CardValidFromYear, CardIssueNumber, CardCVC As String
        Dim PaymentWSCode, PaymentErrorCode5, PaymentErrorDescription6 As String
        Dim PrintStream3 As String
        Dim PaymentWSCodes As String = String.Empty
        Dim strForceUnpaidSetting As String = String.Empty
        Dim FinalResult As String
        Dim TotalOrderPaymentAmount As Integer
        Dim BillingAmount As Long
        Dim PayData As PaymentData
        Dim blnSummaryPaymentMade As Boolean = False

        Dim lstSequence As List(Of PaymentDataSequence)

        ' ConfirmPaymentResult disposes this proxy and moData in its Finally block, so neither
        ' can be used after that call.
        oISalesSrvrProxy = SalesSrvrProxy.CreateProxy(msConfigUtilAppName, msConnectionString, msUserID, _enableSalesServerDecompression)

        vssParams = New Utility.VSSParameters
        blnSuccess = False
        FinalResult = ""
        ' The running balance starts at the order value and drops by each line's billing
        ' value. For an order of 2500 paid as 1500 and 1000, it ends at 0, which the check
        ' after the loop requires.
        TotalOrderPaymentAmount = CInt(OrderValueinCents)

        Try

            If Not EstablishDataConnection() Then
                Outcome = "Could Not Connect to DB"
                Return -2
            End If

            forceLocal = ForceLocalPayments()

            ' Forced-local and offline orders never initialise the cinema connection, and
            ' their lines are charged with RemotePayment False.
            If Not forceLocal And IsOfflineTransaction = False Then
                If oISalesSrvrProxy.Init(msCinemaID, msClientID, IsOfflineTransaction, False, True, msClientClass) = False Then
                    Outcome = "Could Not Connect To Cinema"
                    Return -1
                End If
            End If

            Utility.InitVSSParams(vssParams)

            ' The force-unpaid flag is honoured only when there is exactly one payment line.
            ' With more lines it stays False.
            If PayDataCollection.Length = 1 Then
                blnForceUnpaid = PayDataCollection(0).HonourForceUnpaidFlag
            End If

            If blnForceUnpaid = True Then
                strForceUnpaidSetting = CheckForceUnpaidSetting(UnpaidBooking, Outcome)
            End If

            ' The payment data needs to be sorted here because the stored value needs to be processed first
            ' before all other payments as the recording of the same on the CalrevelPayment table sets off the 
            ' ball rolling.
            lstSequence = SetPaymentDataProcessingOrder(PayDataCollection, SortPaymentDataMode.Payment)

            ' No sequence means no payments were supplied, and nothing has been charged at
            ' this point.
            If lstSequence Is Nothing Then
                Outcome = "Error with payments setup. No payments found in collection."
                Return -3
            End If


            'Log initial payment lines which require CardWallet information before sending request to payments module
            PersistInitialPaymentLines(PayDataCollection, Outcome)

            'Goes through the PayDataCollection with a loop.
            For i = 0 To lstSequence.Count - 1

                PayData = PayDataCollection(lstSequence(i).IndexPosition)

                ' A zero value with BillFullOutstandingAmount bills whatever balance is left
                ' at this point in the sequence. For an order of 3000 where an earlier line
                ' billed 1200, this line bills 1800, so the processing order from
                ' SetPaymentDataProcessingOrder decides the amount.
                If PayData.PaymentValueinCents = 0 AndAlso PayData.BillFullOutstandingAmount = True Then
                    BillingAmount = TotalOrderPaymentAmount
                Else
                    BillingAmount = PayData.PaymentValueinCents
                End If

                PaymentCardNumber = PayData.CardNumber
                CardType = PayData.CardType
                CardExpiryMonth = PayData.CardExpiryMonth
                CardExpiryYear = PayData.CardExpiryYear
                CardValidFromMonth = PayData.CardValidFromMonth
                CardValidFromYear = PayData.CardValidFromYear
                CardIssueNumber = PayData.CardIssueNumber
                CardCVC = PayData.CardCVC
                PaymentWSCode = PayData.PaymentWSCode
                extraParams = PayData.PaymentExtraParams
                ' Hashtable.Add throws on a key already present, so a line's extra params must
                ' not already hold APPLICATION_TRANSACTION. The exception goes to the outer
                ' Catch.
                extraParams.Add("APPLICATION_TRANSACTION", mnCalrevelTransNumber)

                ' Unpaid bookings and lines not processed through Calrevel are recorded as
                ' paid at their stated value without any payment request.
                If UnpaidBooking OrElse Not PayData.PaymentProcessedThroughCalrevel Then
                    paymentOk = True
                    PayData.AlreadyPaid = True
                    blnSummaryPaymentMade = True
                    PayData.BillingValueInCentsI = CInt(PayData.PaymentValueinCents)
                    PayData.TransactionReferenceI = Utility.Nz(extraParams("RETURN_PAYTRANSREF"), "")
                Else
                    If forceLocal Then
                        PayData.RemotePayment = False
                    End If

                    If IsOfflineTransaction Then
                        PayData.RemotePayment = False
                    End If

                    If PayData.SaveCardToWallet Then
                        ' PaymentWSCodes is declared outside the loop, so codes appended for
                        ' an earlier line are still requested for every later line.
                        PaymentWSCodes &= "CARD_TOKEN;CARD_NO;CARD_EXPIRY"
                    End If

                    If String.Equals(PayData.PaymentTenderCategory, "SVS", StringComparison.OrdinalIgnoreCase) Then
                        PaymentWSCodes &= ";ISLOYALTYCARD"
                    End If

                    If String.Equals(PayData.PaymentTenderCategory, "LOYALTY", StringComparison.OrdinalIgnoreCase) Then
                        PaymentWSCodes &= ";BALANCETYPEID;VALUEREQUIRED"
                    End If

                    ' A wallet card needs the member to have signed in with a password. The
                    ' method returns -44 without writing this line back.
                    If Not String.IsNullOrEmpty(PayData.CardAccessToken) Then
                        If Not MemberUsedPassword() Then
                            Return -44
                        End If
                        Dim walletClient As New CardWalletClient(moData)
                        Try
                            Dim cardTokenData = walletClient.GetCardToken(PayData.CardAccessToken)
                            ' CARD_TOKEN is also added for loyalty lines with a MemberId, so a
                            ' line must not carry both a wallet access token and a loyalty
                            ' MemberId, or the second Add throws.
                            extraParams.Add("CARD_TOKEN", cardTokenData.CardPaymentToken)
                            ' The request gets the masked card number with dots replaced by
                            ' zeros, while the line keeps the masked form. CardExpiry is read
                            ' as four year characters followed by two month characters, and a
                            ' shorter value throws into the outer Catch.
                            PaymentCardNumber = cardTokenData.CardNumber.Replace(".", "0")
                            CardExpiryMonth = cardTokenData.CardExpiry.Substring(4, 2)
                            CardExpiryYear = cardTokenData.CardExpiry.Substring(0, 4)
                            PayData.CardNumber = cardTokenData.CardNumber
                            PayData.CardExpiryMonth = CardExpiryMonth
                            PayData.CardExpiryYear = CardExpiryYear
                        Catch cardTokenServiceException As WalletAccessTokenInvalid
                            Outcome = "Card Wallet access token is invalid"
                            Return -43
                        End Try
                    End If

                    ' The loyalty MemberId is sent both as the card token and as the
                    ' membership id.
                    If String.Equals(PayData.PaymentTenderCategory, "LOYALTY", StringComparison.OrdinalIgnoreCase) Then
                        If Not String.IsNullOrEmpty(PayData.MemberId) Then
                            extraParams.Add("CARD_TOKEN", PayData.MemberId)
                            extraParams.Add("MEMBERSHIPID", PayData.MemberId)
                        End If
                    End If

                    ' Only online lines with a non-zero amount and no status yet are charged.
                    ' In VB a Nothing status compares equal to "". A line that already has a
                    ' status is never charged again and falls through to the paid branch.
                    If Not PayData.OfflinePayment And Not BillingAmount = 0 And PayData.PaymentStatus = "" Then

                        'Incrementing for loop for payment response, increments due to an error.

                        For i2 = 0 To 1
                            paymentResult = CalrevelPaymentRequest("PURCHASE", BillingAmount, PaymentWSCode, PaymentCardNumber, CardType, CardExpiryMonth, _
                                 CardExpiryYear, CardValidFromMonth, CardValidFromYear, _
                                 CardIssueNumber, CardCVC, PayData.RemotePayment, oISalesSrvrProxy, msTransIdTemp, extraParams, _
                                 PaymentWSCodes, msConfigUtilAppName, Outcome)
                            If Not paymentResult = -28 Then
                                Exit For
                            End If
                        Next

                        PaymentErrorCode5 = extraParams("PAYMENT_ERROR_CODE")
                        PaymentErrorDescription6 = extraParams("PAYMENT_ERROR_DESCRIPTION")
                        Select Case paymentResult
                            Case 0
                                paymentOk = True
                                PayData.AlreadyPaid = True
                                blnSummaryPaymentMade = True

                                If PayData.BillFullOutstandingAmount = True Then
                                    Select Case PayData.PaymentTenderCategory
                                        ' A stored-value card may cover less than the balance,
                                        ' so the amount actually taken comes back as
                                        ' CASH_AMOUNT, or 0 if absent. For a balance of 2000
                                        ' where the card covers 1500, 500 stays outstanding
                                        ' and later lines must cover it, or the balance check
                                        ' returns -33.
                                        Case "SVS", "STORED VAL", "STOREDVALUE", "STOREDVALUESYSTEMS", "SVC"
                                            'We need to overwrite the BillingAmount value with the CASH_AMOUNT value from Payments. This is useful for the BillFullOutstandingAmount setting as we don't know the value at the start.
                                            PayData.BillingValueInCentsI = CInt(Utility.Nz(extraParams("CASH_AMOUNT"), 0))
                                        Case Else
                                            PayData.BillingValueInCentsI = BillingAmount
                                    End Select
                                Else
                                    PayData.BillingValueInCentsI = BillingAmount
                                End If

                                PayData.TransactionReferenceI = Utility.Nz(extraParams("RETURN_PAYTRANSREF"), "")
                                PayData.CardBalanceI = CInt(Utility.Nz(extraParams("CARD_BALANCE"), 0))
                                PayData.PaymentStatusI = "P"

                                If (String.IsNullOrEmpty(PayData.CardType)) Then
                                    If Not String.IsNullOrEmpty(CardType) Then
                                        PayData.CardType = CardType
                                    End If
                                End If

                                ' A line with OrderPaymentID -1 gets no individual status
                                ' update.
                                If PayData.OrderPaymentID <> -1 Then
                                    SetPaymentStatusIndividual(PayData.OrderPaymentID, "P")
                                End If

                                If Not String.IsNullOrEmpty(PayData.CardAccessToken) Then
                                    Dim walletClient As New CardWalletClient(moData)
                                    walletClient.UpdateWalletCardLastUsedDate(PayData.CardAccessToken)
                                End If

                                ' Saving to the wallet needs a returned token and a member id.
                                ' With no member the card is silently not saved, and a failed
                                ' add is only logged while the payment stands.
                                If PayData.SaveCardToWallet Then
                                    Dim SaveCardToken As String = Utility.Nz(extraParams("CARD_TOKEN"), String.Empty)
                                    If Not String.IsNullOrEmpty(SaveCardToken) Then
                                        Dim walletClient As New CardWalletClient(moData)

                                        Dim expiryDate As String = CStr(extraParams("CARD_EXPIRY"))
                                        ' Member data on the order takes priority over a
                                        ' LOYALTY_MEMBERID returned by the payment.
                                        Dim memberId As String = If(LoyaltyMemberData IsNot Nothing _
                                                                    , LoyaltyMemberData.MemberID _
                                                                    , CType(extraParams("LOYALTY_MEMBERID"), String))

                                        If Not String.IsNullOrEmpty(memberId) Then
                                            If String.IsNullOrEmpty(expiryDate) Then
                                                ' This runs outside the Try below, so a non-numeric
                                                ' expiry or a month outside 1 to 12 reaches the
                                                ' outer Catch, which returns -32 because this line
                                                ' is already charged. The fallback expiry is year,
                                                ' month and the month's last day, so month 02 ends
                                                ' in 28 or 29 depending on the year.
                                                expiryDate = PayData.CardExpiryYear & PayData.CardExpiryMonth & _
                                                    System.DateTime.DaysInMonth(CInt(PayData.CardExpiryYear), CInt(PayData.CardExpiryMonth))
                                            End If
                                            Try
                                                Dim IsCardAdded = walletClient.AddCard(memberId, UidStorageType.LoyaltyUserId, _
                                                                         CStr(Utility.Nz(extraParams("CARD_NO"), PayData.CardNumber)), expiryDate, SaveCardToken)
                                                If Not IsCardAdded Then
                                                    Utility.ErrorMgr(0, "Failed to add card to customer wallet", "Order.PaymentMakePayRequest", msConfigUtilAppName)
                                                End If
                                            Catch ex As ArgumentException
                                                Utility.ErrorMgr(0, ex.Message, "Order.PaymentMakePayRequest")
                                            End Try
                                        End If
                                    Else
                                        Utility.ErrorMgr(-8, "Could not add card to customer wallet - card token empty or not returned from Payments Module",
                                                         "Order.PaymentMakePayRequest", msConfigUtilAppName)
                                    End If
                                End If

                                If GetPrintData Then
                                    Select Case PayData.PaymentTenderCategory
                                        ' Receipts are kept only for card tenders. An empty
                                        ' print stream marks the receipt not OK but is still
                                        ' saved, and saving is tried twice.
                                        Case "", "CREDIT", "DEBIT"
                                            PrintStream3 = Utility.Nz(extraParams("PRINT_STREAM"), "")

                                            If PrintStream3 = "" Then
                                                PrintCCReceiptOk = False
                                            End If

                                            If Not SavePrintStream(Outcome, PrintStream3, "C", "") Then

                                                If Not SavePrintStream(Outcome, PrintStream3, "C", "") Then
                                                    PrintCCReceiptOk = False
                                                    Utility.ErrorMgr(0, "Couldn't save print data returned from SalesSrvr method PaymentRequest to VISTAIT", "Order.PaymentMakePayRequest", msConfigUtilAppName)
                                                End If

                                            End If

                                    End Select
                                End If

                                ' ISLOYALTYCARD is only requested for SVS lines, and a Y links
                                ' the card's member to the order.
                                Dim isLoyaltyCard = Utility.Nz(extraParams("ISLOYALTYCARD"), "") = "Y"
                                If isLoyaltyCard Then
                                    SetMemberInfo(oISalesSrvrProxy, True, PayData.CardNumber, String.Empty, String.Empty, False)
                                End If

                            Case Else
                                paymentOk = False

                                ' With no error code from the payment, the code becomes "V"
                                ' plus the result, so -14 gives "V-14".
                                If PaymentErrorCode5 = "" Then
                                    PayData.PaymentErrorCodeI = "V" & paymentResult
                                    PayData.PaymentErrorDescriptionI = Outcome
                                Else
                                    PayData.PaymentErrorCodeI = PaymentErrorCode5
                                    PayData.PaymentErrorDescriptionI = PaymentErrorDescription6
                                End If

                                ' Only -14 changes the line status, setting it to D. Other
                                ' failures leave the status unchanged.
                                If paymentResult = -14 Then
                                    PayData.PaymentStatusI = "D"
                                End If

                        End Select
                    Else
                        paymentOk = True
                        PayData.AlreadyPaid = True
                        blnSummaryPaymentMade = True
                        PayData.BillingValueInCentsI = CInt(PayData.PaymentValueinCents)

                        ' Offline payments are not charged here and are only logged as
                        ' external payments.
                        If PayData.OfflinePayment Then
                            LogWebPaymentRequest(CStr(CalrevelTransNumber), PayData.BankTransactionNumber, PayData.BankReference, CStr(0), _
                                                 "External Payment", PayData.PaymentValueinCents, ClientID, _
                                                 PayData.CardNumber, PayData.RemotePayment, PayData.CardType, PayData.PaymentExtraParams)
                        End If
                    End If
                End If

                ' Every line, paid or failed, is written back before the stop-or-continue
                ' decision, so declined lines keep their error code.
                UpdatePaymentLine(PayData)

                ' A failing line with ContinueOnFail is skipped, and the loop goes on.
                ' Otherwise the request's own result is returned if no line was marked paid
                ' yet, and -32 is returned if one was. Lines marked paid without a charge also
                ' count.
                If Not paymentOk Then
                    If PayData.ContinueOnFail = False Then
                        If blnSummaryPaymentMade = True Then
                            Outcome = "A Payment in this order has already succeeded but another has been declined and does not allow continuations."
                            Utility.ErrorMgr(0, Outcome, "Order.PaymentMakePayRequest", msConfigUtilAppName)
                            Return -32
                        Else
                            Return paymentResult
                        End If
                    End If
                End If

                ' The booking reference card is the number sent in the request, which for a
                ' wallet card is the unmasked form.
                If PayData.UseAsBookingRef Then
                    CardNumber = PaymentCardNumber
                End If

                TotalOrderPaymentAmount = TotalOrderPaymentAmount - PayData.BillingValueInCents

            Next 'Go back to get the next payment

            ' Unpaid bookings skip the balance check.
            If UnpaidBooking = False AndAlso TotalOrderPaymentAmount <> 0 Then            ' Make sure the balance is zero
                Outcome = "Order balance does not match the value of payments made."
                Utility.ErrorMgr(0, Outcome, "Order.PaymentMakePayRequest", msConfigUtilAppName)
                Return -33
            End If

            SetPaymentStatus(True, True, False, False, False, 0, "")

        Catch ex As Exception
            ' Any line marked paid means the customer may already be charged. A paid order
            ' then returns -32 and an unpaid booking -3. Only when nothing was paid does
            ' Outcome carry the full exception text.
            If blnSummaryPaymentMade Then
                If Not UnpaidBooking Then
                    Outcome = "Error Encountered Post Customer Charged. Unexpected Error Encountered Post Customer Charge - " + ex.Message.ToString
                    Utility.ErrorMgr(0, Outcome, "Order.PaymentMakePayRequest", msConfigUtilAppName)
                    Return -32
                Else
                    Outcome = "Error Encountered - Unpaid Booking: " + ex.Message.ToString
                    Utility.ErrorMgr(0, Outcome, "Order.PaymentMakePayRequest", msConfigUtilAppName)
                    Return -3
                End If
            Else
                Outcome = ex.ToString
                Utility.ErrorMgr(0, Outcome, "Order.PaymentMakePayRequest", msConfigUtilAppName)
                Return -3
            End If
        End Try

        ' When this is False, no sale is persisted and nothing is confirmed with the cinema.
        ' The result is 0 once the lines and the balance pass.
        If ConfirmPaymentResultAtCinema Then

            If MoveOrderToHistoryTables Then
                ' The sale is persisted before confirmation so that HistoryID is set when each
                ' payment is confirmed.
                Dim result As Integer = MoveOrderAfterPayment(UnpaidBooking, PayDataCollection, FinalResult, HistoryID, CardNumber, Outcome, BookingName)
                If result <> 0 Then
                    Return result
                End If
            End If

            Dim res3 As Integer = ConfirmPaymentResult(oISalesSrvrProxy, PayDataCollection, UnpaidBooking, Outcome, lstSequence,
                                                       GetPrintData, HistoryID, BookingName, PrintCCReceiptOk, blnSuccess, userLanguageTag)
            If res3 <> 0 Then
                Return res3
            End If

        End If

        Return 0

    End Function

    ''' <summary>
    ''' Confirms each paid line with the cinema in processing order. The first non-zero result
    ''' stops the loop, so later lines stay unconfirmed. A line confirmed from status P moves to
    ''' VSS.
    ''' </summary>
    Private Function ConfirmPaymentResult(ByVal oSalesSrvr As ISalesSrvrProxy, ByRef PayDataCollection() As PaymentData, _
        ByVal UnpaidBooking As Boolean, ByRef Outcome As String, ByVal lstSequence As List(Of PaymentDataSequence), _
        ByVal GetPrintData As Boolean, ByRef HistoryID As Integer, _
        ByVal BookingName As String, ByRef PrintCCReceiptOk As Boolean, ByVal blnOrderPersisted As Boolean, ByVal userLanguageTag As String) As Integer

        Dim res3, i As Integer
        Dim PayData As PaymentData

        Try

            For i = 0 To lstSequence.Count - 1
                PayData = PayDataCollection(lstSequence(i).IndexPosition)
                ' A line is confirmed only if already paid and it is an unpaid booking, the
                ' booking reference, status P or an offline payment.
                If PayData.AlreadyPaid = True AndAlso (UnpaidBooking Or PayData.UseAsBookingRef Or PayData.PaymentStatus = "P" Or PayData.OfflinePayment = True) Then

                    ' Only process transactions with a payment made and the payment has not been rolled back.
                    res3 = PaymentConfirm(oSalesSrvr, BookingName, UnpaidBooking, PayDataCollection, PayData, PayData.BillingValueInCents, Utility.Nz(PayData.CardNumber, "CASH"), PayData.CardType, PayData.CardExpiryMonth, PayData.CardExpiryYear, PayData.CardHash, PayData.PaymentExtraParams, userLanguageTag, Outcome)
                    If res3 <> 0 Then
                        Select Case res3
                            ' Only -15 marks the line F before returning. Other failures leave
                            ' its status as it was.
                            Case -15
                                PayData.PaymentStatusI = "F"                                            '   Update the Status
                                UpdatePaymentLine(PayData)
                        End Select
                        Return res3
                    End If

                    If PayData.PaymentStatus = "P" Then
                        PayData.PaymentStatusI = "VSS"
                        'Update CalrevelPayments setting the successful flag
                        UpdatePaymentLine(PayData)
                    End If

                End If
            Next

            Return 0

        Catch ex As Exception
            ' After a charge the error is logged as a post-charge error with the transaction's
            ' payment data. For an unpaid booking, the sessions are cancelled and the
            ' temporary and offline transaction numbers are cleared instead.
            If Not UnpaidBooking Then
                Outcome = "Error Encountered Post Customer Charged. Unexpected Error Encountered Post Customer Charge - " + ex.ToString
                Utility.ErrorMgr(0, Outcome, "Order.ConfirmPaymentResult", msConfigUtilAppName)
                LogPostChargeError("Payment Request/Payment Confirm VB Exception: " + ex.ToString, GetPaymentLogDataForTransaction(BookingName, UnpaidBooking, PayDataCollection))
                Return -15
            Else
                Outcome = "Error Encountered - Unpaid Booking: " + ex.ToString
                Utility.ErrorMgr(0, Outcome, "Order.ConfirmPaymentResult", msConfigUtilAppName)
                Me.Sessions.AllCancelled()
                msTransIdTemp = ""
                mnOfflineTransNo = 0
                Return -3
            End If

        Finally
            ' This runs on every exit, including success, so moData is Nothing afterwards.
            If moData IsNot Nothing Then
                moData.Dispose()
                moData = Nothing
            End If

            If oSalesSrvr IsNot Nothing Then
                oSalesSrvr.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' For paid orders, moves expired payments and then persists the sale. If persisting fails,
    ''' the local order is deleted and -15 is returned even though the customer was charged.
    ''' Unpaid bookings skip all of this and return 0.
    ''' </summary>
    Private Function MoveOrderAfterPayment(ByVal UnpaidBooking As Boolean, ByVal PayDataCollection() As PaymentData, _
        ByVal sOutcome As String, ByRef HistoryID As Integer, ByVal CardNumber As String, ByRef Outcome As String, ByVal BookingName As String) As Integer

        If Not UnpaidBooking Then
            MoveExpiredPayments(PayDataCollection)

            ' sOutcome is passed ByVal, so any text set here does not reach the caller.
            If Not PersistSale(sOutcome, HistoryID, CardNumber, "Y") Then
                Outcome = "Error Persisting Sales History, Customer Charged"
                Utility.ErrorMgr(0, Outcome & ": Local Order will be cancelled", "Order.ConfirmPaymentResult", msConfigUtilAppName)
                ' Offline uploads skip the post-charge error log, but the order is still
                ' deleted.
                If Not IsOfflineUpload Then
                    LogPostChargeError("PersistSale", GetPaymentLogDataForTransaction(BookingName, UnpaidBooking, PayDataCollection))
                End If
                ' The parameters form a two-row array, holding the name in the first row and
                ' the value in the second.
                moData.ExecuteCmd("spDeleteOrder", New String(1, 0) {{"@UserId"}, {Me.UserId}}, sOutcome)
                Return -15
            End If
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Method to make a request for a card payment, such as a debit or credit
    ''' card.  The PaymentMakePayRequest method is called directly and it has
    ''' optional parameters which can have default values.  This method discounts
    ''' those optional parameters and used default values which ensure that the
    ''' expected behaviour of Interface Kiosk is maintained.
    ''' </summary>
    ''' <param name="payData"></param>
    ''' <param name="userLanguageTag">The user's language tag</param>
    ''' <param name="CardNumber"></param>
    ''' <param name="Outcome"></param>
    ''' <returns></returns>
    Public Function MakeCardPaymentRequest(payData As PaymentData, _
                                           userLanguageTag As String, _
                                           ByRef CardNumber As String, _
                                           ByRef Outcome As String) _
        As Integer

        ' Requests print data but never confirms with the cinema. HistoryID and
        ' PrintCCReceiptOk are passed as literals, so their results are discarded.
        Return PaymentMakePayRequest("", False, New PaymentData() {payData}, False, True, _
                                     userLanguageTag, _
                                     False, CardNumber, 0, Outcome)

    End Function

    ''' <summary>
    ''' Method to make a request for a card payment, such as a debit or credit
    ''' card.  The PaymentMakePayRequest method is called directly and it has
    ''' optional parameters which can have default values.
    ''' </summary>
    ''' <param name="payData"></param>
    ''' <param name="userLanguageTag">The user's language tag</param>
    ''' <param name="confirmPaymentAtCinema">Should the cinema auditorium be updated immediately.  Interface
    ''' Kiosk needs to run the PaymentConfirm before it can update the cinema, so for that system, the payment
    ''' confirmation is not done in this class.</param>
    ''' <param name="moveOrderToHistoryTables">This parameter was introduced to avoid the move call in 
    ''' PaymentmakePayRequest as part of the offline upload process. Interface kiosk runs the code in
    ''' the PaymentMakePayRequest but after the Payment Confirm, it calls a special method to do the move</param>
    ''' <param name="CardNumber"></param>
    ''' <param name="Outcome"></param>
    ''' <returns></returns>
    Public Function MakeCardPaymentRequest(payData As PaymentData, _
                                           userLanguageTag As String, _
                                           confirmPaymentAtCinema As Boolean, _
                                           moveOrderToHistoryTables As Boolean, _
                                           ByRef CardNumber As String, _
                                           ByRef Outcome As String) _
        As Integer

        ' HistoryID is passed as a literal, so the id set when the sale is persisted is not
        ' returned to the caller.
        Return PaymentMakePayRequest("", False, New PaymentData() {payData}, confirmPaymentAtCinema, True, _
                                     userLanguageTag, _
                                     False, CardNumber, 0, Outcome, _
                                     moveOrderToHistoryTables)

    End Function

#End Region

End Class
