Imports System.Text
Imports Calrevel.Connect.WebClient.ModuleGeneral
Imports Calrevel.Connect.WebClient.Vss
Imports Calrevel.Connect.WebClient.Providers
Imports Calrevel.Connect.WebClient.LoyaltySchemes
Imports Calrevel.Connect.WebClient.Loggers
Imports visVSSProxy
Partial Public Class Order
    Implements IDisposable

    ''' <summary>
    ''' Builds a sales-server client for this order's cinema. It returns False, with Outcome and
    ''' responseCode filled in, only when the factory throws; in that case vssClient keeps whatever
    ''' value the caller passed in. A paid booking gets -15 and an unpaid booking gets 5, so callers
    ''' can tell a charged customer from one who was never charged.
    ''' </summary>
    Private Function TryCreateVssClient(ByVal UnpaidBooking As Boolean, _
                                ByVal BookingName As String, _
                                ByVal PayDataCollection() As PaymentData, _
                                ByRef Outcome As String, _
                                ByRef vssClient As IVSSClient, _
                                ByRef responseCode As Integer) _
                                As Boolean

        Dim factory As New VssClientFactory(moData, msClientID, _enableSalesServerDecompression)
        Try
            vssClient = factory.Create(msCinemaID)
        Catch ex As Exception
            If Not UnpaidBooking Then
                Outcome = "Error Encountered Post Customer Charge. Failed to initialise Sales Server to confirm payment"
                Utility.ErrorMgr(0, ex.Message, "Order.PaymentConfirm", msConfigUtilAppName)
                ' Only the paid branch logs the payment details through LogPostChargeError,
                ' because money has already been taken and the charge must be traceable; the
                ' unpaid branch only records the exception message.
                LogPostChargeError("Payment Confirm", GetPaymentLogDataForTransaction(BookingName, UnpaidBooking, PayDataCollection))
                responseCode = -15
            Else
                Outcome = "Error Setting Payment Status at Cinema - Unpaid Booking - Check Sales History"
                'log error with more info
                Utility.ErrorMgr(0, ex.Message, "Order.PaymentConfirm", msConfigUtilAppName)
                responseCode = 5
            End If
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Turns the cinema's reply to payment confirmation into a return code. A reply of Nothing
    ''' counts as success and does not touch the payment status. Success marks the order paid
    ''' through SetPaymentStatus. Codes 15 and 95 are passed straight back with a message the client
    ''' can act on. Any other code becomes -15 for a paid booking, after logging payment details, or
    ''' 5 for an unpaid one. Example: a paid booking with reply 21 gets the voucher message, is
    ''' logged, and returns -15.
    ''' </summary>
    Private Function HandlePaymentOkResponse(ByVal PayDataCollection() As PaymentData, ByVal UnpaidBooking As Boolean, ByRef Outcome As String, ByVal BookingName As String, ByVal paymentOkResponse As ExtendedVSSResponse) As Integer
        If paymentOkResponse Is Nothing Then Return ReturnCodes.Success

        Select Case paymentOkResponse.ReturnCode
            Case ReturnCodes.Success
                'Need to set the order as paid in the database as this order is known to have beem paid at the cinema
                SetPaymentStatus(True, True, True, False, False, ReturnCodes.Success, "")
                Return ReturnCodes.Success
            Case 15
                Outcome = "Unpaid Bookings are no longer accepted for at least one of the selected sessions - retry using another payment method"
                Return 15
            Case 95
                Outcome = "A ticket in the order has failed ticket purchase rule validation."
                Return 95
            Case Else
                If Not UnpaidBooking Then
                    ' The code is compared as a number only to choose the wording of the message;
                    ' the return value is -15 either way.
                    If CDbl(paymentOkResponse.ReturnCode) = 21 Then
                        Outcome = "Error Encountered Post Customer Charge. Error Setting Payment Status at Cinema. Paid Bookings Cannot be Made When Voucher Ticket Types are Included in the Order"
                    Else
                        Outcome = "Error Encountered Post Customer Charge. Error Setting Payment Status at Cinema, Customer Charged - Check Sales History"
                    End If
                    'log error with more info
                    Utility.ErrorMgr(0, Outcome, "Order.PaymentConfirm", msConfigUtilAppName)
                    LogPostChargeError("Payment Confirm - PaymentOK", GetPaymentLogDataForTransaction(BookingName, UnpaidBooking, PayDataCollection))
                    Return -15
                Else
                    ' On the unpaid path the message is only logged, so Outcome keeps whatever
                    ' value the caller passed in.
                    Dim ErrorMessage = "Error Setting Payment Status at Cinema - Unpaid Booking - Check Sales History"
                    Utility.ErrorMgr(0, ErrorMessage, "Order.PaymentConfirm", msConfigUtilAppName)
                    Return 5
                End If
        End Select
    End Function

    ''' <summary>
    ''' Reverses the charged payments in PayDataCollection. It returns ReturnCodes.Success only if
    ''' nothing set bErrorsOccured, otherwise -15. A failure on a single payment marks that payment
    ''' "VF", stores the error code and description on it, saves it, and moves to the next payment,
    ''' so one failed void does not block the rest. Setup failures (no payments, voids disabled at
    ''' the cinema, no sales server) leave the loop with Exit Try and skip every remaining payment.
    ''' </summary>
    Private Function PaymentPostChargeVoid(ByRef PayDataCollection() As PaymentData, _
                                           ByRef Outcome As String) As Integer
        Dim sRemote As String
        Dim bForceLocalPayments As Boolean
        Dim bErrorsOccured As Boolean
        Dim bConnectionEstablished As Boolean
        Dim hPayObject As Object
        Dim paySeqObjects As List(Of PaymentDataSequence)
        Dim remotePay As String
        Dim remotePayReturn As String
        Dim remotePayArr As String()
        Dim visParams As Utility.VSSParameters
        Dim nPMV2Return As Integer
        Dim CardExpiry As String
        Dim SpecificationBypassSetting As String = ""

        ' Both services are created before the Try so the Finally block can dispose them however
        ' the Try exits, including through Exit Try.
        Dim salesServer As ISalesSrvrProxy = SalesSrvrProxy.CreateProxy(msConfigUtilAppName, msConnectionString, msUserID, _enableSalesServerDecompression)
        Dim dataService As New DataServices(msConfigUtilAppName, msConnectionString)

        hPayObject = Nothing
        Dim PaymentVoidSB As New System.Text.StringBuilder
        bErrorsOccured = False
        bConnectionEstablished = False
        Dim ErrorCode As String
        Dim retValue As Integer

        Try

            ' Init runs only when payments are not forced local and the transaction is online.
            ' Short-circuiting means a local or offline order never contacts the sales server
            ' here.
            bForceLocalPayments = ForceLocalPayments()
            'Connect to Sales Server if necessary
            If Not bForceLocalPayments And Not (IsOfflineTransaction) _
                    AndAlso Not salesServer.Init(msCinemaID, msClientID, IsOfflineTransaction, False, True, msClientClass) Then
                Outcome = "Could Not Connect To Cinema"
                ' A failed Init sets this flag. Any later payment with status P, VSS or F then
                ' stops the loop with "Sales Server error encountered and voids required."
                bConnectionEstablished = True
            End If
            'Now make sure we process local payments at the cinema before external/remote payments
            paySeqObjects = SetPaymentDataProcessingOrder(PayDataCollection, SortPaymentDataMode.Void)
            ' Nothing means there are no payments to order. The routine exits the Try with the
            ' error flag set, so the result is -15.
            If paySeqObjects Is Nothing Then
                Outcome = "Error with payments setup. No payments found in collection."
                bErrorsOccured = True
                Exit Try
            End If

            ' Each entry's IndexPosition points back into PayDataCollection. Processing follows
            ' the sequence list rather than the array order, which puts local cinema payments
            ' ahead of external ones.
            For i As Integer = 0 To paySeqObjects.Count - 1 Step 1
                Dim PayData As PaymentData = PayDataCollection(paySeqObjects(i).IndexPosition)

                ' The status read before any void is kept in sRemote. After a successful void,
                ' sRemote decides whether the void is also reported to the cinema with
                ' PaymentVoidEx.
                sRemote = PayData.PaymentStatus
                ' Only P, VSS and F payments are voided; payments with any other status drop
                ' through the Select untouched.
                Select Case PayData.PaymentStatus
                    Case "P", "VSS", "F"      'Processing VSS style/External void
                        If bConnectionEstablished Then
                            Outcome = "Sales Server error encountered and voids required."
                            bErrorsOccured = True
                            Exit Try
                        End If
                        'First check to see if it is allowed at this cinema
                        If Not dataService.GetCinemaSetting("PAYMENTVOID", CinemaID, ClientClass, SpecificationBypassSetting) Then
                            Outcome = "Cinema does not allow voids."
                            bErrorsOccured = True
                            Exit Try
                        Else
                            ' A void needs a transaction reference and a sequence number other
                            ' than Int32.MaxValue. Otherwise the else branch logs the problem and
                            ' flags an error but leaves this payment's status unchanged.
                            If PayData.TransactionReference <> "" AndAlso paySeqObjects(i).SequenceNumber <> Int32.MaxValue Then
                                ' The expiry is built as year followed by a two-digit month, and a
                                ' two-digit year gets the prefix "20". Example: year "27" and
                                ' month "3" give "2027", then Format(3, "00") adds "03", giving
                                ' "202703".
                                If PayData.CardExpiryYear.ToString <> "" Then
                                    If PayData.CardExpiryYear.Length = 2 Then
                                        CardExpiry = "20" & PayData.CardExpiryYear
                                    Else
                                        CardExpiry = PayData.CardExpiryYear
                                    End If
                                End If
                                If PayData.CardExpiryMonth.ToString <> "" Then
                                    CardExpiry = CardExpiry & Format(CLng(PayData.CardExpiryMonth), "00")
                                End If

                                ' The request is a run of key|value pairs that starts and ends
                                ' with "|". Example: a 12.50 charge gives
                                ' "...|AMOUNT|1250|PAYMENT_TRANSNUMBER|<ref>|".
                                remotePay = "|"
                                remotePay = remotePay & "CARD_NO|" & PayData.CardNumber & "|"
                                remotePay = remotePay & "CARD_EXPIRY|" & CardExpiry & "|"
                                remotePay = remotePay & "CLIENT_ID|" & PayData.PaymentWSCode & "|"
                                remotePay = remotePay & "AMOUNT|" & CStr(PayData.BillingValueInCents) & "|"
                                remotePay = remotePay & "PAYMENT_TRANSNUMBER|" & PayData.TransactionReference & "|"

                                ' Remote payments are voided through the sales server's
                                ' PaymentRequest command. Local ones send the same request string
                                ' to a COM payment component created on this machine.
                                If PayData.RemotePayment Then

                                    Utility.InitVSSParams(visParams)
                                    visParams.Param1 = "VOID_PURCHASE"
                                    visParams.Param2 = "CALREVEL_WEB"
                                    visParams.Param3 = remotePay 'Request string
                                    Dim request As DiagnosticLogger = New DiagnosticLogger("PaymentRequest")
                                    ' The Using scope tags diagnostic logging with the user
                                    ' session and transaction id for the length of the
                                    ' sales-server call only.
                                    Using request.WithKeyValue("UserSessionId", Me.UserId).WithKeyValue("TransId", Me.TransIdTemp)
                                        nPMV2Return = salesServer.ExecVSSCmd(TransIdTemp, "PaymentRequest", visParams, remotePayReturn, Outcome)
                                    End Using
                                    ' A non-zero return means failure. The reply is scanned for
                                    ' ERROR_DESCRIPTION and ERROR_CODE, and each value is taken
                                    ' from the element that follows its key.
                                    If nPMV2Return <> 0 Then
                                        remotePayArr = remotePayReturn.Split("|"c)

                                        For l = 0 To remotePayArr.GetUpperBound(0) Step 1
                                            If remotePayArr(l) = "ERROR_DESCRIPTION" Then
                                                Outcome = remotePayArr(l + 1)
                                                PayData.PaymentErrorDescriptionI = Outcome
                                            End If
                                            If remotePayArr(l) = "ERROR_CODE" Then
                                                ErrorCode = remotePayArr(l + 1)
                                                PayData.PaymentErrorCodeI = ErrorCode
                                            End If
                                        Next
                                        bErrorsOccured = True
                                        Utility.ErrorMgr(nPMV2Return, "Calrevel Payment error on payment void - " & Outcome & " Check Sales Server log for more information.", "Order.PaymentPostChargeVoid", msConfigUtilAppName)
                                        PayData.PaymentStatusI = "VF"
                                        UpdatePaymentLine(PayData)
                                        Continue For
                                    Else
                                        ' A success code with an empty reply still counts as a
                                        ' failed void and gets the error code "V-8".
                                        If remotePayReturn.Length = 0 Then
                                            Outcome = "Error No Return Data From Remote Void Payment Request"
                                            Utility.ErrorMgr(-8, Outcome, "Order.PaymentPostChargeVoid", msConfigUtilAppName)
                                            bErrorsOccured = True
                                            PayData.PaymentStatusI = "VF"
                                            PayData.PaymentErrorCodeI = "V" & CStr(-8)
                                            PayData.PaymentErrorDescriptionI = Outcome
                                            UpdatePaymentLine(PayData)
                                            Continue For
                                        Else
                                            ' The reply's first character is taken as its
                                            ' delimiter. Each of the six passes drops the text up
                                            ' to and including the next delimiter, so six leading
                                            ' delimited segments are removed before the shared
                                            ' parsing below, which drops one more leading
                                            ' character.
                                            Dim delimiter As String = Left(remotePayReturn, 1)
                                            For pass As Integer = 1 To 6 Step 1
                                                Dim tmpString As String = remotePayReturn.Substring(remotePayReturn.IndexOf(delimiter) + 1)
                                                remotePayReturn = tmpString
                                            Next
                                        End If
                                    End If
                                Else
                                    'Local processing
                                    Try
                                        ' The component is late-bound through CreateObject.
                                        ' Request returns False on failure and hands back its
                                        ' reply through the ByRef remotePayReturn.
                                        hPayObject = CreateObject("CalrevelPayment.PMAppInterfaceV2", "")

                                        If Not hPayObject.Request("VOID_PURCHASE", "CALREVEL_WEB", remotePay, remotePayReturn) Then
                                            Outcome = "Error Executing Local Payment Void"
                                            Utility.ErrorMgr(-13, Outcome, "Order.PaymentPostChargeVoid", msConfigUtilAppName)
                                            bErrorsOccured = True
                                            PayData.PaymentErrorCodeI = "V" & CStr(-3)
                                            PayData.PaymentErrorDescriptionI = Outcome
                                            PayData.PaymentStatusI = "VF"
                                            UpdatePaymentLine(PayData)
                                            Continue For
                                        End If
                                    Catch PayV2ex As Exception
                                        ' If creating or calling the component throws, the error
                                        ' is logged and flagged. Unlike the other failures, the
                                        ' payment is not marked "VF" and UpdatePaymentLine is not
                                        ' called.
                                        Utility.ErrorMgr(-3, (("Could Not Create Calrevel Payment Component: " & PayV2ex.Message.ToString)), "Order.PaymentPostChargeVoid", msConfigUtilAppName)
                                        bErrorsOccured = True
                                        Continue For
                                    Finally
                                        ' Finally runs even on Continue For, so every payment
                                        ' releases its COM object and the next payment creates a
                                        ' fresh one.
                                        If hPayObject IsNot Nothing Then
                                            If Runtime.InteropServices.Marshal.IsComObject(hPayObject) Then Runtime.InteropServices.Marshal.ReleaseComObject(hPayObject)
                                            hPayObject = Nothing
                                        End If
                                    End Try
                                End If

                                ' Both paths meet here. Dropping the leading delimiter puts keys
                                ' at even indexes after Split. Example:
                                ' "|RESPONSE_CODE|00|RESPONSE_TEXT|OK|" becomes
                                ' "RESPONSE_CODE|00|RESPONSE_TEXT|OK|", which splits into keys at
                                ' 0 and 2 and values at 1 and 3.
                                If remotePayReturn.Length > 0 Then
                                    remotePayReturn = Right(remotePayReturn, remotePayReturn.Length - 1)
                                Else
                                    Outcome = "Error No Return Data From Remote Payment Request"
                                    Utility.ErrorMgr(-8, Outcome, "Order.PaymentPostChargeVoid", msConfigUtilAppName)
                                    bErrorsOccured = True
                                    PayData.PaymentStatusI = "VF"
                                    PayData.PaymentErrorCodeI = "V" & CStr(-8)
                                    PayData.PaymentErrorDescriptionI = Outcome
                                    UpdatePaymentLine(PayData)
                                    Continue For
                                End If
                                remotePayArr = remotePayReturn.Split("|"c)
                                Dim bVoidDeclined As Boolean = False
                                ' Stepping by 2 visits keys only. A RESPONSE_CODE other than "00"
                                ' is a decline: the code is stored, a second scan finds
                                ' RESPONSE_TEXT for Outcome, and the payment is marked "VF".
                                For j As Integer = 0 To remotePayArr.GetUpperBound(0) Step 2
                                    If remotePayArr(j) = "RESPONSE_CODE" Then
                                        If remotePayArr(j + 1) <> "00" Then
                                            PayData.PaymentErrorCodeI = remotePayArr(j + 1)
                                            For k As Integer = 0 To remotePayArr.GetUpperBound(0) Step 2
                                                If remotePayArr(k) = "RESPONSE_TEXT" Then
                                                    Outcome = remotePayArr(k + 1)
                                                    PayData.PaymentErrorDescriptionI = Outcome
                                                    Exit For
                                                End If
                                            Next k
                                            bErrorsOccured = True
                                            Utility.ErrorMgr(0, "Error voiding payment type " & PayData.CardType & " - " & Outcome, "Order.PaymentPostChargeVoid", msConfigUtilAppName)
                                            PayData.PaymentStatusI = "VF"
                                            UpdatePaymentLine(PayData)
                                            bVoidDeclined = True
                                        End If
                                    ElseIf remotePayArr(j) = "CARD_BALANCE" Then
                                        ' A balance is stored only when its value is non-empty.
                                        ' Any exception from Add is swallowed, so a balance
                                        ' problem never fails the void.
                                        Try
                                            If remotePayArr(j + 1) <> "" Then
                                                PayData.PaymentExtraParams.Add("CARD_BALANCE", remotePayArr(j + 1))
                                            End If
                                        Catch
                                            'just move on. No balance available
                                        End Try
                                    End If
                                Next j
                                ' A declined void skips both the "V" status update and the report
                                ' to the cinema.
                                If bVoidDeclined Then Continue For
                                ' This line is reached whenever no RESPONSE_CODE other than "00"
                                ' appeared, including a reply with no RESPONSE_CODE key at all.
                                PayData.PaymentStatusI = "V"
                                UpdatePaymentLine(PayData)

                                'Add the details of the payment void to the Payment Void VSS Server command
                                If sRemote = "VSS" Then
                                    ' PaymentVoidSB is declared outside the loop and is
                                    ' cleared before each payment's details are added.
                                    PaymentVoidSB.Length = 0
                                    ' The cinema is told about the void with the amount in cents
                                    ' as Param1 and the card details as Param2.
                                    PaymentVoidSB.Append("|CARDNUMBER|" & PayData.CardNumber & "|CARDTYPE|" & PayData.CardType & "|CARDNAME|" & PayData.NameOnCard & "|PAYMENTCATEGORY|" & PayData.PaymentTenderCategory & "|")
                                    Utility.InitVSSParams(visParams)
                                    visParams.Param1 = CStr(PayData.BillingValueInCents)
                                    visParams.Param2 = PaymentVoidSB.ToString
                                    nPMV2Return = salesServer.ExecVSSCmd(TransIdTemp, "PaymentVoidEx", visParams, remotePayReturn, Outcome)
                                    Select Case nPMV2Return
                                        ' A failed report is only logged and does not set
                                        ' bErrorsOccured, because the customer's money has already
                                        ' been returned.
                                        Case 0
                                        Case Else
                                            Utility.ErrorMgr(nPMV2Return, "Customer transaction reversed but payment void not recorded at cinema code " & CinemaID & "for transaction " & CStr(CalrevelTransNumber) & " on payment type " & PayData.CardType & ".", _
                                            "Order.PaymentPostChargeVoid", msConfigUtilAppName)
                                    End Select
                                End If
                            Else
                                ' A payment missing its reference or sequence number is counted as
                                ' an error but is neither marked "VF" nor saved.
                                Utility.ErrorMgr(-8, "Some payments could not be voided due to missing data or payment setup. Order failed post charge.", "Order.PaymentPostChargeVoid", msConfigUtilAppName)
                                bErrorsOccured = True
                            End If
                        End If
                End Select
            Next
        Catch ex As Exception
            ' Any unexpected exception abandons the remaining payments; its message becomes
            ' Outcome and the result is -15.
            Outcome = ex.Message.ToString
            Utility.ErrorMgr(-3, ex.Message.ToString, "Order.PaymentPostChargeVoid", msConfigUtilAppName)
            bErrorsOccured = True
        Finally
            If salesServer IsNot Nothing Then salesServer.Dispose()
            If dataService IsNot Nothing Then dataService.Dispose()

            If bErrorsOccured Then
                ' Outcome is logged again under -15 only when it holds something other than empty
                ' or "OK". The return is -15 whenever an error was flagged.
                If String.IsNullOrEmpty(Outcome) = False AndAlso Outcome <> "OK" Then
                    Utility.ErrorMgr(-15, Outcome, "Order.PaymentPostChargeVoid", msConfigUtilAppName)
                End If
                retValue = -15
            Else
                retValue = ReturnCodes.Success
            End If

        End Try

        Return retValue

    End Function

    ''' <summary>
    ''' For a paid booking, records the failure on the order using HistoryID, which CInt must be
    ''' able to convert or an exception is thrown. It flags this payment "E", logs the payment
    ''' details, cancels every session, and clears the temporary and offline transaction numbers so
    ''' the order no longer refers to the failed sale; it returns -15. An unpaid booking is only
    ''' logged and returns 5.
    ''' </summary>
    Private Function HandlePostChargeError(ByVal UnpaidBooking As Boolean, ByVal ReturnCode As Integer, ByVal HistoryID As String, ByRef PayData As PaymentData, ByVal BookingName As String, ByRef PayDataCollection() As PaymentData) As Integer
        Dim ErrorMessage As String = ""
        If Not (UnpaidBooking) Then
            If ReturnCode = 21 Then
                ErrorMessage = "Error Setting Payment Status at Cinema. Paid Bookings Cannot be Made When Voucher Ticket Types are Included in the Order"
            Else
                ErrorMessage = "Error Setting Payment Status at Cinema, Customer Charged - Check Sales History"
            End If

            SetPaymentStatus(True, True, True, False, True, CInt(HistoryID), ErrorMessage)
            SetPaymentStatusIndividual(PayData.OrderPaymentID, "E")
            Utility.ErrorMgr(0, ErrorMessage, "Order. DETAILS" & GetPaymentLogDataForTransaction(BookingName, UnpaidBooking, PayDataCollection), msConfigUtilAppName)
            Me.Sessions.AllCancelled() 'Cancels all sessions, but does not affect transaction numbers
            msTransIdTemp = ""
            mnOfflineTransNo = 0
            'Return values - pass information back to the client
            Return -15

        Else
            ErrorMessage = "Error Setting Payment Status at Cinema - Unpaid Booking - Check Sales History"
            Utility.ErrorMgr(0, ErrorMessage, CLASSNAME, msConfigUtilAppName)
            Return 5
        End If
    End Function

    ''' <summary>
    ''' Sets the cancelled status on this cinema's order-history row. The row is matched by booking
    ''' number when one is given, otherwise by transaction number. Example: BookingNo 0 and TransNo
    ''' 4512 add " AND OrderH_intCalrevelTransNumber ='4512'". It returns -2 on a connection or SQL
    ''' failure and -3 on an exception.
    ''' </summary>
    Private Shared Function UpdateOrderHistoryStatus(ByVal CinemaID As String, _
                                                         ByVal BookingNo As Long, _
                                                         ByVal TransNo As Long, _
                                                         ByVal Status As String, _
                                                         ByVal AppId As String, _
                                                         ByVal ConnectString As String, _
                                                         ByRef Outcome As String) As Integer

        Dim data As DataServices
        Dim SB As New StringBuilder
        Dim rowCount As Integer
        Outcome = "OK"

        Try
            data = New DataServices(AppId, ConnectString)
            If data.EstablishConnection(Outcome) = False Then
                Outcome = "Could not write refund value to history. Error connecting to the database. Message - " & Outcome
                Return -2
            End If

            SB.Append("UPDATE tblOrderHistory")
            ' String values pass through data.SQLStr, while the Long keys are written out as
            ' quoted text.
            SB.Append(" SET OrderH_strCancelled = " & data.SQLStr(Status))
            SB.Append(" WHERE OrderH_strCinemaId = " & data.SQLStr(CinemaID))
            If BookingNo = 0 Then
                SB.Append(" AND OrderH_intCalrevelTransNumber ='" & CStr(TransNo) & "'")
            Else
                SB.Append(" AND OrderH_intCalrevelBookingNumber ='" & CStr(BookingNo) & "'")
            End If

            rowCount = data.ExecuteSQL(SB.ToString, Outcome)

            ' Only -1 counts as failure here, so an update that matches no row still returns
            ' success.
            If rowCount = -1 Then
                Return -2
            End If
            Return ReturnCodes.Success
        Catch ex As Exception
            Outcome = ex.Message.ToString
            Return -3
        Finally
            If data IsNot Nothing Then
                data.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Writes the refund amount in cents to the history row, matched the same way as in
    ''' UpdateOrderHistoryStatus. Unlike that method, it needs exactly one row to change.
    ''' </summary>
    Private Shared Function WriteOrderHistoryRefundValue(ByVal CinemaID As String, _
                                                         ByVal BookingNo As Long, _
                                                         ByVal TransNo As Long, _
                                                         ByVal RefundValue As Long, _
                                                         ByVal AppId As String, _
                                                         ByVal ConnectString As String, _
                                                         ByRef Outcome As String) As Integer

        Dim data As DataServices
        Dim SB As New StringBuilder
        Dim rowCount As Integer
        Outcome = "OK"

        Try
            data = New DataServices(AppId, ConnectString)
            If data.EstablishConnection(Outcome) = False Then
                Outcome = "Could not write refund value to history. Error connecting to the database. Message - " & Outcome
                Return -2
            End If

            SB.Append("UPDATE tblOrderHistory")
            SB.Append(" SET OrderH_intRefundValueinCents ='" & CStr(RefundValue) & "'")
            SB.Append(" WHERE OrderH_strCinemaId = " & data.SQLStr(CinemaID))
            If BookingNo = 0 Then
                SB.Append(" AND OrderH_intCalrevelTransNumber ='" & CStr(TransNo) & "'")
            Else
                SB.Append(" AND OrderH_intCalrevelBookingNumber ='" & CStr(BookingNo) & "'")
            End If

            rowCount = data.ExecuteSQL(SB.ToString, Outcome)

            ' Zero rows or several rows both return -2, so a missing history row or an ambiguous
            ' key is reported to the caller.
            If rowCount <> 1 Then
                Return -2
            End If
            Return ReturnCodes.Success
        Catch ex As Exception
            Outcome = ex.Message.ToString
            Return -3
        Finally
            If data IsNot Nothing Then
                data.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns the first ticket in any session that is a package and has the given group number. It
    ''' returns Nothing when no ticket matches or when the search throws.
    ''' </summary>
    Public Function GetTicketPackageParent(ByVal PackageGroupNo As Integer) As Ticket
        Try
            For Each Session As Session In moSessions
                For Each Ticket As Ticket In Session.Tickets
                    If Ticket.IsTicketPackage And Ticket.PackageGroupNo = PackageGroupNo Then Return Ticket
                Next
            Next
            Return Nothing
        Catch ex As Exception
            Utility.ErrorMgr(0, ex.Message.ToString, "Order.GetTicketPackageParent", msConfigUtilAppName)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' With NewOnly True, only tickets whose Status is empty are removed and the rest stay. With
    ''' NewOnly False, every ticket goes through RemoveExcludingStatusCheck, because the first test
    ''' needs NewOnly True. A missing session returns -8 and an exception returns -3.
    ''' </summary>
    Public Function RemoveTickets(ByVal SessionId As Long, ByVal NewOnly As Boolean, ByRef Outcome As String) As Integer

        Dim lTIndex As Integer
        Try

            Dim sessTemp As Session = moSessions.Session(CInt(SessionId))
            If sessTemp Is Nothing Then
                Outcome = "Session Does Not Exist"
                Return -8
            End If
            ' Walking backwards keeps the indexes of tickets not yet visited valid while items are
            ' removed by index.
            For lTIndex = sessTemp.Tickets.Count - 1 To 0 Step -1
                With sessTemp.Tickets()
                    'Don't be tempted to remove the "crossed" out items from the database.
                    'This could cause trouble with the price breaks. Where you remove 2 child tickets at different times, the first removal
                    'Could take you past the price break limit, not actually making either removal cheaper. There is functionality to correct this,
                    'But why put people through it if they can avoid having to make amendments.
                    If .Item(lTIndex).Status = "" And NewOnly = True Then
                        sessTemp.Tickets.Remove(lTIndex)
                    Else
                        'If its not something new, then it must be an existing ticket that has been unsold by the call centre operator
                        'Which needs to be flagged as removed, but cancelled as delete isnt going to work, because these get added back to the
                        'available purchase quantities
                        If Not NewOnly Then
                            sessTemp.Tickets.RemoveExcludingStatusCheck(lTIndex)
                        End If
                    End If
                End With

            Next lTIndex

            Outcome = "OK"
            Return ReturnCodes.Success

        Catch ex As Exception
            Outcome = ex.Message.ToString
            Return -3
        End Try

    End Function

    ''' <summary>
    ''' Row 0 of the array holds session ids and row 1 holds ticket ids, with one column per ticket.
    ''' Example: (0,0)=12 and (1,0)=7 select ticket 7 in session 12. Every pair is checked before
    ''' anything is removed, so one bad id returns -3 and no ticket is removed.
    ''' </summary>
    Public Function RemoveTickets(ByVal aSessionTickets(,) As Long, ByRef Outcome As String, ByVal RemoveBookingFee As Boolean) As Integer
        'Make a note of all tickets to remove
        Dim tickets As New List(Of Ticket)
        For ticketIndex As Integer = 0 To aSessionTickets.GetUpperBound(1)

            Dim aSession As Session = Sessions.Session(CInt(aSessionTickets(0, ticketIndex)))
            If aSession Is Nothing Then
                Outcome = "CALREVEL: Selected Session Does Not Exist"
                Return -3
            End If
            Dim aTicket As Ticket = aSession.Tickets.ItemById(CInt(aSessionTickets(1, ticketIndex)))
            If aTicket Is Nothing Then
                Outcome = "CALREVEL: Selected Ticket Does Not Exist"
                Return -3
            End If

            tickets.Add(aTicket)

        Next ticketIndex

        Return RemoveTickets(tickets, Outcome, RemoveBookingFee)

    End Function

    Public Function RemoveTickets(tickets As IEnumerable(Of Ticket), ByRef outcome As String, ByVal removeBookingFee As Boolean) As Integer
        ' An empty or Nothing list throws instead of returning a code. Count enumerates the
        ' sequence once before the real work begins.
        If tickets Is Nothing OrElse tickets.Count = 0 Then Throw New Exception("CALREVEL: No Tickets Requested for Removal")

        If Not CanRemoveTickets(tickets) Then
            outcome = "CALREVEL: Cannot Remove Booked Tickets from the Order"
            Utility.ErrorMgr(0, outcome, "Order.RemoveTickets", msConfigUtilAppName)
            Return -3
        End If

        Dim returnCode As Integer
        Try
            Dim ticketList = BuildTicketList(tickets)

            ' The cinema is asked first. If it rejects the removal, nothing is removed locally. An
            ' empty element list or an offline order skips the cinema and goes straight to local
            ' removal.
            If Not String.IsNullOrEmpty(ticketList) AndAlso IsOfflineTransaction = False Then
                'Get proxy object
                Dim saleSrvr As VSSProxy = GetSalesServerProxy()
                Dim soResponse As ExtendedVSSResponse = saleSrvr.RemoveElements(ticketList, removeBookingFee)

                If soResponse.ReturnCode <> ReturnCodes.Success Then
                    outcome = "Error Encountered at Cinema - Ticket Removals could not be Applied"
                    ' A numeric ReturnCode is returned as the result; anything else becomes -1.
                    Return CType(If(IsNumeric(soResponse.ReturnCode), soResponse.ReturnCode, -1), Integer)
                End If
            End If

            ' Local removal happens only after the cinema has accepted, or been skipped.
            ' PersistChanges then supplies the final return code and Outcome.
            For Each ticket In tickets
                RemoveTicketLocal(ticket)
            Next

            'Reset return value will stay 0 unless there is a rollback at cinema
            returnCode = PersistChanges(outcome)

        Catch ex As Exception
            outcome = ex.Message.ToString()
            Utility.ErrorMgr(0, outcome, "Order.RemoveTickets", msConfigUtilAppName)
            Return -3
        End Try

        Return returnCode

    End Function

    ''' <summary>
    ''' Joins each ticket's "|type|seq" fragments and closes the string with one "|". Example: type
    ''' A with sequence 3 and type B with sequence 5 give "|A|3|B|5|". When no ticket yields a
    ''' fragment, the result is empty so the caller can skip the cinema.
    ''' </summary>
    Private Function BuildTicketList(tickets As IEnumerable(Of Ticket)) As String
        Dim ticketListString As New StringBuilder   ' Example: ticket list will look like : | [STANDARDCHILD] | 1  | [SENIOR] | 1  | [CHILD] | 2 | [STANDARDADULT] | 4 | [Balcony Concession] | 1 

        For Each ticket In tickets
            ticketListString.Append(GetRemoveElementString(ticket))
        Next

        If ticketListString.Length = 0 Then Return String.Empty

        'Add the final delimeter to the list of ticket types
        ticketListString.Append("|")

        Return ticketListString.ToString()
    End Function

    ''' <summary>
    ''' Returns an empty fragment when the ticket's type cannot be found, so that ticket is left out
    ''' of the cinema request. A package adds one pair per child ticket, all using the parent's type
    ''' and each with the child's sequence number.
    ''' </summary>
    Private Function GetRemoveElementString(ticket As Ticket) As String
        Dim TicketType As String = GetTicketTypeForRemoveElement(ticket)

        If String.IsNullOrEmpty(TicketType) Then Return String.Empty

        If ticket.IsTicketPackage Then
            Dim packageString = New StringBuilder()

            For Each tic As Ticket In ticket.PackageTickets
                packageString.Append(String.Format("|{0}|{1}", TicketType, tic.SequenceNo))
            Next

            ' Package concessions are added as "BI" pairs with their OrderI_intSequence only when
            ' the package's Status is "B".
            If ticket.Status = "B" Then
                For Each conc As Concession In ticket.PackageConcessions
                    packageString.Append(String.Format("|{0}|{1}", "BI", conc.OrderI_intSequence))
                Next
            End If

            Return packageString.ToString
        Else
            Return String.Format("|{0}|{1}", TicketType, ticket.SequenceNo)
        End If
    End Function

End Class
