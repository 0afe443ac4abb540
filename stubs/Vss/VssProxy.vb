' Stand-in for the maker's typed Sales Server client library (namespace visVSSProxy): VSSProxy,
' IVSSClient / VSSClient, IVssUnsupportedMethodChecker, the shared Cache, Utilities.YOrN, the
' booking and payment-total types and the typed responses. Only the members that src/ calls
' (Utility.vb:900-1010, Session.vb:1040-1270, Order.SeatSelection/BookSessions/PaymentStart/PaymentFinish/Cancellation/PaymentComponent/PostChargeVoid/BookingSearch, Services/*.vb,
' Vss/*.vb, LogWebPaymentResponse.vb), written from the callers.
'
' How the typed calls travel: each is one command of its own, named "Typed.<Method>", sent by
' the provider (visVSSSoap.VSSSOAPProvider, over stubs/SalesServerChannel.vb) with the call's
' arguments as the command's parameters; the Sales Server stand-in answers with a return code
' and, where the call returns data, an XML reply <Reply><Field>value</Field>...</Reply>
' (repeated fields for lists). A batch (IVSSClient.BeginBatch/SendBatch) goes as one command
' "Typed.Batch" whose first parameter lists the queued calls.
Imports System.Text
Imports System.Xml.Linq

Namespace visVSSProxy

    ''' <summary>Reply of a typed call: the Sales Server's return code and its data.</summary>
    Public Class ExtendedVSSResponse
        Public Property ReturnCode As Integer
        Public Property ReturnData As String = ""
        ''' <summary>Text of the failure when the call failed; empty on success.</summary>
        Public Property ErrorDescription As String = ""

        Public ReadOnly Property Succeeded As Boolean
            Get
                Return ReturnCode = 0
            End Get
        End Property

        ''' <summary>Fills the response from the channel's answer; subclasses read their fields.</summary>
        Friend Overridable Sub Load(returnCode As Integer, returnData As String)
            Me.ReturnCode = returnCode
            Me.ReturnData = If(returnData, "")
            Dim reply As XElement = TypedReply.Parse(Me.ReturnData)
            If reply IsNot Nothing Then
                ErrorDescription = TypedReply.Text(reply, "ErrorDescription")
                LoadFields(reply)
            End If
        End Sub

        Protected Overridable Sub LoadFields(reply As XElement)
        End Sub
    End Class

    Public Class PaymentRequestVSSResponse
        Inherits ExtendedVSSResponse
        ''' <summary>The payment module's reply (KEY|value| pairs), when there is one.</summary>
        Public Property PaymentResponse As String = ""
        Protected Overrides Sub LoadFields(reply As XElement)
            PaymentResponse = TypedReply.Text(reply, "PaymentResponse")
        End Sub
    End Class

    Public Class GetLayoutDataResponse
        Inherits ExtendedVSSResponse
        Public Property SeatData As String = ""
        Public Property AreaSummary As String = ""
        Public Property SeatDataLen As Integer
        Protected Overrides Sub LoadFields(reply As XElement)
            SeatData = TypedReply.Text(reply, "SeatData")
            AreaSummary = TypedReply.Text(reply, "AreaSummary")
            SeatDataLen = SeatData.Length
        End Sub
    End Class

    ''' <summary>The same seat data as GetLayoutData's reply.</summary>
    Public Class GetSessionSeatDataResponse
        Inherits GetLayoutDataResponse
    End Class

    Public Class GetTransactionRefundStatusResponse
        Inherits ExtendedVSSResponse
        ''' <summary>One XML document per transaction (the shape that Transaction(String) reads).</summary>
        Public Property Transactions As List(Of String) = New List(Of String)
        Protected Overrides Sub LoadFields(reply As XElement)
            Transactions = TypedReply.Texts(reply, "Transaction")
        End Sub
    End Class

    Public Class GetBookingsPickupPrintStreamResponse
        Inherits ExtendedVSSResponse
        Public Property ReceiptPrintStream As String() = New String() {}
        Public Property TicketPrintStream As String() = New String() {}
        Protected Overrides Sub LoadFields(reply As XElement)
            ReceiptPrintStream = TypedReply.Texts(reply, "ReceiptPrintStream").ToArray()
            TicketPrintStream = TypedReply.Texts(reply, "TicketPrintStream").ToArray()
        End Sub
    End Class

    Public Class GetTicketPrintDataResponse
        Inherits ExtendedVSSResponse
        Public Property TicketPrintStream As String() = New String() {}
        Protected Overrides Sub LoadFields(reply As XElement)
            TicketPrintStream = TypedReply.Texts(reply, "TicketPrintStream").ToArray()
        End Sub
    End Class

    Namespace DataTypes
        ''' <summary>How PaymentOkEx books the transaction.</summary>
        Public Enum BookingType
            Paid = 0
            Unpaid = 1
            ConfirmedUnpaid = 2
        End Enum
    End Namespace

    Namespace PaymentTotals

        Public Enum PaymentTotalsBookingType
            All = 0
            Paid = 1
            Unpaid = 2
            ZeroValue = 3
        End Enum

        Public Class PaymentTotalsOptions
            ''' <summary>Sales channel whose booking fees apply instead of the client's; Nothing for none.</summary>
            Public Property BookingFeeSalesChannelOverride As String
            Public Property IncludeLoyaltyPointsTotals As Boolean
            Public Property IncludeFreightValues As Boolean
            Public Property IncludeTicketFeeTotals As Boolean
        End Class

        Public Class PaymentTotalsResponse
            Inherits ExtendedVSSResponse
            Public Property OrderTotalInCents As Integer
            Public Property TicketTotalInCents As Integer
            Public Property ConcessionsTotalInCents As Integer
            Public Property BookingFeeTotalInCents As Integer
            Public Property FreightValueInCents As Integer?
            Public Property TicketFeesTotalInCents As Integer?
            Public Property LoyaltyTicketsPointsTotal As Integer?
            Public Property LoyaltyConcessionsPointsTotal As Integer?
            Public Property LoyaltyBookingFeePointsTotal As Integer?
            Protected Overrides Sub LoadFields(reply As XElement)
                OrderTotalInCents = TypedReply.Int(reply, "OrderTotalInCents").GetValueOrDefault()
                TicketTotalInCents = TypedReply.Int(reply, "TicketTotalInCents").GetValueOrDefault()
                ConcessionsTotalInCents = TypedReply.Int(reply, "ConcessionsTotalInCents").GetValueOrDefault()
                BookingFeeTotalInCents = TypedReply.Int(reply, "BookingFeeTotalInCents").GetValueOrDefault()
                FreightValueInCents = TypedReply.Int(reply, "FreightValueInCents")
                TicketFeesTotalInCents = TypedReply.Int(reply, "TicketFeesTotalInCents")
                LoyaltyTicketsPointsTotal = TypedReply.Int(reply, "LoyaltyTicketsPointsTotal")
                LoyaltyConcessionsPointsTotal = TypedReply.Int(reply, "LoyaltyConcessionsPointsTotal")
                LoyaltyBookingFeePointsTotal = TypedReply.Int(reply, "LoyaltyBookingFeePointsTotal")
            End Sub
        End Class

    End Namespace

    ''' <summary>Remembers, per cinema and method, which typed calls the Sales Server lacks.</summary>
    Public Interface IVssUnsupportedMethodChecker
        Function MightSupportMethod(methodName As String) As Boolean
        Sub SaveMethodNotSupported(methodName As String)
    End Interface

    ''' <summary>
    ''' The client library's process-wide cache (Session.vb:1051/1079 keep "command not
    ''' supported" flags in it). Entries live one hour.
    ''' </summary>
    Public NotInheritable Class Cache
        Private Shared ReadOnly _lock As New Object()
        Private Shared ReadOnly _items As New Dictionary(Of String, KeyValuePair(Of Object, DateTime))
        Private Shared ReadOnly _lifetime As TimeSpan = TimeSpan.FromHours(1)

        Private Sub New()
        End Sub

        Public Shared Sub Add(key As String, value As Object)
            SyncLock _lock
                _items(key) = New KeyValuePair(Of Object, DateTime)(value, DateTime.UtcNow.Add(_lifetime))
            End SyncLock
        End Sub

        Public Shared Function Exists(key As String) As Boolean
            SyncLock _lock
                Dim entry As KeyValuePair(Of Object, DateTime) = Nothing
                If Not _items.TryGetValue(key, entry) Then Return False
                If entry.Value < DateTime.UtcNow Then
                    _items.Remove(key)
                    Return False
                End If
                Return True
            End SyncLock
        End Function

        Public Shared Function [Get](key As String) As Object
            SyncLock _lock
                Dim entry As KeyValuePair(Of Object, DateTime) = Nothing
                If Not _items.TryGetValue(key, entry) OrElse entry.Value < DateTime.UtcNow Then Return Nothing
                Return entry.Key
            End SyncLock
        End Function

        Public Shared Sub Remove(key As String)
            SyncLock _lock
                _items.Remove(key)
            End SyncLock
        End Sub
    End Class

    Public NotInheritable Class Utilities
        Private Sub New()
        End Sub

        ''' <summary>"Y" for True, "N" for False: the Sales Server's flag form.</summary>
        Public Shared Function YOrN(value As Boolean) As String
            Return If(value, "Y", "N")
        End Function
    End Class

    ''' <summary>Reads the typed replies: &lt;Reply&gt;&lt;Field&gt;value&lt;/Field&gt;...&lt;/Reply&gt;.</summary>
    Friend Module TypedReply
        Function Parse(data As String) As XElement
            If String.IsNullOrEmpty(data) OrElse Not data.TrimStart().StartsWith("<") Then Return Nothing
            Try
                Return XElement.Parse(data)
            Catch
                Return Nothing
            End Try
        End Function

        Function Text(reply As XElement, name As String) As String
            Dim e As XElement = reply.Element(name)
            Return If(e Is Nothing, "", e.Value)
        End Function

        Function Texts(reply As XElement, name As String) As List(Of String)
            Return reply.Elements(name).Select(Function(e) e.Value).ToList()
        End Function

        Function Int(reply As XElement, name As String) As Integer?
            Dim e As XElement = reply.Element(name)
            Dim n As Integer
            If e Is Nothing OrElse Not Integer.TryParse(e.Value, n) Then Return Nothing
            Return n
        End Function
    End Module

    ''' <summary>
    ''' The typed Sales Server proxy: one provider, the caller's client id, temporary transaction
    ''' id and server name, and a method per typed command.
    ''' </summary>
    Public Class VSSProxy

        Public Const COMMAND_PREFIX As String = "Typed."

        Private ReadOnly _provider As visVSSDataContract.VSSProvider

        Public Sub New(provider As visVSSDataContract.VSSProvider)
            If provider Is Nothing Then Throw New ArgumentNullException("provider")
            _provider = provider
        End Sub

        Public Property ClientId As String = ""
        Public Property TransIdTemp As String = ""
        Public Property ServerName As String = ""

        Public ReadOnly Property Provider As visVSSDataContract.VSSProvider
            Get
                Return _provider
            End Get
        End Property

        ''' <summary>Sends "Typed.&lt;method&gt;" and loads the reply into response.</summary>
        Friend Function Send(Of T As ExtendedVSSResponse)(method As String, transIdTemp As String, response As T, ParamArray params As String()) As T
            Dim data As String = ""
            Dim rc As Integer = _provider.Execute(Me.ServerName, Me.ClientId, If(transIdTemp, Me.TransIdTemp), COMMAND_PREFIX & method, params, data)
            response.Load(rc, data)
            Return response
        End Function

        Public Function AddSurcharge(surcharges As String, surchargeEvent As Integer) As ExtendedVSSResponse
            Return Send("AddSurcharge", Nothing, New ExtendedVSSResponse(), surcharges, CStr(surchargeEvent))
        End Function

        ''' <summary>Cancels the transaction; Nothing or empty means this proxy's TransIdTemp.</summary>
        Public Function TransCancel(transIdTemp As String) As ExtendedVSSResponse
            Return Send("TransCancel", If(String.IsNullOrEmpty(transIdTemp), Me.TransIdTemp, transIdTemp), New ExtendedVSSResponse())
        End Function

        ''' <summary>Removes ticket elements (the list that Order.BuildTicketList makes) from the transaction.</summary>
        Public Function RemoveElements(elementList As String, removeBookingFee As Boolean) As ExtendedVSSResponse
            Return Send("RemoveElements", Nothing, New ExtendedVSSResponse(), elementList, Utilities.YOrN(removeBookingFee))
        End Function

        ''' <summary>
        ''' Print streams of a completed booking, found by booking number or booking id.
        ''' printOptions is a print template name or a "|PrinterType|name|VouchersOnly|Y|" list.
        ''' </summary>
        Public Function GetBookingsPickupPrintStream(printOptions As String, transNumber As String, bookingNumber As String,
                                                     includeTickets As Boolean, includeReceipt As Boolean, bookingId As String) As GetBookingsPickupPrintStreamResponse
            Return Send("GetBookingsPickupPrintStream", Nothing, New GetBookingsPickupPrintStreamResponse(),
                        printOptions, transNumber, bookingNumber, Utilities.YOrN(includeTickets), Utilities.YOrN(includeReceipt), bookingId)
        End Function

        Public Function GetLayoutData(sessionId As String, layoutOptions As String, seatOptions As String) As GetLayoutDataResponse
            Return Send("GetLayoutData", Nothing, New GetLayoutDataResponse(), sessionId, layoutOptions, seatOptions)
        End Function

        Public Function GetSessionSeatData(includeBrokenSeats As String, includeHouseSpecial As String, includePriority As String,
                                           soldCategoriesOnly As String, includeSeatNumbers As String, sessionId As String) As GetSessionSeatDataResponse
            Return Send("GetSessionSeatData", Nothing, New GetSessionSeatDataResponse(),
                        sessionId, includeBrokenSeats, includeHouseSpecial, includePriority, soldCategoriesOnly, includeSeatNumbers)
        End Function

        ''' <summary>The transaction with this number (and its refunds).</summary>
        Public Function GetTransactionRefundStatus(transactionNumber As String, checkVoucherStatus As Boolean) As GetTransactionRefundStatusResponse
            Return Send("GetTransactionRefundStatus", Nothing, New GetTransactionRefundStatusResponse(),
                        transactionNumber, "", "", "", "", Utilities.YOrN(checkVoucherStatus))
        End Function

        ''' <summary>Transactions paid by a card with these first six and last four digits between the dates.</summary>
        Public Function GetTransactionRefundStatus(firstSixDigits As String, lastFourDigits As String, startDate As Date, endDate As Date,
                                                   checkVoucherStatus As Boolean) As GetTransactionRefundStatusResponse
            Return Send("GetTransactionRefundStatus", Nothing, New GetTransactionRefundStatusResponse(),
                        "", If(firstSixDigits, ""), If(lastFourDigits, ""), startDate.ToString("yyyyMMddHHmmss"),
                        endDate.ToString("yyyyMMddHHmmss"), Utilities.YOrN(checkVoucherStatus))
        End Function

    End Class

    ''' <summary>The newer typed client (payment totals, payment confirmation, print data).</summary>
    Public Interface IVSSClient
        Function GetPaymentTotal(transIdTemp As String, bookingType As PaymentTotals.PaymentTotalsBookingType,
                                 options As PaymentTotals.PaymentTotalsOptions) As PaymentTotals.PaymentTotalsResponse
        Function PaymentOkEx(transIdTemp As String, paymentValueInCents As Integer, bookingType As DataTypes.BookingType,
                             paymentData As String, voucherRedeemFlag As String) As ExtendedVSSResponse
        Function PaymentRequest(transIdTemp As String, requestType As String, source As String, requestData As String) As PaymentRequestVSSResponse
        Function GetTicketPrintData(concessionItemsOnly As Boolean, printTemplateName As String, transIdTemp As String) As GetTicketPrintDataResponse
        ''' <summary>Queues the following calls until SendBatch; their responses are filled then.</summary>
        Sub BeginBatch()
        ''' <summary>Sends the queued calls as one command and fills their responses.</summary>
        Sub SendBatch()
    End Interface

    Public Class VSSClient
        Implements IVSSClient

        ''' <summary>Return code of a call that the Sales Server (or the checker) says it lacks.</summary>
        Public Const RETURN_CODE_NOT_SUPPORTED As Integer = 1

        Private ReadOnly _proxy As VSSProxy
        Private ReadOnly _checker As IVssUnsupportedMethodChecker
        Private _batch As List(Of QueuedCall)

        Private Class QueuedCall
            Public Method As String
            Public TransIdTemp As String
            Public Params As String()
            Public Response As ExtendedVSSResponse
        End Class

        Public Sub New(proxy As VSSProxy, unsupportedMethodChecker As IVssUnsupportedMethodChecker)
            If proxy Is Nothing Then Throw New ArgumentNullException("proxy")
            _proxy = proxy
            _checker = unsupportedMethodChecker
        End Sub

        Public ReadOnly Property Proxy As VSSProxy
            Get
                Return _proxy
            End Get
        End Property

        Private Function Run(Of T As ExtendedVSSResponse)(method As String, transIdTemp As String, response As T, ParamArray params As String()) As T
            If _checker IsNot Nothing AndAlso Not _checker.MightSupportMethod(method) Then
                response.Load(RETURN_CODE_NOT_SUPPORTED, "")
                Return response
            End If
            If _batch IsNot Nothing Then
                _batch.Add(New QueuedCall With {.Method = method, .TransIdTemp = transIdTemp, .Params = params, .Response = response})
                Return response
            End If
            _proxy.Send(method, transIdTemp, response, params)
            NoteUnsupported(method, response)
            Return response
        End Function

        Private Sub NoteUnsupported(method As String, response As ExtendedVSSResponse)
            If response.ReturnCode = RETURN_CODE_NOT_SUPPORTED AndAlso _checker IsNot Nothing Then _checker.SaveMethodNotSupported(method)
        End Sub

        Public Function GetPaymentTotal(transIdTemp As String, bookingType As PaymentTotals.PaymentTotalsBookingType,
                                        options As PaymentTotals.PaymentTotalsOptions) As PaymentTotals.PaymentTotalsResponse Implements IVSSClient.GetPaymentTotal
            If options Is Nothing Then options = New PaymentTotals.PaymentTotalsOptions()
            Return Run("GetPaymentTotal", transIdTemp, New PaymentTotals.PaymentTotalsResponse(),
                       bookingType.ToString(), If(options.BookingFeeSalesChannelOverride, ""),
                       Utilities.YOrN(options.IncludeLoyaltyPointsTotals), Utilities.YOrN(options.IncludeFreightValues),
                       Utilities.YOrN(options.IncludeTicketFeeTotals))
        End Function

        Public Function PaymentOkEx(transIdTemp As String, paymentValueInCents As Integer, bookingType As DataTypes.BookingType,
                                    paymentData As String, voucherRedeemFlag As String) As ExtendedVSSResponse Implements IVSSClient.PaymentOkEx
            Return Run("PaymentOkEx", transIdTemp, New ExtendedVSSResponse(),
                       CStr(paymentValueInCents), bookingType.ToString(), If(paymentData, ""), If(voucherRedeemFlag, ""))
        End Function

        Public Function PaymentRequest(transIdTemp As String, requestType As String, source As String, requestData As String) As PaymentRequestVSSResponse Implements IVSSClient.PaymentRequest
            Return Run("PaymentRequest", transIdTemp, New PaymentRequestVSSResponse(), If(requestType, ""), If(source, ""), If(requestData, ""))
        End Function

        Public Function GetTicketPrintData(concessionItemsOnly As Boolean, printTemplateName As String, transIdTemp As String) As GetTicketPrintDataResponse Implements IVSSClient.GetTicketPrintData
            Return Run("GetTicketPrintData", transIdTemp, New GetTicketPrintDataResponse(), Utilities.YOrN(concessionItemsOnly), If(printTemplateName, ""))
        End Function

        Public Sub BeginBatch() Implements IVSSClient.BeginBatch
            If _batch Is Nothing Then _batch = New List(Of QueuedCall)
        End Sub

        Public Sub SendBatch() Implements IVSSClient.SendBatch
            Dim calls As List(Of QueuedCall) = _batch
            _batch = Nothing
            If calls Is Nothing OrElse calls.Count = 0 Then Return

            Dim request As New XElement("Batch")
            For Each c As QueuedCall In calls
                Dim callElement As New XElement("Call", New XAttribute("method", c.Method), New XAttribute("transidtemp", If(c.TransIdTemp, "")))
                For Each p As String In c.Params
                    callElement.Add(New XElement("Param", If(p, "")))
                Next
                request.Add(callElement)
            Next

            Dim reply As New ExtendedVSSResponse()
            _proxy.Send("Batch", calls(0).TransIdTemp, reply, request.ToString(SaveOptions.DisableFormatting))
            Dim results As List(Of XElement) = Nothing
            Dim doc As XElement = TypedReply.Parse(reply.ReturnData)
            If doc IsNot Nothing Then results = doc.Elements("Result").ToList()
            For i As Integer = 0 To calls.Count - 1
                If results IsNot Nothing AndAlso i < results.Count Then
                    Dim code As Integer
                    If Not Integer.TryParse(CStr(results(i).Attribute("code")), code) Then code = -1
                    calls(i).Response.Load(code, results(i).Value)
                    NoteUnsupported(calls(i).Method, calls(i).Response)
                Else
                    ' The batch itself failed: every queued call reports the batch's code.
                    calls(i).Response.Load(If(reply.ReturnCode <> 0, reply.ReturnCode, -1), "")
                End If
            Next
        End Sub

    End Class

End Namespace
