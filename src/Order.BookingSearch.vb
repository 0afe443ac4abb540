' Adds card-wallet, booking-search and loyalty-request behaviour to the partial Order class. The
' wallet methods check for a loyalty member, open the data connection and hand the work to a
' CardWalletClient over moData. GetBookings queries moData for a DataSet whose first four tables
' hold order headers, payments, tickets and concessions. For a single booking it can first refresh
' the data through a temporary Order, then maps rows into Booking objects and overlays refund and
' collection status. The two loyalty methods build a request with MsgBuilder, send it through
' Sales Server or the local interpreter, and turn a nonzero response error code into the return
' value.
#Region " Imports "

Imports System.Linq.Expressions

Imports Calrevel.Connect.ExceptionTypes
Imports Calrevel.ServiceLocation

Imports Calrevel.Connect.WebClient.InfraStructure.Data
Imports Calrevel.Loyalty.Interpreter

#End Region

Partial Class Order
	Implements IDisposable

#Region " Private Variables "

#End Region

#Region " Card Wallet "

	''' <summary>
	''' Needs either an explicit loyaltyMemberId or a member with an id on the order, and otherwise
	''' throws LoyaltyMemberRequiredException. Returns False, after logging, when the data
	''' connection can't be opened; otherwise returns the wallet client's result.
	''' </summary>
	Public Function RemoveCardFromWallet(ByVal accessToken As String, Optional ByVal loyaltyMemberId As String = Nothing) As Boolean

		' The order's member is checked only when no explicit id is given, so a caller can remove
		' a card for a member who is not attached to this order.
		If String.IsNullOrEmpty(loyaltyMemberId) Then
			If Me.LoyaltyMemberData Is Nothing OrElse String.IsNullOrEmpty(Me.LoyaltyMemberData.MemberID) Then
				Throw New LoyaltyMemberRequiredException("Can not remove a card from wallet if no loyalty member associated to the order, or if no loyalty member id parameter is specified")
			End If
		End If

		If Not EstablishDataConnection() Then
			ErrorMgr(0, "Failed to remove card from wallet. Could not connect to database.", "Calrevel.Connect.WebClient.RemoveCardFromWallet")
			Return False
		End If

		Dim walletClient As New CardWalletClient(moData)

		' An empty or Nothing id reaches the client as Nothing rather than as an empty string; the
		' order's member id is never passed here.
		If Not String.IsNullOrEmpty(loyaltyMemberId) Then
			Return walletClient.RemoveCard(accessToken, loyaltyMemberId)
		End If

		Return walletClient.RemoveCard(accessToken, Nothing)

	End Function

	''' <summary>
	''' Stores a card against the order's loyalty member, keyed as a loyalty user id. Throws when
	''' the order has no member with an id, and returns False when the connection fails.
	''' </summary>
	Private Function SaveCardToWallet(ByVal cardNumber As String, ByVal cardExpiry As String, ByVal cardToken As String) As Boolean

		If Me.LoyaltyMemberData Is Nothing OrElse String.IsNullOrEmpty(Me.LoyaltyMemberData.MemberID) Then
			Throw New LoyaltyMemberRequiredException("Can not remove a card from wallet if no loyalty member associated to the order")
		End If

		If Not EstablishDataConnection() Then
			ErrorMgr(0, "Failed to add card from wallet. Could not connect to database.", "Calrevel.Connect.WebClient.RemoveCardFromWallet")
			Return False
		End If

		Dim walletClient As New CardWalletClient(moData)
		Dim memberId As String = Me.LoyaltyMemberData.MemberID

		Return walletClient.AddCard(memberId, UidStorageType.LoyaltyUserId, cardNumber, cardExpiry, cardToken)

	End Function

#End Region

#Region " Get Bookings "

	''' <summary>
	''' Convenience overload that calls the full search with these defaults: only the session date
	''' itself, no print stream, an empty template, no transaction number and no voucher status. The
	''' print-stream output is discarded.
	''' </summary>
	Public Function GetBookings(ByVal BookingNumber As Integer?, ByVal BookingId As String, ByVal CinemaId As String, ByVal MovieName As String,
								ByVal FirstName As String, ByVal Lastname As String, ByVal MemberId As String, ByVal Email As String,
								ByVal Phone As String, ByVal ClientClass As String, ByVal SessionDate As Date?, ByVal BookingDate As Date?,
								ByVal CardHash As String, ByVal CardToken As String, ByVal CardFirstSixDigits As String, ByVal CardLastFourDigits As String,
								ByVal GetCinemaData As Boolean, ByRef Bookings As List(Of Booking)) As Integer

		Return Me.GetBookings(BookingNumber, BookingId, CinemaId, MovieName, FirstName, Lastname, MemberId, Email, Phone, ClientClass,
							  SessionDate, BookingDate, CardHash, CardToken, CardFirstSixDigits, CardLastFourDigits, GetCinemaData,
							  False, False, String.Empty, Bookings, String.Empty, Nothing, False)

	End Function

	''' <summary>
	''' Return codes: 0 on success, -2 when the query returns no tables, -1 when the cinema refresh
	''' fails, and the Sales Server return code when the print-stream call fails. On every nonzero
	''' return, Bookings is left untouched.
	''' </summary>
	Public Function GetBookings(ByVal BookingNumber As Integer?, ByVal BookingId As String, ByVal CinemaId As String, ByVal MovieName As String,
								ByVal FirstName As String, ByVal Lastname As String, ByVal MemberId As String, ByVal Email As String,
								ByVal Phone As String, ByVal ClientClass As String, ByVal SessionDate As Date?, ByVal BookingDate As Date?,
								ByVal CardHash As String, ByVal CardToken As String, ByVal CardFirstSixDigits As String, ByVal CardLastFourDigits As String,
								ByVal GetCinemaData As Boolean, ByVal AllBookingsFromSessionDate As Boolean, ByVal IncludeBookingPrintStream As Boolean,
								ByVal BookingStreamPrintTemplate As String, ByRef Bookings As List(Of Booking), ByRef BookingPrintStream As String,
								ByVal TransNumber As String, ByVal getVoucherStatus As Boolean) As Integer

		Dim bookingData As DataSet
		Dim result As Integer
		Dim refundStatus As Integer
		Dim errorMsg As String = String.Empty

		result = 0
		moData.EstablishConnection(errorMsg)

		' A blank or whitespace TransNumber becomes Nothing, so no transaction filter is applied;
		' "1234" becomes 1234. Non-numeric text makes CInt throw InvalidCastException.
		Dim transNumberValue As Integer? = If(String.IsNullOrWhiteSpace(TransNumber), CType(Nothing, Integer?), CInt(TransNumber))

		bookingData = moData.GetBookings(BookingNumber, BookingId, CinemaId, MovieName, FirstName, Lastname, MemberId, Email, Phone, ClientClass,
										 SessionDate, BookingDate, CardHash, CardToken, CardFirstSixDigits, CardLastFourDigits,
										 AllBookingsFromSessionDate, errorMsg, transNumberValue)

		' A DataSet that has tables but zero header rows is not caught here; it falls through and
		' returns 0 without adding any bookings.
		If bookingData.Tables.Count = 0 Then
			result = -2
			Return result
		End If

		' The cinema-specific steps run only when exactly one header row matched. For example,
		' three matching rows force GetCinemaData to False. That flag is reused below by the
		' ticket and concession mappers and by the refund overlay, so those steps are skipped too.
		GetCinemaData = GetCinemaData And bookingData.Tables(0).Rows.Count = 1

		' A booking whose CancelledStatus is "y" in either case skips the refresh and print
		' stream. GetCinemaData stays True, though, so the refund overlay still runs for it.
		If GetCinemaData AndAlso bookingData.Tables(0).Rows(0)("CancelledStatus").ToString().ToLower() <> "y" Then

			'refresh the booking from the cinema through a temporary order
			Dim errorText As String = String.Empty
			' A dashless GUID gives the temporary order a unique user id; the same id is used
			' below to delete that order.
			Dim tempUserId As String = Guid.NewGuid().ToString().Replace("-", "")
			Dim orderId As Integer = CInt(bookingData.Tables(0).Rows(0)("OrderH_intID"))
			Dim orderClientId As String = bookingData.Tables(0).Rows(0)("OrderH_strClientId").ToString()

			' The temporary Order loads the booking from the cinema using the booking's header id
			' and client id, and is disposed before its row is deleted.
			Dim cinemaOrder As New Order(tempUserId, msConfigUtilAppName, errorText, False)
			cinemaOrder.ClientID = orderClientId
			Dim loadResult As Integer = cinemaOrder.LoadBookingFromCinema(orderId, msConfigUtilAppName, errorText)
			cinemaOrder.Dispose()

			' Parameters form a 2x1 array: row 0 holds the parameter name and row 1 its value. The
			' delete runs whether or not the load succeeded.
			Dim deleteParams(1, 0) As String
			deleteParams(0, 0) = "UserId"
			deleteParams(1, 0) = tempUserId
			moData.ExecuteCmd("spDeleteOrder", deleteParams, errorText)

			' A load result of 0 re-runs the same query, so the mapping below works from the
			' refreshed data. Any other result returns -1 before anything is mapped.
			If loadResult = 0 Then
				bookingData = moData.GetBookings(BookingNumber, BookingId, CinemaId, MovieName, FirstName, Lastname, MemberId, Email, Phone, ClientClass,
												 SessionDate, BookingDate, CardHash, CardToken, CardFirstSixDigits, CardLastFourDigits,
												 AllBookingsFromSessionDate, errorMsg, transNumberValue)
			Else
				result = -1
				Return result
			End If

			If IncludeBookingPrintStream Then
				' The print stream is fetched only when the caller asked for it and a booking
				' number or booking id identifies the booking; only the first receipt stream is
				' kept.
				If BookingNumber.HasValue OrElse Not String.IsNullOrEmpty(BookingId) Then

					Dim proxy As visVSSProxy.VSSProxy = GetSalesServerProxy()
					Dim printResponse As visVSSProxy.GetBookingsPickupPrintStreamResponse =
						proxy.GetBookingsPickupPrintStream(BookingStreamPrintTemplate, "", If(BookingNumber.HasValue, BookingNumber.Value.ToString(), ""), True, True, BookingId)

					If printResponse.Succeeded Then
						If printResponse.ReceiptPrintStream.Count() > 0 Then
							BookingPrintStream = printResponse.ReceiptPrintStream(0)
						End If
					Else
						ErrorMgr(0, "An error occured when calling Sales Server GetBookingsPickupPrintStream. See Sales Server logs for details.", "Order.GetBookings", msConfigUtilAppName)
						' A failed print-stream call returns the Sales Server code as an Integer,
						' before any bookings are mapped.
						Return CInt(printResponse.ReturnCode)
					End If

				End If
			End If

		End If

		' Results are appended, so a list passed in keeps its existing items and gains the new
		' bookings.
		If Bookings Is Nothing Then
			Bookings = New List(Of Booking)
		End If

		' Each header row in table 0 becomes one Booking. Rows in tables 1, 2 and 3 are attached
		' to it when their OrderH_intID, compared as text, matches the header's. Each child table
		' is scanned once per header row.
		For Each orderRow As DataRow In bookingData.Tables(0).Rows

			Dim orderHeaderId As String = orderRow("OrderH_intID").ToString()
			Dim currentBooking As Booking = BookingFromDataRow(orderRow)

			Dim paymentRows As List(Of DataRow) = bookingData.Tables(1).AsEnumerable().Where(Function(row) row("OrderH_intID").ToString() = orderHeaderId).ToList()
			For Each paymentRow As DataRow In paymentRows
				BookingPaymentFromDataRow(currentBooking, paymentRow)
			Next

			Dim ticketRows As List(Of DataRow) = bookingData.Tables(2).AsEnumerable().Where(Function(row) row("OrderH_intID").ToString() = orderHeaderId).ToList()
			For Each ticketRow As DataRow In ticketRows
				BookingTicketFromDataRow(GetCinemaData, currentBooking, ticketRow)
			Next

			Dim concessionRows As List(Of DataRow) = bookingData.Tables(3).AsEnumerable().Where(Function(row) row("OrderH_intID").ToString() = orderHeaderId).ToList()
			For Each concessionRow As DataRow In concessionRows
				BookingConcessionFromDataRow(GetCinemaData, currentBooking, concessionRow)
			Next

			Bookings.Add(currentBooking)

		Next

		' The refund overlay needs exactly one mapped booking. GetBookingRefundStatus fills
		' refundTickets and refundConcessions by reference, and either can come back as Nothing.
		If GetCinemaData And Bookings.Count = 1 Then

			Dim refundMessage As String = String.Empty
			Dim refundTickets As Ticket() = Nothing
			Dim refundConcessions As Concession() = Nothing

			refundStatus = GetBookingRefundStatus(Bookings(0).BookingNumber, Bookings(0).CinemaId, Bookings(0).ClientId, msConfigUtilAppName,
												  errorMsg, refundMessage, refundTickets, refundConcessions, "", getVoucherStatus)

			' Status 77 is treated as cancelled. This overwrites the 1/2 coding set by
			' BookingFromDataRow, so after the overlay an uncancelled booking reads 0 rather than
			' 2.
			If refundStatus = 77 Then
				Bookings(0).CancelledStatus = 1
			Else
				Bookings(0).CancelledStatus = 0
			End If

			If Bookings(0).Tickets IsNot Nothing Then
				For Each ticketItem As BookingTicket In Bookings(0).Tickets
					' Three cases are handled. Status 77 with no ticket list marks every ticket
					' refunded with collected status 2. An unpaid booking with an empty list
					' resets every ticket to 0/0. Otherwise each ticket is matched by sequence
					' number. A ticket with no match, or with a Nothing sequence (the comparison
					' is then not True), keeps the values set by the row mapper.
					If refundStatus = 77 And refundTickets Is Nothing Then
						ticketItem.RefundedStatus = 1
						ticketItem.CollectedStatus = 2
					ElseIf Not Bookings(0).IsPaid AndAlso refundTickets IsNot Nothing AndAlso refundTickets.Length = 0 Then
						ticketItem.RefundedStatus = 0
						ticketItem.CollectedStatus = 0
					ElseIf refundTickets IsNot Nothing Then
						For Each refundTicket As Ticket In refundTickets
							' On a match, both flags reset to 0 first. For example, a refund entry
							' for sequence 3 with status "R" that has not been collected sets
							' ticket 3 to RefundedStatus 1 and CollectedStatus 0. Historical type
							' "C" or "NC" also counts as refunded.
							If refundTicket.BookingSequenceNumber = ticketItem.TicketSequenceNumber Then
								ticketItem.RefundedStatus = 0
								ticketItem.CollectedStatus = 0
								If refundTicket.BookingRefundStatus = "R" OrElse (refundTicket.BookingHistoricalRefundType = "C" Or refundTicket.BookingHistoricalRefundType = "NC") Then
									ticketItem.RefundedStatus = 1
								End If
								If refundTicket.BookingTicketCollected Then
									ticketItem.CollectedStatus = 1
								End If
								Exit For
							End If
						Next
					End If
				Next
			End If

			If Bookings(0).Concessions IsNot Nothing Then
				For Each concessionItem As BookingConcession In Bookings(0).Concessions
					' Concessions follow the same three cases as tickets, matched on
					' ItemSequenceNumber. Here CollectedStatus holds the numbers as strings.
					If refundStatus = 77 And refundConcessions Is Nothing Then
						concessionItem.RefundedStatus = 1
						concessionItem.CollectedStatus = CStr(2)
					ElseIf Not Bookings(0).IsPaid AndAlso refundConcessions IsNot Nothing AndAlso refundConcessions.Length = 0 Then
						concessionItem.RefundedStatus = 0
						concessionItem.CollectedStatus = CStr(0)
					ElseIf refundConcessions IsNot Nothing Then
						For Each refundConcession As Concession In refundConcessions
							If refundConcession.BookingSequenceNumber = concessionItem.ItemSequenceNumber Then
								concessionItem.RefundedStatus = 0
								concessionItem.CollectedStatus = CStr(0)
								If refundConcession.BookingRefundStatus = "R" OrElse (refundConcession.BookingHistoricalRefundType = "C" Or refundConcession.BookingHistoricalRefundType = "NC") Then
									concessionItem.RefundedStatus = 1
								End If
								If refundConcession.BookingItemCollected Then
									concessionItem.CollectedStatus = CStr(1)
								End If
								Exit For
							End If
						Next
					End If
				Next
			End If

		End If

		' Reaching this line means every step succeeded, so result is still 0.
		Return result

	End Function

	''' <summary>
	''' Maps one header row to a Booking. The CDate, CInt and CBool conversions throw if those
	''' columns hold DBNull, so the query must supply them.
	''' </summary>
	Public Shared Function BookingFromDataRow(ByVal Data As DataRow) As Booking

		Dim cancelledValue As String
		Dim newBooking As New Booking

		newBooking.UserSessionId = Data("OrderH_strUserId").ToString().Trim()
		newBooking.BookingDate = CDate(Data("OrderH_dtmInitiated"))
		newBooking.BookingId = Data("OrderH_strCalrevelBookingId").ToString()
		newBooking.BookingNumber = CInt(Data("OrderH_intCalrevelBookingNumber"))
		newBooking.BookingRef = Data("OrderH_strBookingRef").ToString()
		newBooking.CinemaId = Data("OrderH_strCinemaId").ToString()
		newBooking.CinemaName = Data("Cinema_strName").ToString()
		newBooking.CinemaNameAlt = Data("Cinema_strName_2").ToString()
		newBooking.ClientId = Data("OrderH_strClientId").ToString()
		newBooking.Email = Data("OrderH_strEmail").ToString()
		newBooking.FirstName = Data("OrderH_strFirstName").ToString()
		newBooking.IsPaid = CBool(Data("OrderH_strPaid"))
		newBooking.LastName = Data("OrderH_strLastName").ToString()
		newBooking.MaskedBookingCardNumber = Data("OrderH_strCard").ToString()
		newBooking.MemberId = Data("OrderH_strCustomMemberCode").ToString()
		' When the custom member code is empty, the trimmed customer id column is used as MemberId
		' instead.
		If String.IsNullOrEmpty(newBooking.MemberId) Then
			newBooking.MemberId = CStr(Nz(Data("OrderH_strCustomerId"), String.Empty).Trim())
		End If
		newBooking.Phone = Data("OrderH_strPhone").ToString()
		newBooking.TotalValueCents = CInt(Data("OrderH_intOrderValueinCents"))
		newBooking.CalrevelTransactionId = CInt(Data("OrderH_intCalrevelTransNumber"))
		newBooking.BookingNotes = Data("OrderH_strPickupComments").ToString()
		newBooking.PickupName = Data("OrderH_strPickupName").ToString()

		cancelledValue = CStr(Nz(Data("CancelledStatus"), String.Empty))
		' Only an exact uppercase "Y" gives 1; any other value, including "y", gives 2.
		' GetBookings, by contrast, compares case-insensitively.
		If cancelledValue = "Y" Then
			newBooking.CancelledStatus = 1
		Else
			newBooking.CancelledStatus = 2
		End If

		Return newBooking

	End Function

	''' <summary>
	''' Adds one payment row to the booking, creating the Payments list on first use.
	''' </summary>
	Public Shared Sub BookingPaymentFromDataRow(ByRef Booking As Booking, ByVal Data As DataRow)

		If Booking.Payments Is Nothing Then
			Booking.Payments = New List(Of BookingPayment)
		End If

		Dim expiryMonth As String
		Dim expiryYear As String
		Dim payment As New BookingPayment

		payment.BankReference = Data("OrderPH_strTransactionRef").ToString()
		payment.BillingValueCents = CInt(Data("OrderPH_intAmount"))
		payment.CardName = Data("OrderPH_strNameOnCard").ToString()
		payment.CardType = Data("OrderPH_strCardType").ToString()
		payment.MaskedCardNumber = Data("OrderPH_strCard").ToString()
		payment.OrderPaymentAmount = CInt(Data("OrderPH_intBilledAmount"))
		payment.TenderCategory = Data("OrderPH_strTenderCategory").ToString()

		expiryYear = Data("OrderPH_strExpiryYear").ToString()
		expiryMonth = Data("OrderPH_strExpiryMonth").ToString()
		' CardExpiry is set only for a four-character year and a two-character month, and joins
		' them year first into six characters. Any other shape leaves CardExpiry unset.
		If expiryYear.Length = 4 AndAlso expiryMonth.Length = 2 Then
			payment.CardExpiry = expiryYear & expiryMonth
		End If

		Booking.Payments.Add(payment)

	End Sub

	''' <summary>
	''' Adds one ticket row to the booking, creating the Tickets list on first use. The status
	''' columns are coded "BD" as 1 and anything else as 2.
	''' </summary>
	Public Shared Sub BookingTicketFromDataRow(ByVal FromCinemaData As Boolean, ByRef Booking As Booking, ByVal Data As DataRow)

		If Booking.Tickets Is Nothing Then
			Booking.Tickets = New List(Of BookingTicket)
		End If

		Dim collectedValue As String
		Dim newTicket As New BookingTicket

		newTicket.Description = Data("Price_strDescription").ToString()
		newTicket.DescriptionAlt = Data("Price_strDescriptionAlt").ToString()
		newTicket.MovieName = Data("OrderTH_strMovieName").ToString()
		newTicket.MovieNameAlt = Data("OrderTH_strMovieNameAlt").ToString()
		newTicket.PriceInCents = CInt(Data("OrderTH_intTicketPriceInCents"))
		newTicket.SessionDateTime = CDate(Data("OrderTH_dtmSessionDateTime"))
		newTicket.SessionId = CInt(Data("OrderTH_intSessionId"))
		newTicket.TicketTypeCode = Data("Price_strCode").ToString()

		Dim refundedValue As String

		' And does not short-circuit, so OrderTH_intSequence is read even when FromCinemaData is
		' False and must exist in the table. The sequence is set only with cinema data, so only
		' then can the refund overlay match tickets.
		If FromCinemaData And Not IsDBNull(Data("OrderTH_intSequence")) Then
			newTicket.TicketSequenceNumber = CType(Data("OrderTH_intSequence"), Integer?)
		End If

		collectedValue = CStr(Nz(Data("CollectedStatus"), String.Empty))
		' An exact "BD" is the only value that maps to 1; an empty or missing value maps to 2.
		If collectedValue = "BD" Then
			newTicket.CollectedStatus = 1
		Else
			newTicket.CollectedStatus = 2
		End If

		refundedValue = CStr(Nz(Data("RefundedStatus"), String.Empty))
		If refundedValue = "BD" Then
			newTicket.RefundedStatus = 1
		Else
			newTicket.RefundedStatus = 2
		End If

		newTicket.SeatNumber = CStr(Nz(Data("OrderTH_strSeatNum"), String.Empty))
		newTicket.SeatRowId = CStr(Nz(Data("OrderTH_strSeatRowId"), String.Empty))

		Booking.Tickets.Add(newTicket)

	End Sub

	''' <summary>
	''' Adds one concession row to the booking, creating the Concessions list on first use.
	''' CollectedStatus is stored as the string "1" or "2", while RefundedStatus is numeric.
	''' </summary>
	Public Shared Sub BookingConcessionFromDataRow(ByVal FromCinemaData As Boolean, ByRef Booking As Booking, ByVal Data As DataRow)

		If Booking.Concessions Is Nothing Then
			Booking.Concessions = New List(Of BookingConcession)
		End If

		Dim collectedValue As String
		Dim newConcession As New BookingConcession

		newConcession.Description = Data("Item_strItemDescription").ToString()
		newConcession.DescriptionAlt = Data("Item_strItemDescriptionAlt").ToString()
		newConcession.IsBookingFee = CBool(Data("IsBookingFee"))
		newConcession.ItemId = Data("Item_strItemId").ToString()
		newConcession.PriceInCents = CInt(Data("OrderIH_intPriceInCents"))
		newConcession.QuantityBooked = CInt(Data("OrderIH_intQty"))
		newConcession.PurchaseType = Data("OrderIH_strPurchaseType").ToString()
		newConcession.Recipient = Data("OrderDH_strDeliveryName").ToString()

		Dim refundedValue As String

		' Like the ticket mapper, both QuantityRefunded and OrderIH_intSequence must exist as
		' columns even without cinema data, because And evaluates both sides. They are set only
		' when FromCinemaData is True.
		If FromCinemaData And Not IsDBNull(Data("QuantityRefunded")) Then
			newConcession.QuantityRefunded = CType(Data("QuantityRefunded"), Integer?)
		End If

		If FromCinemaData And Not IsDBNull(Data("OrderIH_intSequence")) Then
			newConcession.ItemSequenceNumber = CType(Data("OrderIH_intSequence"), Integer?)
		End If

		collectedValue = CStr(Nz(Data("CollectedStatus"), String.Empty))
		If collectedValue = "BD" Then
			newConcession.CollectedStatus = CStr(1)
		Else
			newConcession.CollectedStatus = CStr(2)
		End If

		refundedValue = CStr(Nz(Data("RefundedStatus"), String.Empty))
		If refundedValue = "BD" Then
			newConcession.RefundedStatus = 1
		Else
			newConcession.RefundedStatus = 2
		End If

		' The remaining optional columns are read regardless of FromCinemaData and are left at
		' their defaults when DBNull. The two delivery flags are True only for "Y".
		If Not IsDBNull(Data("OrderIH_intItemSequence")) Then
			newConcession.LineItemNumber = CInt(Data("OrderIH_intItemSequence"))
		End If

		If Not IsDBNull(Data("DM_strElectronic")) Then
			newConcession.IsElectronicDelivery = (CStr(Data("DM_strElectronic")) = "Y")
		End If

		If Not IsDBNull(Data("OrderIH_strShippingCode")) Then
			newConcession.ShippingMethodCode = CStr(Data("OrderIH_strShippingCode"))
		End If

		If Not IsDBNull(Data("DM_strPickup")) Then
			newConcession.IsPickupOnly = (CStr(Data("DM_strPickup")) = "Y")
		End If

		Booking.Concessions.Add(newConcession)

	End Sub

