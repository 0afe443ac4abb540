' Partial members of Order that put an order's multiple payments in a processing sequence, save
' and update them as payment lines through stored procedures, check card promotions against the
' ordered tickets, and read or reload group bookings through a sales server proxy. Each database
' method calls EstablishDataConnection to set up moData and disposes moData in its Finally block,
' so every call sets up its own connection. An OrderPaymentID of -1 marks a payment with no saved
' line: PersistInitialPaymentLines replaces it with the new key, and UpdatePaymentLine and
' DeleteTempPayments skip any payment still at -1. SetPaymentDataProcessingOrder fills
' IndexPosition and PaymentSequence on the caller's array, and PersistInitialPaymentLines then
' stores PaymentSequence with each new line.
Imports System.Web.Mail
Imports System.Net.Mail
Imports Calrevel.Connect.Logging.Application
Imports Calrevel.SalesServer.Client.Seating
Imports Calrevel.EF.CBO
Imports System.Text

Partial Public Class Order
    Implements IDisposable

#Region "Variable Declarations"
#End Region

#Region "Functions HasVouchers()"
    ''' <summary>
    ''' True as soon as any ticket in any session has a non-blank CurrentBarcode; False when there
    ''' are no sessions or no ticket has a barcode.
    ''' </summary>
    Public Function HasVouchers() As Boolean
        If Me.Sessions Is Nothing Then Return False

        For Each oSession As Session In moSessions
            For Each T As Ticket In oSession.Tickets
                If Not String.IsNullOrWhiteSpace(T.CurrentBarcode) Then
                    Return True
                End If
            Next
        Next

        Return False
    End Function

#End Region

