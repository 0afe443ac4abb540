Imports Calrevel.Connect.BusinessObjects
Imports Calrevel.Connect.WebClient.ItemPricingService

Imports Calrevel.SalesServer
Imports Calrevel.SalesServer.Client.Seating
Imports Calrevel.Connect.WebClient.Security
Imports Calrevel.GiftCardGateway.GiftCards
Imports Calrevel.Connect.WebClient.PromotionsService
Imports Calrevel.EF6
Imports System.Collections.Specialized
Imports System.Data.SqlClient
Imports System.Dynamic
Imports System.Text

Imports Calrevel.Connect.WebClient.Concessions
Imports Calrevel.ServiceLocation
Imports Calrevel.Connect.WebClient.Globalisation
Imports Calrevel.Connect.WebClient.Models.Orders
Imports Calrevel.Connect.WebClient.Refunds

Imports Calrevel.Connect.BusinessObjects.Operators
Imports Calrevel.Connect.BusinessObjects.Orders
Imports Calrevel.Connect.WebClient.Payments


''' <summary>
''' Partial Class Order
''' </summary>
Partial Public Class Order
    Implements IDisposable

    ''' <summary>
    ''' Attempts to Find a Booking in CalreVel and Initiate a Transaction in the Cinema System to Facilitate a Refund if Possible,
    ''' Does not Update data within CalreVel, just sends the VSS Commands to the cinema to Retrieve current refundable Value
    ''' Accepts a list of Booking Item Sequence to Refund (or instance to Refund)
    ''' If length of the item sequence array > 0 then those Items from the cinema will be queued to be refunded otherwise,
    ''' all items at the cinema which allow refunding will be queued for refund.
    ''' Return params are -
    '''  RefundableValueInCents is a value in Cents that the consumer can currently refund in the order, which can include type and purpose refundability.
    ''' </summary>
    Shared Overloads Function QueryBookingRefund(ByVal iCalrevelTransNum As Integer, ByVal RefundBookingFee As Boolean, ByVal RefundInventory As Boolean, _
                                  ByRef RefundableValueInCents As Int64, _
                                  ByVal RefundItemSequence As String(), ByVal IsPriorDayRefund As Boolean, _
                                  ByVal CinemaID As String, ByVal ClientID As String, ByVal AppId As String, _
                                  ByRef Outcome As String, ByVal ConnectionString As String, ByRef RefundableElements As String()) As Integer

        Dim ResultCollection As Collection
        Dim ReturnCode As Integer

        Dim Sesh As ISalesSrvrProxy
        Dim iReturnCode As Integer

        Dim VSReturn As String
        Dim TempTrans As String
        Dim IDString As New StringBuilder
        Dim VSSParams As New VSSParameters
        Dim FoundBooking As Boolean = False

        ' Returns -8, -1, -3 or the cinema's code. It returns 0 only on success, or when 22 is
        ' followed by a successful local update.
        Try
            ' The -8 returns happen before a proxy exists, so Finally has nothing to dispose.
            If CinemaID = "" Then
                Outcome = "Cinema ID Required - Order Not Correctly Initialised"
                Return -8
            End If

            If ClientID = "" Then
                Outcome = "Client ID Required - Order Not Correctly Initialised"
                Return -8
            End If

            Outcome = "OK"

            If RefundItemSequence Is Nothing Then
                IDString.Append("")
            Else
                If RefundItemSequence.Length > 0 Then
                    ' Item sequences are wrapped in pipes, e.g. {"3","5"} gives "|3|5|". Nothing
                    ' or an empty array gives "".
                    IDString.Append("|")
                    For i As Integer = 0 To RefundItemSequence.Length - 1
                        IDString.Append(RefundItemSequence(i) & "|")
                    Next
                End If
            End If

            '     Create a new instance of SalesSrvr to allow access to Cinema System
            '     Initialise our Sales Server Instance
            Sesh = SalesSrvrProxy.CreateProxy(AppId, ConnectionString, "", False)

            If Not Sesh.Init(CinemaID, ClientID, False) Then
                Outcome = "Could Not Connect To Cinema"
                Return -1
            End If

            With Sesh
                TempTrans = ""

                VSSParams.Param1 = iCalrevelTransNum
                VSSParams.Param2 = IDString.ToString
                ' Example: fee Y, inventory N, same-day gives
                ' "|RefundBookingFees=Y|RefundInventory=N|PriorDayRefund=N|PartialTicketRefund=Y|".
                ' Partial ticket refunds are always requested.
                VSSParams.Param3 = "|RefundBookingFees=" & IIf(RefundBookingFee, "Y", "N") & "|RefundInventory=" & IIf(RefundInventory, "Y", "N") & "|PriorDayRefund=" & IIf(IsPriorDayRefund, "Y", "N") & "|PartialTicketRefund=Y|"

                ReturnCode = .ExecVSSCmd(TempTrans, "GetRefundTransValueEx", VSSParams, VSReturn, Outcome)

                Select Case ReturnCode
                    Case 0
                        If Not .ParseVSSReturn(VSReturn, ResultCollection, Outcome) Then
                            Return -3
                        End If

                        ' ResultCollection is 1-based, and item 1 is the refundable value. The
                        ' remaining String items become RefundableElements; Skip(1) drops the
                        ' first String item, expected to be the value just read.
                        RefundableValueInCents = ResultCollection.Item(1)
                        
                        'Handle any returned booking elements.
                        RefundableElements = ResultCollection. _
                            OfType(Of String).
                            Skip(1).
                            ToArray()

                    Case 20
                        '    No Refundable Transaction Items Exist in Order
                        Outcome = "No Refundable Transaction Items Exist in Order"
                        Return ReturnCode

                    ' On 22 the local history is marked cancelled to match the cinema, and
                    ' UpdateOrderHistoryStatus's code is returned. A successful local update
                    ' therefore gives 0, with Outcome saying the booking was already cancelled.
                    Case 22
                        '    The Booking is Already Cancelled at Cinema - Update the History So it aligns with cinema and exit
                        ReturnCode = UpdateOrderHistoryStatus(CinemaID, 0, iCalrevelTransNum, "Y", AppId, ConnectionString, Outcome)

                        Outcome = "The Booking Has Already Been Cancelled"
                        Return ReturnCode

                    Case 23
                        Outcome = "The Booking is Unpaid - Refund Is Not Applicable"
                        Return ReturnCode
                    Case 24
                        Outcome = "The Selected Booking Has Already Been Picked Up"
                        Return ReturnCode
                    Case 40
                        Outcome = "The Selected booking contains one or more sessions where the cut-off time for refunds has past for this sales channel"
                        Return ReturnCode
                    Case Else
                        Outcome = "Unexpected Return From VSS for GetRefundTransValue"
                        Return ReturnCode
                End Select

            End With

        Catch ex As Exception
            Outcome = ex.Message.ToString
            Return -3

        Finally
            If Not Sesh Is Nothing Then
                ' TempTrans is Nothing or "" when no transaction was opened. VB compares Nothing
                ' equal to "", so no cancel is sent.
                If TempTrans <> "" Then
                    ' Cleardown our Temporary VSS Transaction
                    InitVSSParams(VSSParams)

                    iReturnCode = Sesh.ExecVSSCmd(TempTrans, "TransCancel", VSSParams, VSReturn, Outcome)
                    If iReturnCode <> 0 Then
                        ' The Outcome written here replaces the message set before the return; the
                        ' return code is unchanged.
                        Outcome = "Error Cancelling Temporary Conversation at Cinema.  Return: " & ReturnCode & ". Consult Sales Server Log for more Detail"
                        ErrorMgr(0, Outcome, "Order.QueryBookingRefund", AppId)
                    End If
                End If
                ' Dispose runs even when Init failed.
                Sesh.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Updates a Booking in CalreVel and Initiates a Refund of a Booking if Possible,
    ''' Accepts a list of Booking Item Sequence to Refund (or instance to Refund)
    ''' If length of the item sequence array > 0 then those Items from the cinema will be queued to be refunded otherwise,
    ''' all items at the cinema which allow refunding will be queued for refund.
    '''
    ''' Also initialises the Refund Payment by Sending a Payment command to the Eftpos Gateway after verifying if enough
    ''' funds are available for refunding 
    '''
    ''' Return params are -
    ''' RefundableValueInCents is a value in Cents that the consumer can currently refund in the order, which can include type and purpose refundability.
    ''' PayReturn is the value in Cents that was paid to the consumer for the Refunded Items
    ''' </summary>
    ''' <param name="iCalrevelTransNum">Transaction Number at Calrevel that is a refund candidate</param>
    ''' <param name="RefundBookingFee">True to indicate the consumers wishes to refund the booking fee</param>
    ''' <param name="RefundInventory">True to Indicat the consumer wishes to refund the relevant tickets and concessions for the booking</param>
    ''' <param name="UseRemotePayment">True to enable a remote Calrevel payment request to the EFT gateway for the resulting refund amount</param>
    ''' <param name="BookingName">The consumers name that made the booking (used in payment request)</param>
    ''' <param name="CinemaID">ID of the cinema where the booking was placed</param>
    ''' <param name="RefundItemSequence">Items from the transaction to refund, if left blank then all remaining refunadable items are refunded</param>
    ''' <param name="IsPriorDayRefund">True if the refund request is for a prior day booking, false if the refun dis for a same-day refund</param>
    ''' <param name="RefundReason">Reason key code if this is a prior day refund, otherwise this value is ignored</param>
    ''' <param name="ClientID">ID of the sales channel placing this request</param>
    ''' <param name="AppId">The application that is instantiating this request</param>
    ''' <param name="Outcome">Message giving cause of success or error</param>
    ''' <param name="ConnectionString">The database connection string</param>
    ''' <returns>0 if success, otherwise a return code indicating cause of the error</returns>
    Shared Function RefundBooking(ByVal iCalrevelTransNum As Integer, ByVal RefundBookingFee As Boolean, ByVal RefundInventory As Boolean, _
                                    ByVal UseRemotePayment As Boolean, ByVal BookingName As String, _
                                    ByVal CinemaID As String, ByVal RefundItemSequence As String(), ByVal IsPriorDayRefund As Boolean, ByVal RefundReason As String, _
                                    ByVal ClientID As String, ByVal OfflinePayment As Boolean, ByVal PayData As PaymentData, _
                                    ByVal AppId As String, ByRef Outcome As String, ByVal ConnectionString As String,
                                    ByVal UpdateCalrevelIt As Boolean, ByVal BookingNumber As Integer?) As Integer
        'Do the Refund Transaction - 
        'We dont use the High level Payment Method here message as high level payment makes the assumption that we are taking payment when in-fact we are issuing a REFUND 
        Dim ResultCollection As Collection
        Dim PaymentReturnCode, ReturnCode, iReturnCode As Integer
        Dim PayReturn As Long
        Dim PayCardNumber, PayCardType, PayExpMonth, PayExpYear, PayValidMonth, PayValidYear, PayIssueNumber, PayWSCode, CardToken As String
        Dim PaymentParams As Hashtable
        Dim PaymentParamsDict As OrderedDictionary
        Dim paramKey As Integer
        Dim enumerator As IDictionaryEnumerator
        Dim Sesh As ISalesSrvrProxy

        Dim VSSParams As New VSSParameters
        Dim VSReturn As String
        Dim TempTrans As String
        Dim IDString As New StringBuilder

        Dim PaymentType As String

        ' Returns -8 for missing IDs and -1 if the cinema cannot be reached. Returns -3 on
        ' exceptions or a failed card check, and -15 when the customer was paid but the cinema or
        ' local update did not complete. Any other code is the cinema's own.
        Try
            Outcome = "OK"

            If CinemaID = "" Then
                Outcome = "Cinema ID Required - Order Not Correctly Initialised"
                Return -8
            End If

            If ClientID = "" Then
                Outcome = "Client ID Required - Order Not Correctly Initialised"
                Return -8
            End If

            If RefundItemSequence Is Nothing Then
                IDString.Append("")
            Else
                If RefundItemSequence.Length > 0 Then
                    ' Item sequences are wrapped in pipes, e.g. {"3","5"} gives "|3|5|". Nothing
                    ' or an empty array gives "", and no item list is sent.
                    IDString.Append("|")
                    For i As Integer = 0 To RefundItemSequence.Length - 1
                        IDString.Append(RefundItemSequence(i) & "|")
                    Next
                End If
            End If

            ' Create a new instance of SalesSrvr to allow access to Cinema System
            Sesh = SalesSrvrProxy.CreateProxy(AppId, ConnectionString, "", False)

            '     Initialise our Sales Server Instance
            If Not Sesh.Init(CinemaID, ClientID, False) Then
                Outcome = "Could Not Connect To Cinema"
                Return -1
            End If

            ' A Nothing PayData throws here and the Catch returns -3. The same holds for a Nothing
            ' PaymentExtraParams when it is enumerated below.
            PayReturn = PayData.PaymentValueinCents

            'Pay Card Data we pass back to caller on confirmation of a Successful Transaction
            PayCardNumber = PayData.CardNumber
            PayCardType = PayData.CardType
            PayExpMonth = PayData.CardExpiryMonth
            PayExpYear = PayData.CardExpiryYear
            PayValidMonth = PayData.CardValidFromMonth
            PayValidYear = PayData.CardValidFromYear
            PayIssueNumber = PayData.CardIssueNumber
            PayWSCode = PayData.PaymentWSCode
            PaymentParams = PayData.PaymentExtraParams
            PaymentType = PayData.PaymentTypeCode
            ' An Ordered Dictionary keeps the card number and card type entries from being duplicated

            PaymentParamsDict = New OrderedDictionary
            PaymentParamsDict.Add("CARDNUMBER", "|CARDNUMBER|" & PayCardNumber)
            PaymentParamsDict.Add("CARDTYPE", "|CARDTYPE|" & PayCardType)
            PaymentParamsDict.Add("CARDNAME", "|CARDNAME|" & BookingName & "|")
            paramKey = 0
            enumerator = PaymentParams.GetEnumerator()
            While enumerator.MoveNext()
                ' Extra parameters get integer keys 0, 1, 2 and so on, so they cannot clash with
                ' the three string keys and follow the card entries in the joined string. Their
                ' order among themselves follows Hashtable enumeration, which is unspecified.
                PaymentParamsDict.Add(paramKey, enumerator.Key & ": " & enumerator.Value & "; ")
                paramKey = paramKey + 1
            End While

            With Sesh
                '     Set the Refunding state of the Order object
                '     Start a New Temporary Transaction so we can lock elements of the Booking

                ReturnCode = .TransNew(TempTrans, False, 0, 0, Outcome)
                ' From here TempTrans names a live temporary transaction. The Finally block
                ' cancels it on every exit, including the successful one.
                If ReturnCode <> 0 Then
                    'Cannot start a new transaction to lock the booking pending this refund
                    Return ReturnCode
                End If

                ' Payment is requested only for online payments with a positive value. An offline
                ' or zero-value refund goes straight to the cinema refund with ReturnCode 0.
                If Not OfflinePayment AndAlso PayReturn > 0 Then
                    ' ----------------------------------------------------------------------------------------------------------------------------------------------------
                    ' This is a Booking we Wanted to Pay for or the customer wants to cover a refunded item (AMEX Gouge in the UK) and Payment is not being made by the Offline System

                    'if the prior day refund is by booking Number then query the card number from the Cinema.
                    If BookingNumber IsNot Nothing Then

                        InitVSSParams(VSSParams)
                        VSSParams.Param1 = BookingNumber.ToString
                        VSSParams.Param2 = "|GetVoucherStatus=N|"
                        ' This lookup runs outside the temporary transaction, since an empty
                        ' transaction ID is passed. It happens only when a card payment will be
                        ' made and a booking number was given.
                        ReturnCode = .ExecVSSCmd("", "GetBookingRefundStatus", VSSParams, VSReturn, Outcome)

                        Select Case ReturnCode
                            Case 0
                                If Not .ParseVSSReturn(VSReturn, ResultCollection, Outcome) Then
                                    Outcome = "Error parsing VSS return data for 'GetBookingRefundStatus'"
                                    ReturnCode = -3

                                ElseIf (Not String.IsNullOrEmpty(PayCardNumber) AndAlso Not PayCardNumber.IndexOf(".", StringComparison.Ordinal) <= 0) Then

                                    'Parse the GetBookingRefundStatus data for masked card match

                                    Dim refundStatusBookingXml As String = ResultCollection.Item(2)
                                    Dim refundStatusCardNumber As String = ""
                                    Dim refundStatusCardToken As String = ""
                                    Dim bookingElements As Ticket() = Nothing
                                    Dim bookingItems As Concession() = Nothing

                                    If ParseBooking(refundStatusBookingXml, bookingElements, bookingItems, refundStatusCardNumber, refundStatusCardToken) Then

                                        'Verify Masked Value
                                        Dim refundLogger As New Logger(AppId, False)
                                        Dim maskedCardService As IMaskedCardVerification = New MaskedMaskedCardVerification(refundLogger)

                                        If maskedCardService.IsMaskedCardNumberMatchToFullCardNumber(PayCardNumber, refundStatusCardNumber) = False Then
                                            Outcome = "Card returned from 'GetBookingRefundStatus' does not match supplied card number."
                                            ReturnCode = -3

                                        Else
                                            'Update the value of the payment request parameters with a card token
                                            'from the cinema.

                                            PaymentParams.Add("CARD_TOKEN", refundStatusCardToken)

                                            Outcome = "OK"
                                        End If
                                    Else
                                        Outcome = "Error parsing Booking XML data for 'GetBookingRefundStatus'"
                                        ReturnCode = -3
                                    End If

                                End If
                            Case 10
                                Outcome = "Booking could not be found with Booking Number: " & If(BookingNumber Is Nothing, Nothing, BookingNumber.GetValueOrDefault()) & " and Cinema ID: " & CinemaID
                            Case 77
                                Outcome = "The booking has already been refunded or cancelled"
                            Case Else
                                Outcome = "An unexpected error occurred while searching for this booking"
                        End Select

                        ' Codes 10, 77 and any other non-zero code stop the refund before any
                        ' payment is requested. The temporary transaction is still cancelled in
                        ' Finally.
                        If ReturnCode <> 0 Then
                            Return ReturnCode
                        End If
                    End If


                    ' The member ID stands in as CARD_TOKEN only when there is no card number and
                    ' no token yet, so a token taken from the cinema is never replaced.
                    If String.IsNullOrEmpty(PayCardNumber) AndAlso (Not PaymentParams.Contains("CARD_TOKEN") AndAlso Not String.IsNullOrEmpty(PayData.MemberId)) Then
                        'Add memberId as card token for refund against loyalty member 
                        PaymentParams.Add("CARD_TOKEN", PayData.MemberId)
                        PaymentParams.Add("MEMBERSHIPID", PayData.MemberId)
                    End If
                    ReturnCode = CalrevelPaymentRequest("REFUND", PayReturn, PayWSCode, PayCardNumber, PayCardType, PayExpMonth, PayExpYear, PayValidMonth, PayValidYear, PayIssueNumber, "", UseRemotePayment, Sesh, TempTrans, PaymentParams, "", AppId, Outcome)

                    'Is the Payment to the Consumer a Success so should we refund the entire booking?
                    If ReturnCode <> 0 Then
                        ' No Lets get outta here with the Failed Cancel Outcome 
                        Return ReturnCode
                    End If

                Else
                    'This is an Offline Payment handled by the Caller Of this method
                    ReturnCode = 0
                End If

                '        Get the Refund return request to CALREVEL  - Let's try and Refund the Full amount
                If String.IsNullOrEmpty(PayData.CardType) Then
                    ' The dictionary was built before the payment step. When the caller gave no
                    ' card type, the entry is rebuilt from PayCardType as it stands now.
                    PaymentParamsDict.Item("CARDTYPE") = "|CARDTYPE|" + PayCardType
                End If

                ' The values are joined with no separator, so each entry must carry its own pipes,
                ' e.g. "|CARDNUMBER|1234|CARDTYPE|VISA|CARDNAME|Smith|Ref: 9;
                ' PAYTYPECODE|CC|AUTHCODE|77|".
                Dim paramString As String = String.Join("", PaymentParamsDict.Values.Cast(Of String).ToArray())
                If Not String.IsNullOrWhiteSpace(PaymentType) Then
                    paramString = paramString & "PAYTYPECODE|" & PaymentType & "|"
                End If
                ' AUTHCODE is always appended, even when the payment left no RETURN_PAYTRANSREF.
                Dim paymentTranRef As String = Nz(PaymentParams.Item("RETURN_PAYTRANSREF"), "")
                paramString = paramString & "AUTHCODE|" & paymentTranRef & "|"
                ' A refund reason is only sent with prior-day refunds; for same-day refunds it is
                ' dropped even if supplied.
                If (IsPriorDayRefund And RefundReason <> "") Then
                    paramString = paramString & "REFUNDREASON|" & RefundReason & "|"
                End If

                ' Prior-day refunds always use ActionPriorDayRefundTrans and never consult the Ex
                ' cache.
                If IsPriorDayRefund Then
                    VSSParams.Param1 = iCalrevelTransNum
                    VSSParams.Param2 = IDString.ToString
                    VSSParams.Param3 = IIf(RefundBookingFee, "Y", "N")
                    VSSParams.Param4 = IIf(RefundInventory, "Y", "N")
                    VSSParams.Param5 = PayReturn
                    VSSParams.Param6 = paramString
                    ReturnCode = .ExecVSSCmd(TempTrans, "ActionPriorDayRefundTrans", VSSParams, VSReturn, Outcome)
                Else
                    Dim cachekey As String = "ActionRefundTransEx_" + CinemaID

                    ' The per-cinema cache entry records that ActionRefundTransEx returned 1 for
                    ' this cinema. Once it holds False, later same-day refunds for that cinema go
                    ' straight to ActionRefundTrans. Until then the Ex command is tried first on
                    ' every call.
                    If Cache.Exists(cachekey) AndAlso Cache.Get(cachekey) = False Then
                        VSSParams.Param1 = iCalrevelTransNum
                        VSSParams.Param2 = IDString.ToString
                        VSSParams.Param3 = IIf(RefundBookingFee, "Y", "N")
                        VSSParams.Param4 = IIf(RefundInventory, "Y", "N")
                        VSSParams.Param5 = PayReturn
                        VSSParams.Param6 = paramString
                        ReturnCode = .ExecVSSCmd(TempTrans, "ActionRefundTrans", VSSParams, VSReturn, Outcome)
                    Else
                        ' ActionRefundTransEx takes a different parameter layout from
                        ' ActionRefundTrans. The value goes in Param3, the payment string in
                        ' Param4 and the refund flags as one string in Param5, e.g.
                        ' "|RefundBookingFees=Y|RefundInventory=N|PartialTicketRefund=Y|".
                        VSSParams.Param1 = iCalrevelTransNum
                        VSSParams.Param2 = IDString.ToString
                        VSSParams.Param3 = PayReturn
                        VSSParams.Param4 = paramString
                        VSSParams.Param5 = "|RefundBookingFees=" & IIf(RefundBookingFee, "Y", "N") & "|RefundInventory=" & IIf(RefundInventory, "Y", "N") & "|PartialTicketRefund=Y|"
                        ReturnCode = .ExecVSSCmd(TempTrans, "ActionRefundTransEx", VSSParams, VSReturn, Outcome)
                        ' Return code 1 from ActionRefundTransEx triggers one retry with
                        ' ActionRefundTrans in the same temporary transaction. The cache entry
                        ' then stops the Ex command being tried again for this cinema.
                        If (ReturnCode = 1) Then
                            Cache.Add(cachekey, False)
                            VSSParams.Param1 = iCalrevelTransNum
                            VSSParams.Param2 = IDString.ToString
                            VSSParams.Param3 = IIf(RefundBookingFee, "Y", "N")
                            VSSParams.Param4 = IIf(RefundInventory, "Y", "N")
                            VSSParams.Param5 = PayReturn
                            VSSParams.Param6 = paramString
                            ReturnCode = .ExecVSSCmd(TempTrans, "ActionRefundTrans", VSSParams, VSReturn, Outcome)
                        End If
                    End If
                End If
                ' By this point the card refund has already been made, unless the payment was
                ' offline or zero-valued. Every failure branch except 40 returns -15, and its
                ' Outcome states the amount already paid.
                Select Case ReturnCode
                    '============================================================================================
                    'Success
                        '============================================================================================
                    Case 0

                        ' Only same-day refunds with UpdateCalrevelIt set touch the local order
                        ' history. Prior-day refunds leave it unchanged here.
                        If Not IsPriorDayRefund AndAlso UpdateCalrevelIt Then

                            Dim bookingFullyRefunded As Boolean
                            Dim bookingService As ICinemaBookingService = ServiceLocator.Current.Get(Of ICinemaBookingService)
                            Dim request As New CinemaBookingRequest
                            request.AppId = AppId
                            request.CinemaId = CinemaID
                            request.ClientId = ClientID
                            request.BookingNumber = BookingNumber

                            bookingFullyRefunded = bookingService.AllItemsRefunded(request)

                            ' The local history is written before the cinema return is parsed or
                            ' compared. A -15 from the checks below therefore leaves the history
                            ' already updated.
                            If UpdateRefundBookingStatusAtCalrevelIT(iCalrevelTransNum, PayReturn, CinemaID, ClientID, AppId, Outcome, ConnectionString, bookingFullyRefunded) = False Then
                                Outcome = "Customer Refunded OK.  " & Outcome & " VSS Return Data"
                                Return -15
                            End If
                        End If
                        If Not Sesh.ParseVSSReturn(VSReturn, ResultCollection, Outcome) Then
                            Outcome = "Customer Refunded OK.  Error Parsing VSS Return Data"
                            Return -15
                        End If

                        ' Now we need to check whether we have received the same amount back from CALREVEL in the return parameters
                        ' as we sent as refund parameters to CALREVEL - Otherwise this is not really a perfect refund.
                        If PayReturn <> ResultCollection.Item(1) Then
                            Outcome = "Customer Refunded To The Value (cents): " & PayReturn & " However Cinema Refund Value Written as: " & ResultCollection.Item(1)
                            Return -15
                        End If
                        Outcome = "OK"
                        Return 0
                        '============================================================================================
                    Case 20
                        '    No Refundable Transaction Items Exist in Order
                        Outcome = "Customer Refunded To The Value (cents): " & PayReturn & ". However there are no Refundable Elements Remaining in the Order"
                        Return -15
                    Case 22
                        '    The Booking is Already Cancelled at Cinema - Take no Action as there are no further monies due
                        Outcome = "Customer Refunded To The Value (cents): " & PayReturn & ". However the Booking was already Cancelled at Cinema"
                        Return -15
                    Case 23
                        '    The Booking is Unpaid at Cinema - Take no Action as there are no further monies due
                        Outcome = "Customer Refunded To The Value (cents): " & PayReturn & ". However the Booking was Unpaid at Cinema"
                        Return -15
                    Case 24
                        '    The Selected Booking Has Already Been Picked Up - Take no Action as there are no further monies due
                        Outcome = "Customer Refunded To The Value (cents): " & PayReturn & ". However the Booking was already Picked Up at Cinema"
                        Return -15

                    ' Unlike the other failure codes, 40 is returned as it is, and its Outcome
                    ' does not mention the amount already paid.
                    Case 40
                        Outcome = "The Selected booking contains one or more sessions where the cut-off time for refunds has past for this sales channel"
                        Return ReturnCode
                    Case Else
                        Outcome = "Customer Refunded To The Value (cents): " & PayReturn & ". However there was an Unexpected Error Returned from the Cinema when cancelling the Order"
                        Return -15
                End Select
            End With

        Catch ex As Exception
            Outcome = ex.Message.ToString
            Return -3

        Finally
            If Not Sesh Is Nothing Then
                If TempTrans <> "" Then
                    ' Cleardown our Temporary VSS Transaction
                    InitVSSParams(VSSParams)
                    iReturnCode = Sesh.ExecVSSCmd(TempTrans, "TransCancel", VSSParams, VSReturn, Outcome)
                    If iReturnCode <> 0 Then
                        Outcome = "Error Cancelling Temporary Conversation at Cinema.  Return: " & iReturnCode & ". Consult Sales Server Log for more Detail"
                        ErrorMgr(0, Outcome, "Order.RefundBooking", AppId)
                    End If
                End If

                Sesh.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns False for a missing booking, unreadable history, a failed write, a database
    ''' connection failure or an exception, with Outcome holding the error, so
    ''' RefundBooking reports -15 for those. RefundableValueInCents is an Integer, so a
    ''' PayReturn above Integer.MaxValue throws on the call and RefundBooking returns -3.
    ''' </summary>
    Shared Function UpdateRefundBookingStatusAtCalrevelIT(ByVal iCalrevelTransNum As Integer, ByVal RefundableValueInCents As Integer, _
                                       ByVal CinemaID As String, ByVal ClientID As String, _
                                       ByVal AppId As String, ByRef Outcome As String, ByVal ConnectionString As String,
                                       ByVal BookingFullyRefunded As Boolean) As Boolean

        Dim RefundHist As DataServices
        Dim ReturnCode As Integer
        Dim rdr As SqlDataReader
        Dim RefundValueInHistInCents As Integer
        Dim OrderValueInHistInCents As Integer

        ' Seats are released before the history is read, so they are released even when the lookup
        ' or update below fails.
        ReleaseBookingSessionSeats(0, iCalrevelTransNum, AppId)

        Try
            RefundHist = New DataServices(AppId, ConnectionString)
            If Not RefundHist.EstablishConnection(Outcome) Then
                Outcome = "Could not read existing order history. Error connecting to the database. Message - " & Outcome
                Return False
            End If

            With RefundHist

                ' Find out the RefundValue - Must check "null" dbvalues of Refund value as this may not have a value if 
                ' the tickets haven't yet been refunded or the booking is not a refund candidate. 
                Dim sSql As String = "SELECT OrderH_intOrderValueinCents, OrderH_intRefundValueinCents FROM tblOrderHistory WHERE OrderH_intCalrevelTransNumber = " & iCalrevelTransNum
                rdr = .GetDataReader(sSql, Outcome)
                If rdr Is Nothing Then
                    Outcome = "Could Not Access Order History Data"
                    Return False
                End If
                ' Only the first matching row is read.
                If rdr.Read Then
                    ' A NULL value counts as 0, e.g. for a booking with no earlier refund.
                    OrderValueInHistInCents = If(rdr("OrderH_intOrderValueinCents") Is DBNull.Value, 0, rdr("OrderH_intOrderValueinCents"))
                    RefundValueInHistInCents = If(rdr("OrderH_intRefundValueinCents") Is DBNull.Value, 0, rdr("OrderH_intRefundValueinCents"))
                Else
                    Outcome = "Booking Not Found"
                    Return False
                End If
                rdr.Close()


            End With

        Catch ex As Exception
            Outcome = ex.Message.ToString
            Return False

        Finally
            If Not RefundHist Is Nothing Then
                RefundHist.Dispose()
            End If
        End Try

        ' Example: 500 cents refunded earlier plus 1500 now, against an order of 2000, gives 2000.
        ' The booking is marked "Y" only if the cinema also reports every item refunded; otherwise
        ' it is marked "N".
        Dim totalBookingRefundValue As Integer = RefundValueInHistInCents + RefundableValueInCents
        Dim bookingStatus As Boolean
        If totalBookingRefundValue = OrderValueInHistInCents And BookingFullyRefunded Then
            bookingStatus = True
        Else
            bookingStatus = False
        End If
        ReturnCode = UpdateOrderHistoryStatus(CinemaID, 0, iCalrevelTransNum, If(bookingStatus, "Y", "N"), AppId, ConnectionString, Outcome)
        If ReturnCode <> 0 Then
            Outcome = "Error Updating Local Booking Record Status"
            Return False
        End If

        ' The refund value is written after the status, and it is not written if the status write
        ' fails.
        ReturnCode = WriteOrderHistoryRefundValue(CinemaID, 0, iCalrevelTransNum, totalBookingRefundValue, AppId, ConnectionString, Outcome)
        If ReturnCode <> 0 Then
            Outcome = "Error Updating Local Booking Record Refund Value"
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Make a request to see what value is on a gift card
    ''' Return result will indicate Success (.T.) or Failure (.F.)
    ''' </summary>
    Function GiftCardBalanceRequest(ByVal CardNumber As String, _
                                    ByRef CardBalance As String, ByRef CardExpiry As String) _
                                        As Boolean
        ' Passes "" as the ByRef CardType, so any card type set by the request does not reach this
        ' caller.
        Return GiftCardBalanceRequest(CardNumber, "", CardBalance, CardExpiry)
    End Function

    ''' <summary>
    ''' Make a request to see what value is on a gift card
    ''' Return result will indicate Success (.T.) or Failure (.F.)
    ''' </summary>
    Function GiftCardBalanceRequest(ByVal CardNumber As String, ByRef CardType As String, _
                                    ByRef CardBalance As String, ByRef CardExpiry As String) _
                                        As Boolean
        Return GiftCardBalanceRequest(CardNumber, CardType, "", "", CardBalance, CardExpiry)
    End Function

    ''' <summary>
    ''' Make a request to see what value is on a gift card
    ''' Return result will indicate Success (.T.) or Failure (.F.)
    ''' </summary>
    Function GiftCardBalanceRequest(ByVal CardNumber As String, ByRef CardType As String, ByVal CardExpiryMonth As String, ByVal CardExpiryYear As String, _
                                    ByRef CardBalance As String, ByRef CardExpiry As String) As Boolean
        Dim GiftcardRetCode As Integer
        Dim PaymentParams As New Hashtable

        ' Balance and expiry are read back from PaymentParams under the names listed in the
        ' expected-extras string. The request's Outcome goes into a discarded literal, so the
        ' failure reason is lost.
        GiftcardRetCode = CalrevelPaymentRequest("CARD_BALANCE" _
                                              , 0, WorkstationName, CardNumber, CardType, _
                                              CardExpiryMonth, CardExpiryYear, "", "", "", _
                                              Not ForceLocalPayments(), PaymentParams, "CARD_BALANCE;CARD_EXPIRY", "")
        If GiftcardRetCode = 0 Then
            'GiftCard returned a balance for the card
            CardBalance = CStr(PaymentParams("CARD_BALANCE"))
            CardExpiry = CStr(PaymentParams("CARD_EXPIRY"))
            Return True
        Else
            ' On failure both outputs are cleared rather than left holding the caller's values.
            CardBalance = ""
            CardExpiry = ""
            Return False
        End If
    End Function


    Function CalrevelPaymentRequest(ByVal RequestType As String, ByVal PaymentValueinCents As Int64, ByVal PaymentWSCode As String, _
                                 ByVal CardNumber As String, ByRef CardType As String, _
                                 ByVal CardExpiryMonth As String, ByVal CardExpiryYear As String, _
                                 ByVal CardValidFromMonth As String, ByVal CardValidFromYear As String, ByVal CardIssueNumber As String, _
                                 ByVal UseRemotePayment As Boolean, _
                                 ByRef PaymentExtraParams As Hashtable, ByRef Outcome As String) As Integer

        Return CalrevelPaymentRequest(RequestType, PaymentValueinCents, PaymentWSCode, _
                                 CardNumber, CardType, _
                                 CardExpiryMonth, CardExpiryYear, _
                                 CardValidFromMonth, CardValidFromYear, CardIssueNumber, _
                                 UseRemotePayment, PaymentExtraParams, "", Outcome)

    End Function

    Function CalrevelPaymentRequest(ByVal RequestType As String, ByVal PaymentValueinCents As Int64, ByVal PaymentWSCode As String, _
                                 ByVal CardNumber As String, ByRef CardType As String, _
                                 ByVal CardExpiryMonth As String, ByVal CardExpiryYear As String, _
                                 ByVal CardValidFromMonth As String, ByVal CardValidFromYear As String, ByVal CardIssueNumber As String, _
                                 ByVal UseRemotePayment As Boolean, _
                                 ByRef PaymentExtraParams As Hashtable, ByVal ExpectedExtraParams As String, ByRef Outcome As String) As Integer

        Return CalrevelPaymentRequest(RequestType, PaymentValueinCents, PaymentWSCode, _
                                 CardNumber, CardType, _
                                 CardExpiryMonth, CardExpiryYear, _
                                 CardValidFromMonth, CardValidFromYear, CardIssueNumber, "",
                                 UseRemotePayment, PaymentExtraParams, ExpectedExtraParams, Outcome)
    End Function

    Function CalrevelPaymentRequest(ByVal RequestType As String, ByVal PaymentValueinCents As Int64, ByVal PaymentWSCode As String, _
                                 ByVal CardNumber As String, ByRef CardType As String, _
                                 ByVal CardExpiryMonth As String, ByVal CardExpiryYear As String, _
                                 ByVal CardValidFromMonth As String, ByVal CardValidFromYear As String, ByVal CardIssueNumber As String, ByVal CardCVC As String, _
                                 ByVal UseRemotePayment As Boolean, _
                                 ByRef PaymentExtraParams As Hashtable, ByVal ExpectedExtraParams As String, ByRef Outcome As String) As Integer
        '-----------------------------------------------------------------------------------------
        Dim Sesh As ISalesSrvrProxy
        Dim ReturnCode As Integer

        ' The proxy is created before the Try, so a failure here propagates to the caller instead
        ' of becoming -3. It also lets Finally dispose it without a Nothing check.
        Sesh = SalesSrvrProxy.CreateProxy(msConfigUtilAppName, msConnectionString, msUserID, _enableSalesServerDecompression)

        Try
            If msCinemaID = "" Then
                Outcome = "Cinema ID Required - Order Not Correctly Initialised"
                Return -8
            End If

            If msClientID = "" Then
                Outcome = "Client ID Required - Order Not Correctly Initialised"
                Return -8
            End If

            '     Initialise our Sales Server Instance

            If Not ForceLocalPayments() Then
                ' An Init failure is fatal only for online transactions; an offline transaction
                ' carries on with a local payment.
                If Not Sesh.Init(msCinemaID, msClientID, IsOfflineTransaction, IsOfflineUpload, False, msClientClass) Then
                    If Sesh.ProcessOffline Then
                        'We have gone offline while sending the payment to network or something has gone wrong on the client side.
                        SetOfflineTransNo()
                    End If
                    If IsOfflineTransaction = False Then
                        Outcome = "Could Not Connect To Cinema"
                        Return -1
                    Else
                        UseRemotePayment = False
                    End If
                End If

                ' msTransIdTemp belongs to the Order instance, so a temporary transaction is
                ' opened once and reused by later payment requests. Offline transactions never
                ' open one.
                If msTransIdTemp = "" And Not IsOfflineTransaction Then
                    ReturnCode = Sesh.TransNew(msTransIdTemp, False, 0, 0, Outcome)
                    If ReturnCode <> 0 Then
                        'We need access to the cinema system to tell us whether the payment should proceed or not so we can proceed 
                        'to handle post payment stuff after high level processing
                        If Not IsOfflineTransaction Then
                            Outcome = "Could Not Initiate New VSS Transaction"
                            Return 5
                        Else
                            UseRemotePayment = False
                        End If
                    End If
                End If
            Else
                ' ForceLocalPayments skips cinema initialisation and transaction setup altogether.
                UseRemotePayment = False

            End If

            ' Sesh is disposed in Finally when this returns, so the overload called here can use
            ' it only for the duration of the call.
            ReturnCode = CalrevelPaymentRequest(RequestType, PaymentValueinCents, PaymentWSCode, _
                             CardNumber, CardType, _
                             CardExpiryMonth, CardExpiryYear, _
                             CardValidFromMonth, CardValidFromYear, CardIssueNumber, CardCVC, _
                             UseRemotePayment, Sesh, msTransIdTemp, PaymentExtraParams, ExpectedExtraParams, msConfigUtilAppName, Outcome)
            Return ReturnCode

        Catch ex As Exception
            Outcome = ex.Message.ToString
            Return -3

        Finally
            Sesh.Dispose()

        End Try

    End Function

End Class
