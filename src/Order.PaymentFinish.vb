Imports System.Web
Imports System.Xml
Imports Calrevel.Connect.WebClient.Interfaces
Imports Calrevel.Connect.WebClient.Loggers
Imports Calrevel.Connect.WebClient.Services
Imports Calrevel.ServiceLocation
Imports visCommon
Imports visProcessTask
Imports visVSSDataContract
Imports visVSSProxy
Imports System.Runtime.InteropServices
Imports visOrderDetails

' This class holds order information which is gathered and ultimately passed to the Cinema to order tickets for a session

Partial Public Class Order
    Implements IDisposable


#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' Returns 0 on success. It returns -2 or -1 when the DB or cinema can't be reached for an
    ''' unpaid booking, and -15 when an error follows a customer charge. It returns 5 when an unpaid
    ''' booking is reversed, -3 on an exception for an unpaid booking, and -99 for offline
    ''' transactions. Outcome always carries the reason text.
    ''' </summary>
    Friend Function PaymentFinish(ByVal BookingName As String, ByVal UnpaidBooking As Boolean, ByRef PayDataCollection() As PaymentData, ByVal GetPrintData As Boolean, ByVal PrintTemplate As String, ByRef PrintReceiptOk As Boolean, ByRef PrintVoucherOk As Boolean, ByVal CardNumber As String, ByVal HistoryID As Integer, ByVal PrintTickets As Boolean, ByVal GenerateConcessionVoucherPrintStream As Boolean, ByVal PrintReceipt As Boolean, ByRef Outcome As String, Optional UserLanguageTag As String = "", Optional ByRef ErrorDescription As String = "") As Integer

        ' The proxy is created before the Try so that the Finally block can dispose it on every
        ' path.
        Dim SalesServerProxy As ISalesSrvrProxy = SalesSrvrProxy.CreateProxy(msConfigUtilAppName, msConnectionString, msUserID, _enableSalesServerDecompression)
        Dim VSSResponse As String = "", VSSParams As Utility.VSSParameters, ExpectedPrintItems As Integer
        Dim PrintStream As String = "", PrintData As Collection = Nothing
        Dim PersistOutcome As String = ""
        Dim theDirectTicketingClient = GetSalesServerProxy()
        Dim theSessionTicketTypeRepository =
            ServiceLocator.Current.Get(Of IWebClientSessionTicketTypeRepository)()

        Dim theLoyaltySettingService = ServiceLocator.Current.Get(Of IWebClientLoyaltyCommunicationSettings)()

        Try

            ' When loyalty is on but no member is set, the member is taken from the first ticket
            ' that carries a member card.
            If (theLoyaltySettingService.IsLoyaltyIntegrationEnabled AndAlso LoyaltyMemberData Is Nothing) Then
                Dim ticket = AllTickets.FirstOrDefault(Function(t) t.MemberCard IsNot Nothing)
                If (ticket IsNot Nothing) Then
                    Me.SetMemberInfo(Nothing, False, ticket.MemberCard, Nothing, Nothing, False)
                End If
            End If

            ' For an unpaid booking nothing has been charged, so it returns without logging. A
            ' paid booking has already been charged, so the failure is logged as a post-charge
            ' error and the payment status is recorded.
            If Not EstablishDataConnection() Then

                Outcome = "Could Not Connect to DB to finish payment"

                If UnpaidBooking Then
                    Return -2
                Else
                    Outcome = "Error Encountered Post Customer Charge. " & Outcome
                    Utility.ErrorMgr(0, Outcome, "Order.ActionCalrevelPaymentFinish", msConfigUtilAppName)
                    LogPostChargeError("Payment Finish", GetPaymentLogDataForTransaction(BookingName, UnpaidBooking, PayDataCollection))
                    SetPaymentStatus(True, True, True, False, True, HistoryID, Outcome)
                    Return -15
                End If

            End If

            ' When an unpaid booking is allowed. If its been allowed then ensure the PaymentData collection reflects this
            ' as it flows into the transaction summary tables. To avoid spaghetti the status of this scenario have been
            ' set at the shopping basket (sessions) and flow through from the previous Order page. This ensures accurate and
            ' consistent status across the whole application and now set to actual not expected.
            'So we should look at what the status is actually here this is different from the price.asp screen
            Dim ForceUnPaid As Boolean = False

            ' The force-unpaid flag is honoured only when there is exactly one payment. With split
            ' payments it is ignored.
            If PayDataCollection.Length = 1 Then
                ForceUnPaid = PayDataCollection(0).HonourForceUnpaidFlag
            End If

            If ForceUnPaid = True Then
                CheckForceUnpaidSetting(UnpaidBooking, Outcome)
            End If

            ' Establish connection with Cinema
            If IsOfflineTransaction = False Then
                If Not SalesServerProxy.Init(msCinemaID, msClientID, IsOfflineTransaction, IsOfflineUpload, False, msClientClass) Then

                    ' SetOfflineTransNo may switch the order to offline. IsOfflineTransaction is
                    ' therefore read again, and the failed connection is fatal only while it is
                    ' still False.
                    If SalesServerProxy.ProcessOffline Then SetOfflineTransNo()

                    If IsOfflineTransaction = False Then

                        Outcome = "Could Not Connect To Cinema to finish order"

                        If UnpaidBooking Then
                            Return -1
                        Else
                            Outcome = "Error Encountered Post Customer Charge. " & Outcome
                            Utility.ErrorMgr(0, Outcome, "Order.ActionCalrevelPaymentFinish", msConfigUtilAppName)
                            LogPostChargeError("Payment Finish", GetPaymentLogDataForTransaction(BookingName, UnpaidBooking, PayDataCollection))
                            SetPaymentStatus(True, True, True, False, True, HistoryID, Outcome)
                            Return -15
                        End If
                    End If
                End If
            End If

            ' Allocate a VSS structure to hold our input paramaters
            Utility.InitVSSParams(VSSParams)

            'Check if we need to obtain the print data
            If GetPrintData Then

                'If the call centre client exists then print from there
                If Utility.CheckClientExists("visCallCentre.dll") Then

                    PrintStream = ""
                    If IsOfflineTransaction = False Then

                        ' Initialise VSS input params
                        Utility.InitVSSParams(VSSParams)
                        VSSParams.Param1 = PrintTemplate

                        'Send the GetReceiptPrintStream command to get the receipt print data for Print Option 6
                        ExpectedPrintItems = SalesServerProxy.ExecVSSCmd(msTransIdTemp, "GetReceiptPrintStream", VSSParams, VSSResponse, Outcome)
                        Select Case ExpectedPrintItems

                            ' ExecVSSCmd returns 0 on success. PrintData is a 1-based Collection.
                            Case 0
                                ' Parse response from VSS
                                If Not SalesServerProxy.ParseVSSReturn(VSSResponse, PrintData, Outcome) Then
                                    PrintReceiptOk = False
                                    Utility.ErrorMgr(0, "Could not parse data returned from SalesSrvr method GetReceiptPrintStream" & vbCrLf & "Outcome: " & Outcome, "Order.ActionCalrevelPaymentFinish", msConfigUtilAppName)
                                ElseIf Len(PrintData(1)) = 0 Then
                                    PrintReceiptOk = False
                                    Utility.ErrorMgr(0, "No print data returned from SalesSrvr method GetReceiptPrintStream", "Order.ActionCalrevelPaymentFinish", msConfigUtilAppName)
                                Else
                                    PrintStream = PrintData(1)
                                    PrintReceiptOk = True
                                End If

                            Case Else
                                If SalesServerProxy.ProcessOffline Then SetOfflineTransNo()
                                If IsOfflineTransaction = False Then
                                    PrintReceiptOk = False
                                Else
                                    PrintReceiptOk = True
                                End If

                        End Select
                    Else
                        PrintReceiptOk = True
                    End If

                    ' Offline, or when the receipt call returned nothing but was still flagged OK,
                    ' a print stream is built locally instead.
                    If PrintStream = "" And PrintReceiptOk Then PrintStream = OfflineCreatePrintStream(PrintTemplate, "R"c)

                    If PrintStream <> "" Then
                        ' The save is retried once. A second failure only clears PrintReceiptOk
                        ' and never stops the order.
                        If Not SavePrintStream(Outcome, PrintStream, "R", "") Then
                            ' First attempt failed, try again

                            If Not SavePrintStream(Outcome, PrintStream, "R", "") Then
                                'Failed twice, cannot print receipt
                                PrintReceiptOk = False
                                Utility.ErrorMgr(0, "Couldn't save print data returned from SalesSrvr method GetReceiptPrintStream to VISTAIT", "Order.ActionCalrevelPaymentFinish", msConfigUtilAppName)
                            End If
                        End If
                    End If

                End If

                ' We need a printable voucher and ticket data in order to print tickets.
                PrintStream = ""
                If IsOfflineTransaction = False Then

                    ' Initialise VSS input params
                    Utility.InitVSSParams(VSSParams)
                    VSSParams.Param1 = PrintTemplate
                    VSSParams.Param2 = ""   'Dont want to print voucher with Booking Number as a voucher of type "Print UPOC on Receipt (VchS_chrType = P) can generate a BookingNumber
                    VSSParams.Param3 = If(PrintReceipt = True, "Y", "N")
                    ' This flag is inverted: "Y" is sent when tickets are not to be printed,
                    ' whereas Param3 is "Y" when the receipt is to be printed.
                    VSSParams.Param4 = If(PrintTickets = False, "Y", "N")

                    ' Send the GetTicketPrintData command to get ticket data. 
                    ExpectedPrintItems = SalesServerProxy.ExecVSSCmd(msTransIdTemp, "GetTicketPrintData", VSSParams, VSSResponse, Outcome)

                    Select Case ExpectedPrintItems

                        Case 0
                            ' Now expected print items has no timing relevance, derive it from GetTicketPrintData result
                            Dim nLoop As Integer = 0, nPos As Integer = 0
                            Dim VSSStr As String
                            VSSStr = ""
                            VSSStr = VSSResponse
                            ' The printed item count is the fifth pipe-delimited field of the raw
                            ' response. Each pass drops everything up to and including the next
                            ' "|". For example, "a|b|c|d|7|x" becomes "7|x" after four passes,
                            ' then "7", so 7 items. A non-numeric field makes CInt throw, which
                            ' ends in the Catch below.
                            For nLoop = 1 To 4
                                nPos = InStr(1, VSSStr, "|")
                                VSSStr = Right$(VSSStr, Len(VSSStr) - nPos)
                            Next nLoop
                            nPos = InStr(1, VSSStr, "|")
                            VSSStr = Mid$(VSSStr, 1, nPos - 1)
                            mnPrintItemsReceived = CInt(VSSStr)

                            ' Parse response from VSS
                            If Not SalesServerProxy.ParseVSSReturn(VSSResponse, PrintData, Outcome) Then
                                PrintVoucherOk = False
                                Utility.ErrorMgr(0, "Could not parse data returned from SalesSrvr method GetReceiptPrintStream" & vbCrLf & "Outcome: " & Outcome, "Order.ActionCalrevelPaymentFinish", msConfigUtilAppName)
                            Else
                                ' All parsed items are joined back with "|" so the whole ticket
                                ' print data is saved as one stream.
                                PrintStream = String.Join("|", PrintData.OfType(Of String).ToArray)
                                If Len(PrintStream) = 0 Then
                                    PrintVoucherOk = False
                                    Utility.ErrorMgr(0, "No print data returned from SalesSrvr method GetReceiptPrintStream", "Order.ActionCalrevelPaymentFinish", msConfigUtilAppName)
                                Else
                                    PrintVoucherOk = True
                                End If
                            End If
                        Case Else
                            If SalesServerProxy.ProcessOffline Then SetOfflineTransNo()

                            If IsOfflineTransaction Then
                                PrintVoucherOk = True
                            Else
                                PrintVoucherOk = False
                            End If

                    End Select

                Else
                    ' No SalesServerProxy call is taking place
                    PrintVoucherOk = True

                End If

                If PrintVoucherOk And PrintStream = "" Then PrintStream = OfflineCreatePrintStream(PrintTemplate, "V"c)

                If PrintStream <> "" Then
                    If Not SavePrintStream(Outcome, PrintStream, "V", BookingName) Then
                        ' First attempt failed, try again

                        If Not SavePrintStream(Outcome, PrintStream, "V", BookingName) Then
                            ' Failed twice, cannot print voucher
                            PrintVoucherOk = False
                            Utility.ErrorMgr(0, "Couldn't save print data returned from SalesSrvr method GetReceiptPrintStream to VISTAIT", "Order.ActionCalrevelPaymentFinish", msConfigUtilAppName)
                        End If
                    End If
                End If

                'Gets voucher template and holds it in the database for printing
                Dim ConcessionPrintItems As Integer = Vss.ConcessionPrinting.SaveConcessionPrintStreams(Me, PrintTemplate, moData, msConfigUtilAppName)
                If ConcessionPrintItems >= 0 Then
                    mnPrintItemsReceived = ConcessionPrintItems
                End If

            End If

            ' Print items are recorded only when there are some. Unpaid bookings persist the whole
            ' order; paid ones only update the history row.
            If mnPrintItemsReceived > 0 Then
                If UnpaidBooking Then
                    PersistOrder(PersistOutcome)
                Else
                    UpdateHistoryPrintItems(HistoryID, mnPrintItemsReceived)
                End If
            End If

            If IsOfflineTransaction Then
                Utility.ErrorMgr(-99, "Offline Transactions denied. Design review required before reinstatement.", "Order.ActionCalrevelPaymentFinish")
                Return -99
            End If

            ' Unpaid bookings are currently persisted here, if there is an error abort the transaction
            If UnpaidBooking Then
                ' Unpaid bookings are persisted before TransComplete. If that fails, the cinema
                ' order is cancelled and 5 is returned instead of completing.
                If Not PersistSale(PersistOutcome, HistoryID, CardNumber, "N") Then
                    Outcome = "Error Persisting Sales History, Unpaid Booking Cancelled at Cinema"
                    Utility.ErrorMgr(0, Outcome, "Order.ActionCalrevelPaymentFinish", msConfigUtilAppName)
                    CancelOrder(SalesServerProxy, PersistOutcome)
                    Return 5 'Reversal
                End If
            End If

            ' Send order to cinema to complete the transaction

            Dim ReturnValueTransComplete As Integer

            If IsOfflineTransaction Then

                ' does not call through to the Sales Server and does not parse the transcomplete response
                ReturnValueTransComplete = 0

            Else

                ' Initialise VSS input params
                Utility.InitVSSParams(VSSParams)

                ' Its a "normal" order, issue TransComplete command
                If String.IsNullOrEmpty(GroupBookingId) Then

                    ' The cinema receives the print item count worked out above, so this must stay
                    ' after the print data steps.
                    VSSParams.Param1 = mnPrintItemsReceived
                    If UnpaidBooking Then
                        VSSParams.Param2 = "Y"
                    End If

                    ' "Param3" is "pax number override" which we don't use
                    ' "Param4" carries some other info - if it is not empty, an error is returned
                    VSSParams.Param4 = $"|LangIETFCode={UserLanguageTag}|"

                    ' The diagnostic log scope covers only the TransComplete call.
                    Using (New DiagnosticLogger("TransComplete").WithKeyValue("UserSessionId", UserId).WithKeyValue("TransIdTemp", TransIdTemp))
                        ReturnValueTransComplete = SalesServerProxy.ExecVSSCmd(msTransIdTemp, "TransComplete", VSSParams, VSSResponse, Outcome)
                    End Using
                    ' On failure, the first parsed item becomes ErrorDescription, with Nothing
                    ' turned into "".
                    If (ReturnValueTransComplete <> 0) Then
                        SalesServerProxy.ParseVSSReturn(VSSResponse, PrintData, Outcome)
                        If (PrintData IsNot Nothing) Then
                            ErrorDescription = If(PrintData(1), "")
                        End If
                    End If
                Else
                    ' Group booking order - issue CompleteGroupBooking command
                    VSSParams.Param1 = GroupBookingId
                    VSSParams.Param2 = mnPrintItemsReceived
                    ReturnValueTransComplete = SalesServerProxy.ExecVSSCmd(msTransIdTemp, "CompleteGroupBooking", VSSParams, VSSResponse, Outcome)

                    If ReturnValueTransComplete = 0 Then
                        ' OK. Get booking no etc from VSS response.
                        SalesServerProxy.ParseVSSReturn(VSSResponse, PrintData, Outcome)
                        ' For group bookings the parsed response is 1-based: item 1 is the group
                        ' booking id, item 2 the booking number and item 3 the booking id.
                        msGroupBookingId = PrintData(1)
                        mnCalrevelBookingNumber = PrintData(2)
                        msCalrevelBookingId = PrintData(3)
                    End If

                End If
            End If

            'Check transaction was created (Failure here can occur because of invalid session present in Calrevel DB)
            'Check if TransComplete failed
            If ReturnValueTransComplete <> 0 Then
                ' transaction failed at Cinema. All "offline" cleaning up was done above

                If IsOfflineTransaction Then

                    Return 0

                Else

                    ' A paid order that fails here can't be cancelled automatically, so it is
                    ' logged as a post-charge error and returns -15. An unpaid one is cancelled at
                    ' the cinema instead.
                    If UnpaidBooking = False Then
                        Outcome = "Error Transferring Order into Transaction tables at Cinema: VSS Return: " & ReturnValueTransComplete & " Customer Charged"
                        Utility.ErrorMgr(0, Outcome, "Order.ActionCalrevelPaymentFinish", msConfigUtilAppName)
                        LogPostChargeError("Payment Finish - TransComplete", GetPaymentLogDataForTransaction(BookingName, UnpaidBooking, PayDataCollection))
                        SetPaymentStatus(True, True, True, False, True, HistoryID, Outcome)
                        Return -15
                    Else

                        ' Sets cinema transaction to be cancelled
                        If CancelOrder(SalesServerProxy, Outcome) Then
                            Outcome = "Error Finalising Order at Cinema - Unpaid Booking - Order Cancelled at Cinema"
                        Else
                            Outcome = "Error Finalising Order at Cinema - Unpaid Booking - Order Cancellation at Cinema Failed (msg: " & Outcome & ")"
                        End If

                        SetPaymentStatus(True, True, True, False, True, HistoryID, Outcome)
                        Utility.ErrorMgr(0, Outcome, "Order.ActionCalrevelPaymentFinish", msConfigUtilAppName)
                        Return 5 ' Reversal

                    End If  'UnpaidBooking
                End If 'IsOffilineTransaction
                Exit Function

            End If ' ReturnValueTransComplete <> 0

            If GenerateConcessionVoucherPrintStream Then
                Dim VSSPrinterType As String = String.Format("|PrinterType|{0}|VouchersOnly|Y|", PrintTemplate)
                ' This needs CalrevelBookingNumber, so it must run after TransComplete or
                ' CompleteGroupBooking succeeds. A failure here is only logged, and the order
                ' still returns 0.
                Dim vouchResponse = theDirectTicketingClient.GetBookingsPickupPrintStream(VSSPrinterType, "", CalrevelBookingNumber.ToString, False, False, "")
                If vouchResponse.Succeeded Then
                    If (vouchResponse.ReceiptPrintStream.Count > 0) Then
                        If Not SavePrintStream(Outcome, vouchResponse.ReceiptPrintStream(0), "I", BookingName) Then
                            ' First attempt failed, try again
                            If Not SavePrintStream(Outcome, vouchResponse.ReceiptPrintStream(0), "I", BookingName) Then
                                ' Failed twice, cannot print voucher
                                PrintVoucherOk = False
                                Utility.ErrorMgr(0, "Couldn't save print data returned from SalesSrvr method GetBookingsPickupPrintStreamResponse to VISTAIT", "Order.ActionCalrevelPaymentFinish", msConfigUtilAppName)
                            End If
                        End If
                    End If
                Else
                    Utility.ErrorMgr(0, "An error occured when calling Sales Server GetBookingsPickupPrintStream.  See Sales Server logs for details.", "Order.ActionCalrevelPaymentFinish", msConfigUtilAppName)
                End If

            End If
            ' All complete.
            SetPaymentStatus(True, True, True, True, True, HistoryID, "")

            ' The temporary transaction id is cleared so that this order can't be added to or
            ' completed again.
            Sessions.AllCancelled()

            ' Clear CalrevelIT TempID to bar any future additions/completes
            msTransIdTemp = ""
            ' Clear Offline tarnsaction number if using offline integration
            mnOfflineTransNo = 0

            Outcome = "OK"
            Return 0

        Catch Ex As Exception

            ' Paid orders report -15 so the charge is followed up. Unpaid orders are cleared and
            ' aborted with -3.
            If UnpaidBooking = False Then
                Outcome = "Error Encountered Post Customer Charge. Unexpected Error encountered during order completion - " & Ex.Message.ToString
                Utility.ErrorMgr(0, Outcome, "Order.ActionCalrevelPaymentFinish", msConfigUtilAppName)
                LogPostChargeError("Payment Finish - VB Exception: " & Ex.Message.ToString, GetPaymentLogDataForTransaction(BookingName, UnpaidBooking, PayDataCollection))
                SetPaymentStatus(True, True, True, False, True, HistoryID, Outcome)
                Return -15
            Else
                Outcome = "Error Encountered - Unpaid Booking: " & Ex.Message.ToString
                Utility.ErrorMgr(0, Outcome, "Order.ActionCalrevelPaymentFinish", msConfigUtilAppName)
                Sessions.AllCancelled()


                ' Clear CalrevelIT TempID to bar any future additions/completes
                msTransIdTemp = ""
                mnOfflineTransNo = 0

                Return -3 ' Abort
            End If

        Finally

            ' Finally runs after every Return above, so moData and the proxy are always disposed
            ' and set to Nothing on exit.
            If Not moData Is Nothing Then
                moData.Dispose()
                moData = Nothing
            End If

            If Not SalesServerProxy Is Nothing Then
                SalesServerProxy.Dispose()
                SalesServerProxy = Nothing
            End If

        End Try

    End Function