#Region "Function & Subs Support Saving Multiple Payments Per Order"

    'Return a processing sequence that enforces the systems requirement of processing Z cards in priority.
    Private Function SetPaymentDataProcessingOrder(ByRef PayDataCollection As PaymentData(), ByVal SortMode As SortPaymentDataMode) As List(Of PaymentDataSequence)
        ' Returns one PaymentDataSequence per sequenced payment, with IndexPosition pointing back
        ' into PayDataCollection. It also writes the sequence number into PaymentSequence or
        ' VoidSequence on the caller's array, depending on SortMode.
        Dim oPaymentProcessingSeq As New List(Of PaymentDataSequence), oPaySeq As PaymentDataSequence
        Dim oPayTypeProcessingSequence As New List(Of PaymentData)
        Dim oPayType As PaymentData
        Dim bPayData As Boolean = False
        Dim sSQL As String
        Dim saPayTypeParam(,) As String
        Dim oPayConfigDataSet As DataSet
        Dim oPayConfigDataView As DataView
        Dim sPayType As String
        Dim iSequence As Integer
        Dim sb As StringBuilder
        Try
            'Establish credentials machine/user data
            EstablishDataConnection()

            'Establish the ID of our target cinema
            ReDim saPayTypeParam(1, 1)
            ' Parameter arrays hold names in row 0 and values in row 1, one column per parameter;
            ' SortMode is passed as a string.
            saPayTypeParam(0, 0) = "@Cinema_strID"
            saPayTypeParam(1, 0) = Me.msCinemaID
            saPayTypeParam(0, 1) = "@Mode"
            saPayTypeParam(1, 1) = CType(SortMode, String)

            oPayConfigDataSet = moData.GetDataSet("spGetPaymentSequence", DirectCast(saPayTypeParam, Object(,)), sSQL)

            ' A single payment with an empty CardType is enough to skip the configured sequence
            ' and use the default array order in the Else branch.
            For Each oPayType In PayDataCollection
                If oPayType.CardType = "" Then
                    bPayData = True
                End If
            Next

            'Get data about payment types configured against this cinema -----------
            'But if the payment is tickets 0 then ignore configured sequences and go by payment order
            'IF ONLY HAVE AN @Z CARD THERE WILL BE NO PAY_DATA ROW HENCE NEED FAILOVER
            If Not (bPayData) And oPayConfigDataSet.Tables.Count > 0 AndAlso oPayConfigDataSet.Tables(0).Rows.Count > 0 Then
                ' Configured branch. The array is walked backwards, so oPayTypeProcessingSequence
                ' holds the payments in reverse order, each tagged with its original index in
                ' IndexPosition.
                sPayType = ""
                iSequence = 1
                For iPayDataIds As Integer = PayDataCollection.Length - 1 To 0 Step -1
                    oPayType = PayDataCollection(iPayDataIds)
                    oPayType.IndexPosition = iPayDataIds
                    oPayConfigDataView = New DataView(oPayConfigDataSet.Tables(0))
                    ' The filter uses the upper-cased card type, and only the first matching row
                    ' supplies ContinueOnFail, where "Y" means True. With no matching row the flag
                    ' keeps its current value, and any error reading the column sets it to False.
                    oPayConfigDataView.RowFilter = "WebPay_strCardType = '" + UCase(oPayType.CardType) + "'"
                    Try
                        If oPayConfigDataView.Count > 0 Then
                            oPayType.ContinueOnFail = (oPayConfigDataView(0).Item("WebPay_strContinueOnFail") = "Y")
                        End If
                    Catch
                        oPayType.ContinueOnFail = False
                    End Try
                    oPayTypeProcessingSequence.Add(oPayType)

                Next

                'Step through the record set and re-prioritse the PayData array
                For iRow As Integer = 0 To oPayConfigDataSet.Tables(0).Rows.Count - 1
                    ' Configuration rows set the priority in the order the procedure returns them.
                    ' Each row gives consecutive numbers to every payment of its card type.
                    ' Example: payments A(0), B(1), A(2) and rows B then A: the list is [A2, B1,
                    ' A0]; row B gives B1 sequence 1; row A, walking backwards, gives A0 sequence
                    ' 2 and A2 sequence 3.
                    sPayType = CStr(Nz(oPayConfigDataSet.Tables(0).Rows(iRow).Item("WebPay_strCardType"), ""))

                    'Looking for row in result set that matches row in collection
                    For iPaymentRow As Integer = oPayTypeProcessingSequence.Count - 1 To 0 Step -1
                        ' Walking the list backwards lets RemoveAt drop matched items without
                        ' skipping the next one. Because the list is reversed, this also visits
                        ' payments in their original array order.
                        If UCase(sPayType) = UCase(oPayTypeProcessingSequence(iPaymentRow).CardType) Then
                            'Base on this information we need to define a new order to enforce correct order of processing for Z cards
                            oPaySeq = New PaymentDataSequence
                            oPaySeq.IndexPosition = oPayTypeProcessingSequence(iPaymentRow).IndexPosition
                            oPaySeq.SequenceNumber = iSequence
                            'Store integer so can query primary array
                            If SortMode = SortPaymentDataMode.Payment Then
                                ' Writes the sequence back into the caller's array through the
                                ' stored original index, which is why ByRef and IndexPosition are
                                ' needed.
                                PayDataCollection(oPaySeq.IndexPosition).PaymentSequence = iSequence
                            ElseIf SortMode = SortPaymentDataMode.Void Then
                                PayDataCollection(oPaySeq.IndexPosition).VoidSequence = iSequence
                            End If
                            iSequence = iSequence + 1
                            oPaymentProcessingSeq.Add(oPaySeq)

                            'Remove the item from the processing array
                            oPayTypeProcessingSequence.RemoveAt(iPaymentRow)
                        End If
                    Next
                Next

                'Append additional rows to the processing sequence ---------------
                If oPayTypeProcessingSequence.Count > 0 Then
                    ' Payments whose card type had no configuration row are left in the list. In
                    ' Payment mode they are only reported through ErrorMgr and get no entry in the
                    ' returned sequence. In Void mode they are appended after every configured
                    ' payment.
                    If SortMode = SortPaymentDataMode.Payment Then
                        sb = New StringBuilder()
                        sb.AppendLine("Payments attempted using the following payment types not set up in VISTAIT (tblWebPaymentConfig)")
                        For Each paymentRecord As PaymentData In oPayTypeProcessingSequence
                            sb.AppendLine(paymentRecord.CardType)
                        Next
                        ErrorMgr(-3, sb.ToString(), "Order.SetPaymentDataProcessingOrder", msConfigUtilAppName)
                    ElseIf SortMode = SortPaymentDataMode.Void Then
                        For iRow As Integer = 0 To oPayTypeProcessingSequence.Count - 1
                            oPaySeq = New PaymentDataSequence
                            oPaySeq.IndexPosition = oPayTypeProcessingSequence(iRow).IndexPosition
                            oPaySeq.SequenceNumber = Integer.MaxValue        'Force processing at end of sequence
                            PayDataCollection(oPaySeq.IndexPosition).VoidSequence = Integer.MaxValue
                            oPaymentProcessingSeq.Add(oPaySeq)
                        Next
                    End If
                End If

            Else
                'Default incremental sequence
                iSequence = 1
                'Store integer so can query primary array
                For iPayDataIds As Integer = 0 To PayDataCollection.Length - 1

                    ' Default branch: the sequence follows array order, numbered 1 to n, and
                    ' IndexPosition is reset to each item's own index.
                    PayDataCollection(iPayDataIds).IndexPosition = iPayDataIds
                    oPaySeq = New PaymentDataSequence
                    oPaySeq.IndexPosition = PayDataCollection(iPayDataIds).IndexPosition
                    oPaySeq.SequenceNumber = iSequence
                    If SortMode = SortPaymentDataMode.Payment Then
                        PayDataCollection(iPayDataIds).PaymentSequence = iSequence
                    ElseIf SortMode = SortPaymentDataMode.Void Then
                        PayDataCollection(iPayDataIds).VoidSequence = iSequence
                    End If
                    iSequence = iSequence + 1
                    oPaymentProcessingSeq.Add(oPaySeq)
                Next
            End If

            ' List.Sort uses PaymentDataSequence's own default comparison to put the final order
            ' in place.
            oPaymentProcessingSeq.Sort()

            Return oPaymentProcessingSeq

        Catch Excep As Exception
            ErrorMgr(-3, "Problem with payments configuration - " & Excep.Message.ToString(), "Order.SetPaymentDataProcessingOrder", msConfigUtilAppName)

            ' Any exception, including a failed procedure call, returns Nothing rather than an
            ' empty list, so callers must check for Nothing.
            Return Nothing
        Finally
            'Destroy the data objects
            If Not moData Is Nothing Then
                ' moData is disposed here, so the next database method has to call
                ' EstablishDataConnection again.
                moData.Dispose()
            End If
        End Try
    End Function

    'Payment lines to database in advance of standard order lines
    Private Sub PersistInitialPaymentLines(ByRef PayDataCollection As PaymentData(), ByRef Outcome As String)
        Dim iResult As Integer
        Dim sSql As String
        Dim saParam(,) As String
        Dim oPaymentData As PaymentData

        Try
            'Establish credentials machine/user data
            EstablishDataConnection()

            'If no primary key then save (else verify save)
            For Each oPaymentData In PayDataCollection
                With oPaymentData
                    ' Only payments without a saved line (OrderPaymentID = -1) are inserted, so
                    ' calling this again does not duplicate lines that already exist. Sixteen
                    ' parameters are sent, indexes 0 to 15.
                    If .OrderPaymentID = -1 Then
                        ReDim saParam(1, 15)
                        saParam(0, 0) = "@Order_strUserId"
                        saParam(1, 0) = Me.UserId

                        'Mandatory payment attributes
                        saParam(0, 1) = "@PayType_strType"
                        saParam(1, 1) = .PaymentTypeCode
                        saParam(0, 2) = "@OrderP_intAmount"
                        saParam(1, 2) = CType(.PaymentValueinCents, String)
                        saParam(0, 3) = "@OrderP_dtmProcessed"
                        ' The processed time is the server's current time, formatted for SQL.
                        saParam(1, 3) = FormatDateStringSQL(Now, True)
                        saParam(0, 4) = "@OrderP_strStatus"
                        saParam(1, 4) = "U"  'OrderPaymentStatus.PaymentNotAttempted
                        'Card data to clear blank space error
                        saParam(0, 5) = "@OrderP_strNameOnCard"
                        saParam(1, 5) = .NameOnCard
                        saParam(0, 6) = "@OrderP_strExpiryMonth"
                        saParam(1, 6) = .CardExpiryMonth
                        saParam(0, 7) = "@OrderP_strExpiryYear"
                        saParam(1, 7) = .CardExpiryYear
                        saParam(0, 8) = "@OrderP_strCardIssueNum"
                        saParam(1, 8) = .CardIssueNumber
                        saParam(0, 9) = "@OrderP_strCardValidMonth"
                        saParam(1, 9) = .CardValidFromMonth
                        saParam(0, 10) = "@OrderP_strCardValidYear"
                        saParam(1, 10) = .CardValidFromYear
                        saParam(0, 11) = "@OrderP_strCardType"
                        saParam(1, 11) = .CardType
                        saParam(0, 12) = "@OrderP_strSecureStoreId"
                        saParam(1, 12) = CType(.SecureStoreID, String)
                        saParam(0, 13) = "@OrderP_strTenderCategory"
                        saParam(1, 13) = .PaymentTenderCategory
                        saParam(0, 14) = "@OrderP_strUseAsBookingRef"
                        saParam(1, 14) = If(.UseAsBookingRef, "Y", "N")
                        'Sequence number for ordering refunds
                        saParam(0, 15) = "@OrderP_intPaymentSequence"
                        ' PaymentSequence is only meaningful if SetPaymentDataProcessingOrder ran
                        ' in Payment mode before this call.
                        saParam(1, 15) = CType(.PaymentSequence, String)

                        ' The command's return value is taken as the new line's key. Outcome is
                        ' passed through to the call and replaced with an error text on failure.
                        iResult = moData.ExecuteReturnCmd("spAddPaymentLine", saParam, Outcome)

                        ' A return below 1 leaves OrderPaymentID at -1, and the loop goes on to
                        ' the next payment.
                        If iResult < 1 Then
                            Outcome = "Error Persisting Initial Payment State"
                            ErrorMgr(-0, Outcome, "Order.PersistInitialPaymentLines", msConfigUtilAppName)
                        Else
                            ' Storing the key marks the payment as saved, which UpdatePaymentLine
                            ' and DeleteTempPayments depend on.
                            .OrderPaymentID = iResult
                        End If
                    End If
                End With
            Next

        Catch excep As Exception
            ' An exception ends the loop, so any later payments in the array stay unsaved with ID
            ' -1.
            Outcome = "Error Persisting Initial Payment State"
            ErrorMgr(-0, Outcome & " - " & excep.Message.ToString(), "Order.PersistInitialPaymentLines", msConfigUtilAppName)

        Finally
            'Destroy the data objects
            If Not moData Is Nothing Then
                moData.Dispose()
            End If
        End Try
    End Sub

    'Called after each payment line processed
    Private Sub UpdatePaymentLine(ByVal PayData As PaymentData)
        ' Writes the result of processing one payment (status, billed amount, remaining balance,
        ' error details, transaction reference and void sequence) to its existing line. Problems
        ' are only logged and never reported to the caller.
        Dim saParam(,) As String
        Dim iResult As Integer
        Dim sSql As String
        Dim sPaymentCardNumber As String = ""

        Try
            'Establish credentials machine/user data
            EstablishDataConnection()

            With PayData
                'Only proceed if this is flagged as a persisted line
                If .OrderPaymentID <> -1 Then
                    LogTrace("Order", "UpdatePaymentLine", String.Format("Updating payment {0} ({1}) for order {2} with paymentstatus {3}", .OrderPaymentID, .BillingValueInCents, UserId, .PaymentStatus))

                    'Payment card data
                    If .CardNumber <> "" Then
                        'Only here for actual updating of existing records, when card is originally specified at order creation
                        sPaymentCardNumber = MaskCreditCardData(.CardNumber)
                    End If


                    ReDim saParam(1, 9)
                    saParam(0, 0) = "@Order_strUserId"
                    saParam(1, 0) = Me.UserId

                    'Specific database update only updates a subset of these attributes
                    saParam(0, 1) = "@OrderP_intPaymentID"
                    saParam(1, 1) = CType(.OrderPaymentID, String)

                    saParam(0, 2) = "@OrderP_strPaymentStatus"
                    saParam(1, 2) = .PaymentStatus

                    saParam(0, 3) = "@OrderP_strCard"
                    saParam(1, 3) = sPaymentCardNumber

                    saParam(0, 4) = "@OrderP_intBilledAmount"
                    saParam(1, 4) = CType(.BillingValueInCents, String)

                    saParam(0, 5) = "@OrderP_intRemainingBalance"
                    saParam(1, 5) = CType(.CardBalance, String)

                    saParam(0, 6) = "@OrderP_strErrorCode"
                    saParam(1, 6) = .PaymentErrorCode

                    saParam(0, 7) = "@OrderP_strErrorDescription"
                    saParam(1, 7) = .PaymentErrorDescription

                    saParam(0, 8) = "@OrderP_strTransactionRef"
                    saParam(1, 8) = .TransactionReference
                    saParam(0, 9) = "@OrderP_intVoidSequence"
                    saParam(1, 9) = CType(.VoidSequence, String)

                    ' A negative result counts as failure, and sSql supplies the detail for the
                    ' logged message.
                    iResult = moData.ExecuteCmd("spUpdatePaymentLine", saParam, sSql)

                    If iResult < 0 Then
                        ErrorMgr(-0, "Error Updating Payment Line - " & sSql, "Order.UpdatePaymentLine", msConfigUtilAppName)
                    End If
                End If
            End With

        Catch excep As Exception
            ErrorMgr(-0, "Error updating payment line - " & excep.Message.ToString(), "Order.UpdatePaymentLine", msConfigUtilAppName)

        Finally
            'Destroy the data objects
            If Not moData Is Nothing Then
                moData.Dispose()
            End If

        End Try
    End Sub

    'Removes out-dated payment lines (submitted to order - or overtaken by exceeded balance) from the criteria
    Private Sub MoveExpiredPayments(ByVal PayDataCollection() As PaymentData)
        ' Finds every current payment line for the user and moves each one whose ID is not held by
        ' a payment in PayDataCollection, so only the supplied payments stay active.
        Dim oDR As SqlClient.SqlDataReader
        Dim sSQL As String
        Dim iResult As Integer = 0
        Dim oPayData As PaymentData
        Dim saParam(,) As String
        Dim iPaymentIDs As New List(Of Integer)
        Dim iPaymentCounter As Integer

        Try
            'Establish credentials machine/user data
            EstablishDataConnection()

            'Fetch LOST (not (Tender in params, paylines)) lines
            ReDim saParam(1, 0)
            saParam(0, 0) = "@Order_strUserId"
            saParam(1, 0) = msUserID

            oDR = moData.GetDataReader("spGetCurrentUserPaymentLines", saParam, sSQL)
            ' If the status text is not "OK" or no reader comes back, the method leaves early; the
            ' Finally block still runs.
            If sSQL <> "OK" Or oDR Is Nothing Then Exit Sub

            While oDR.Read
                With oDR
                    'Interested in moving those lines that refer to payments
                    iPaymentIDs.Add(CInt(oDR.Item("OrderP_intPaymentID")))
                End With
            End While

            'Close and destroy
            oDR.Close()
            oDR = Nothing

            'Remove lines passed as params from list of lines to move
            For Each oPayData In PayDataCollection
                With oPayData
                    ' List.Remove drops only the first matching ID. Payments still at -1 match no
                    ' stored line.
                    If iPaymentIDs.IndexOf(oPayData.OrderPaymentID) > -1 Then
                        iPaymentIDs.Remove(oPayData.OrderPaymentID)
                    End If
                End With
            Next
            'Remove out of date payment lines from database query criteria
            For iPaymentCounter = 0 To iPaymentIDs.Count - 1
                ' Each remaining line is moved with its own call, and the result is not checked.
                ReDim saParam(1, 0)
                saParam(0, 0) = "@OrderP_intPaymentID"
                saParam(1, 0) = CType(iPaymentIDs.Item(iPaymentCounter), String)

                'Execute roll back transaction on line item
                moData.ExecuteCmd("spMovePaymentLines", saParam, sSQL)
                'Don't care if nothing happens (just a lub call to ensure only current payments active)
            Next

        Catch excep As Exception
            ErrorMgr(-0, "Error moving payments - " & excep.Message.ToString(), "Order.MoveExpiredPayments", msConfigUtilAppName)
        Finally
            ' Closes the reader here as well, in case an exception was thrown while it was still
            ' open.
            If Not oDR Is Nothing Then
                oDR.Close()
                oDR = Nothing
            End If

            'Destroy the data objects
            If Not moData Is Nothing Then
                moData.Dispose()
            End If
        End Try
    End Sub

    'Remove all temp lines, as will be re-created in a moment...
    Private Function DeleteTempPayments(ByVal PayDataCollection() As PaymentData) As Boolean
        Dim iResult As Integer
        Dim sSql As String
        Dim saParam(,) As String
        Dim oPayData As PaymentData

        Try
            'Establish credentials machine/user data
            EstablishDataConnection()

            ' spDeleteTempPayments takes only the user ID, so every call covers all of the user's
            ' temp lines. It runs once for each payment that has a saved line. If none has one,
            ' nothing is deleted and the method still returns True.
            For Each oPayData In PayDataCollection
                With oPayData
                    'Mark previously stored lines as inactive (current data will be inserted)
                    If .OrderPaymentID <> -1 Then

                        ReDim saParam(1, 0)
                        saParam(0, 0) = "@Order_strUserId"
                        saParam(1, 0) = Me.UserId

                        iResult = moData.ExecuteCmd("spDeleteTempPayments", saParam, sSql)

                        ' The first negative result stops the loop and returns False; any
                        ' exception also returns False.
                        If iResult < 0 Then
                            ErrorMgr(-0, "Error deleting payments - " & sSql, "Order.DeleteTempPayments", msConfigUtilAppName)
                            Return False
                        End If
                    End If
                End With
            Next

            Return True

        Catch excep As Exception
            ErrorMgr(-0, "Error deleting payments - " & excep.Message.ToString(), "Order.DeleteTempPayments", msConfigUtilAppName)
            Return False
        Finally
            'Destroy the data objects
            If Not moData Is Nothing Then
                moData.Dispose()
            End If
        End Try
    End Function
