Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports System.Xml
Imports System.Exception
Imports Calrevel.Core.Internals.Logging
Imports Calrevel.SalesServer.Seating.Client
Imports Calrevel.VSSProxy.DataContracts

Partial Public Class Order
    Implements IDisposable

#Region "Private Variables"
#End Region

#Region "Book Sessions"

    ''' <summary>
    ''' Books the requested session.
    ''' </summary>
    ''' <param name="SessionId">The unique identifier of the session to book.</param>
    ''' <param name="SkipAutoAllocateSeating">Flag indicating whether seating should be automatically allocated if the cinema offers seating.  When TRUE, this Method will
    ''' only Order those Tickets Previously Sold, otherwise the CSSServer will Automatically Sell Un-Sold Seats.</param>
    ''' <param name="ReplaceOrderedTickets">Flag indicating whether to replace the previously ordered tickets on the same session.  When TRUE,
    ''' and if the user has previously ordered tickets for the session, all tickets ordered for the session will be replaced with the same tickets types originally ordered.
    ''' When FALSE, the newly requested tickets will be ordered in addition to any tickets previously ordered.</param>
    ''' <param name="OrderHasReservedSeats">Flag indicating that the order contains reserved seats (for existing Bookings).</param>
    ''' <param name="Outcome">Variable to receive any error messages.</param>
    ''' <returns>
    '''    1   Order OK
    '''    0   Parent Function Successful
    '''  -1   An error was encountered connecting to the CSSServer
    '''  -3   An error was encountered parsing the CSSServer response
    '''  -5   The transaction failed to commit
    ''' All other VSS Enumerated values
    ''' </returns>
    Public Function OrderTickets(ByVal SessionId As Int32, ByVal SkipAutoAllocateSeating As Boolean, ByVal ReplaceOrderedTickets As Boolean,
                                            ByVal OrderHasReservedSeats As Boolean, ByRef Outcome As String) As Int32

        Dim loException As Exception
        Dim lnResult As Int64 = 0
        Dim lsResult As String
        Dim lsOrderResult As String = String.Empty
        Dim lnTicketsToOrder As Int32
        Dim lnTicketsOrdered As Int32
        Dim lnOfflineInitialSeatSold As Int32
        Dim lsLoyaltyCardNo As String
        Dim loSession As Session
        Dim loTicket As Ticket
        Dim laRetValues As Collection
        Dim lnReturn As Int32

        'Get a Copy of the VSS Session Proxy
        Dim loVSSProxy As ISalesSrvrProxy = Nothing
        lnTicketsToOrder = 0
        lnTicketsOrdered = 0
        lnOfflineInitialSeatSold = 0
        lsLoyaltyCardNo = String.Empty
        ' -99 is returned only if no later step sets a result.
        lnReturn = -99
        Outcome = "OK"


        ' Editing an existing booking is allowed. Ordering into an existing booking that is
        ' not being edited throws rather than returning a code.
        If Me.mbExistingBooking = True And mbBookingEdit = False Then
            loException = New Exception("CALREVEL: Cannot Order Tickets for an Existing Booking")
            Throw loException
        End If

        ' A session whose seats are already ordered returns 0 without contacting the cinema.
        loSession = Sessions.Session(SessionId)
        If loSession Is Nothing Then
            loException = New Exception("CALREVEL: The requested Session is not a member of this Order")
            Throw loException
        ElseIf loSession.SeatsOrdered Then
            'return success as tickets have already been ordered and seats allocated
            Return 0
        End If

        Try
            loVSSProxy = SalesSrvrProxy.CreateProxy(Me.msConfigUtilAppName, msConnectionString, msUserID, _enableSalesServerDecompression)
            ' Registration happens when there is neither a temporary transaction id nor an
            ' offline transaction number. In offline upload mode it always happens.
            If (msTransIdTemp = "" And mnOfflineTransNo <= 0) Or IsOfflineUpload Then

                '   Register the order at the cinema
                lnResult = Me.RegisterCinema(lsResult)

                ' -1 and -5 get their own message. Every other nonzero result, including -2 to
                ' -4, gets the generic text. The code itself is returned.
                If lnResult <> 0 Then
                    Select Case lnResult
                        Case -5 To -1
                            Select Case lnResult
                                Case -1 'VSS Negative Response logged at VSS
                                    Outcome = "The Requested Cinema Could Not be contacted.  Result: " & lsResult
                                Case -5
                                    Outcome = "An error was encountered persisting the Local Order: " & lsResult
                                Case Else
                                    Outcome = "The following problem was encountered Registering with the requested cinema: " & lsResult
                            End Select

                        Case Else
                            Outcome = "The following problem was encountered Registering with the requested cinema: " & lsResult
                    End Select
                    lnReturn = lnResult
                    GoTo EndWithoutCommitingTransaction
                Else
                    '   A new order has been created at the cinema, congratulations
                    '   Assign the current order identifiers to ensure consistency in the optional second order instance
                    Me.Sessions.TransIdTemp = Me.msTransIdTemp
                    Me.Sessions.OfflineTransNo = Me.mnOfflineTransNo
                End If
            End If

            'Open the Proxy Connection
            If Not loVSSProxy.Init(msCinemaID, Me.msClientID, Me.IsOfflineTransaction, Me.IsOfflineUpload, False, Me.msClientClass) Then
                'If not in Offline Mode Force a VSS Connection and try again
                If loVSSProxy.ProcessOffline Then
                    ' When Init fails but the proxy allows offline processing, ordering
                    ' continues offline with a new offline transaction number. Otherwise -1 is
                    ' returned.
                    If Not SetOfflineTransNo() Then
                        lnReturn = -1
                        GoTo EndWithoutCommitingTransaction
                    End If
                Else
                    lnReturn = -1
                    GoTo EndWithoutCommitingTransaction
                End If
            End If


            'Count Tickets Only if they have not been ordered.
            For Each loTicket In loSession.Tickets
                ' lnTicketsToOrder sums GetTotalSeats and is what the offline seat count is
                ' reduced by. lnTicketsOrdered counts ticket objects and is the loop's target.
                If loTicket.Status = "" Then
                    lnTicketsToOrder += loTicket.GetTotalSeats
                    lnTicketsOrdered += 1
                End If
            Next


            'Get the number of Offline Sold Seats
            If Not Me.IsOfflineTransaction Then
                ' The offline seat count is read only when offline mode is permitted and this
                ' is not an upload. It is handed to the session so local counts can follow the
                ' cinema.
                If loVSSProxy.OfflineModePermitted() And Not IsOfflineUpload Then
                    lnOfflineInitialSeatSold = OfflineGetSeatsSold(msCinemaID, loSession.SessionId)
                End If

                'CALREVEL-1776, 1757, 1745  If there are Loyalty Tickets in the Cinema AND in the Booking,  then the loyalty member's info must be avail. 
                If loSession.HasLoyaltyTickets() Then
                    ' -31 is returned when the session has loyalty tickets but no loyalty
                    ' member data is set.
                    If LoyaltyMemberData Is Nothing Then
                        lnReturn = -31
                        GoTo EndWithoutCommitingTransaction
                    End If
                End If


                ' The loop ends only when LtyPackageSeat equals lnTicketsOrdered, the count of
                ' unordered tickets taken before the loop. Each pass adds its ticketList count
                ' after a result of 0 or 3. Tickets held back in one pass are picked up in a
                ' later pass only once the earlier tickets have a non-empty Status, which
                ' MarkSeatsOrdered sets, or were already sent in an earlier pass. Example:
                ' package tickets A (type P, code X), B (type
                ' P, code Y) and C (type Q). Pass 1 sends A and C and the total becomes 2.
                ' Pass 2 sends B and the total becomes 3, ending the loop.
                Dim LtyPackageSeat As Int32 = 0
                Dim biocheck As Boolean = False
                Dim PackageSeatNumberMatches As Boolean
                Dim sentTickets As New List(Of Ticket)
                If LoyaltyMemberData IsNot Nothing Then
                    If Not String.IsNullOrEmpty(LoyaltyMemberData.CardNumber) Then
                        lsLoyaltyCardNo = LoyaltyMemberData.CardNumber
                    End If
                End If

                ' The customer id stands in for the card number when no loyalty card number is
                ' available.
                If String.IsNullOrEmpty(lsLoyaltyCardNo) And Not String.IsNullOrEmpty(CustomerID) Then
                    lsLoyaltyCardNo = CustomerID
                End If

                'This While:Do Loop will allow the system to keep testing, even if it has buffered several PackageTicket tickets for a session.
                'The logic is based on resubmitting tickets after a VSS_LTY_PACKAGE_SEAT_SOLD_OUT. It will run some selection logic
                'of only those tickets that have no conflict, run the OrderTickets command, get the VSS_LTY_PACKAGE_SEAT_SOLD_OUT 
                'then use a list of what it had selected from before and continue with the next selection
                While LtyPackageSeat <> lnTicketsOrdered
                    Dim ticketList = New List(Of Ticket)
                    For Each loTicket In loSession.Tickets
                        'update only on non-ordered tickets
                        biocheck = False
                        If loTicket.Status = "" AndAlso Not sentTickets.Contains(loTicket) Then
                            'check if the ticket is a PackageTicket
                            If loTicket.IsTicketPackage Then
                                'check if it is not a duplicate
                                For Each TempTic As Ticket In ticketList
                                    ' A package ticket is held back from this pass when the
                                    ' list already holds a ticket of the same TicketType with
                                    ' any different discount, loyalty or price value. Tickets
                                    ' that match in every one of these values go together in
                                    ' one call.
                                    If loTicket.TicketType = TempTic.TicketType And (loTicket.ApplyDiscount <> TempTic.ApplyDiscount Or loTicket.DiscountCodeToApply <> TempTic.DiscountCodeToApply Or loTicket.LoyaltyRecognitionId <> TempTic.LoyaltyRecognitionId _
                                        Or loTicket.DiscountPrice <> TempTic.DiscountPrice Or loTicket.LoyaltyPointsCost <> TempTic.LoyaltyPointsCost Or loTicket.LoyaltyBalanceTypeId <> TempTic.LoyaltyBalanceTypeId) Then
                                        'biocheck = True doesnt exclude homogenous ptt types, if there is price change
                                        biocheck = True
                                    End If
                                Next
                            End If


                            If biocheck = False Then
                                ticketList.Add(loTicket)
                            End If

                        End If
                    Next

                    lnResult = loSession.OrderTickets(UserSelectedSeating, SkipAutoAllocateSeating, lsOrderResult, loVSSProxy, Me, lnOfflineInitialSeatSold, ReplaceOrderedTickets, ticketList, lsLoyaltyCardNo, OrderHasReservedSeats, Outcome)


                    Select Case lnResult
                        Case 0      '   Ticket Ordered at Cinema
                            ' The surcharge is added before the tickets are marked ordered.
                            AddSurcharge()
                            LtyPackageSeat += ticketList.Count
                            'Reset the Replace Tickets Flag
                            ReplaceOrderedTickets = False

                            ' For a new booking, an "N" already set is kept. For an existing
                            ' booking that has booked seats, selection is forced back to "N".
                            If Not mbExistingBooking = True Then
                                If loSession.SeatSelectionDone <> "N" Then
                                    loSession.SeatSelectionDone = "Y"
                                End If
                            Else
                                If loSession.HasBookedSeats = True Then
                                    loSession.SeatSelectionDone = "N"
                                Else
                                    If loSession.SeatSelectionDone <> "N" Then
                                        loSession.SeatSelectionDone = "Y"
                                    End If
                                End If
                            End If

                            MarkSeatsOrdered(loSession, ticketList)
                        Case 3      '   CSSServer Allocated the Seating
                            LtyPackageSeat += ticketList.Count
                            sentTickets.AddRange(ticketList)
                            'Reset the Replace Tickets Flag
                            ReplaceOrderedTickets = False

                            ' The flag is set when any ticket in the session, ordered or not,
                            ' has seat allocation on. In that case seat selection stays open
                            ' ("N") until the user chooses seating.
                            PackageSeatNumberMatches = False
                            'CALREVEL-3579: set SeatSelectionDone to 'N' if ticket is not PTT - 
                            'The flow will continue to the function TicketAutoAllocateSeats.
                            'This flag will ensure no seating will be allocated until user clicks on 'Seating' button.
                            For Each product As Ticket In loSession.Tickets
                                If product.IsSeatAllocationOn Then
                                    PackageSeatNumberMatches = True
                                    Exit For
                                End If
                            Next

                            If (PackageSeatNumberMatches) = True Then
                                loSession.SeatSelectionDone = "N"
                            Else
                                loSession.SeatSelectionDone = "Y"
                            End If

                            ' Without user-selected seating, the surcharge is not added and
                            ' the tickets keep an empty Status here.
                            If UserSelectedSeating = True Then
                                AddSurcharge()
                                MarkSeatsOrdered(loSession, ticketList)
                            End If

                        Case 1      '   Error Encountered at Cinema
                            Outcome = "Error Encountered Ordering Tickets at Cinema"
                            lnReturn = lnResult
                            GoTo EndWithoutCommitingTransaction

                        Case 2  '   Session is Sold out
                            'Get the Seats Available at the Cinema
                            If Not loVSSProxy.ParseVSSReturn(lsOrderResult, laRetValues, Outcome) Then
                                lnReturn = -3
                                GoTo EndWithoutCommitingTransaction
                            Else
                                UpdateSessionSeats(loSession.SessionId, CType(laRetValues(1), Int32))
                                Outcome = "Session: " & loSession.FilmTitle & " at " & CStr(loSession.SessionTime) & " was Sold Out"

                                ' The session is sold out but the order must still be
                                ' persisted. If that fails, the whole order is cancelled and
                                ' -7 is returned instead of 2.
                                If Not PersistOrder(lsResult) Then
                                    Utility.ErrorMgr(0, "Session Sold Out - Then Persist Order Failed - Txn will be Cancelled", "Order.OrderTickets", msConfigUtilAppName)
                                    'Cancel the Order
                                    Cancel(lsResult)
                                    lnReturn = -7
                                    GoTo EndWithoutCommitingTransaction
                                End If
                                lnReturn = 2
                                GoTo EndWithoutCommitingTransaction
                            End If

                        Case 41
                            Outcome = "This session is not available for the current sales channel"
                            lnReturn = lnResult
                            GoTo EndWithoutCommitingTransaction

                        Case 45
                            Outcome = "This order contains voucher tickets that are invalid"
                            lnReturn = lnResult
                            GoTo EndWithoutCommitingTransaction

                        Case Else
                            ' When the proxy has switched to offline processing, an offline
                            ' transaction number is taken. If that makes this an offline
                            ' transaction, execution continues instead of returning the server
                            ' code.
                            If loVSSProxy.ProcessOffline Then
                                SetOfflineTransNo()
                            End If

                            If Not IsOfflineTransaction Then
                                Outcome = "VSS.OrderTickets Returned: " & lnResult.ToString & " check VSS Log for more detail"
                                lnReturn = lnResult
                                GoTo EndWithoutCommitingTransaction
                            End If
                    End Select


                    If Not Me.IsOfflineTransaction Then
                        'Get the Seats Available at the Cinema
                        If Not loVSSProxy.ParseVSSReturn(lsOrderResult, laRetValues, Outcome) Then
                            lnReturn = -3
                            GoTo EndWithoutCommitingTransaction
                        Else
                            ' For a result of 3 without user-selected seating, the second
                            ' parsed value is the maximum seats per row.
                            loSession.AvailableSeats = CType(laRetValues(1), Int32)

                            If lnResult = 3 AndAlso Not UserSelectedSeating Then
                                'Set Maximum Seats Per Row Returned by the VSS Server only for Seat allocating Cinemas
                                loSession.MaxSeatsPerRow = CType(laRetValues(2), Int32)
                            Else
                                UpdateSessionSeats(SessionId, CType(laRetValues(1), Int32))
                                ' The reserved-seat result replaces lnResult, and lnResult
                                ' becomes the method's return value, so a nonzero result here
                                ' reaches the caller even though the order is persisted. The
                                ' check on the line above reads lnResult before this
                                ' overwrite.
                                lnResult = loSession.SetReservedSeatData(loVSSProxy, Outcome)
                            End If
                        End If
                    End If
                End While
            End If


            'Get the Seats Available Offline
            'Get the Reserved Seat Data

            If IsOfflineTransaction Then
                ' Allocated seating cannot be sold offline, so -1 is returned.
                If loSession.AllocatedSeating Then
                    lnResult = -1
                    lnReturn = lnResult
                    GoTo EndWithoutCommitingTransaction
                End If
                ' A failure to reduce the offline seat count is reported as sold out (2).
                If Not SetOfflineSeatsSold(loSession.SessionId, lnTicketsToOrder) Then
                    lnResult = 2 '   Session is Sold out
                    lnReturn = lnResult
                    GoTo EndWithoutCommitingTransaction
                End If
                lnResult = 0
                MarkSeatsOrdered(loSession)
                loSession.SeatSelectionDone = "Y"
            End If

            ' Tickets are already ordered at the cinema at this point. A failure to persist
            ' cancels the whole order so the cinema does not hold an order that is not stored
            ' locally.
            If Not PersistOrder(Outcome) Then
                'Serious Error - Could not persist order as local transaction
                Utility.ErrorMgr(0, "Persist Order Failed After Order Tickets - Txn will be Cancelled", "Order.OrderTickets", msConfigUtilAppName)
                'Cancel the Order
                Cancel(lsResult)
                lnReturn = -5   'Problem Committing Transaction
                GoTo EndWithoutCommitingTransaction
            End If
            Outcome = "OK"
            ' The value returned is 0, 3 or the reserved-seat result set above.
            lnReturn = lnResult
            Return lnReturn

        Catch e As Exception
            ' Exceptions return -3, the same code as a parse failure. The message goes to
            ' Outcome.
            loException = e
            Utility.ErrorMgr(0, loException.Message.ToString, "Order.OrderTickets", msConfigUtilAppName)
            Outcome = loException.Message.ToString
            lnReturn = -3
        Finally
            ' The GoTo jumps out of the Try and the Return inside it both run this block, so
            ' the proxy is released on every path. moData is disposed but the field keeps its
            ' reference.
            If Not loVSSProxy Is Nothing Then
                loVSSProxy.Dispose()
                loVSSProxy = Nothing
            End If

            If Not Me.moData Is Nothing Then
                moData.Dispose()
            End If
        End Try

EndWithoutCommitingTransaction:
        Return lnReturn


    End Function

    ''' <summary>
    ''' Orders the concessions and deliveries of this order at the cinema.
    ''' </summary>
    ''' <param name="CancelExisting">Flag indicating whether previously ordered concessions are cancelled.</param>
    ''' <param name="Outcome">Variable to receive any error messages.</param>
    ''' <returns>0 if success, the VSS result or an error code otherwise</returns>
    Public Function OrderConcessions(ByVal CancelExisting As Boolean, ByRef Outcome As String) As Int32
        Dim loVSSParams As New Utility.VSSParameters
        Dim laDeliveriesToRemove As ArrayList
        Dim lnResult As Int64 = 0
        Dim loDelivery As Delivery
        Dim loStringWriter As StringWriter
        Dim loXmlWriter As XmlTextWriter
        Dim lnReturn As Int32
        Dim loVSSProxy As ISalesSrvrProxy
        Dim lsResult As String = ""
        Dim lnIndex As Int32
        Dim loConcession As Concession
        Dim loException As Exception

        loStringWriter = New StringWriter()
        loXmlWriter = New XmlTextWriter(loStringWriter)
        loVSSProxy = SalesSrvrProxy.CreateProxy(msConfigUtilAppName, msConnectionString, msUserID, _enableSalesServerDecompression)
        laDeliveriesToRemove = New ArrayList()
        ' -99 is returned when no branch sets a result, which includes every offline
        ' transaction, since nothing is sent then.
        lnReturn = -99
        Outcome = "OK"

        ' The registration message lands in Outcome. Its return value is not examined here.
        If msTransIdTemp Is Nothing Or msTransIdTemp = "" Then
            RegisterCinema(Outcome)
        End If

        Try
            'Open the Proxy Connection
            If Not loVSSProxy.Init(msCinemaID, Me.msClientID, Me.IsOfflineTransaction, Me.IsOfflineUpload, False, Me.msClientClass) Then
                If loVSSProxy.ProcessOffline Then
                    If Not SetOfflineTransNo() Then
                        lnReturn = -1
                        GoTo EndOrderConcessions
                    End If
                Else
                    lnReturn = -1
                    GoTo EndOrderConcessions
                End If
            End If

            If Not Me.IsOfflineTransaction Then
                Utility.InitVSSParams(loVSSParams)

                'Remove the deliveries that no concession refers to
                For Each loDelivery In Me.Deliveries
                    If Not Me.Concessions.HasDeliveryCode(loDelivery.DeliveryOrderCode) Then
                        laDeliveriesToRemove.Add(loDelivery.DeliveryID)
                    End If
                Next
                For lnIndex = 0 To laDeliveriesToRemove.Count - 1
                    Me.Deliveries.RemoveById(CInt(laDeliveriesToRemove(lnIndex)))
                Next

                'Every shipped concession must be linked to a valid delivery
                For Each loConcession In Me.Concessions
                    ' Every concession whose ShippingCode is not "N" and that does not take
                    ' its barcode from VGC must name a delivery still present. Otherwise -8 is
                    ' returned before anything is sent.
                    If loConcession.ShippingCode <> "N" AndAlso Not loConcession.GetBarcodeFromVGC AndAlso Not Me.Deliveries.HasDeliveryCode(loConcession.DeliveryCode) Then
                        Outcome = "Concession Item (" & loConcession.Item_strItemDescription & ") is linked to invalid delivery code " & loConcession.DeliveryCode
                        lnReturn = -8
                        GoTo EndOrderConcessions
                    End If
                Next

                'Build the order XML
                loXmlWriter.Formatting = Formatting.Indented
                loXmlWriter.Indentation = 2
                loXmlWriter.WriteStartDocument()
                loXmlWriter.WriteStartElement("order")
                Me.Concessions.BuildConcessionsXMLString(loXmlWriter)
                Me.Deliveries.BuildDeliveriesXMLString(loXmlWriter)
                ' WriteEndDocument also closes the open "order" element.
                loXmlWriter.WriteEndDocument()
                ' The writer is closed before the StringWriter is read so all output is
                ' flushed into it.
                loXmlWriter.Close()

                loVSSParams.Param1 = loStringWriter.ToString()
                ' Without CancelExisting, Param2 keeps the value set by InitVSSParams.
                If CancelExisting Then
                    loVSSParams.Param2 = "Y"
                End If

                lnResult = loVSSProxy.ExecVSSCmd(msTransIdTemp, "OrderConcessionsEx", loVSSParams, lsResult, Outcome)

                Select Case lnResult
                    Case 0      '   Concessions Ordered at Cinema
                        ' Concessions are marked ordered before persisting so the stored order
                        ' includes them. A persist failure cancels the whole order and returns
                        ' -5.
                        MarkConcessionsOrdered()
                        If Not PersistOrder(Outcome) Then
                            Utility.ErrorMgr(0, "Persist Order Failed After Order Concessions - Txn will be Cancelled", "Order.OrderConcessions", msConfigUtilAppName)
                            'Cancel the Order
                            Cancel(Outcome)
                            lnReturn = -5
                            GoTo EndOrderConcessions
                        End If
                        lnReturn = lnResult
                        GoTo EndOrderConcessions

                    Case 1      '   Error Encountered at Cinema
                        Outcome = "Error Encountered Ordering Concessions at Cinema"
                        lnReturn = lnResult
                        GoTo EndOrderConcessions

                    Case Else
                        If Not IsOfflineTransaction Then
                            Outcome = "VSS.OrderConcessionsEx Returned: " & lnResult.ToString & " check VSS Log for more detail"
                            lnReturn = lnResult
                            GoTo EndOrderConcessions
                        End If
                End Select
            End If

        Catch e As Exception
            loException = e
            Utility.ErrorMgr(0, loException.Message.ToString, "Order.OrderConcessions", msConfigUtilAppName)
            Outcome = loException.Message.ToString
            lnReturn = -3
        Finally
            If Not loVSSProxy Is Nothing Then
                loVSSProxy.Dispose()
                loVSSProxy = Nothing
            End If

            If Not Me.moData Is Nothing Then
                moData.Dispose()
            End If

            If Not loStringWriter Is Nothing Then
                loStringWriter.Close()
                loStringWriter.Dispose()
                loStringWriter = Nothing
            End If

            If Not loXmlWriter Is Nothing Then
                loXmlWriter.Close()
                loXmlWriter = Nothing
            End If
        End Try

EndOrderConcessions:
        Return lnReturn

    End Function

    ''' <summary>
    ''' Cancels the concessions of this order at the cinema.
    ''' </summary>
    ''' <param name="Outcome">Variable to receive any error messages.</param>
    ''' <returns>0 if success, the VSS result or an error code otherwise</returns>
    Public Function CancelConcessions(ByRef Outcome As String) As Int32
        Dim loVSSParams As New Utility.VSSParameters
        Dim lnReturn As Int32
        Dim lnResult As Int64 = 0
        Dim loVSSProxy As ISalesSrvrProxy
        Dim lsResult As String = ""
        Dim loException As Exception

        loVSSProxy = SalesSrvrProxy.CreateProxy(msConfigUtilAppName, msConnectionString, msUserID, _enableSalesServerDecompression)
        lnReturn = -99
        Outcome = "OK"

        Try
            'Open the Proxy Connection
            If Not loVSSProxy.Init(msCinemaID, Me.msClientID, Me.IsOfflineTransaction, Me.IsOfflineUpload, False, Me.msClientClass) Then
                If loVSSProxy.ProcessOffline Then
                    If Not SetOfflineTransNo() Then
                        lnReturn = -1
                        GoTo EndCancelConcessions
                    End If
                Else
                    lnReturn = -1
                    GoTo EndCancelConcessions
                End If
            End If

            ' An offline transaction sends nothing and returns -99.
            If Not Me.IsOfflineTransaction Then
                Utility.InitVSSParams(loVSSParams)

                lnResult = loVSSProxy.ExecVSSCmd(msTransIdTemp, "CancelConcessions", loVSSParams, lsResult, Outcome)

                Select Case lnResult
                    Case 0      '   Concessions Cancelled at Cinema
                        lnReturn = lnResult
                        GoTo EndCancelConcessions

                    Case 1      '   Error Encountered at Cinema
                        Outcome = "Error Encountered Cancelling Concessions at Cinema"
                        lnReturn = lnResult
                        GoTo EndCancelConcessions

                    Case Else
                        If Not IsOfflineTransaction Then
                            Outcome = "VSS.CancelConcessions Returned: " & lnResult.ToString & " check VSS Log for more detail"
                            lnReturn = lnResult
                            GoTo EndCancelConcessions
                        End If
                End Select
            End If

        Catch e As Exception
            loException = e
            Utility.ErrorMgr(0, loException.Message.ToString, "Order.CancelConcessions", msConfigUtilAppName)
            Outcome = loException.Message.ToString
            lnReturn = -3
        Finally
            If Not loVSSProxy Is Nothing Then
                loVSSProxy.Dispose()
                loVSSProxy = Nothing
            End If

            If Not Me.moData Is Nothing Then
                moData.Dispose()
            End If
        End Try

