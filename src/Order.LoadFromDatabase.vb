' Rebuilds the current user's order in memory from the database by reading stored procedures in a
' fixed order: the order header first, then ticket lines, then inventory (concession) lines, then
' the package children of each concession, then delivery details. Each stage reads one
' SqlDataReader into the class's shared fields and collections (Sessions, Concessions,
' Deliveries). Later stages depend on objects built earlier, such as the ticket package headers
' that package inventory rows attach to. Failures return False, most of them after a call to
' ErrorMgr, and Outcome carries either the data layer's status or the exception message. Finally
' closes the reader that is still held and disposes moData on every exit.
#Region " Imports "

Imports System.Data.SqlClient
Imports Calrevel.Connect.WebClient.My.Resources
Imports Calrevel.Connect.DataAccess.DAL
Imports Calrevel.Connect.WebClient.TicketBookingService.ObjectModel
Imports Calrevel.Connect.WebClient.SeatingService.ObjectModel

#End Region

Partial Public Class Order
    Implements IDisposable

#Region " Methods "

#Region " Data "

    ''' <summary>
    ''' Loads order from the database 
    ''' </summary>
    Private Function LoadOrder(ByRef Outcome As String) As Boolean
        ' Holds the last package group number seen and starts at 0. While ticket rows are read, a
        ' change in this value marks the start of a new ticket package. It is reset before
        ' inventory rows are read and then plays the same role again.
        Dim mlngPackageGroupNo As Integer
        ' Used by each of the order-level queries in turn. It starts as Nothing so that Finally
        ' can tell whether a reader is still held.
        Dim moDataReader As SqlDataReader = Nothing
        Dim moSessionItem As Session
        Dim moConcessionItem As Concession
        Dim moDeliveryItem As Delivery
        Dim moTicketItem As Ticket
        ' Points at the current package header ticket or at the last plain ticket added. The
        ' description fallback after each ticket row and the package inventory stage both update
        ' the ticket it refers to.
        Dim moTicketParent As Ticket = Nothing
        ' Collects the distinct package headers met while reading inventory rows. It is walked
        ' afterwards to load the package children of concessions that sit inside ticket packages.
        Dim moPackageParents As New List(Of Ticket)
        ' Set only when spGetOrder returns at least one row. When it stays False, the detail
        ' queries are skipped and the method still returns True with nothing loaded.
        Dim RecordsFound As Boolean

        'Init
        Outcome = "OK"

        ' Everything below runs inside Try, so an exception becomes a False result and Finally
        ' still releases the reader and moData.
        Try

            Dim moDataRef As String(,)
            ' Session ID of the previous ticket row, used to group consecutive ticket rows under
            ' one session.
            Dim loSessionID As Integer
            Dim moTicketDataTemp As TicketData

            EstablishDataConnection()
            ' The connection string is captured here so that sub tickets built below with New
            ' Ticket can be given it. moData itself is disposed in Finally.
            msConnectionString = moData.ConnectionString

            ' Parameter array with names in row 0 and values in row 1, one column per parameter,
            ' so bounds (1, 0) give a single @UserId parameter. The same array is reused unchanged
            ' for spGetOrder, spGetOrderDetail, spGetOrderInvDetail and spGetOrderDeliveryDetail.
            ReDim moDataRef(1, 0)
            moDataRef(0, 0) = "@UserId"
            moDataRef(1, 0) = msUserID
            moDataReader = moData.GetDataReader("spGetOrder", moDataRef, Outcome)
            ' Returning here does not call ErrorMgr. The caller sees the data layer's Outcome
            ' text, and Finally still runs.
            If Outcome <> "OK" Or moDataReader Is Nothing Then Return False

            ' Each column is copied into the order's fields. If the procedure returned more than
            ' one row, the values from the last row would stand.
            Do While moDataReader.Read
                RecordsFound = True
                With moDataReader
                    msCinemaID = .Item("Order_strCinemaId")
                    ' A null temporary transaction ID is stored as an empty string.
                    msTransIdTemp = IIf(.Item("Order_strTransIdTemp") Is DBNull.Value, "", .Item("Order_strTransIdTemp"))
                    ClientID = .Item("Order_strClientId")
                    mnOrderValueinCents = .Item("Order_intOrderValueinCents")
                    mnTicketValueinCents = .Item("Order_intTicketValueinCents")
                    mnBFeeValueinCents = .Item("Order_intBFeeValueinCents")
                    mnConcessionValueinCents = .Item("Order_intConcValueinCents")
                    mdTransLastUpdated = .Item("Order_dtmLastUpdated")
                    msBookingRef = .Item("Order_strBookingRef")
                    mnCalrevelBookingNumber = .Item("Order_intCalrevelBookingNumber")
                    ' Columns wrapped in Nz receive the second argument as their fallback when the
                    ' column is null. The unwrapped columns above are read as they come.
                    msCalrevelBookingId = Nz(.Item("Order_strCalrevelBookingId"), "")
                    mnCalrevelTransNumber = .Item("Order_intCalrevelTransNumber")
                    msCustFirstName = Nz(.Item("Order_strFirstName"), "")
                    msCustLastName = Nz(.Item("Order_strLastName"), "")
                    msCustMemberCode = Nz(.Item("Order_strCustomMemberCode"), "")
                    msCustEmail = Nz(.Item("Order_strEmail"), "")
                    ' Order flag columns hold "Y" or "N". A null flag falls back to "N" and so
                    ' reads as False.
                    mbExistingBooking = (Nz(.Item("Order_strExistingBooking"), "N") = "Y")
                    mbBookingEdit = (.Item("Order_strBookingEdit") = "Y")
                    msCustPhone = Nz(.Item("Order_strPhone"), "")
                    msCustMobilePhone = Nz(.Item("Order_strPhone2"), "")
                    mnLtyTotalPointsTickets = Nz(.Item("Order_intLtyTotalPointsTickets"), 0)
                    mnLtyTotalPointsConcessions = Nz(.Item("Order_intLtyTotalPointsConcessions"), 0)
                    mnLtyTotalPointsBookingFees = Nz(.Item("Order_intLtyTotalPointsBookingFees"), 0)
                    mnOfflineTransNo = Nz(.Item("Order_intOfflineTransNo"), CInt(0))
                    mnPrintItemsReceived = Nz(.Item("Order_intNumPrintItems"), 0)
                    mbPaymentStarted = (Nz(.Item("Order_strPaymentStarting"), "N") = "Y")
                    _paymentAuthorised = (Nz(.Item("Order_strPaymentAuthorised"), "N") = "Y")
                    _paymentConfirmed = (Nz(.Item("Order_strPaymentConfirmed"), "N") = "Y")
                    msClientClass = Nz(.Item("Order_strClientClass"), "")
                    mnFreightValueinCents = Nz(.Item("Order_intFreightValueinCents"), 0)
                    msLastPromotionCode = Nz(.Item("Order_strLastPromotionCode"), "")
                    ' The session column is an integer, but its fallback is an empty string, so an
                    ' order with no current session leaves msCurrentSessionID as "".
                    msCurrentSessionID = Nz(.Item("Order_intCurrentSessionId"), "")
                    ' Trailing spaces are trimmed from the customer ID, so a padded "C123   " is
                    ' stored as "C123".
                    msCustomerID = Nz(.Item("Order_strCustomerId"), "").ToString.TrimEnd
                    msCustAddress1 = Nz(.Item("Order_strAddress1"), "")
                    msCustAddress2 = Nz(.Item("Order_strAddress2"), "")
                    msCustZipCode = Nz(.Item("Order_strZipCode"), "")
                    msGroupBookingId = Nz(.Item("Order_strGroupBookingId"), "")
                    msCustPickupName = Nz(.Item("Order_strPickupName"), "")
                    msPickupComments = Nz(.Item("Order_strPickupComments"), "")
                    _totalTicketFeeValueInCents = Nz(.Item("Order_intTicketFeeValueInCents"), Nothing)
                    BookingFeeOverride = Nz(.Item("Order_intBookingFeeOverride"), Nothing)

                    ' Booking type codes map as follows: empty or null gives Legacy, "Z" gives
                    ' zero value, "U" gives unpaid and "P" gives paid.
                    Dim lsBookingType As String = DirectCast(Nz(.Item("Order_strBookingType"), ""), String)
                    Dim loBookingType As BookingType
                    ' A code outside these four leaves loBookingType unassigned. A VB local
                    ' declared inside a loop keeps its value between iterations, so it then holds
                    ' the enum's default on the first row, or the previous row's type on later
                    ' rows.
                    Select Case lsBookingType
                        Case ""
                            loBookingType = BookingType.Legacy
                        Case "Z"
                            loBookingType = BookingType.ZeroValueBooking
                        Case "U"
                            loBookingType = BookingType.UnpaidBooking
                        Case "P"
                            loBookingType = BookingType.PaidBooking
                    End Select
                    BookingMode = loBookingType

                End With
            Loop


            ' If Order has been created then next get Order Details
            moDataReader.Close()
            ' Cleared so that Finally has no reader to close when no order row exists and the
            ' detail queries are skipped.
            moDataReader = Nothing
            If RecordsFound Then

                ' Ticket lines are read with the same @UserId parameters as the order header.
                moDataReader = moData.GetDataReader("spGetOrderDetail", moDataRef, Outcome)
                If Outcome <> "OK" Or moDataReader Is Nothing Then Return False

                ' Ticket rows arrive flat. A session header is created whenever the session ID
                ' differs from the previous row's, so rows for one session must come
                ' consecutively. Because this starts at 0 and ID 0 is rejected, the first row
                ' always creates a session, which guarantees moSessionItem is set before any
                ' ticket is added.
                loSessionID = 0
                Do While moDataReader.Read
                    With moDataReader

                        ' A session ID of 0 aborts the whole load, because 0 is also the "no
                        ' session yet" value that loSessionID starts from.
                        If .Item("OrderT_intSessionId") = 0 Then
                            ErrorMgr(0, "No Session ID Stored for Ordered Tickets", "Order.LoadOrder", msConfigUtilAppName)
                            Return False
                        End If

                        If .Item("OrderT_intSessionId") <> loSessionID Then
                            'Add Session header item
                            loSessionID = CType(.Item("OrderT_intSessionId"), Integer)
                            ' When a movie name is stored, the session is added with that name and
                            ' its start time, plus a distributor name when one exists. Otherwise
                            ' the session is added with only its ID.
                            If .Item("OrderT_strMovieName") <> "" Then
                                moSessionItem = Sessions.Add(loSessionID, CType(.Item("OrderT_strMovieName"), String), CType(.Item("OrderT_dtmSessionDateTime"), Date))
                                If Nz(.Item("OrderT_strDistribName"), "") <> "" Then
                                    moSessionItem.DistributorNameI = CType(.Item("OrderT_strDistribName"), String)
                                End If
                            Else
                                moSessionItem = Sessions.Add(loSessionID)
                            End If
                            moSessionItem.SeatSelectionDone = CType(.Item("OrderT_strSeatsSelected"), String)
                            moSessionItem.CinemaOperatorCode = Nz(.Item("CinOperator_strCode"), Nothing)
                        End If

                        ' A non-empty parent ticket type code marks the row as one component of a
                        ' ticket package. Rows sharing an OrderT_intPackageGroupNo belong to the
                        ' same package.
                        If Nz(.Item("OrderT_strParentTTypeCode"), "") <> "" Then 'it is a package ticket

                            ' The first row of each package group also creates the package header.
                            ' Later rows of the same group only add sub tickets to that header.
                            If .Item("OrderT_intPackageGroupNo") <> mlngPackageGroupNo Then

                                'add the Ticket package header item
                                mlngPackageGroupNo = .Item("OrderT_intPackageGroupNo")
                                ' The header is a zero-priced, quantity 1 ticket of the parent
                                ' type, with no seat and ticket ID 0. Its status, area category,
                                ' voucher and loyalty fields come from the first row of the group.
                                moTicketDataTemp = New TicketData

                                'format data for the ticket data
                                moTicketDataTemp.TicketType = CType(.Item("OrderT_strParentTTypeCode"), String)
                                moTicketDataTemp.TicketPriceCents = CType(0, Long)
                                moTicketDataTemp.Qty = 1
                                moTicketDataTemp.Status = CType(.Item("OrderT_strStatus"), String)
                                moTicketDataTemp.SeatNum = ""
                                moTicketDataTemp.SeatRowId = ""
                                moTicketDataTemp.GridSeatRowId = 0
                                moTicketDataTemp.GridSeatNum = 0
                                moTicketDataTemp.SequenceNo = 0
                                moTicketDataTemp.PackageGroupNo = CType(.Item("OrderT_intPackageGroupNo"), Integer)
                                moTicketDataTemp.ParentTTypeCode = ""
                                moTicketDataTemp.TicketId = 0
                                moTicketDataTemp.IsInternal = True
                                moTicketDataTemp.AreaCategorySequenceNumber = CType(Nz(.Item("AreaCat_intSeq"), CInt(0)), Integer)
                                moTicketDataTemp.VoucherBarcode = Nz(.Item("OrderT_strVoucherBarcode"), "")
                                moTicketDataTemp.LoyaltyBalanceTypeId = Nz(.Item("OrderT_strLoyaltyBalanceTypeId"), String.Empty)
                                moTicketDataTemp.LoyaltyRecognitionId = Nz(.Item("OrderT_strLoyaltyRecognitionId"), String.Empty)
                                moTicketDataTemp.LoyaltyPointsCost = Nz(.Item("OrderT_intLoyaltyPointsCost"), 0)
                                moTicketDataTemp.BookingFeePointsConversionRate = ""
                                moTicketDataTemp.BookingFeeRecognitionId = ""
                                ' Missing Y/N ticket flags fall back to "Y" here, the opposite of
                                ' the order-level flags, so a null column reads as True.
                                moTicketDataTemp.IsSeatAllocationOn = (Nz(.Item("OrderT_strSeatAllocationOn"), "Y").Equals("Y"))
                                moTicketDataTemp.IsLoyaltyTicket = (Nz(.Item("OrderT_strLoyaltyTicket"), "Y").Equals("Y"))
                                moTicketDataTemp.IsLoyaltyReward = (Nz(.Item("OrderT_strLoyaltyReward"), "Y").Equals("Y"))
                                moTicketDataTemp.TicketDescription = Nz(.Item("Price_strDescription"), "")
                                moTicketDataTemp.TicketDescriptionAlt = Nz(.Item("Price_strDescriptionAlt"), "")
                                moTicketDataTemp.IsAvailableToMemberCard = (Nz(.Item("OrderT_strMemberCard"), "Y").Equals("Y"))
                                moTicketDataTemp.VoucherPIN = CType(Nz(.Item("OrderT_strVoucherPIN"), ""), String)
                                moTicketDataTemp.VoucherRedemptionsRemaining = Nz(.Item("OrderT_intVoucherRedemptionsRemaining"), Nothing)
                                'Place Holder Discount amount until it can be calculated later
                                moTicketDataTemp.DiscountPrice = 0
                                moTicketDataTemp.ApplyDiscount = False
                                moTicketDataTemp.DiscountCodeToApply = ""
                                moTicketDataTemp.DiscountPointsCost = 0
                                moTicketDataTemp.MMCProviderName = Nz(.Item("MMC_strName"), "")
                                moTicketDataTemp.MemberTicketCardNumber = Nz(.Item("OrderT_ThirdPartyMemberCardNumber"), "")
                                moTicketDataTemp.LoyaltyRecognitionSequence = Nz(.Item("OrderT_intLoyaltyRecognitionSequence"), 0)

                                'add the ticket package header item
                                If moSessionItem.Tickets.AddTicket(moTicketDataTemp, True, True) <> 0 Then
                                    ' AddTicket signals failure with a nonzero result, and the
                                    ' load then stops with False.
                                    ErrorMgr(0, "Could Not Load Order Ticket Elements", "Order.LoadOrder", msConfigUtilAppName)
                                    Return False
                                End If
                                ' The header is taken as the last ticket in the session's
                                ' collection, which is the one just added. Its descriptions come
                                ' from the parent price columns rather than the component's own.
                                moTicketParent = moSessionItem.Tickets.Item(moSessionItem.Tickets.Count - 1)
                                moTicketParent.Description = CType(.Item("Price_strParentDescription"), String)
                                moTicketParent.AltDescription = CType(.Item("Price_strParentDescriptionAlt"), String)
                                moTicketParent.IsTicketPackageI = True

                            End If

                            'add the ticket package sub ticket even if its the first one
                            moTicketItem = New Ticket(CType(.Item("Price_strCode"), String), msCinemaID, msUserID, msConfigUtilAppName, msConnectionString)
                            moTicketItem.Description = CType(.Item("Price_strDescription"), String)
                            moTicketItem.AltDescription = CType(.Item("Price_strDescriptionAlt"), String)
                            moTicketItem.PackageGroupNoI = mlngPackageGroupNo
                            ' Each sub ticket carries its own price, seat and sequence. Its
                            ' status, however, is copied from the package header, which took it
                            ' from the group's first row.
                            moTicketItem.StatusI = moTicketParent.Status
                            moTicketItem.TicketPriceinCentsI = CType(.Item("OrderT_intTicketPriceInCents"), Integer)
                            moTicketItem.SeatNum = CType(.Item("OrderT_strSeatNum"), String)
                            moTicketItem.SeatRowId = CType(.Item("OrderT_strSeatRowId"), String)
                            moTicketItem.GridSeatRowId = CType(.Item("OrderT_intGridSeatRowId"), Integer)
                            moTicketItem.GridSeatNum = CType(.Item("OrderT_intGridSeatNum"), Integer)
                            moTicketItem.AreaCatSequenceNo = CType(Nz(.Item("AreaCat_intSeq"), CInt(0)), Integer)
                            moTicketItem.SequenceNo = CType(.Item("OrderT_intSequence"), Integer)
                            moTicketItem.TicketIDI = CType(.Item("OrderT_intTicketId"), Integer)
                            moTicketItem.ParentTTypeCodeI = CType(.Item("OrderT_strParentTTypeCode"), String)
                            moTicketItem.SalesTaxCodeI = CType(Nz(.Item("STax_strCode"), ""), String)
                            moTicketItem.IsTicketPackageI = False
                            moTicketItem.IsSeatAllocationOnI = (Nz(.Item("OrderT_strSeatAllocationOn"), "Y").Equals("Y"))
                            ' The discount price is the ticket price less the stored discount, so
                            ' 1200 cents with 300 off gives 900. ApplyDiscount is set only when
                            ' the discount is above 0.
                            moTicketItem.DiscountPriceI = moTicketItem.TicketPriceinCents - .Item("OrderT_intDiscountInCents")
                            moTicketItem.ApplyDiscount = (.Item("OrderT_intDiscountInCents") > 0)
                            moTicketItem.DiscountCodeToApplyI = CType(Nz(.Item("OrderT_strDiscRptCode"), ""), String)
                            moTicketItem.DiscountPointsCostI = CType(Nz(.Item("OrderT_decDiscLtyPointsCost"), 0), Decimal)
                            moTicketItem.BookingFeeOverride = Nz(.Item("OrderT_intBookingFeeOverride"), Nothing)
                            ' A sub ticket's booking fee override is added into the header's
                            ' total, starting from 0 when the header has none. For example,
                            ' overrides of 50 and 75 on two sub tickets leave the header at 125.
                            If moTicketItem.BookingFeeOverride IsNot Nothing Then
                                moTicketParent.BookingFeeOverride = moTicketParent.BookingFeeOverride.GetValueOrDefault() + moTicketItem.BookingFeeOverride
                            End If
                            moTicketItem.TicketTypeHOPK = CType(Nz(.Item("OrderT_strTicketTypeHOPK"), ""), String)
                            moTicketItem.TotalTicketFeeInCents = Nz(.Item("OrderT_intTotalTicketFeeInCents"), Nothing)

                            ' A discounted sub ticket marks the whole package as discounted. The
                            ' header takes that sub ticket's discount code, so the last one seen
                            ' wins, and adds its discount price and points cost to running totals
                            ' that start from the header's zero placeholders. Two sub tickets
                            ' discounted to 900 each give the header a discount price of 1800,
                            ' while undiscounted sub tickets add nothing.
                            If moTicketItem.ApplyDiscount Then
                                moTicketParent.ApplyDiscount = True
                                moTicketParent.DiscountCodeToApplyI = moTicketItem.DiscountCodeToApply
                                moTicketParent.DiscountPriceI = moTicketParent.DiscountPrice + moTicketItem.DiscountPrice
                                moTicketParent.DiscountPointsCostI = moTicketParent.DiscountPointsCost + moTicketItem.DiscountPointsCost
                            End If

                            'Add SubTicket item item
                            If Not moTicketParent.AddSubTicket(moTicketItem) Then
                                ' AddSubTicket returns False on failure, which ends the load.
                                ErrorMgr(0, "Could Not Load Package Ticket Elements", "Order.LoadOrder", msConfigUtilAppName)
                                Return False
                            End If

                        Else

                            'add the ticket
                            moTicketDataTemp = New TicketData
                            ' A plain ticket row becomes one ticket with package group 0 and no
                            ' parent type. It is built from the row's own price, seat, sequence
                            ' and ticket ID.
                            moTicketDataTemp.TicketType = CType(.Item("Price_strCode"), String)
                            moTicketDataTemp.TicketPriceCents = CType(.Item("OrderT_intTicketPriceInCents"), Long)
                            moTicketDataTemp.Qty = 1
                            moTicketDataTemp.Status = CType(.Item("OrderT_strStatus"), String)
                            moTicketDataTemp.SeatNum = CType(.Item("OrderT_strSeatNum"), String)
                            moTicketDataTemp.SeatRowId = CType(.Item("OrderT_strSeatRowId"), String)
                            moTicketDataTemp.GridSeatRowId = CType(.Item("OrderT_intGridSeatRowId"), Integer)
                            moTicketDataTemp.GridSeatNum = CType(.Item("OrderT_intGridSeatNum"), Integer)
                            moTicketDataTemp.SequenceNo = CType(.Item("OrderT_intSequence"), Integer)
                            moTicketDataTemp.PackageGroupNo = 0
                            moTicketDataTemp.ParentTTypeCode = ""
                            moTicketDataTemp.TicketId = CType(.Item("OrderT_intTicketId"), Integer)
                            moTicketDataTemp.IsInternal = True
                            moTicketDataTemp.AreaCategorySequenceNumber = CType(Nz(.Item("AreaCat_intSeq"), CInt(0)), Integer)
                            moTicketDataTemp.VoucherBarcode = Nz(.Item("OrderT_strVoucherBarcode"), "")
                            moTicketDataTemp.LoyaltyBalanceTypeId = Nz(.Item("OrderT_strLoyaltyBalanceTypeId"), "")
                            moTicketDataTemp.LoyaltyRecognitionId = Nz(.Item("OrderT_strLoyaltyRecognitionId"), "")
                            moTicketDataTemp.LoyaltyPointsCost = Nz(.Item("OrderT_intLoyaltyPointsCost"), 0)
                            moTicketDataTemp.BookingFeePointsConversionRate = ""
                            moTicketDataTemp.BookingFeeRecognitionId = ""
                            moTicketDataTemp.IsSeatAllocationOn = (Nz(.Item("OrderT_strSeatAllocationOn"), "Y").Equals("Y"))
                            moTicketDataTemp.IsLoyaltyTicket = (Nz(.Item("OrderT_strLoyaltyTicket"), "Y").Equals("Y"))
                            moTicketDataTemp.IsLoyaltyReward = (Nz(.Item("OrderT_strLoyaltyReward"), "Y").Equals("Y"))
                            moTicketDataTemp.TicketDescription = Nz(.Item("Price_strDescription"), "")
                            moTicketDataTemp.TicketDescriptionAlt = Nz(.Item("Price_strDescriptionAlt"), "")
                            moTicketDataTemp.IsAvailableToMemberCard = (Nz(.Item("OrderT_strMemberCard"), "Y").Equals("Y"))
                            moTicketDataTemp.VoucherPIN = CType(Nz(.Item("OrderT_strVoucherPIN"), ""), String)
                            ' Uses the same discount rule as sub tickets: the price less the
                            ' discount, flagged only when the discount is positive.
                            moTicketDataTemp.DiscountPrice = moTicketDataTemp.TicketPriceCents - .Item("OrderT_intDiscountInCents")
                            moTicketDataTemp.ApplyDiscount = (.Item("OrderT_intDiscountInCents") > 0)
                            moTicketDataTemp.DiscountCodeToApply = CType(Nz(.Item("OrderT_strDiscRptCode"), ""), String)
                            moTicketDataTemp.DiscountPointsCost = CType(Nz(.Item("OrderT_decDiscLtyPointsCost"), 0), Decimal)
                            moTicketDataTemp.BookingFeeOverride = Nz(.Item("OrderT_intBookingFeeOverride"), Nothing)
                            ' These two flags are True only for an explicit "Y". A null column
                            ' compares as not equal and gives False.
                            moTicketDataTemp.IsVoucherRedemption = (Nz(.Item("Price_strRedemption"), Nothing) = "Y")
                            moTicketDataTemp.IsOnlineValidatedVoucher = (Nz(.Item("TType_strValidateOnline"), Nothing) = "Y")
                            moTicketDataTemp.MMCProviderName = Nz(.Item("MMC_strName"), "")
                            moTicketDataTemp.MemberTicketCardNumber = Nz(.Item("OrderT_ThirdPartyMemberCardNumber"), "")
                            moTicketDataTemp.MemberTicketCardNumberHash = Nz(.Item("OrderT_ThirdPartyMemberCardNumberHash"), "")
                            moTicketDataTemp.LoyaltyRecognitionSequence = Nz(.Item("OrderT_intLoyaltyRecognitionSequence"), 0)
                            moTicketDataTemp.PromotionTicketTypeId = Nz(.Item("PromotionTT_intID"), Nothing)
                            moTicketDataTemp.PromotionInstanceGroupNumber = Nz(.Item("OrderT_PromotionGroupNumber"), Nothing)
                            moTicketDataTemp.VoucherRedemptionsRemaining = Nz(.Item("OrderT_intVoucherRedemptionsRemaining"), Nothing)
                            moTicketDataTemp.PriceSchemeId = Nz(.Item("TPriceScheme_intId"), Nothing)
                            moTicketDataTemp.TotalTicketFeeInCents = Nz(.Item("OrderT_intTotalTicketFeeInCents"), Nothing)

                            If moSessionItem.Tickets.AddTicket(moTicketDataTemp, True, True) <> 0 Then
                                ErrorMgr(0, "Could Not Load Order Ticket Elements", "Order.LoadOrder", msConfigUtilAppName)
                                Return False
                            End If
                            ' moTicketParent now points at this plain ticket, so the description
                            ' fallback below applies to it as well.
                            moTicketParent = moSessionItem.Tickets.Item(moSessionItem.Tickets.Count - 1)
                            moTicketParent.IsTicketPackageI = False
                            moTicketParent.SalesTaxCodeI = CType(Nz(.Item("STax_strCode"), ""), String)

                        End If

                        'always set parent item with description info - incase first item is null
                        If moTicketParent.Description = "" Then
                            moTicketParent.Description = CType(.Item("Price_strDescription"), String)
                            moTicketParent.AltDescription = CType(.Item("Price_strDescriptionAlt"), String)
                        End If
                    End With
                Loop

                ' If Order has tickets then next get Order Inventory
                moDataReader.Close()
                ' Reset so that the first package inventory row always triggers a parent lookup,
                ' instead of matching the last ticket package group read above.
                mlngPackageGroupNo = 0
                moDataReader = moData.GetDataReader("spGetOrderInvDetail", moDataRef, Outcome)
                If Outcome <> "OK" Or moDataReader Is Nothing Then Return False

                Do While moDataReader.Read
                    With moDataReader
                        ' Package inventory rows are concessions that belong to a ticket package.
                        ' All other rows are stand-alone order concessions.
                        If Nz(.Item("OrderI_strParentTTypeCode"), "") <> "" Then 'it is a package inv item

                            If .Item("OrderI_intPackageGroupNo") <> mlngPackageGroupNo Then
                                'we need to locate the parent subticket
                                mlngPackageGroupNo = .Item("OrderI_intPackageGroupNo")
                                ' GetTicketPackageParent finds the package header for this group
                                ' number. Each header found is recorded once in moPackageParents
                                ' for the package child stage further down.
                                moTicketParent = GetTicketPackageParent(mlngPackageGroupNo)
                                If moTicketParent IsNot Nothing AndAlso Not moPackageParents.Contains(moTicketParent) Then moPackageParents.Add(moTicketParent)
                            End If

                            ' If no header matches the group, the load stops with False before any
                            ' concession is built for it.
                            If moTicketParent Is Nothing Then
                                ErrorMgr(0, "Parent Ticket Package could not be located for Concession", _
                                         "Order.LoadOrder", msConfigUtilAppName)
                                Return False
                            End If

                            ' Package concessions are built directly and attached to their header
                            ' with AddSubConcession, rather than going through Concessions.Add.
                            moConcessionItem = New Concession
                            moConcessionItem.Item_strItemIdI = CType(.Item("Item_strItemId"), String)
                            moConcessionItem.Item_strItemDescription = CType(.Item("Item_strItemDescription"), String)
                            moConcessionItem.Item_strItemDescriptionAlt = CType(.Item("Item_strItemDescriptionAlt"), String)
                            moConcessionItem.OrderI_intInventoryIdI = CType(.Item("OrderI_intInventoryId"), Integer)
                            moConcessionItem.OrderI_intPackageGroupNoI = mlngPackageGroupNo
                            moConcessionItem.OrderI_strParentTTypeCodeI = CType(.Item("OrderI_strParentTTypeCode"), String)
                            moConcessionItem.OrderI_intPriceInCentsI = CType(.Item("OrderI_intPriceInCents"), Integer)
                            moConcessionItem.OrderI_intSequenceI = CType(.Item("OrderI_intSequence"), Integer)
                            moConcessionItem.OrderI_strStatusI = CType(.Item("OrderI_strStatus"), String)
                            moConcessionItem.OrderI_intQtyI = CType(.Item("OrderI_intQty"), Integer)
                            moConcessionItem.STax_strCodeI = CType(Nz(.Item("STax_strCode"), ""), String)
                            ' A missing session ID becomes "0" here, whereas stand-alone
                            ' concessions below get "" in the same case.
                            moConcessionItem.SessionID = CType(Nz(.Item("OrderI_intSessionID"), CInt(0)), String)
                            moConcessionItem.DeliveryCodeI = CType(Nz(.Item("OrderI_strDeliveryCode"), ""), String)
                            moConcessionItem.BackOrder = (Nz(.Item("OrderI_strBackOrdered"), "N") = "Y")
                            moConcessionItem.ShippingCodeI = CType(Nz(.Item("OrderI_strShippingCode"), "N"), String)
                            moConcessionItem.VoucherBarcodeI = CType(Nz(.Item("OrderI_strVoucherBarcode"), ""), String)
                            moConcessionItem.PromotionCode = CType(Nz(.Item("OrderI_strPromoCode"), ""), String)
                            moConcessionItem.PromotionReportCode = CType(Nz(.Item("OrderI_strPromoRptCode"), ""), String)
                            ' DiscountPrice is the unit price less the per-unit discount.
                            ' ApplyDiscount depends only on DiscountQty being above 0.
                            moConcessionItem.DiscountPriceI = moConcessionItem.OrderI_intPriceInCents - .Item("OrderI_intDiscountInCents")
                            moConcessionItem.DiscountQtyI = CType(.Item("OrderI_intDiscountQty"), Integer)
                            moConcessionItem.ApplyDiscount = (moConcessionItem.DiscountQty > 0)
                            moConcessionItem.DiscountPointsCostI = CType(Nz(.Item("OrderI_decDiscLtyPointsCost"), 0), Decimal)
                            moConcessionItem.DiscountCodeToApplyI = CType(Nz(.Item("OrderI_strDiscRptCode"), ""), String)
                            'Loyalty Changes 
                            moConcessionItem.IsLoyaltyMembershipActivation = (Nz(.Item("OrderI_strIsLoyaltyMembershipActivation"), "N") = "Y")
                            moConcessionItem.LoyaltyRecognitionId = Nz(.Item("OrderI_intLoyaltyRecognitionId"), "")
                            moConcessionItem.LoyaltyRecognitionSequence = Nz(.Item("OrderI_intLoyaltyRecognitionSequence"), 0)
                            moConcessionItem.HeadOfficeItemCode = Nz(.Item("Item_strMasterItemCode"), "")
                            moConcessionItem.ItemSequence = Nz(.Item("OrderI_intItemSequence"), 0)
                            moConcessionItem.ParentItemId = Nz(.Item("OrderI_strParentItemId"), Nothing)

                            ' Update the parent Ticket Packages with the reward/discount info
                            If moConcessionItem.ApplyDiscount Then
                                moTicketParent.ApplyDiscount = True
                                moTicketParent.DiscountCodeToApplyI = moConcessionItem.DiscountCodeToApply
                                ' The header's discount code is replaced, so the last one wins.
                                ' Its totals grow by the unit discount price and points cost times
                                ' the discounted quantity: a price of 500 with 100 off and
                                ' DiscountQty 2 adds 400 × 2 = 800 cents.
                                moTicketParent.DiscountPriceI = moTicketParent.DiscountPrice + (moConcessionItem.DiscountPrice * moConcessionItem.DiscountQty)
                                moTicketParent.DiscountPointsCostI = moTicketParent.DiscountPointsCost + _
                                    (moConcessionItem.DiscountPointsCost * moConcessionItem.DiscountQty)
                            End If

                            'Add SubConcession item
                            If Not moTicketParent.AddSubConcession(moConcessionItem) Then
                                ' AddSubConcession returns False on failure, which ends the load.
                                ErrorMgr(0, "Error Loading Package Concession Item for Ticket Package", "Order.LoadOrder", msConfigUtilAppName)
                                Return False
                            End If

                        Else

                            ' Stand-alone concessions go through Concessions.Add. It receives the
                            ' discounted unit price (price less discount) and an apply-discount
                            ' flag that needs both a positive discount and a positive DiscountQty.
                            ' A result of Nothing means the item could not be added.
                            moConcessionItem = Concessions.Add(CType(.Item("Item_strItemId"), String), _
                                                                CType(.Item("OrderI_intQty"), Integer), _
                                                                CType(Nz(.Item("OrderI_intSessionId"), ""), String), _
                                                                CType(Nz(.Item("OrderI_strDeliveryCode"), ""), String), _
                                                                (Nz(.Item("OrderI_strBackOrdered"), "") = "Y"), _
                                                                CType(Nz(.Item("OrderI_strPromoCode"), ""), String), _
                                                                CType(Nz(.Item("OrderI_strPromoRptCode"), ""), String), _
                                                                CType(.Item("OrderI_intPriceInCents"), Integer), _
                                                                CType(.Item("OrderI_intInventoryId"), Integer), _
                                                                CType(.Item("OrderI_strStatus"), String), _
                                                                CType(.Item("OrderI_strParentTTypeCode"), String), _
                                                                CType(.Item("OrderI_intPackageGroupNo"), Integer), _
                                                                CType(Nz(.Item("STax_strCode"), ""), String), _
                                                                (.Item("OrderI_intPriceInCents") - .Item("OrderI_intDiscountInCents")), _
                                                                (.Item("OrderI_intDiscountInCents") > 0 And .Item("OrderI_intDiscountQty") > 0), _
                                                                CType(.Item("OrderI_intDiscountQty"), Integer), _
                                                                CType(Nz(.Item("OrderI_strDiscRptCode"), ""), String), _
                                                                CType(Nz(.Item("OrderI_decDiscLtyPointsCost"), 0), Decimal), _
                                                                CType(Nz(.Item("OrderI_intLoyaltyRecognitionId"), ""), String), _
                                                                (Nz(.Item("OrderI_strIsLoyaltyMembershipActivation"), "") = "Y"), _
                                                                CType(Nz(.Item("OrderI_intLoyaltyRecognitionSequence"), 0), Integer), _
                                                                CType(Nz(.Item("Item_strMasterItemCode"), ""), String), _
                                                                CType(Nz(.Item("OrderI_strPurchaseType"), ""), String), _
                                                                (Nz(.Item("OrderI_strGetBarcodeFromVGC"), "") = "Y"), _
                                                                Nothing)

                            If moConcessionItem Is Nothing Then
                                ErrorMgr(0, "Could not Load Concession Item ", "Order.LoadOrder", msConfigUtilAppName)
                                Return False
                            End If

                            ' Descriptions are taken from the row only when Add left them empty,
                            ' so a description set by Add is kept.
                            If String.IsNullOrEmpty(moConcessionItem.Item_strItemDescription) Then
                                moConcessionItem.Item_strItemDescription = CType(Nz(.Item("Item_strItemDescription"), ""), String)
                            End If

                            If String.IsNullOrEmpty(moConcessionItem.Item_strItemDescriptionAlt) Then
                                moConcessionItem.Item_strItemDescriptionAlt = CType(Nz(.Item("Item_strItemDescriptionAlt"), ""), String)
                            End If

                            ' Item sequence and parent item ID are not parameters of Add, so they
                            ' are set on the returned concession afterwards.
                            moConcessionItem.ItemSequence = Nz(.Item("OrderI_intItemSequence"), 0)
                            moConcessionItem.ParentItemId = Nz(.Item("OrderI_strParentItemId"), Nothing)

                        End If
                    End With
                Loop

                moDataReader.Close()

                ' Each stand-alone concession's package children are read by its inventory ID
                ' using a separate parameter array, which leaves moDataRef holding @UserId for the
                ' delivery query.
                For Each orderConcession As Concession In Concessions

                    Dim inventoryDataRef(1, 0) As String
                    inventoryDataRef(0, 0) = "@InventoryId"
                    inventoryDataRef(1, 0) = CStr(orderConcession.OrderI_intInventoryId)

                    ' Each call opens its own reader, which is closed once its rows are read.
                    ' Outcome is overwritten on every call.
                    Dim packageChildReader As SqlDataReader = moData.GetDataReader("spGetOrderInvPackageChildren", inventoryDataRef, Outcome)

                    If Outcome <> "OK" Or packageChildReader Is Nothing Then
                        Return False
                    End If

                    Do While packageChildReader.Read
                        With packageChildReader

                            ' The child list is created only when at least one child row exists. A
                            ' concession without children keeps whatever PackageChildItems it had,
                            ' which may be Nothing.
                            If orderConcession.PackageChildItems Is Nothing Then
                                orderConcession.PackageChildItems = New List(Of ConcessionPackageChildItem)
                            End If

                            Dim packageChildItem As New ConcessionPackageChildItem()
                            packageChildItem.ItemId = Nz(.Item("Item_strItemId"), Nothing)
                            ' A missing child price counts as 0, and a missing quantity counts as
                            ' 1.
                            packageChildItem.PriceInCents = Nz(.Item("OrderIPC_intPriceInCents"), 0)
                            packageChildItem.Quantity = Nz(.Item("OrderIPC_intQty"), 1)
                            packageChildItem.ParentAlternateItemId = Nz(.Item("OrderIPC_strParentAlternateItemId"), Nothing)

                            orderConcession.PackageChildItems.Add(packageChildItem)

                        End With
                    Loop

                    packageChildReader.Close()

                Next

                'add package child items to ticket package concessions
                For Each moTicketParent In moPackageParents
                    ' Only package headers reached through inventory rows are in moPackageParents,
                    ' so concessions inside packages receive children only through this pass. The
                    ' loop reuses moTicketParent as its control variable.
                    If moTicketParent IsNot Nothing AndAlso moTicketParent.PackageConcessions IsNot Nothing Then

                        For Each packageConcession As Concession In moTicketParent.PackageConcessions

                            Dim inventoryDataRef(1, 0) As String
                            inventoryDataRef(0, 0) = "@InventoryId"
                            inventoryDataRef(1, 0) = CStr(packageConcession.OrderI_intInventoryId)

                            ' Runs the same child query keyed by each package concession's
                            ' inventory ID. A failed call returns False immediately.
                            Dim packageChildReader As SqlDataReader = moData.GetDataReader("spGetOrderInvPackageChildren", inventoryDataRef, Outcome)

                            If Outcome <> "OK" Or packageChildReader Is Nothing Then
                                Return False
                            End If

                            Do While packageChildReader.Read
                                With packageChildReader

                                    If packageConcession.PackageChildItems Is Nothing Then
                                        packageConcession.PackageChildItems = New List(Of ConcessionPackageChildItem)
                                    End If

                                    Dim packageChildItem As New ConcessionPackageChildItem()
                                    packageChildItem.ItemId = Nz(.Item("Item_strItemId"), Nothing)
                                    packageChildItem.PriceInCents = Nz(.Item("OrderIPC_intPriceInCents"), 0)
                                    packageChildItem.Quantity = Nz(.Item("OrderIPC_intQty"), 1)
                                    packageChildItem.ParentAlternateItemId = Nz(.Item("OrderIPC_strParentAlternateItemId"), Nothing)

                                    packageConcession.PackageChildItems.Add(packageChildItem)

                                End With
                            Loop

                            packageChildReader.Close()

                        Next

                    End If
                Next

                ' Deliveries are read with the original @UserId parameters, and every row must be
                ' added successfully or the load stops.
                moDataReader = moData.GetDataReader("spGetOrderDeliveryDetail", moDataRef, Outcome)
                If Outcome <> "OK" Or moDataReader Is Nothing Then Return False

                Do While moDataReader.Read
                    With moDataReader
                        ' Each row's columns are passed straight to Deliveries.Add. Gift wrapping
                        ' is True only for an explicit "Y", and a null value counts as "N". A
                        ' result of Nothing ends the load.
                        moDeliveryItem = Deliveries.Add(CType(.Item("OrderD_intDeliveryId"), Integer), _
                                                   CType(.Item("OrderD_strDeliveryCode"), String), _
                                                   CType(.Item("OrderD_strDeliveryMethod"), String), _
                                                   CType(.Item("OrderD_strDeliveryComments"), String), _
                                                   CType(.Item("OrderD_strGiftMessage"), String), _
                                                   CType(IIf(Nz(.Item("OrderD_strIsGiftWrapped"), "N") = "Y", True, False), Boolean), _
                                                   CType(.Item("OrderD_strBillingName"), String), _
                                                   CType(.Item("OrderD_strBillingCompanyName"), String), _
                                                   CType(.Item("OrderD_strBillingAddress1"), String), _
                                                   CType(.Item("OrderD_strBillingAddress2"), String), _
                                                   CType(.Item("OrderD_strBillingAddress3"), String), _
                                                   CType(.Item("OrderD_strBillingAddress4"), String), _
                                                   CType(.Item("OrderD_strBillingTown"), String), _
                                                   CType(.Item("OrderD_strBillingCountry"), String), _
                                                   CType(.Item("OrderD_strBillingPostcode"), String), _
                                                   CType(.Item("OrderD_strBillingPhoneNumber"), String), _
                                                   CType(.Item("OrderD_strBillingEmail"), String), _
                                                   CType(.Item("OrderD_strDeliveryName"), String), _
                                                   CType(.Item("OrderD_strDeliveryCompanyName"), String), _
                                                   CType(.Item("OrderD_strDeliveryAddress1"), String), _
                                                   CType(.Item("OrderD_strDeliveryAddress2"), String), _
                                                   CType(.Item("OrderD_strDeliveryAddress3"), String), _
                                                   CType(.Item("OrderD_strDeliveryAddress4"), String), _
                                                   CType(.Item("OrderD_strDeliveryTown"), String), _
                                                   CType(.Item("OrderD_strDeliveryCountry"), String), _
                                                   CType(.Item("OrderD_strDeliveryPostcode"), String), _
                                                   CType(.Item("OrderD_strDeliveryPhoneNumber"), String), _
                                                   CType(.Item("OrderD_strDeliveryEmail"), String))

                        If moDeliveryItem Is Nothing Then
                            ErrorMgr(0, "Could not Load Concession Item ", "Order.LoadOrder", msConfigUtilAppName)
                            Return False
                        End If

                    End With
                Loop

                moDataReader.Close()

            End If

            ' Return True (O.K.)
            Return True

        Catch ex As Exception
            'Return False (Error)
            Outcome = ex.Message.ToString()
            ' Any exception, such as a failed cast on an unexpected null column, is turned into
            ' Outcome text, passed to ErrorMgr and returned as False.
            ErrorMgr(0, Outcome, "Order.LoadOrder", msConfigUtilAppName)
            Return False
        Finally
            ' Finally runs on every exit, including each early Return False. It closes whichever
            ' order-level reader is still held.
            If moDataReader IsNot Nothing Then
                moDataReader.Close()
            End If
            ' moData is disposed at the end of every call, whether the load succeeded or not, so
            ' this method does not leave it open.
            If moData IsNot Nothing Then
                moData.Dispose()
            End If
        End Try

    End Function

#End Region

#End Region

End Class