#End Region

#Region "Function ValidatePaymentForTicketsOrdered()"
    Public Function ValidatePaymentForTicketsOrdered(ByVal CardNumber As String, ByRef ErrorSessionId As String, ByRef ErrorTicketCode As String, ByRef Outcome As String) As Boolean
        Dim sessionIdForTicket As List(Of String) = New List(Of String)
        Dim tickets As List(Of String) = New List(Of String)
        'Establish credentials machine/user data
        Try
            ErrorTicketCode = ""
            ' Returns False with an Outcome message if no connection can be made, before any
            ' ticket is checked.
            If Not EstablishDataConnection() Then
                Outcome = "Error Validating Payment - Could Not Connect to DB "
                Return False
            End If

            'Iterate over the tickets ordered and check the member card type is ok.
            For Each oSession As Session In Me.Sessions
                For Each T As Ticket In oSession.Tickets
                    If T.IsAvailableForMemberCard AndAlso Not (tickets.Contains(T.TicketType)) Then
                        sessionIdForTicket.Add(CType(oSession.SessionId, String))
                        tickets.Add(T.TicketType)
                    End If
                Next
            Next

            'Only do validation if there are tickets in the list
            If tickets.Count = 0 Then Return True


            'Call sproc with about each ticket returned in an order ---------------
            For sessionIndex As Integer = 0 To tickets.Count - 1
                Dim ticketType = tickets(sessionIndex)
                ' Stops at the first ticket type whose promotions the card does not cover.
                ' ErrorTicketCode, ErrorSessionId and Outcome describe that type; on success
                ' ErrorSessionId is left unchanged.
                If Not moData.CheckPaymentPromotionsOnTicket(CardNumber, ticketType, CinemaID, Outcome) Then
                    ErrorTicketCode = ticketType
                    ErrorSessionId = sessionIdForTicket(sessionIndex)
                    Outcome = "Promotions for the ticket code " + ErrorTicketCode + " are not covered by the specified card number"
                    Return False
                End If
            Next

            Return True

        Catch excep As Exception
            Outcome = excep.Message.ToString()
            ErrorMgr(-3, excep.Message.ToString(), "Order.-ValidatePaymentForTicketsOrdered", msConfigUtilAppName)
            Return False
        Finally
            'Destroy the data objects
            If Not moData Is Nothing Then
                moData.Dispose()
                ' Unlike the other methods here, this one also sets moData to Nothing after
                ' disposing it.
                moData = Nothing
            End If
        End Try

    End Function