EndCancelConcessions:
        Return lnReturn

    End Function

    ''' <summary>
    ''' Сomputes booking fee and performs stamped surcharge for all tickets.
    ''' </summary>
    ''' <param name="VSSProxy">The CSSProxy.</param>
    ''' <returns>False if failed, true otherwise.</returns>
    Friend Function OrderOfflineBookingFee(ByRef VSSProxy As ISalesSrvrProxy) As Boolean
        Dim loException As Exception
        Dim lcBfeeRate As Double
        Dim lnBfeeRate As Int32
        Dim lnReturn As Int32
        Dim lnTotTickets As Int32
        Dim lsParam1 As String
        Dim lsParam2 As String
        Dim loVssParams As Utility.VSSParameters
        Dim loCurrentSession As Session

        lnTotTickets = 0
        lnReturn = 0
        lsParam1 = ""
        lsParam2 = ""
        lcBfeeRate = 0
        lnBfeeRate = 0
        loVssParams = New Utility.VSSParameters()

        Try
            Utility.InitVSSParams(loVssParams)

            ' Calculate total surcharge as number of tickets in order multiplied by tickets surcharge in Cents.
            lcBfeeRate = OfflineGetBfeeRate(msCinemaID)
            ' Converts the per-ticket rate to cents with CInt, which rounds half to even.
            ' Example: 1.50 gives 150, and 0.125 gives 12.
            lnBfeeRate = CInt(lcBfeeRate * 100)

            'Get total number of tickets
            For Each loCurrentSession In Me.Sessions
                ' Counts ticket objects in every session, ordered or not, not seats. Example:
                ' sessions with 3 and 2 tickets give 5.
                lnTotTickets += loCurrentSession.Tickets.Count
            Next

            'Calculate total surcharge and stamp surcharge.
            loVssParams.Param1 = "|1|" & lnBfeeRate & "|" & lnTotTickets & "|"
            loVssParams.Param2 = "2" 'stamp booking fee

            With VSSProxy
                ' lsParam1 and lsParam2 receive the command's output and are not read
                ' afterwards. Failure is reported as False, never as an exception.
                lnReturn = .ExecVSSCmd(msTransIdTemp, "AddSurcharge", loVssParams, lsParam1, lsParam2)
                If lnReturn <> 0 Then
                    Utility.ErrorMgr(-3, "Failed to Add Surcharge Booking Fees", "Order.OrderOfflineBookingFee")
                    Return False
                End If
            End With

        Catch e As Exception
            loException = e
            Utility.ErrorMgr(-3, "Unexpected Exception: " & loException.Message, "Order.OrderOfflineBookingFee")
            Return False
        End Try
        Return True

    End Function
#End Region

#Region "ProcessOrderValue"
    ''' <summary>
    ''' Calculates total amount of tickets plus surcharge.
    ''' Can be used to calculate VAT if the client applies fixed rate.
    ''' </summary>
    ''' <param name="Outcome">The outcome.</param>
    ''' <returns>0 if success,  VSS.CustomerConstants.VSS_FUNCTION_FAILURE otherwise</returns>
    Public Function ProcessOrderValue(ByRef Outcome As String) As Int32
        ' Uses no booking fee override and the order's own BookingMode.
        Return ProcessOrderValue("", Outcome)
    End Function


    ''' <summary>
    ''' Prepare total values of order before processing payment.
    ''' </summary>
    ''' <param name="BKFeeOverride">Override booking fee sales channel, could be nothing</param>
    ''' <param name="Outcome">Provides readable outcome description</param>
    ''' <returns>0 if success, required VSS Error code otherwise</returns>
    Public Function ProcessOrderValue(ByVal BKFeeOverride As String, ByRef Outcome As String) As Int32
        Return ProcessOrderValue(BKFeeOverride, Me.BookingMode, Outcome)

    End Function

    ''' <summary>
    ''' Prepare total values of order before processing payment.
    ''' </summary>
    ''' <param name="BKFeeOverride">Override booking fee sales channel, could be nothing.</param>
    ''' <param name="Outcome">provides readable outcome description.</param>
    ''' <returns>0 if success, required VSS Error code otherwise</returns>
    Public Function ProcessOrderValue(ByVal BKFeeOverride As String, ByVal BookingType As Order.BookingType, ByRef Outcome As String) As Int32
        Dim loException As Exception
        Dim lbLtyActive, lbOfflineConcessionsExist As Boolean
        Dim lnSetMemberRetVal As Int32


        Try
            '----------------------------------------
            'Open the persisted transaction Connection
            If Not EstablishDataConnection() Then
                Outcome = "Could Not Connect To Cinema"
                Return -1
            End If

            Dim vssFactory As New Vss.VssClientFactory(moData, msClientID, _enableSalesServerDecompression)
            Dim vssClient = vssFactory.Create(msCinemaID)
            lbLtyActive = Me.LtyItemsExist
            ' A nonzero result from SetMemberInfo is returned to the caller unchanged.
            lnSetMemberRetVal = Me.SetMemberInfo(lbLtyActive)

            If lnSetMemberRetVal <> 0 Then
                Return lnSetMemberRetVal
            End If

            If Me.IsOfflineTransaction Then
                ' The local offline totals are replaced below by the GetPaymentTotal values
                ' whenever that call succeeds.
                If Not OfflineCalcOrderTotal(lbLtyActive) Then
                    Return -3
                End If
            End If

            ' Freight values are requested only when some concession has been ordered at the
            ' cinema.
            If moConcessions IsNot Nothing AndAlso moConcessions.HasAnyConcessionsOrderedAtCinema() Then
                lbOfflineConcessionsExist = True
            Else
                lbOfflineConcessionsExist = False
            End If

            'Obtain the order total from CSS
            Dim paymentTotalsBookingType = Vss.GetPaymentTotalUtilities.GetPaymentTotalsBookingTypeFromWebClientBookingMode(BookingType)
            Dim paymentTotalsOptions = New visVSSProxy.PaymentTotals.PaymentTotalsOptions() With {
                .BookingFeeSalesChannelOverride = BKFeeOverride,
                .IncludeLoyaltyPointsTotals = lbLtyActive,
                .IncludeFreightValues = lbOfflineConcessionsExist,
                .IncludeTicketFeeTotals = True
                }
            Dim paymentTotals = vssClient.GetPaymentTotal(msTransIdTemp, paymentTotalsBookingType, paymentTotalsOptions)

            mnOrderValueinCents = paymentTotals.OrderTotalInCents
            mnTicketValueinCents = paymentTotals.TicketTotalInCents
            mnConcessionValueinCents = paymentTotals.ConcessionsTotalInCents
            mnBFeeValueinCents = paymentTotals.BookingFeeTotalInCents
            ' Totals the server leaves empty count as 0. The ticket fee total stays nullable.
            mnFreightValueinCents = paymentTotals.FreightValueInCents.GetValueOrDefault()
            _totalTicketFeeValueInCents = paymentTotals.TicketFeesTotalInCents

            mnLtyTotalPointsTickets = paymentTotals.LoyaltyTicketsPointsTotal.GetValueOrDefault()
            mnLtyTotalPointsConcessions = paymentTotals.LoyaltyConcessionsPointsTotal.GetValueOrDefault()
            mnLtyTotalPointsBookingFees = paymentTotals.LoyaltyBookingFeePointsTotal.GetValueOrDefault()

            ' Totals are persisted so they are available when payment is processed. A failure
            ' returns -3 with the message from PersistOrder.
            If Not PersistOrder(Outcome) Then
                Return -3
            Else
                'Updated Successfully
                Return 0
            End If

        Catch e As Exception
            loException = e
            ' The full exception is logged, but only its message is returned in Outcome.
            Utility.ErrorMgr(0, loException.ToString, "Order.ProcessOrderValue", msConfigUtilAppName)
            Outcome = loException.Message.ToString
            Return -3
        End Try
    End Function

    ''' <summary>
    ''' Used for Offline to retrieve the Cinema Surcharge amount.
    ''' </summary>
    ''' <param name="CinemaID">The cinema.</param>
    ''' <returns>The  cinema surcharge amount.</returns>
    Private Function OfflineGetBfeeRate(ByVal CinemaID As String) As Double
        Dim lsError As String = ""

        ' Without a connection the rate is 0, so offline booking fees come out as zero.
        If Not EstablishDataConnection() Then
            Return 0
        End If

        Return Utility.Nz(moData.GetScalar("SELECT Cinema_curOfflineBFeePerTicket FROM tblCinemaOffline " &
                                           "WHERE Cinema_strID = " & DataServices.SQLStr(CinemaID), lsError), 0)
    End Function

    ''' <summary>
    ''' Process Total Value for Offline Transaction.
    ''' </summary>
    ''' <param name="IncludeLoyalty">Indicates the loyalty state of the transaction</param>
    ''' 
    Private Function OfflineCalcOrderTotal(ByVal IncludeLoyalty As Boolean) As Boolean
        Dim lcBfeeRate As Double
        Dim loException As Exception
        Dim loConcession As Concession
        Dim loSession As Session
        Dim loTicket, loPackageTicket As Ticket
        Dim lsError As String = ""
        lcBfeeRate = 0

        Try
            If Not EstablishDataConnection() Then
                Return False
            End If

            lcBfeeRate = OfflineGetBfeeRate(msCinemaID)

            For Each loSession In Me.Sessions
                For Each loTicket In loSession.Tickets
                    'Calculate booking fee for each ticket
                    mnBFeeValueinCents = CInt(mnBFeeValueinCents + (lcBfeeRate * 100))

                    'First calculate total ticket price and concession price from packages.
                    If loTicket.IsTicketPackage Then
                        ' For packages, only the component tickets and concessions are priced,
                        ' not the package ticket's own price.
                        For Each loPackageTicket In loTicket.PackageTickets
                            mnTicketValueinCents += loPackageTicket.TicketPriceinCents
                        Next
                        For Each loConcession In loTicket.PackageConcessions
                            mnConcessionValueinCents += loConcession.OrderI_intPriceInCents
                        Next
                    Else
                        'Calculate ticket price inclusive of VAT
                        mnTicketValueinCents += loTicket.TicketPriceinCents
                    End If
                Next
            Next

            'Calculate total for order
            mnOrderValueinCents = mnTicketValueinCents + _
                                  mnConcessionValueinCents + _
                                  mnBFeeValueinCents

            Return True

        Catch e As Exception
            loException = e
            Utility.ErrorMgr(-3, "Unexpected exception: " & loException.ToString, "Order.ProcessOfflinePaymentTotal")
            Return False
        End Try

    End Function

#End Region

#Region "Offline Seat Selection"

    'Description: Used when entered Offline Mode and the user selected seats
    '         Fails when total number of seats, user tried to book is not the same as the seats available in the cinema.
    'Created:     5 December 2003
    Private Function SetOfflineSeatsSold(ByRef SessionId As Int32, ByVal SeatCount As Int32) As Boolean
        Dim lasParams(1, 3) As String
        Dim lsErrorMessage As String = ""
        ' This uses its own connection on the temporary transaction id, separate from moData,
        ' and disposes it on exit.
        Dim loData As New DataServices(msConfigUtilAppName, msConnectionString, Me.msUserID, Me.msTransIdTemp)

        Try
            ' When SeatCount is zero or less, there are no seats to sell and the function
            ' returns True.
            If SeatCount > 0 Then
                With loData
                    If Not .EstablishConnection(lsErrorMessage) Then
                        Utility.ErrorMgr(-2, "Failed to connect.", "Order.SetOfflineSeatsSold")
                        Return False
                    Else
                        'Check available seats are >= Number of Seats
                        If OfflineGetSeatsAvail(msCinemaID, SessionId, loData) < SeatCount Then  '   Session is Sold out
                            Return False
                        Else
                            ' Row 0 holds parameter names and row 1 their values.
                            lasParams(0, 0) = "Cinema_strID"
                            lasParams(1, 0) = msCinemaID
                            lasParams(0, 1) = "Session_lngSessionId"
                            lasParams(1, 1) = CStr(SessionId)
                            lasParams(0, 2) = "Sold"
                            lasParams(1, 2) = CStr(SeatCount)
                            lasParams(0, 3) = "Order_intOfflineTransNo"
                            lasParams(1, 3) = CStr(mnOfflineTransNo)
                        End If

                        'Decrement the seats Available.  Causes a deadlock ????
                        If .ExecuteReturnCmd("spSetOfflineSeatSold", lasParams, lsErrorMessage) <> 0 Then
                            'Seats not available to be sold
                            Return False
                        End If
                        Return True
                    End If
                End With
            End If
            Return True

        Finally
            If Not loData Is Nothing Then
                loData.Dispose()
                loData = Nothing
            End If
        End Try
    End Function

#End Region

#Region "Mark Seating"

    'Description: Marks all seats on the session object as ordered
    'Created:     28 August 2006

    Private Sub MarkSeatsOrdered(ByRef Session As Session, Optional ByVal TicketListOverride As List(Of Ticket) = Nothing)
        Dim ticketList As List(Of Ticket)
        Dim loTicket As Ticket
        Dim PIDList As String = ""
        Dim EventName As String = ""

        ' An empty or missing override falls back to every ticket in the session.
        If TicketListOverride IsNot Nothing AndAlso TicketListOverride.Count > 0 Then
            ticketList = TicketListOverride
        Else
            ticketList = New List(Of Ticket)
            For Each loTicket In Session.Tickets
                ticketList.Add(loTicket)
            Next
        End If


        For Each loTicket In ticketList
            ' Tickets that already have a status are left unchanged.
            If loTicket.Status = "" Then loTicket.StatusI = "S" 'Set Ordered
        Next
    End Sub

    'Description: Marks all seats on the session object as unordered
    'Created:     28 August 2006
    Friend Sub MarkSeatsUnOrdered(ByRef Session As Session)
        Dim loTicket As Ticket
        Dim pidList As String = ""
        Dim eventname As String = ""

        ' Only in offline upload mode. Otherwise nothing is reset, and every ticket is reset
        ' whatever its status.
        If Not Me.mbOfflineUploadMode Then Exit Sub
        For Each loTicket In Session.Tickets
            loTicket.StatusI = ""  'Unordered
        Next
    End Sub

#End Region

End Class