#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' This maps the state a payment attempt ended in to the final state. -32 and -33 try a void:
    ''' if the void fails, the sale is persisted and the state becomes -15; if it succeeds, the
    ''' states become -34 and -36. -15 becomes -35 when the void succeeds. 0 stays 0, and any other
    ''' state deletes temporary payments and is kept.
    ''' </summary>
    Private Function PaymentClosing(ByVal CurrentState As Integer, ByVal PayDataCollection() As PaymentData, ByVal CardBookingRef As String, ByRef Outcome As String) As Integer

        Dim ForceUnPaid As Boolean

        If PayDataCollection.Length = 1 Then
            ForceUnPaid = PayDataCollection(0).HonourForceUnpaidFlag
        End If

        'So we should look at what the status is actually here this is different from the price.asp screen

        Dim PaymentStatus As Boolean
        If ForceUnPaid = True Then
            CheckForceUnpaidSetting(PaymentStatus, Outcome)
        End If

        ' Determine next state
        Dim nNewState As Integer
        Dim nHistoryID As Integer
        Dim objPayData As PaymentData

        Select Case CurrentState

            Case 0
                ' Nothing to do

                nNewState = CurrentState

            Case -32

                nNewState = PaymentPostChargeVoid(PayDataCollection, Outcome)

                If nNewState <> 0 Then
                    PersistSale(Outcome, nHistoryID, CardBookingRef, PaymentStatus)
                    nNewState = -15

                Else
                    nNewState = -34

                End If

            Case -33

                nNewState = PaymentPostChargeVoid(PayDataCollection, Outcome)

                If nNewState <> 0 Then
                    PersistSale(Outcome, nHistoryID, CardBookingRef, PaymentStatus)
                    nNewState = -15

                Else
                    nNewState = -36

                End If

            Case -15

                nNewState = PaymentPostChargeVoid(PayDataCollection, Outcome)

                ' A void result of 0 means the charge was voided.
                If nNewState = 0 Then
                    nNewState = -35 ' Post Charge Void Succeeded

                Else
                    nNewState = -15 ' Prev Error State.

                End If

            Case Else
                ' Must be a pre bank commit state.
                ' If the Paydata exists in the DB then delete it.
                DeleteTempPayments(PayDataCollection)
                nNewState = CurrentState

        End Select

        ' Indicate payment no longer in progress
        If nNewState <> -15 Then
            SetPaymentStatus(False, False, False, False, False, 0, "")
        Else
            ' Reset order status.
            Sessions.AllCancelled()


            ' Clear CalrevelIT TempID to bar any future additions/completes
            msTransIdTemp = ""
            mnOfflineTransNo = 0

        End If

        ' Look for cancelled payments, if any, then set the PaymentResult of this object
        ' to indicate something's gone horribly horribly wrong
        If nNewState = 0 Then
            'Check to see if any of the payment data has been cancelled due to any DB errors to indicate that the transaction has not gone entirely smoothly
            For Each objPayData In PayDataCollection
                ' A payment marked "D" turns an otherwise successful 0 into -37. Other states are
                ' never escalated.
                If objPayData.PaymentStatus = "D" Then
                    ' Escalate the return code for XML formatting.
                    nNewState = -37
                End If
            Next

        End If

        Return nNewState

    End Function

    ''' <summary>
    ''' CP-7018
    ''' After assigning a unique TransIDTemp for each successfull charge attempt even if user click BACK button browser,
    ''' So there is no need to transfer Order object between 4 pages.
    ''' </summary>
    Public Sub ResetPaymentStatus()
        SetPaymentStatus(False, False, False, False, False, 0, "")
    End Sub

    Private Sub UpdateHistoryPrintItems(ByVal HistoryID As Integer, ByVal NumPrintItems As Integer)

        ' The first index selects name (0) or value (1), and the second selects the parameter. For
        ' example, (0,1) is "OrderH_intNumPrintItems" and (1,1) is its count.
        Dim params(1, 1) As String
        Dim Outcome As String = ""

        params(0, 0) = "OrderH_intID"
        params(1, 0) = HistoryID
        params(0, 1) = "OrderH_intNumPrintItems"
        params(1, 1) = NumPrintItems


        ' This depends on moData still being set. PaymentFinish calls it before its Finally
        ' disposes moData.
        Dim Data As DataServices = moData

        If Not Data.EstablishConnection(Outcome) Then

            Utility.ErrorMgr(-2, Outcome, "Order.UpdateHistoryPrintItems", msConfigUtilAppName)

        End If

        Select Case Data.ExecuteReturnCmd("spSetOrderHistoryPrintItems", params, Outcome)
            Case 0
                ' Success.

            Case Else
                Utility.ErrorMgr(-2, Outcome, "Order.UpdateHistoryPrintItems", msConfigUtilAppName)

        End Select

        ' Only the local reference is released; moData itself is not disposed here.
        Data = Nothing

    End Sub

End Class