#End Region

#Region "Group Booking - cGroupTicketing Rev3"
    Public Function GetGroupBookingSeatStatus(ByVal GroupBookingRef As String, ByRef TotalSeats As Integer, ByRef ReservedSeats As Integer, ByRef InProgressSeats As Integer, ByRef AvailableSeats As Integer, ByRef Outcome As String) As Integer
        Dim iResult As Integer
        Dim oVSSParam As Utility.VSSParameters
        Dim sVSSResult As String = ""
        Dim cRetValues As Collection
        ' The proxy is created before the Try block and disposed in Finally on every exit path
        ' after that.
        Dim oProxy As ISalesSrvrProxy = SalesSrvrProxy.CreateProxy(msConfigUtilAppName, msConnectionString, msUserID, _enableSalesServerDecompression)

        Try
            ' A proxy that fails to initialise returns -1, and the ByRef seat counts are left
            ' unchanged.
            If Not (oProxy.Init(msCinemaID, msClientID, IsOfflineTransaction, IsOfflineUpload, False, msClientClass)) Then
                Return -1
            End If

            'Get total, reserved, avaialble seats
            Utility.InitVSSParams(oVSSParam)
            oVSSParam.Param1 = GroupBookingRef
            ' The sales server result code is returned as is. 0 means success, 1 means group
            ' bookings are not set up for the cinema, and any other value is logged as an error.
            ' Parse failures and exceptions return -3.
            iResult = oProxy.ExecVSSCmd(msTransIdTemp, "SeatStatusGroupBooking", oVSSParam, sVSSResult, Outcome)
            Select Case iResult
                Case 0
                    If Not oProxy.ParseVSSReturn(sVSSResult, cRetValues, Outcome) Then
                        Return -3
                    End If

                    ' The returned Collection is 1-based. Items 1 to 4 are total, reserved,
                    ' in-progress and available seats, and the ByRef counts are only set when at
                    ' least four values come back.
                    If cRetValues.Count >= 4 Then
                        TotalSeats = CType(cRetValues.Item(1), Integer)
                        ReservedSeats = CType(cRetValues.Item(2), Integer)
                        InProgressSeats = CType(cRetValues.Item(3), Integer)
                        AvailableSeats = CType(cRetValues.Item(4), Integer)
                    Else
                        Outcome = "Error parsing group booking status result. VSS.SeatStatusGroupBooking Returned: " & sVSSResult
                        Return -3
                    End If

                Case 1
                    Outcome = "This cinema has not been setup to allow group bookings"
                Case Else
                    ErrorMgr(iResult, "Error occurred while checking group booking status. VSS Result Code:" & CStr(iResult) & " Details:" & Outcome, "Order.GetGroupBookingSeatStatus", msConfigUtilAppName)
                    Outcome = "Error occurred while checking group booking status."
            End Select

            Return iResult

        Catch excep As Exception
            ErrorMgr(-3, excep.Message.ToString(), "Order.GetGroupBookingSeatStatus", msConfigUtilAppName)
            Outcome = excep.Message.ToString()
            Return -3
        Finally
            If Not oProxy Is Nothing Then
                oProxy.Dispose()
                oProxy = Nothing
            End If
        End Try
    End Function

    Public Function LoadFromGroupBooking(ByVal BookingNumber As String, _
                                      ByVal TicketsToTake As Integer, _
                                      ByRef Outcome As String) As Integer


        Dim iVSSResult As Integer
        Dim oVSSParam As Utility.VSSParameters
        Dim sVSSResult, sTransID As String
        Dim cRetValues As Collection
        Dim lRegRet As Long
        Dim iFilmCounter As Integer = 0
        Dim iFilmTicketsRemaining As Integer = 0

        Dim oProxy As ISalesSrvrProxy = SalesSrvrProxy.CreateProxy(msConfigUtilAppName, msConnectionString, msUserID, _enableSalesServerDecompression)

        ' -99 is the starting value of the sales server result before any call is made.
        iVSSResult = -99
        Outcome = "OK"

        Try
            ' A missing cinema or client ID returns -8 before any registration or proxy call.
            If msCinemaID = "" Then
                Return -8
            End If
            If msClientID = "" Then
                Return -8
            End If

            'LOGIC TO ESTABLISH VALID CINEMA AN TXN CONTEXTS
            If msTransIdTemp = "" Then

                'HACK  EndOrder removed the TransID and Maintained CinemaID and ClientID
                lRegRet = RegisterCinema(sTransID)
                ' Registration only happens when there is no temporary transaction ID. Any
                ' non-zero result is returned as the method's result, with sTransID holding the
                ' detail used in Outcome.
                If Not lRegRet = 0 Then
                    Select Case lRegRet
                        Case -1
                            Outcome = "The Requested Cinema Could Not be contacted.  Result: " & sTransID
                        Case -5
                            Outcome = "An error was encountered persisting the Local Order: " & sTransID
                        Case Else
                            Outcome = "The following problem was encountered Registering with the requested cinema: " & sTransID
                    End Select
                    Return CInt(lRegRet)
                End If
            End If

            'No changes after transaction finalised
            If IsOfflineTransaction Or IsOfflineUpload Then
                ' Offline transactions and offline uploads return -1 without contacting the sales
                ' server.
                Return -1
            End If

            'Establish credentials machine/user data
            If Not (oProxy.Init(msCinemaID, msClientID, IsOfflineTransaction, IsOfflineUpload, False, msClientClass)) Then
                Return -1
            End If

            'If ReloadGroupBooking return 0 and cRetValues is 2 then we know reload was successful
            Utility.InitVSSParams(oVSSParam)
            ' A group booking ID already held by the order takes priority over the BookingNumber
            ' argument when reloading.
            If String.IsNullOrEmpty(Me.GroupBookingId) Then
                oVSSParam.Param1 = BookingNumber
            Else
                oVSSParam.Param1 = Me.GroupBookingId
            End If

            oVSSParam.Param2 = CType(TicketsToTake, String)
            lRegRet = oProxy.ExecVSSCmd(msTransIdTemp, "ReloadGroupBooking", oVSSParam, sVSSResult, Outcome)

            Select Case lRegRet
                Case 0
                    If Not oProxy.ParseVSSReturn(sVSSResult, cRetValues, Outcome) Then
                        ErrorMgr(0, "Could not read return data from VSS.ReloadGroupBooking", "Order.LoadFromGroupBooking")
                        Return -3
                    End If
                    ' The first returned value becomes the order's group booking ID, while
                    ' LoadGroupBookingFrame below still receives BookingNumber.
                    msGroupBookingId = cRetValues.Item(1)
                    ' The group booking's sessions and tickets come from its frame in the history.
                    lRegRet = LoadGroupBookingFrame(BookingNumber, TicketsToTake, Outcome)
                    If lRegRet <> 0 Then Return CInt(lRegRet)
                ' Any non-zero reload result is logged and returned without saving the order.
                Case Else
                    ErrorMgr(0, "VSS.ReloadGroupBooking Returned: " & lRegRet.ToString() & " check VSS Log for more detail", "Order.LoadFromGroupBooking")
                    Return CInt(lRegRet)
            End Select

            'Save changes
            If Not PersistOrder(Outcome) Then
                ' If the order cannot be saved after loading, the transaction is cancelled and -5
                ' is returned.
                ErrorMgr(0, "Persist Order Failed After Loading From Group Booking - Txn will be Cancelled", "Order.LoadFromGroupBooking", msConfigUtilAppName)
                Me.Cancel(sTransID)
                Return -5
            End If
            Outcome = "OK"
            ' Only reached after the reload and LoadGroupBookingFrame both returned 0, so this
            ' returns 0.
            Return CInt(lRegRet)

        Catch Exp As Exception
            ErrorMgr(0, Exp.Message.ToString(), "Order.LoadFromGroupBooking", msConfigUtilAppName)
            Outcome = Exp.Message.ToString()
            Return -3

        Finally
            If Not oProxy Is Nothing Then
                oProxy.Dispose()
                oProxy = Nothing
            End If

            'Remove the data object.
            If Not moData Is Nothing Then
                moData.Dispose()
            End If


        End Try
    End Function
#End Region

End Class