#End Region

#Region " Loyalty Message/Response "

	''' <summary>
	''' Returns -3 when the order has no loyalty member or when an exception is thrown; the
	''' exception's message is then placed in outcome. Otherwise it returns the transport's nonzero
	''' result, the response's nonzero error code, or 0.
	''' </summary>
	Public Function LoyaltyMessageResponse(
				  ByVal recognitionId As Integer?,
				  ByVal messageId As Integer?,
				  ByVal messageData As String,
				  ByVal loyaltyViaSalesSrvr As Boolean,
				  ByVal loyaltyLocalSettings As String,
                      ByRef outcome As String) As Integer

		Try

               Dim oMessageBuilder As New MsgBuilder

               Dim xret As Long
               Dim response As String
               Dim requestType As String = ""
               Dim requestDelimParams As String = ""
               Dim requestDataItemNodes As String = ""

               Dim errorCode As Integer
               Dim errorMessage As String

               If (Me.LoyaltyMemberData IsNot Nothing) Then

                   'build the message
                   oMessageBuilder.BuildMessageResponse(Me.LoyaltyMemberData.MemberID, recognitionId, messageId, messageData)
                   ' The three message parts are read from the builder after BuildMessageResponse,
                   ' so the build must come first.
                   requestType = oMessageBuilder.RequestType
                   requestDelimParams = oMessageBuilder.RequestDelimParams
                   requestDataItemNodes = oMessageBuilder.RequestDataItemNodes

                   'send the request to the redemption server to process the message subsequent to the response
                   If (loyaltyViaSalesSrvr) Then
                       ' The transport fills response and may also write to outcome by reference.
                       xret = ExecuteLoyaltyRequest(requestType, requestDelimParams, requestDataItemNodes, response, outcome)
                   Else
                       ' The local path also needs loyaltyLocalSettings.
                       xret = ExecuteLoyaltyRequestLocal("", requestType, requestDelimParams, requestDataItemNodes, loyaltyLocalSettings, response, outcome)
                   End If

                   ' The response is parsed only when the transport returned 0. A nonzero
                   ' transport result is returned unchanged and is not logged here.
                   If (xret = 0) Then

                       'read the response
                       MsgReader.Response(response, errorCode, errorMessage)

                       If (errorCode <> 0) Then

                           xret = errorCode
                           ErrorMgr(errorCode, errorMessage, "Order.LoyaltyMessageResponse", msConfigUtilAppName)

                       End If

                   End If

                   Return xret

               Else

				Return -3

			End If

		Catch ex As Exception

               outcome = ex.Message.ToString()
               ErrorMgr(0, outcome, "Order.LoyaltyMessageResponse", msConfigUtilAppName)

			Return -3

		End Try

	End Function

#End Region

#Region "Loyalty Movie Feedback"

	''' <summary>
	''' Sends movie feedback for the primary loyalty member.
	''' </summary>
	''' <param name="requestParameters">The movie feedback inputs.</param>
	''' <param name="loyaltyViaSalesSrvr">Use Sales Server to send the loyalty member rating request.</param>
	''' <param name="loyaltyLocalSettings">The loyalty settings to use when calling the loyalty interpreter locally.</param>
	''' <param name="outcome">A record of any activity that happens within the function.</param>
	''' <returns>Integer.</returns>
	Public Function SendMovieFeedbackForLoyaltyMember(requestParameters As Calrevel.Loyalty.Interpreter.RequestParameters.MemberRatingRequestParameters,
		loyaltyViaSalesSrvr As Boolean, loyaltyLocalSettings As String, ByRef outcome As String) As Integer

		' Sends the request built only from requestParameters; the order's member is checked for
		' presence, but its id is not put into the message. Uses the same return codes as
		' LoyaltyMessageResponse and logs under "Order.SendMovieFeedback".
		Try

			Dim messageBuilder As New MsgBuilder
			Dim xret As Long
			Dim response As String

			Dim requestType As String = ""
			Dim requestDelimParams As String = ""
			Dim requestDataItemNodes As String = ""

			Dim errorCode As Integer
			Dim errorMessage As String

			If (Me.LoyaltyMemberData IsNot Nothing) Then

				'Build the message.
				messageBuilder.BuildMemberRating(requestParameters)
				requestType = messageBuilder.RequestType
				requestDelimParams = messageBuilder.RequestDelimParams
				requestDataItemNodes = messageBuilder.RequestDataItemNodes

				'Send the request to the redemption server.
				If (loyaltyViaSalesSrvr) Then
					xret = ExecuteLoyaltyRequest(requestType, requestDelimParams, requestDataItemNodes, response, outcome)
				Else
					xret = ExecuteLoyaltyRequestLocal("", requestType, requestDelimParams, requestDataItemNodes, loyaltyLocalSettings, response, outcome)
				End If

				'If the request was successful, read the response.
				If (xret = 0) Then
					MsgReader.Response(response, errorCode, errorMessage)
					If (errorCode <> 0) Then
						xret = errorCode

						ErrorMgr(errorCode, errorMessage, "Order.SendMovieFeedback", msConfigUtilAppName)
					End If
				End If

				Return xret
			Else
				Return -3
			End If

		Catch ex As Exception
			outcome = ex.Message.ToString()
			ErrorMgr(0, outcome, "Order.SendMovieFeedback", msConfigUtilAppName)
			Return -3
		End Try
	End Function

#End Region

	''' <summary>
	''' Does nothing when no service locator is set; otherwise it resolves ILogger on every call.
	''' </summary>
	Private Shared Sub LogTrace(codeMember As String, codeStage As String, traceMessage As String)
		If ServiceLocator.IsSet Then
			Dim logger = ServiceLocator.Current.Get(Of ILogger)()
			logger.LogTrace(codeMember, codeStage, traceMessage)
		End If
	End Sub

End Class
