Imports System.Text
Imports Calrevel.Connect.WebClient.Services.Requests
Imports Calrevel.Connect.WebClient.Utility
Imports Calrevel.Loyalty.Interpreter

Partial Public Class Order
    Implements IDisposable

    ''' <summary>
    ''' Sets the session's available seat count to an absolute value for this cinema rather than
    ''' adjusting it.
    ''' </summary>
    Private Sub UpdateSessionSeats(ByVal SessionID As Integer, _
                            ByVal SeatsRemaining As Integer)
        Dim obParam(,) As String
        Dim sOutcome As String = "OK"

        ReDim obParam(1, 2)
        obParam(0, 0) = "@Cinema_strID"
        obParam(1, 0) = msCinemaID

        obParam(0, 1) = "@Session_intID"
        obParam(1, 1) = SessionID

        obParam(0, 2) = "@SeatsAvailable"
        obParam(1, 2) = SeatsRemaining

        ' Zero affected rows is logged as an error as well as a negative result, so a call that
        ' matches no session row is reported. Failures are only logged, never raised.
        If moData.ExecuteCmd("spUpdateSeatsAvailable", obParam, sOutcome) <= 0 Then
            ErrorMgr(0, "Error Executing spUpdateSeatsAvailable: " & sOutcome, "Order.UpdateSessionSeats", msConfigUtilAppName)
        End If
    End Sub

    ''' <summary>
    ''' Update ticket records on Sales Server
    ''' </summary>
    ''' <param name="TicketUpdates">A list of ticket update objects</param>
    ''' <param name="Outcome">Set to the error text when the update fails</param>
    ''' <returns>0 if successful, a negative value if not - possible errors are listed below
    ''' 0 = Updated fine
    ''' -1 = Could not connect to sales server
    ''' -3 = General Error
    ''' -8 = No ticket updates specified</returns>
    ''' <remarks></remarks>
    Public Function UpdateTickets(ByVal TicketUpdates As List(Of TicketUpdate), ByRef Outcome As String) As Integer
        Dim ssProxy As ISalesSrvrProxy = _
                SalesSrvrProxy.CreateProxy(msConfigUtilAppName, msConnectionString, msUserID, _enableSalesServerDecompression)
        Dim lRetCode As Integer = 0
        Dim udtParams As VSSParameters = New VSSParameters
        Dim lParamSourceLen As Integer
        Dim sCommandPreParam As String = String.Empty
        Dim sbTicketParams As StringBuilder = New StringBuilder
        Dim sbTicketSpecificParams As StringBuilder = New StringBuilder

        ' track the length of the parameters to be passed to sales server
        lParamSourceLen = 0

        lRetCode = 0
        sCommandPreParam = ""

        'Default return value for Outcome is "OK"
        Outcome = "OK"

        Try
            ' set record template parameters
            InitVSSParams(udtParams)

            ' The count is checked before it is used as a divisor. An empty list returns -8
            ' without initialising the sales server proxy.
            If TicketUpdates.Count = 0 Then
                Outcome = "No ticket update information passed through"
                Return -8
            End If

            If Not ssProxy.Init(msCinemaID, msClientID,
                                IsOfflineTransaction,
                                IsOfflineUpload,
                                False,
                                msClientClass) Then
                Outcome = "Could not connect to Sales Server"
                Return -1
            End If

            ' The parameter string starts with the ticket count, then the per-ticket field count,
            ' then every ticket's fields in list order. For two tickets it begins
            ' "|2|14|TICKETID|".
            sbTicketParams.AppendFormat("|{0}|", TicketUpdates.Count)

            ' Construct Ticket Specific Parameters
            For Each oTicketUpdate As TicketUpdate In TicketUpdates
                sbTicketSpecificParams.AppendFormat("TICKETID|{0}|", oTicketUpdate.SequenceNo)
                lParamSourceLen += 2

                If oTicketUpdate.PriceEach.HasValue Then
                    sbTicketSpecificParams.AppendFormat("PRICEEACH|{0}|", oTicketUpdate.PriceEach.Value)
                Else
                    ' Every optional field writes either a NAME|value| pair or an empty "||" pair.
                    ' This keeps each ticket at the same number of pipe slots, so the sales server
                    ' can read fields by position.
                    sbTicketSpecificParams.Append("||")
                End If
                lParamSourceLen += 2

                If oTicketUpdate.LoyaltyRecognitionId IsNot Nothing Then
                    sbTicketSpecificParams.AppendFormat("LOYALTYRECOGNITIONID|{0}|", oTicketUpdate.LoyaltyRecognitionId)
                    sbTicketSpecificParams.AppendFormat("LOYALTYRECOGNITIONSEQUENCE|{0}|", oTicketUpdate.LoyaltyRecognitionSequence)
                Else
                    ' Four pipes stand in for both the recognition ID pair and the recognition
                    ' sequence pair, because the two are always written together or not at all.
                    sbTicketSpecificParams.Append("||||")
                End If
                lParamSourceLen += 4

                If oTicketUpdate.LoyaltyBalanceTypeId IsNot Nothing Then
                    sbTicketSpecificParams.AppendFormat("LOYALTYBALANCETYPEID|{0}|", oTicketUpdate.LoyaltyBalanceTypeId)
                Else
                    sbTicketSpecificParams.Append("||")
                End If
                lParamSourceLen += 2

                If oTicketUpdate.LoyaltyPointsCost.HasValue Then
                    sbTicketSpecificParams.AppendFormat("LOYALTYPOINTSCOST|{0}|", oTicketUpdate.LoyaltyPointsCost.Value)
                Else
                    sbTicketSpecificParams.Append("||")
                End If
                lParamSourceLen += 2

                If oTicketUpdate.DiscountRptCode IsNot Nothing Then
                    sbTicketSpecificParams.AppendFormat("DISCOUNTRPTCODE|{0}|", oTicketUpdate.DiscountRptCode)
                Else
                    sbTicketSpecificParams.Append("||")
                End If
                lParamSourceLen += 2

                If oTicketUpdate.DiscountAmount.HasValue Then
                    sbTicketSpecificParams.AppendFormat("DISCOUNTVALUE|{0}|", oTicketUpdate.DiscountAmount.Value)
                Else
                    sbTicketSpecificParams.Append("||")
                End If
                ' Each ticket adds exactly 14 to the running total (2 + 2 + 4 + 2 + 2 + 2), so the
                ' average worked out after the loop is always 14. For three tickets it is 42 / 3 =
                ' 14, and that number is sent as the per-ticket field count.
                lParamSourceLen += 2

            Next

            ' Work out average length of ticket specific data
            lParamSourceLen = lParamSourceLen / TicketUpdates.Count

            ' Construct Other Params
            sbTicketParams.AppendFormat("{0}|{1}", _
                lParamSourceLen, sbTicketSpecificParams.ToString())
            ' Param1 carries the whole ticket payload, and the other parameters keep the template
            ' values set by InitVSSParams.
            udtParams.Param1 = sbTicketParams.ToString

            ' Update On Sales Server
            lRetCode = ssProxy.ExecVSSCmd(msTransIdTemp, "UpdateTickets", _
                                udtParams, sCommandPreParam, Outcome)
            ' The sales server's return code is passed straight back, so it can be any value
            ' ExecVSSCmd produces, not only those listed.
            Return lRetCode
        Catch excErr As Exception
            Outcome = excErr.Message.ToString
            Return -3
        Finally
            ' Finally disposes the proxy on every path inside the Try, including the -8 and -1
            ' returns.
            If ssProxy IsNot Nothing Then
                ssProxy.Dispose()
                ssProxy = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns the seats this order holds in one session. Offline orders are found by offline
    ''' transaction number and online ones by user ID, and failures are only logged.
    ''' </summary>
    Private Sub ReleaseOrderSessionSeats(ByVal SessionID As Integer)
        Dim obParam(,) As String
        Dim sOutcome As String = "OK"
        '****************************************************
        '* Return Seats For the Order back to Session
        '****************************************************
        If IsOfflineTransaction Then
            ReDim obParam(1, 2)
            obParam(0, 0) = "Cinema_strID"
            obParam(1, 0) = msCinemaID
            obParam(0, 1) = "Order_intOfflineTransNo"
            obParam(1, 1) = mnOfflineTransNo
            obParam(0, 2) = "Session_lngSessionId"
            obParam(1, 2) = SessionID
            ' The offline procedure goes through ExecuteReturnCmd with parameter names that have
            ' no "@" prefix, and any non-zero return is logged.
            If moData.ExecuteReturnCmd("spReleaseOfflineSessionSeats", obParam, sOutcome) <> 0 Then
                ErrorMgr(0, "Error Executing spReleaseOfflineSessionSeats: " & sOutcome, "Order.ReleaseOrderSessionSeats", msConfigUtilAppName)
            End If
        Else
            ReDim obParam(1, 1)
            obParam(0, 0) = "@Order_strUserId"
            obParam(1, 0) = msUserID
            obParam(0, 1) = "@Session_intID"
            obParam(1, 1) = SessionID
            ' Here only a negative result is an error, so zero affected rows is accepted, unlike
            ' in UpdateSessionSeats.
            If moData.ExecuteCmd("spReleaseOrderSessionSeats", obParam, sOutcome) < 0 Then
                ErrorMgr(0, "Error Executing spReleaseOrderSessionSeats: " & sOutcome, "Order.ReleaseOrderSessionSeats", msConfigUtilAppName)
            End If
        End If

    End Sub

    ''' <summary>
    ''' This method is Shared and opens its own DataServices for AppId, so it needs no Order
    ''' instance. Finally disposes that connection on every path, including the Exit Sub returns.
    ''' </summary>
    Private Shared Sub ReleaseBookingSessionSeats(ByVal BookingNum As Integer, ByVal TransNum As Integer, ByVal AppId As String)
        Dim obSQLUpdateCmds() As String
        Dim sOutcome As String = "OK"
        Dim moDataLocal As DataServices = New DataServices(AppId)
        Dim nCommandCount As Integer = -1
        Dim moDR As Data.SqlClient.SqlDataReader

        Try
            ReDim obSQLUpdateCmds(0)
            If moDataLocal.EstablishConnection(sOutcome) = False Then
                ErrorMgr(0, "Could Not Establish DB Connection", "Order.ReleaseBookingSessionSeats", AppId)
                Exit Sub
            End If

            ' Get the tickets as grouped by session, as quick as possible and release seats to session one query per session
            Dim sSQL As String
            Dim sSessionStrID As String
            Dim nTicketCount As Integer
            Dim sCinemaId As String

            ' Construct SQL Query
            sSQL = "SELECT OrderH_strCinemaId, OrderTH_intSessionId, Count(*) As NumTickets FROM tblOrderTicketHistory T " & _
                    "INNER JOIN tblOrderHistory O ON T.OrderH_intID = O.OrderH_intID " & _
                    "WHERE OrderTH_strStatus = 'B'"
            ' A booking number takes precedence over a transaction number. When both are zero no
            ' query runs and the problem is only logged.
            If BookingNum <> 0 Then
                sSQL &= " AND OrderH_intCalrevelBookingNumber = " & BookingNum

            ElseIf TransNum <> 0 Then
                sSQL &= " AND OrderH_intCalrevelTransNumber = " & TransNum

            Else
                ErrorMgr(0, "No Booking Identifier Passed - No Updates Possible", "Order.ReleaseBookingSessionSeats", AppId)
                Exit Sub
            End If

            ' Only tickets with status 'B' are counted, and grouping by cinema and session yields
            ' one UPDATE per session.
            sSQL &= " GROUP BY OrderH_strCinemaId, OrderTH_intSessionId"
            moDR = moDataLocal.GetDataReader(sSQL, sOutcome)
            If moDR Is Nothing Then
                ErrorMgr(0, "Could Not Open Data Reader", "Order.ReleaseBookingSessionSeats", AppId)
                Exit Sub
            End If

            'Read Records In Data Reader
            Do While moDR.Read

                ' nCommandCount starts at -1, so the first row fills index 0, the slot made by the
                ' initial ReDim.
                nCommandCount = nCommandCount + 1

                ' Get Ticket Info And Construct SQL
                sSessionStrID = CType(moDR.Item("OrderTH_intSessionId"), String)
                nTicketCount = CType(moDR.Item("NumTickets"), Integer)
                sCinemaId = CType(moDR.Item("OrderH_strCinemaId"), String)
                ' Seats are added back by the booked ticket count rather than set; three booked
                ' tickets in one session raise Session_decSeats_Available by 3. The session ID is
                ' read as text and quoted so it matches Session_strID.
                sSQL = "UPDATE tblSessions SET Session_decSeats_Available = Session_decSeats_Available + " & nTicketCount & " WHERE Cinema_strID = " & DataServices.SQLStr(sCinemaId) & " AND Session_strID = " & DataServices.SQLStr(sSessionStrID)

                ' Add To Command Buffer
                ReDim Preserve obSQLUpdateCmds(nCommandCount)
                obSQLUpdateCmds(nCommandCount) = sSQL
            Loop

            ' Close Data Reader
            moDR.Close()

            ' Update Seats Available (one update per session)
            If moDataLocal.ExecuteBuffer(obSQLUpdateCmds) = False Then
                ErrorMgr(0, "Error Executing Update Buffer Contents", "Order.ReleaseBookingSessionSeats", AppId)
            End If
        Catch excErr As Exception
            Utility.ErrorMgr(0, excErr.Message.ToString, "Order.ReleaseBookingSessionSeats", AppId)
        Finally
            ' and Dispose here
            If moDataLocal IsNot Nothing Then
                moDataLocal.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Gives every concession with an empty status the status "S", and concessions that already
    ''' have a status keep it. Nothing happens when there are no concessions.
    ''' </summary>
    Private Sub MarkConcessionsOrdered()
        Dim ocItem As Concession
        Dim sPrevOrderNo As String = ""
        Dim sPrevEventId As String = ""

        If moConcessions IsNot Nothing Then
            For Each ocItem In moConcessions
                If ocItem.OrderI_strStatus = "" Then
                    ocItem.OrderI_strStatusI = "S"
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Continue the current transaction and reset its last updated time
    ''' </summary>
    ''' <param name="Outcome">Where error result is passed back if function fails</param>
    ''' <returns>True if the transaction was continued or there was nothing to continue</returns>
    ''' <remarks></remarks>
    Public Function TransContinue(ByRef Outcome As String) As Boolean
        Dim obParams(,) As String
        Dim oErr As Exception
        Dim oReturn As Object

        Dim lRetCode As Long
        Dim udtParams As VSSParameters
        Dim sCommandPreParam As String = ""
        Dim ssProxy As ISalesSrvrProxy = Nothing

        'Default return value for Outcome is "OK"
        Outcome = "OK"

        ' if no valid transaction then nothing can be done - exit function
        If msTransIdTemp = "" And mnOfflineTransNo <= 0 Then Return True
        ' An empty cinema or client ID, or no online or offline transaction, counts as nothing to
        ' continue and returns True with Outcome "OK".
        If msCinemaID = "" Then Return True
        If msClientID = "" Then Return True

        ' moData is disposed in Finally on every call, so each call has to re-establish the
        ' database connection before using it.
        Try
            ssProxy = SalesSrvrProxy.CreateProxy(msConfigUtilAppName, msConnectionString, msUserID, _enableSalesServerDecompression)
            ' Re-establish database connection
            If EstablishDataConnection() = False Then
                Outcome = "Error Continuing Order - Could Not Connect to DB "
                Return False
            End If

            ' already established that ss is up if it was down we wouldn't be in this part of the code
            If ssProxy.Init(msCinemaID, msClientID, _
                            IsOfflineTransaction, _
                            IsOfflineUpload, _
                            False, msClientClass) Then
                'just continue the transaction on sales server
                InitVSSParams(udtParams)
                ' attempt to continue the transaction, this will succeed if the transaction exists on 
                ' calrevel, otherwise it will fail
                lRetCode = ssProxy.ExecVSSCmd(msTransIdTemp, "TransContinue", udtParams, _
                                sCommandPreParam, Outcome)
            Else
                ' When Init fails and processing goes offline, a new offline transaction number is
                ' needed. If it cannot be set the method still returns True, with Outcome "Could
                ' Not Connect To Cinema", so callers must check Outcome as well as the result.
                If ssProxy.ProcessOffline Then
                    ' If we cant put a seat back, as the new offline
                    ' transaction no. is not available, then report this back rather than the standard
                    ' error which wont give a full picture of the situation
                    If Not SetOfflineTransNo() Then
                        Outcome = "Could Not Connect To Cinema"
                        Return True
                    End If
                End If
            End If

            ' This local reset runs in every case: when the sales server continued the
            ' transaction, when processing moved offline, and when Init failed without offline
            ' processing.
            ReDim obParams(1, 0)
            obParams(0, 0) = "@UserId"
            obParams(1, 0) = UserId

            oReturn = moData.GetScalar("spTransContinue", obParams, Outcome)
            ' Success is judged by the Outcome text being "OK", not by the scalar returned.
            If Outcome <> "OK" Then
                ErrorMgr(0, "Error Resetting Transaction Time", "Order.TransContinue", msConfigUtilAppName)
                Return False
            End If
            ' spTransContinue returns the new last-updated time for this user, which is kept as
            ' the transaction's last update.
            mdTransLastUpdated = oReturn
            Return True

        Catch oErr
            ErrorMgr(0, oErr.Message.ToString, "Order.TransContinue", msConfigUtilAppName)
            Return False
        Finally
            If moData IsNot Nothing Then
                moData.Dispose()
            End If
            ' and Dispose here
            If ssProxy IsNot Nothing Then
                ssProxy.Dispose()
                ssProxy = Nothing
            End If
        End Try

    End Function
#Region "Action Calrevel Payment - New Methods to Offer Support For Calrevel Payment API"

    ''' <summary>
    ''' This is the method external payments should call to make a card payment, this function will 
    ''' call the ExecVSSCmd using the TransPayBegin, TransPayAddPaymentLine and TransPayRequest commands in order to 
    ''' attempt to reserve funds, if it is a split payment and the split payment loyalty Id has not yet been retrieved that will
    ''' happen here also. Finally all data is collected back in to the order objects following a successful payment and the funds
    ''' are claimed offline if split or confirmed live if it is a single live payment.
    ''' </summary>
    ''' <param name="BookingName">Name of customer making payment</param>
    ''' <param name="UnpaidBooking">has the customer booked an unpaid ticket</param>
    ''' <param name="CalrevelProcessedPayment">is the payment processed through calrevel</param>
    ''' <param name="OfflinePayment">is the payment an offline payment</param>
    ''' <param name="PayData">object holding all information summarising what is to be paid by what method</param>
    ''' <param name="SetMemberOnPayment">Does the call require the loyalty member to be retrieved and set on the order</param>
    ''' <param name="SplitPaymentProcess">is it a split payment process</param>
    ''' <param name="GetPrintData">Should print data be returned by the call either receipt, transaction print data or voucher data</param>
    ''' <param name="PrintTemplate">Receipt or voucher print template</param>
    ''' <param name="PrintCCReceiptOk">false if receipt was not printed </param>
    ''' <param name="PrintReceiptOk">false if transaction data was not printed</param>
    ''' <param name="PrintVoucherOk">false if voucher data was not printed</param>
    ''' <param name="Outcome">OK and some other text to say somethign has gone wrong</param>
    ''' <returns>OK variations mean go ahead and take payment from customer and pass back to server, other variations mean book unpaid or debt rejected</returns>
    ''' <remarks></remarks>
    Public Function ActionCalrevelPayment(ByVal BookingName As String, ByVal UnpaidBooking As Boolean, ByVal CalrevelProcessedPayment As Boolean, ByVal OfflinePayment As Boolean, _
                                       ByVal PayData As PaymentData, ByVal SetMemberOnPayment As Boolean, _
                                       ByVal SplitPaymentProcess As Boolean, ByVal GetPrintData As Boolean, _
                                       ByVal PrintTemplate As String, ByRef PrintCCReceiptOk As Boolean, _
                                       ByRef PrintReceiptOk As Boolean, ByRef PrintVoucherOk As Boolean, ByRef Outcome As String) As Integer

        ' Forwards with LoyaltyViaSalesServer False and with no loyalty settings or browser
        ' session.
        Return ActionCalrevelPayment(BookingName, UnpaidBooking, CalrevelProcessedPayment, OfflinePayment, _
            PayData, SetMemberOnPayment, SplitPaymentProcess, GetPrintData, PrintTemplate, PrintCCReceiptOk, _
                                  PrintReceiptOk, PrintVoucherOk, False, Nothing, Nothing, Outcome)

    End Function

    ''' <summary>
    ''' Called with an empty PaymentData object prior to all ExternalPayments being made, 
    ''' essentially it is a way of marking the start of a calrevel payment with all ExternalPayments 
    ''' It will return outcomes of threshold exceeeded and transaction limit exceeded if these conditions have been met,
    ''' it will set a loyalty member who if provided should have already been retrieved or created on sales server and sets him on the order.
    ''' </summary>
    ''' <param name="strOutcome">result of call either OK or an error text</param>
    ''' <returns>OK variations mean go ahead and take payment from customer and pass back to server, other variations mean book unpaid or debt rejected</returns>
    ''' <remarks>This function reuses the ActionCalrevelPayment logic for external payments.</remarks>
    Public Function ExternalPaymentStarting(ByRef strOutcome As String) As Integer
        ' SplitPaymentProcess is True here, so only parameter validation and PaymentStart run,
        ' with no pay request, PaymentFinish or PaymentClosing. The literal flags go to ByRef
        ' parameters as temporary copies, so their results are discarded.
        Return ActionCalrevelPayment(String.Empty, False, New PaymentData() {New PaymentData() With {.BillFullOutstandingAmount = True}}, False, _
                        True, False, String.Empty, False, False, False, strOutcome)
    End Function

    Public Function ActionCalrevelPayment(ByVal BookingName As String, ByVal UnpaidBooking As Boolean, ByRef PayDataCollection() As PaymentData, ByVal SetMemberOnPayment As Boolean, _
                                       ByVal SplitPaymentProcess As Boolean, ByVal GetPrintData As Boolean, _
                                       ByVal PrintTemplate As String, ByRef PrintCCReceiptOk As Boolean, _
                                       ByRef PrintReceiptOk As Boolean, ByRef PrintVoucherOk As Boolean, ByRef Outcome As String) As Integer

        Dim HistoryId As String = ""
        ' HistoryId is a local variable here, so this overload does not hand the history ID back
        ' to its caller.
        Return ActionCalrevelPayment(BookingName, UnpaidBooking, PayDataCollection, SetMemberOnPayment, SplitPaymentProcess, GetPrintData, PrintTemplate, PrintCCReceiptOk, PrintReceiptOk, PrintVoucherOk, HistoryId, Outcome)

    End Function

    Public Function ActionCalrevelPayment(ByVal BookingName As String, ByVal UnpaidBooking As Boolean, ByVal CalrevelProcessedPayment As Boolean, ByVal OfflinePayment As Boolean, _
                                       ByVal PayData As PaymentData, ByVal SetMemberOnPayment As Boolean, _
                                       ByVal SplitPaymentProcess As Boolean, ByVal GetPrintData As Boolean, _
                                       ByVal PrintTemplate As String, ByRef PrintCCReceiptOk As Boolean, ByRef PrintReceiptOk As Boolean, ByRef PrintVoucherOk As Boolean, ByVal LoyaltyViaSalesServer As Boolean, ByVal LoyaltyLocalSettings As String, ByVal BrowserSession As String, ByRef Outcome As String) As Integer

        ' These flags are written onto the caller's PaymentData object before it is wrapped in a
        ' one-element array.
        PayData.OfflinePayment = OfflinePayment
        PayData.PaymentProcessedThroughCalrevel = CalrevelProcessedPayment

        'Set Data
        Dim Data() As PaymentData = {PayData}
        Dim HistoryId As String = ""
        Return ActionCalrevelPayment(BookingName, UnpaidBooking,
                                  Data, SetMemberOnPayment,
                                  SplitPaymentProcess, GetPrintData,
                                  PrintTemplate,
                                  PrintCCReceiptOk, PrintReceiptOk,
                                  PrintVoucherOk, HistoryId,
                                  LoyaltyViaSalesServer,
                                  LoyaltyLocalSettings,
                                  BrowserSession, Outcome)

    End Function

    Public Function ActionCalrevelPayment(ByVal BookingName As String, ByVal UnpaidBooking As Boolean, ByRef PayDataCollection() As PaymentData, ByVal SetMemberOnPayment As Boolean, _
                                       ByVal SplitPaymentProcess As Boolean, ByVal GetPrintData As Boolean, _
                                       ByVal PrintTemplate As String, ByRef PrintCCReceiptOk As Boolean, _
                                       ByRef PrintReceiptOk As Boolean, ByRef PrintVoucherOk As Boolean, ByRef HistoryId As String, ByRef Outcome As String) As Integer

        Return ActionCalrevelPayment(BookingName, UnpaidBooking, PayDataCollection, SetMemberOnPayment, SplitPaymentProcess, _
                                  GetPrintData, PrintTemplate, PrintCCReceiptOk, PrintReceiptOk, PrintVoucherOk, HistoryId, _
                                  False, Nothing, Nothing, Outcome)

    End Function

    Public Function ActionCalrevelPayment(ByVal BookingName As String, ByVal UnpaidBooking As Boolean, ByRef PayDataCollection() As PaymentData, ByVal SetMemberOnPayment As Boolean, _
                                      ByVal SplitPaymentProcess As Boolean, ByVal GetPrintData As Boolean, _
                                      ByVal PrintTemplate As String, ByRef PrintCCReceiptOk As Boolean, _
                                      ByRef PrintReceiptOk As Boolean, ByRef PrintVoucherOk As Boolean, ByRef HistoryId As String, ByVal LoyaltyViaSalesServer As Boolean, ByVal LoyaltyLocalSettings As String, ByVal BrowserSession As String, ByRef Outcome As String) As Integer
        Return ActionCalrevelPayment(BookingName, UnpaidBooking, PayDataCollection, SetMemberOnPayment, SplitPaymentProcess, _
                                  GetPrintData, PrintTemplate, PrintCCReceiptOk, PrintReceiptOk, PrintVoucherOk, HistoryId, _
                                  LoyaltyViaSalesServer, LoyaltyLocalSettings, BrowserSession, False,
                                  Outcome)
    End Function

    Public Function ActionCalrevelPayment(BookingName As String,
                                       UnpaidBooking As Boolean,
                                       ByRef PayDataCollection() As PaymentData,
                                       SetMemberOnPayment As Boolean,
                                       SplitPaymentProcess As Boolean,
                                       GetPrintData As Boolean,
                                       PrintTemplate As String,
                                       ByRef PrintCCReceiptOk As Boolean,
                                       ByRef PrintReceiptOk As Boolean,
                                       ByRef PrintVoucherOk As Boolean,
                                       ByRef HistoryId As String,
                                       LoyaltyViaSalesServer As Boolean,
                                       LoyaltyLocalSettings As String,
                                       BrowserSession As String,
                                       PrintTickets As Boolean,
                                       ByRef Outcome As String) As Integer
        Return ActionCalrevelPayment(BookingName,
                                  UnpaidBooking,
                                  PayDataCollection,
                                  SetMemberOnPayment,
                                  SplitPaymentProcess,
                                  GetPrintData,
                                  PrintTemplate,
                                  PrintCCReceiptOk,
                                  PrintReceiptOk,
                                  PrintVoucherOk,
                                  HistoryId,
                                  LoyaltyViaSalesServer,
                                  LoyaltyLocalSettings,
                                  BrowserSession,
                                  PrintTickets,
                                  False,
                                  Outcome)
    End Function

    Public Function ActionCalrevelPayment(BookingName As String,
                                       UnpaidBooking As Boolean,
                                       ByRef PayDataCollection As PaymentData(),
                                       SetMemberOnPayment As Boolean,
                                       SplitPaymentProcess As Boolean,
                                       GetPrintData As Boolean,
                                       PrintTemplate As String,
                                       ByRef PrintCCReceiptOk As Boolean,
                                       ByRef PrintReceiptOk As Boolean,
                                       ByRef PrintVoucherOk As Boolean,
                                       ByRef HistoryId As String,
                                       LoyaltyViaSalesServer As Boolean,
                                       LoyaltyLocalSettings As String,
                                       BrowserSession As String,
                                       PrintTickets As Boolean,
                                       GenerateConcessionVoucherPrintStream As Boolean,
                                       ByRef Outcome As String) As Integer
        ' Overloads without a request object end here. The options are gathered into the request,
        ' and the collection and ByRef results pass through unchanged.
        Return ActionCalrevelPayment(New ActionCalrevelPaymentRequest(BookingName,
                                                                UnpaidBooking,
                                                                SetMemberOnPayment,
                                                                SplitPaymentProcess,
                                                                GetPrintData,
                                                                PrintTemplate,
                                                                LoyaltyViaSalesServer,
                                                                LoyaltyLocalSettings,
                                                                BrowserSession,
                                                                PrintTickets,
                                                                GenerateConcessionVoucherPrintStream,
                                                                True),
                                  PayDataCollection,
                                  PrintCCReceiptOk,
                                  PrintReceiptOk,
                                  PrintVoucherOk,
                                  HistoryId,
                                  Outcome)
    End Function

    Public Function ActionCalrevelPayment(actionCalrevelPaymentRequest As ActionCalrevelPaymentRequest,
                                       ByRef PayDataCollection() As PaymentData,
                                       ByRef PrintCCReceiptOk As Boolean,
                                       ByRef PrintReceiptOk As Boolean,
                                       ByRef PrintVoucherOk As Boolean,
                                       ByRef HistoryId As String,
                                       ByRef Outcome As String) As Integer
        ' ErrorDescription defaults to an empty string for callers that do not ask for it.
        Return ActionCalrevelPayment(actionCalrevelPaymentRequest,
                                  PayDataCollection,
                                  PrintCCReceiptOk,
                                  PrintReceiptOk,
                                  PrintVoucherOk,
                                  HistoryId,
                                  Outcome,
                                  String.Empty)
    End Function

    ''' <summary>
    ''' The steps must run in this order: validate, PaymentStart, then for non-split payments the
    ''' pay request, optional membership activation, PaymentFinish and PaymentClosing. With
    ''' SplitPaymentProcess True the method returns PaymentStart's code and leaves HistoryId as
    ''' passed in.
    ''' </summary>
    Public Function ActionCalrevelPayment(actionCalrevelPaymentRequest As ActionCalrevelPaymentRequest,
                                       ByRef PayDataCollection() As PaymentData,
                                       ByRef PrintCCReceiptOk As Boolean,
                                       ByRef PrintReceiptOk As Boolean,
                                       ByRef PrintVoucherOk As Boolean,
                                       ByRef HistoryId As String,
                                       ByRef Outcome As String,
                                       ByRef ErrorDescription As String) As Integer
        Dim nHistoryId As Integer = 0
        Dim nRetCode As Integer
        Dim sTransId As String = ""
        Dim nParamValidateRetCode As Integer

        '1. Perform initial parameters validation
        nParamValidateRetCode = ValidateActionCalrevelPaymentParams(actionCalrevelPaymentRequest.UnpaidBooking, PayDataCollection)
        ' Validation failures return before anything is sent to the sales server.
        If nParamValidateRetCode <> 0 Then Return nParamValidateRetCode

        '2. Start the payment with call to ExecVsscmd
        nRetCode = PaymentStart(actionCalrevelPaymentRequest.UnpaidBooking, PayDataCollection, actionCalrevelPaymentRequest.SetMemberOnPayment, actionCalrevelPaymentRequest.GetPrintData, Outcome)
        If nRetCode <> 0 Then Return nRetCode

        '3. If required iterate through payment data entries and request payment
        If actionCalrevelPaymentRequest.SplitPaymentProcess = False Then
            nRetCode = PaymentMakePayRequest(actionCalrevelPaymentRequest.BookingName,
                                             actionCalrevelPaymentRequest.UnpaidBooking,
                                             PayDataCollection,
                                             True,
                                             actionCalrevelPaymentRequest.GetPrintData,
                                             actionCalrevelPaymentRequest.UserLanguageTag,
                                             PrintCCReceiptOk,
                                             sTransId,
                                             nHistoryId,
                                             Outcome,
                                             True)
            ' if we have successfully made a payment against an order containing the loyalty membership activation concession then
            ' - retreive the loyalty member to be activated
            ' - create a request with the member to be activated
            ' - update the loyalty member
            ' - set the member on the order
            ' - mark the loyalty member
            Select Case nRetCode
                ' Only a zero code from the pay request goes on to activation and PaymentFinish.
                ' Any other code goes straight to PaymentClosing unchanged.
                Case 0
                    ' Activation only runs after the pay request has returned 0 and before
                    ' PaymentFinish, so a membership is only activated for an order whose payment
                    ' was requested.
                    If OrderRequiresLoyaltyMembershipActivation() Then
                        'ProcessPaidMembershipActivation does "the real work" of activating a paid membership
                        '- Creates Loyalty Activate message
                        '- Updates the Loyalty Member on the Loyalty server to activate it
                        If ProcessPaidMembershipActivation(actionCalrevelPaymentRequest.LoyaltyViaSalesServer, actionCalrevelPaymentRequest.LoyaltyLocalSettings, actionCalrevelPaymentRequest.BrowserSession, Outcome) Then
                            ' Member info and the membership purchase flag are only set when
                            ' LoyaltyMemberData is present after activation.
                            If Me.LoyaltyMemberData IsNot Nothing Then
                                SetMemberInfo(True)
                                mbIsLoyaltyMembershipPurchase = True
                            End If
                        Else
                            Utility.ErrorMgr(-1, Outcome, "ActionCalrevelPayment")
                            ' When activation fails PaymentFinish does not run; PaymentClosing
                            ' clears the charged payment as for any -15.
                            Return PaymentClosing(-15, PayDataCollection, sTransId, Outcome)
                        End If

                    End If

                    nRetCode = PaymentFinish(actionCalrevelPaymentRequest.BookingName,
                                             actionCalrevelPaymentRequest.UnpaidBooking,
                                             PayDataCollection,
                                             actionCalrevelPaymentRequest.GetPrintData,
                                             actionCalrevelPaymentRequest.PrintTemplate,
                                             PrintReceiptOk,
                                             PrintVoucherOk,
                                             sTransId,
                                             nHistoryId,
                                             actionCalrevelPaymentRequest.PrintTickets,
                                             actionCalrevelPaymentRequest.GenerateConcessionVoucherPrintStream,
                                             actionCalrevelPaymentRequest.PrintReceipt,
                                             Outcome,
                                             actionCalrevelPaymentRequest.UserLanguageTag,
                                             ErrorDescription)
                    If nRetCode = 0 Then
                        Dim oObj As PaymentData
                        'Update the status of payments without a status field so not updated to NA on last Request
                        For Each oObj In PayDataCollection
                            If oObj.PaymentStatus = "" Then
                                oObj.PaymentStatusI = "NA"
                                UpdatePaymentLine(oObj)
                            End If
                        Next
                    End If
            End Select

            '4. Cleardown any uncompleted transaction - log error on negative retcode returned
            nRetCode = PaymentClosing(nRetCode, PayDataCollection, sTransId, Outcome)

            '5. Return the history id when the payment succeeded
            If nRetCode = 0 Then
                ' HistoryId is only written when the code left after PaymentClosing is 0.
                HistoryId = nHistoryId.ToString
            End If
        End If

        Return nRetCode

    End Function

    ''' <summary>
    ''' Returns 0 when the parameters are valid. It returns -45 when a line saves its card to a
    ''' wallet without a loyalty member ID, and -46 when a banned member attempts an unpaid booking.
    ''' The wallet check runs first, so -45 wins if both apply.
    ''' </summary>
    Private Function ValidateActionCalrevelPaymentParams(ByVal unpaidBooking As Boolean, payDataCollection() As PaymentData) As Integer
        'The LoyaltyMemberID must come from the PaymentData entry's PaymentExtraParams when this feature is
        'being used by a non-Digital channel.
        For Each payData In payDataCollection
            If payData Is Nothing Then Continue For
            If payData.SaveCardToWallet Then

                Dim strLoyaltyMemberId As String

                'if the LoyaltyMemberData IS NOT Nothing then it means the code is in the
                'Digital ActionCalrevelPayment code path, ie: coming from the Digital's checkout page
                'so, assign the LoyaltyMemberId from the logged-in LoyaltyMemberData
                If Me.LoyaltyMemberData IsNot Nothing Then
                    ' A logged-in member takes precedence over any LOYALTY_MEMBERID in the
                    ' payment's extra parameters.
                    strLoyaltyMemberId = Me.LoyaltyMemberData.MemberID
                Else
                    'if the LoyaltyMemberData is Nothing it's a non-digital case
                    'pick up the LoyaltyMemberId from the PaymentExtraParams
                    strLoyaltyMemberId = payData.PaymentExtraParams("LOYALTY_MEMBERID")
                End If

                If String.IsNullOrEmpty(strLoyaltyMemberId) Then
                    Return -45
                End If

            End If
        Next payData


        'Secondly, Banned customers should not be allowed to do unpaid booking
        If unpaidBooking AndAlso Me.LoyaltyMemberData IsNot Nothing AndAlso Me.LoyaltyMemberData.IsBannedFromMakingUnpaidBookings Then
            Return -46
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Attempt to activate a paid membership
    ''' </summary>
    ''' <param name="Outcome"> Will contain the error or the outcome of the method</param>
    ''' <returns>True on success,
    ''' False if a problem occurs or any WS return codes are not 0</returns>

    Private Function ProcessPaidMembershipActivation(ByVal LoyaltyViaSalesServer As Boolean, ByVal LoyaltyLocalSettings As String, ByVal BrowserSession As String, ByRef Outcome As String) As Boolean

        Dim WebClientRtn As Integer, LoyaltyRtn As Integer
        Dim MsgBuild As MsgBuilder = Nothing
        Dim LoyaltyMemberToBeActivated As LoyaltyMember = Nothing
        MsgBuild = Nothing

        ''Get the member to be Activated
        LoyaltyMemberToBeActivated = GetLoyaltyMemberDataToBeActivated()

        ' The member to activate is fetched separately from LoyaltyMemberData. If it cannot be
        ' loaded, nothing is sent to loyalty.
        If LoyaltyMemberToBeActivated Is Nothing Then
            Outcome = "Could not retreive or load the loyalty member to be activated"
            Return False
        End If


        'Create the request for activation
        MsgBuild = New MsgBuilder()
        ' The activate message is built first and its sub-nodes are added to it afterwards.
        MsgBuild.BuildActivateMember(LoyaltyMemberToBeActivated, True, "")
        MsgBuild.BuildActivateMemberSubNodes(LoyaltyMemberToBeActivated, True, True, True)

        ''Fetch and update the member object in loyalty
        WebClientRtn = UpdateLoyaltyMember(msUserID, MsgBuild, LoyaltyRtn, LoyaltyViaSalesServer, LoyaltyLocalSettings, BrowserSession, Outcome)
        ' Activation succeeds only when both the web client code and the loyalty code are zero. On
        ' failure Outcome is replaced with both codes, so any text set by UpdateLoyaltyMember is
        ' not kept.
        If WebClientRtn = 0 And LoyaltyRtn = 0 Then
            Return True
        Else
            'Append outcome with WebClient and Loyalty Return code for debug purposes
            Outcome = String.Format("Loyalty member activation failed with web client return code: {0}, and loyalty return code: {1}", WebClientRtn, LoyaltyRtn)
            Return False
        End If

    End Function
    ''' <summary>
    ''' Checks if a Loyalty membership purchase is in the concessions, which will require a membership activation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OrderRequiresLoyaltyMembershipActivation() As Boolean

        ' An order without concessions needs no activation, and a single concession flagged for
        ' paid membership activation is enough.
        If Me.moConcessions Is Nothing Then Return False

        Dim concessionList As List(Of Concession) = moConcessions.Cast(Of Concession)().ToList()

        Return concessionList.Any(Function(concession As Concession) concession.IsLoyaltyMembershipActivation)

    End Function

#End Region

End Class
