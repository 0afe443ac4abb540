Imports System.Data.SqlClient
Partial Public Class Order
    Implements System.IDisposable
#Region "Persistance"

    ''' <summary>
    ''' Saves the header, all ticket, inventory and delivery rows in one transaction, commits, then
    ''' deletes stored rows for msUserID that this save did not produce. Returns True only if every
    ''' step succeeds. Outcome is "OK" on success and a message otherwise. A False from a cleanup
    ''' step comes after the commit, so the saved rows remain.
    ''' </summary>
    Public Function PersistOrder(ByRef Outcome As String) As Boolean

        'SaveDB Updates all Data from VCOM Professional current Order into the Web
        'VISTAIT tblOrderX tables in the VISTAIT Connect database

        'Returns TRUE  if the Save was sucessful 
        'Returns FALSE and details in Outcome if the Save failed

        'IMPORTANT: SaveDB should only be called after a sucessful customer
        'completion and Payment of the current Partial Order
        'When saving an order - it is assumed that SOmeone else has previously read
        'and basic validation of VoucherBarcodes and Amounts has been carried out

        'Data is written to both the VISTAIT DB tables belong to us, as well as the CINEMA DB tables
        'belonging to the Cinema's Central POS & Head Office applications.


        Dim oSQLTrnsX As SqlTransaction 'Holds the reference to the SQLTransaction() object

        'All CALLs to the DataServices level will be handled by a single components of it moData
        Dim sSQL As String = "" 'Stores the SQL Command to be invoked.
        ' Holds new row IDs from the save calls and row counts from ExecuteSQL. Each call
        ' overwrites it.
        Dim iRtn As Integer 'Stores Returned Row Counts and Prime Key ID's (tblPostProcessing)

        'Build a Buffer of QUOTED Comma delimeted TicketIDI()
        Dim sTicketList As String = ""

        ' Each list collects saved IDs as "id, " for the cleanup deletes after the commit.
        Dim sInventoryList As String = ""
        Dim sPackageInventoryList As String = ""

        Dim sDeliveryList As String = ""

        'aParams is used to pass the Params and their values to the SP calls
        'Since this depends on how many actual field are updated, ReDIM this before use
        Dim aParams(,) As String


        ' The loop variables are declared here and reused, so the package concession pass iterates
        ' the same Sessions and Tickets again.
        Dim oTicketX As Ticket
        Dim oInvX As Concession
        Dim oDelX As Delivery
        Dim oSession As Session

        'We may need to pass simple parameter values back via Outcome parameter
        'But do that on an as needed basis

        Outcome = "OK" 'Any other outcomes will REPLACE this.

        Try

            ' A Return here still runs Finally, which disposes moData.
            If Not Me.EstablishDataConnection Then
                Outcome = "Error Connecting to VISTAIT DB"
                Return False
            End If

            'Now establish a SQL Transaction Document Object and pass back to the moData object for it to manage 
            'Set & Begin a SQL Transaction. From now on CALLS to DAT.BustomerDataAccess.vb must go via the moData 

            With moData

                ' Every detail call below passes this transaction, so the header and all detail
                ' rows commit or roll back together.
                oSQLTrnsX = .GetSQLTransaction
                If oSQLTrnsX Is Nothing Then
                    Outcome = "Could Not Initiate SQL Transaction - Abandoning PersistOrder"
                    ErrorMgr(0, Outcome, "Order.PersistOrder", msConfigUtilAppName)
                    Return False
                End If
           
                Try
                    'Save the Order Header
                    UpdateHeaderDbRecord(oSQLTrnsX)
                Catch ex As Exception
                    ' This fails before any detail row is written, and the header write is rolled
                    ' back.
                    Outcome = "Error Persisting Order Header: " & ex.Message
                    oSQLTrnsX.Rollback()
                    oSQLTrnsX.Dispose()
                    Utility.ErrorMgr(0, Outcome, "Order.PersistOrder", msConfigUtilAppName)
                    Return False
                End Try


                'Save Ticket Items using the SQL Transaction
                'Do the processing for each part of a Transaction in this loop

                'New loop to handle Adding each Package as an additional Ticket Item to the existing Ticket
                For Each oSession In Me.Sessions
                    For Each oTicketX In oSession.Tickets
                        ' Only tickets not marked "D" are written. A package ticket gets no row of
                        ' its own, only one row per ticket in PackageTickets.
                        If oTicketX.Status <> "D" Then

                            If oTicketX.IsTicketPackage Then

                                'Save a separate Ticket Item for each Ticket
                                For Each oTicket As Ticket In oTicketX.PackageTickets

                                    ' ReDim creates a fresh 2 x 49 array, with row 0 holding
                                    ' parameter names and row 1 their values. Nothing carries over
                                    ' from the previous ticket, and any value slot not assigned
                                    ' stays Nothing. Adding a parameter needs the upper bound
                                    ' raised.
                                    ReDim aParams(1, 48) 'Note this works since it is not yet USED

                                    'Step 1 set the Common parameters
                                    aParams(0, 0) = "@UserId" : aParams(1, 0) = UserId
                                    aParams(0, 1) = "@OrderT_intTicketId" : aParams(1, 1) = oTicket.TicketID

                                    aParams(0, 2) = "@OrderT_intSessionId" : aParams(1, 2) = oSession.SessionId

                                    aParams(0, 3) = "@Price_strCode" : aParams(1, 3) = oTicket.TicketType

                                    aParams(0, 4) = "@OrderT_intTicketPriceInCents" : aParams(1, 4) = oTicket.TicketPriceinCents
                                    aParams(0, 5) = "@OrderT_strSeatsSelected" : aParams(1, 5) = oSession.SeatSelectionDone
                                    aParams(0, 6) = "@OrderT_strSeatRowId" : aParams(1, 6) = oTicket.SeatRowId
                                    aParams(0, 7) = "@OrderT_strSeatNum" : aParams(1, 7) = oTicket.SeatNum

                                    aParams(0, 8) = "@OrderT_intGridSeatRowId" : aParams(1, 8) = oTicket.GridSeatRowId
                                    aParams(0, 9) = "@OrderT_intGridSeatNum" : aParams(1, 9) = oTicket.GridSeatNum

                                    aParams(0, 10) = "@OrderT_intSequence" : aParams(1, 10) = oTicket.SequenceNo
                                    'Package Group No. Setting is new to OrderTicket in response to STORY 27
                                    aParams(0, 11) = "@OrderT_intPackageGroupNo" : aParams(1, 11) = oTicket.PackageGroupNo
                                    'Package Type of Package Child records
                                    aParams(0, 12) = "@OrderT_strParentTTypeCode" : aParams(1, 12) = oTicket.ParentTTypeCode

                                    ' A package child takes its status, loyalty, voucher, member
                                    ' card, MMC and discount flag from the parent package ticket.
                                    ' Its price, seat, tax and type come from the child itself.
                                    aParams(0, 13) = "@OrderT_strStatus" : aParams(1, 13) = oTicketX.Status

                                    aParams(0, 14) = "@OrderT_dtmSessionDateTime"

                                    'Strip First & Last Characters of SQLDateTimeStr
                                    Dim sDTstr As String = DataServices.SQLStr(oSession.SessionTime)
                                    ' Mid(s, 2, Len(s) - 2) drops the first and last characters,
                                    ' so a 10-character string keeps its middle 8. A string
                                    ' shorter than 2 characters gives a negative length, and Mid
                                    ' raises ArgumentException, which the outer Catch turns into a
                                    ' False return.
                                    sDTstr = Mid(sDTstr, 2, Len(sDTstr) - 2)
                                    aParams(1, 14) = sDTstr

                                    'CUSTOMISATION
                                    aParams(0, 15) = "@Price_strDescription" : aParams(1, 15) = oTicket.Description
                                    aParams(0, 16) = "@Price_strDescriptionAlt" : aParams(1, 16) = oTicket.AltDescription

                                    'Package Parent Tickets are taken from the PARENT ticket (ie This ticket)
                                    aParams(0, 17) = "@Price_strParentDescription" : aParams(1, 17) = oTicketX.Description
                                    aParams(0, 18) = "@Price_strParentDescriptionAlt" : aParams(1, 18) = oTicketX.AltDescription

                                    aParams(0, 19) = "@OrderT_strMovieName" : aParams(1, 19) = oSession.FilmTitle
                                    aParams(0, 20) = "@OrderT_strMovieNameAlt" : aParams(1, 20) = oSession.AltFilmTitle

                                    'Sales Tax
                                    aParams(0, 21) = "@STax_strCode" : aParams(1, 21) = oTicket.SalesTaxCode
                                    'Loyalty scheme
                                    aParams(0, 22) = "@OrderT_strLoyaltyRecognitionId" : aParams(1, 22) = oTicketX.LoyaltyRecognitionId
                                    aParams(0, 23) = "@OrderT_strLoyaltyBalanceTypeId" : aParams(1, 23) = oTicketX.LoyaltyBalanceTypeId
                                    aParams(0, 24) = "@OrderT_intLoyaltyPointsCost" : aParams(1, 24) = oTicketX.LoyaltyPointsCost
                                    'Piggyback the Seating Plan Category sequence no on top of LoyaltyPointsCost field for CVLoyaltyCommand2
                                    aParams(0, 25) = "@AreaCat_intSeq" : aParams(1, 25) = oTicket.AreaCatSequenceNo
                                    aParams(0, 26) = "@OrderT_strVoucherBarcode" : aParams(1, 26) = oTicketX.CurrentBarcode

                                    ' Boolean flags are sent as "Y" or "N".
                                    aParams(0, 27) = "@IsSeatAllocationOn" : If oTicketX.IsSeatAllocationOn = True Then
                                        aParams(1, 27) = "Y"
                                    Else
                                        aParams(1, 27) = "N"
                                    End If

                                    aParams(0, 28) = "@OrderT_strLoyaltyTicket" : If oTicketX.IsLoyaltyTicket = True Then
                                        aParams(1, 28) = "Y"
                                    Else
                                        aParams(1, 28) = "N"
                                    End If

                                    aParams(0, 29) = "@OrderT_strLoyaltyReward" : If oTicketX.IsLoyaltyRewardTicket = True Then
                                        aParams(1, 29) = "Y"
                                    Else
                                        aParams(1, 29) = "N"
                                    End If

                                    aParams(0, 30) = "@OrderT_strDistribName" : aParams(1, 30) = oSession.DistributorName
                                    aParams(0, 31) = "@OrderT_strScreenName" : aParams(1, 31) = oSession.ScreenName
                                    aParams(0, 32) = "@OrderT_intScreenNum" : aParams(1, 32) = oSession.ScreenNum

                                    aParams(0, 33) = "@OrderT_strMemberCard" : If oTicketX.IsAvailableForMemberCard = True Then
                                        aParams(1, 33) = "Y"
                                    Else
                                        aParams(1, 33) = "N"
                                    End If

                                    aParams(0, 34) = "@OrderT_strVoucherPIN" : aParams(1, 34) = oTicketX.VoucherPIN

                                    'NB Discount Price is the actual value of the ticket price when a Disc is applied
                                    'The Discount value in cents is ActualPrice - DiscountedPrice
                                    aParams(0, 35) = "@OrderT_intDiscountInCents"
                                    aParams(0, 36) = "@OrderT_strDiscRptCode"
                                    aParams(0, 37) = "@OrderT_decDiscLtyPointsCost"


                                    If oTicketX.ApplyDiscount Then
                                        ' The discount in cents is full price less discounted
                                        ' price, e.g. 1500 - 1200 = 300. Slots 35 to 37 get values
                                        ' only when the parent has ApplyDiscount set; otherwise
                                        ' they stay Nothing.
                                        aParams(1, 35) = oTicket.TicketPriceinCents - oTicket.DiscountPrice

                                        ' This reads as (DiscountCodeToApply = "") = False. In VB
                                        ' a Nothing string equals "", so a Nothing or empty code
                                        ' leaves the report code without a value.
                                        If oTicket.DiscountCodeToApply = "" = False Then
                                            aParams(1, 36) = oTicket.DiscountCodeToApply
                                        End If
                                        aParams(1, 37) = oTicket.DiscountPointsCost
                                    End If

                                    'CUSTOMISATION
                                    aParams(0, 38) = "@MMC_strName" : aParams(1, 38) = oTicketX.MMCProviderName


                                    'Override to specific Booking Fee then Save
                                    aParams(0, 39) = "@OrderT_intBookingFeeOverride" : If oTicket.BookingFeeOverride.HasValue = True Then aParams(1, 39) = oTicket.BookingFeeOverride.Value

                                    aParams(0, 40) = "@OrderT_intLoyaltyRecognitionSequence" : aParams(1, 40) = If(oTicketX.LoyaltyRecognitionSequence <> 0, oTicketX.LoyaltyRecognitionSequence, 0)

                                    ''CUSTOMISATION
                                    'Film MovieID
                                    aParams(0, 41) = "@OrderT_strMovieID" : aParams(1, 41) = oSession.FilmCode

                                    'Hold Member Number for Third Party
                                    aParams(0, 42) = "@OrderT_ThirdPartyMemberCardNumber" : aParams(1, 42) = oTicketX.MemberCard

                                    'Head Office Film keys
                                    aParams(0, 43) = "@OrderT_strFilmHOPK" : aParams(1, 43) = oSession.FilmHopk
                                    aParams(0, 44) = "@OrderT_strFilmHOCode" : aParams(1, 44) = oSession.HOFilmCode
                                    'Persist Voucher Redemptions Remaining for the for the resource function for a Voucher Redemption
                                    aParams(0, 45) = "@OrderT_intVoucherRedemptionsRemaining" : aParams(1, 45) = oTicketX.VoucherRedemptionsRemaining.GetValueOrDefault
                                    'Association with TicketType at HOFFICE Level (Used for Promos and Avail for Webs filters)
                                    aParams(0, 46) = "@OrderT_strTicketTypeHOPK" : aParams(1, 46) = oTicket.TicketTypeHOPK

                                    'FED-33 Cinema Operator Code
                                    aParams(0, 47) = "@CinOperator_strCode" : aParams(1, 47) = oSession.CinemaOperatorCode

                                    'FED-30 Save a Total Ticket Fee amount
                                    aParams(0, 48) = "@OrderT_intTotalTicketFeeInCents"
                                    If oTicket.TotalTicketFeeInCents.HasValue Then
                                        aParams(1, 48) = oTicket.TotalTicketFeeInCents
                                    End If

                                    'Returns the ID of the saved Order Ticket
                                    iRtn = moData.ExecuteReturnCmd("spSaveOrderDetail", aParams, oSQLTrnsX, Outcome)

                                    ' An ID below 1 counts as failure. The whole transaction is
                                    ' rolled back, so nothing from this call, header included, is
                                    ' kept.
                                    If iRtn < 1 Then
                                        Outcome = "Error Persisting Order Ticket - Package Ticket"
                                        oSQLTrnsX.Rollback()
                                        oSQLTrnsX.Dispose()
                                        ErrorMgr(0, Outcome, "Order.PersistOrder", msConfigUtilAppName)
                                        Return False
                                    Else
                                        'Action
                                        oTicket.TicketIDI = iRtn
                                        'Hold a List of  DB records that needs to be preserved
                                        'Build a Buffer of QUOTED Comma delimeted sTicketList
                                        sTicketList &= CStr(iRtn) & ", "
                                    End If
                                Next


                            Else


                                ' The standalone call sends 55 pairs, including promotion,
                                ' redemption, price scheme and member card hash parameters that
                                ' the package child call does not send. Slot numbers differ
                                ' between the two sets, so match parameters by name.
                                ReDim aParams(1, 54) 'Note this works since it is not yet USED

                                'Step 1 set the Common parameters
                                aParams(0, 0) = "@UserId" : aParams(1, 0) = UserId
                                aParams(0, 1) = "@OrderT_intTicketId" : aParams(1, 1) = oTicketX.TicketID

                                aParams(0, 2) = "@OrderT_intSessionId" : aParams(1, 2) = oSession.SessionId
                                aParams(0, 3) = "@Price_strCode" : aParams(1, 3) = oTicketX.TicketType


                                aParams(0, 4) = "@OrderT_intTicketPriceInCents" : aParams(1, 4) = oTicketX.TicketPriceinCents
                                aParams(0, 5) = "@OrderT_strSeatsSelected" : aParams(1, 5) = oSession.SeatSelectionDone
                                aParams(0, 6) = "@OrderT_strSeatRowId" : aParams(1, 6) = oTicketX.SeatRowId
                                aParams(0, 7) = "@OrderT_strSeatNum" : aParams(1, 7) = oTicketX.SeatNum

                                aParams(0, 8) = "@OrderT_intGridSeatRowId" : aParams(1, 8) = oTicketX.GridSeatRowId
                                aParams(0, 9) = "@OrderT_intGridSeatNum" : aParams(1, 9) = oTicketX.GridSeatNum

                                aParams(0, 10) = "@OrderT_intSequence" : aParams(1, 10) = oTicketX.SequenceNo
                                'Package Group No. Setting is new to OrderTicket in response to STORY 27
                                'Package Group No. Setting for normal tickets should be 0
                                aParams(0, 11) = "@OrderT_intPackageGroupNo" : aParams(1, 11) = 0
                                'Package Type of Package Child records (normal tickets set as empty string)
                                aParams(0, 12) = "@OrderT_strParentTTypeCode" : aParams(1, 12) = ""

                                aParams(0, 13) = "@OrderT_strStatus" : aParams(1, 13) = oTicketX.Status

                                aParams(0, 14) = "@OrderT_dtmSessionDateTime"
                                
                                'Strip First & Last Characters of SQLDateTimeStr
                                Dim sDTstr As String = DataServices.SQLStr(oSession.SessionTime)
                                ' Same trimming as for package tickets: first and last characters
                                ' removed, and a string under 2 characters raises
                                ' ArgumentException.
                                sDTstr = Mid(sDTstr, 2, Len(sDTstr) - 2)
                                aParams(1, 14) = sDTstr

                                'CUSTOMISATION
                                aParams(0, 15) = "@Price_strDescription" : aParams(1, 15) = oTicketX.Description
                                aParams(0, 16) = "@Price_strDescriptionAlt" : aParams(1, 16) = oTicketX.AltDescription

                                'Normal Tickets have no PARENT
                                aParams(0, 17) = "@Price_strParentDescription" : aParams(1, 17) = ""
                                aParams(0, 18) = "@Price_strParentDescriptionAlt" : aParams(1, 18) = ""

                                aParams(0, 19) = "@OrderT_strMovieName" : aParams(1, 19) = oSession.FilmTitle
                                aParams(0, 20) = "@OrderT_strMovieNameAlt" : aParams(1, 20) = oSession.AltFilmTitle

                                'Sales Tax
                                aParams(0, 21) = "@STax_strCode" : aParams(1, 21) = oTicketX.SalesTaxCode
                                'Loyalty scheme
                                aParams(0, 22) = "@OrderT_strLoyaltyRecognitionId" : aParams(1, 22) = oTicketX.LoyaltyRecognitionId
                                aParams(0, 23) = "@OrderT_strLoyaltyBalanceTypeId" : aParams(1, 23) = oTicketX.LoyaltyBalanceTypeId
                                aParams(0, 24) = "@OrderT_intLoyaltyPointsCost" : aParams(1, 24) = oTicketX.LoyaltyPointsCost
                                'Piggyback the Seating Plan Category sequence no on top of LoyaltyPointsCost field for CVLoyaltyCommand2
                                aParams(0, 25) = "@AreaCat_intSeq" : aParams(1, 25) = oTicketX.AreaCatSequenceNo
                                aParams(0, 26) = "@OrderT_strVoucherBarcode" : aParams(1, 26) = Utility.Nz(oTicketX.CurrentBarcode, "")

                                aParams(0, 27) = "@IsSeatAllocationOn" : If oTicketX.IsSeatAllocationOn = True Then
                                    aParams(1, 27) = "Y"
                                Else
                                    aParams(1, 27) = "N"
                                End If

                                aParams(0, 28) = "@OrderT_strLoyaltyTicket" : If oTicketX.IsLoyaltyTicket = True Then
                                    aParams(1, 28) = "Y"
                                Else
                                    aParams(1, 28) = "N"
                                End If

                                aParams(0, 29) = "@OrderT_strLoyaltyReward" : If oTicketX.IsLoyaltyRewardTicket = True Then
                                    aParams(1, 29) = "Y"
                                Else
                                    aParams(1, 29) = "N"
                                End If


                                aParams(0, 30) = "@OrderT_strDistribName" : aParams(1, 30) = oSession.DistributorName
                                aParams(0, 31) = "@OrderT_strScreenName" : aParams(1, 31) = oSession.ScreenName
                                aParams(0, 32) = "@OrderT_intScreenNum" : aParams(1, 32) = oSession.ScreenNum

                                aParams(0, 33) = "@OrderT_strMemberCard" : If oTicketX.IsAvailableForMemberCard = True Then
                                    aParams(1, 33) = "Y"
                                Else
                                    aParams(1, 33) = "N"
                                End If

                                aParams(0, 34) = "@OrderT_strVoucherPIN" : aParams(1, 34) = oTicketX.VoucherPIN

                                'NB Discount Price is the actual value of the ticket price when a Disc is applied
                                'The Discount value in cents is ActualPrice - DiscountedPrice
                                aParams(0, 35) = "@OrderT_intDiscountInCents"
                                aParams(0, 36) = "@OrderT_strDiscRptCode"
                                aParams(0, 37) = "@OrderT_decDiscLtyPointsCost"


                                ' Example: price 1800, discounted 1500, sends 300 as
                                ' @OrderT_intDiscountInCents.
                                If oTicketX.ApplyDiscount Then
                                    aParams(1, 35) = oTicketX.TicketPriceinCents - oTicketX.DiscountPrice

                                    ' A Nothing or empty code leaves @OrderT_strDiscRptCode
                                    ' without a value.
                                    If oTicketX.DiscountCodeToApply = "" = False Then
                                        aParams(1, 36) = oTicketX.DiscountCodeToApply
                                    End If
                                    aParams(1, 37) = oTicketX.DiscountPointsCost
                                End If

                                'Override to specific Booking Fee then Save
                                aParams(0, 38) = "@OrderT_intBookingFeeOverride" : If oTicketX.BookingFeeOverride.HasValue = True Then aParams(1, 38) = oTicketX.BookingFeeOverride.Value

                                ''CUSTOMISATION
                                'All Voucher Redemptions are accounted in the Price table.
                                aParams(0, 39) = "@Price_strRedemption" : aParams(1, 39) = IIf(oTicketX.IsVoucherRedemption, "Y", "N")
                                'Track if user wishes to validate the Voucher Redemption
                                aParams(0, 40) = "@TType_strValidateOnline" : aParams(1, 40) = IIf(oTicketX.IsOnlineValidatedVoucher, "Y", "N")
                                'CUSTOMISATION
                                aParams(0, 41) = "@MMC_strName" : aParams(1, 41) = oTicketX.MMCProviderName

                                ' A sequence of 0 is sent as Nothing rather than "0".
                                aParams(0, 42) = "@OrderT_intLoyaltyRecognitionSequence" : aParams(1, 42) = IIf(oTicketX.LoyaltyRecognitionSequence = 0, Nothing, oTicketX.LoyaltyRecognitionSequence)

                                'Film MovieID
                                aParams(0, 43) = "@OrderT_strMovieID" : aParams(1, 43) = oSession.FilmCode

                                'Hold Member Number for Third Party
                                aParams(0, 44) = "@OrderT_ThirdPartyMemberCardNumber" : aParams(1, 44) = oTicketX.MemberCard

                                aParams(0, 45) = "@PromotionTT_intID" : If oTicketX.PromotionTicketTypeId.HasValue = True Then aParams(1, 45) = oTicketX.PromotionTicketTypeId
                                aParams(0, 46) = "@OrderT_PromotionGroupNumber" : If oTicketX.PromotionInstanceGroupNumber.HasValue = True Then aParams(1, 46) = oTicketX.PromotionInstanceGroupNumber

                                'Head Office Ticket Type and Film keys
                                aParams(0, 47) = "@OrderT_strTicketTypeHOPK" : aParams(1, 47) = oTicketX.TicketTypeHOPK

                                aParams(0, 48) = "@OrderT_strFilmHOPK" : aParams(1, 48) = oSession.FilmHopk
                                aParams(0, 49) = "@OrderT_strFilmHOCode" : aParams(1, 49) = oSession.HOFilmCode
                                'Persist Voucher Redemptions Remaining for the for the resource function for a Voucher Redemption
                                aParams(0, 50) = "@OrderT_intVoucherRedemptionsRemaining" : aParams(1, 50) = oTicketX.VoucherRedemptionsRemaining.GetValueOrDefault


                                'FED-33 Cinema Operator Code
                                aParams(0, 51) = "@CinOperator_strCode" : aParams(1, 51) = oSession.CinemaOperatorCode

                                'Member Card Hash
                                aParams(0, 52) = "@OrderT_ThirdPartyMemberCardNumberHash" : aParams(1, 52) = oTicketX.MemberCardHash

                                'FED-385
                                aParams(0, 53) = "@TPriceScheme_intId" : If oTicketX.PriceSchemeId.HasValue = True Then aParams(1, 53) = oTicketX.PriceSchemeId

                                'FED-30
                                aParams(0, 54) = "@OrderT_intTotalTicketFeeInCents"
                                If oTicketX.TotalTicketFeeInCents.HasValue Then
                                    aParams(1, 54) = oTicketX.TotalTicketFeeInCents
                                End If

                                'Returns the ID of the saved Order Ticket
                                iRtn = moData.ExecuteReturnCmd("spSaveOrderDetail", aParams, oSQLTrnsX, Outcome)

                                ' An ID below 1 rolls back the whole transaction before returning
                                ' False.
                                If iRtn < 1 Then
                                    Outcome = "Error Persisting Order Ticket"
                                    oSQLTrnsX.Rollback()
                                    oSQLTrnsX.Dispose()
                                    ErrorMgr(0, Outcome, "Order.PersistOrder", msConfigUtilAppName)
                                    Return False
                                Else
                                    'Action
                                    oTicketX.TicketIDI = iRtn
                                    'Hold a List of  DB records that needs to be preserved
                                    'Build a Buffer of QUOTED Comma delimeted sTicketList
                                    sTicketList &= CStr(iRtn) & ", "
                                End If
                            End If

                        Else
                            'Tickets that have a deleted status should not be deleted from the database
                            'Deleting them is the responsibility of the CALL center only
                            If oTicketX.IsTicketPackage Then
                                For Each oTicket As Ticket In oTicketX.PackageTickets
                                    sTicketList &= CStr(oTicket.TicketID) & ", "
                                Next
                            Else
                                sTicketList &= CStr(oTicketX.TicketID) & ", "
                            End If

                        End If

                    Next

                Next

                'Save Package Inventory using the SQL Transaction
                'Do the processing for each part of a Transaction in this loop

                Dim Seq = 1
                ' Seq starts at 1 and is shared by package concessions and then standalone
                ' concessions, so @OrderI_intItemSequence runs on without a break. For example,
                ' two package items get 1 and 2, and the first standalone item gets 3. Reordering
                ' these loops changes the numbers.
                For Each oSession In Me.Sessions
                    For Each oTicketX In oSession.Tickets
                        If oTicketX.Status <> "D" Then
                            ' Package concessions are saved in a second pass, after all tickets.
                            ' Their rows take the parent ticket's status and the session's ID.
                            If oTicketX.IsTicketPackage Then
                                'Since dealing with a Package Save the Package Concessions instead
                                For Each oInvX In oTicketX.PackageConcessions

                                    ReDim aParams(1, 24) 'Note this works since it is not yet USED

                                    aParams(0, 0) = "@UserId" : aParams(1, 0) = UserId
                                    aParams(0, 1) = "@OrderI_intInventoryId" : aParams(1, 1) = oInvX.OrderI_intInventoryId

                                    aParams(0, 2) = "@Item_strItemId" : aParams(1, 2) = oInvX.Item_strItemId
                                    aParams(0, 3) = "@OrderI_intPriceInCents" : aParams(1, 3) = oInvX.OrderI_intPriceInCents
                                    aParams(0, 4) = "@OrderI_intQty" : aParams(1, 4) = oInvX.OrderI_intQty
                                    aParams(0, 5) = "@OrderI_intSequence" : aParams(1, 5) = oInvX.OrderI_intSequence
                                    aParams(0, 6) = "@OrderI_intPackageGroupNo" : aParams(1, 6) = oInvX.OrderI_intPackageGroupNo

                                    'Concession Child Items must have a Parent Package Type Code
                                    aParams(0, 7) = "@OrderI_strParentTTypeCode" : aParams(1, 7) = oInvX.OrderI_strParentTTypeCode
                                    aParams(0, 8) = "@OrderI_strStatus" : aParams(1, 8) = oTicketX.Status
                                    'CUSTOMISATIONS
                                    aParams(0, 9) = "@Item_strItemDescription" : aParams(1, 9) = oInvX.Item_strItemDescription
                                    aParams(0, 10) = "@Item_strItemDescriptionAlt" : aParams(1, 10) = oInvX.Item_strItemDescriptionAlt
                                    aParams(0, 11) = "@STax_strCode" : aParams(1, 11) = oInvX.STax_strCode
                                    aParams(0, 12) = "@OrderI_intSessionId" : aParams(1, 12) = oSession.SessionId
                                    'Set the Concession fields to be set to a zero or empty string
                                    'Packages do not need have to handle these issues.
                                    aParams(0, 13) = "@OrderI_strDeliveryCode" : aParams(1, 13) = ""
                                    aParams(0, 14) = "@OrderI_strBackOrdered" : aParams(1, 14) = "N"
                                    aParams(0, 15) = "@OrderI_strShippingCode" : aParams(1, 15) = "N"
                                    aParams(0, 16) = "@OrderI_strVoucherBarcode" : aParams(1, 16) = ""
                                    aParams(0, 17) = "@OrderI_strPromoCode" : aParams(1, 17) = ""
                                    aParams(0, 18) = "@OrderI_strPromoRptCode" : aParams(1, 18) = ""
                                    'Discount Properties
                                    aParams(0, 19) = "@OrderI_intDiscountInCents"
                                    aParams(0, 20) = "@OrderI_intDiscountQty"
                                    aParams(0, 21) = "@OrderI_strDiscRptCode"
                                    aParams(0, 22) = "@OrderI_decDiscLtyPointsCost"
                                    ' In this path @OrderI_strGetBarcodeFromVGC is named but given
                                    ' no value.
                                    aParams(0, 23) = "@OrderI_strGetBarcodeFromVGC"
                                    If oTicketX.ApplyDiscount Then
                                        ' A package discount covers the full item quantity. For
                                        ' example, price 500, discounted 400 and quantity 2 send
                                        ' 100 and 2.
                                        aParams(1, 19) = oInvX.OrderI_intPriceInCents - oInvX.DiscountPrice
                                        aParams(1, 20) = oInvX.OrderI_intQty

                                        If oInvX.DiscountCodeToApply = "" = False Then
                                            aParams(1, 21) = oInvX.DiscountCodeToApply
                                        End If
                                        aParams(1, 22) = oInvX.DiscountPointsCost
                                    End If

                                    aParams(0, 24) = "@OrderI_intItemSequence" : aParams(1, 24) = Seq

                                    iRtn = moData.ExecuteReturnCmd("spSaveOrderInvDetail", aParams, oSQLTrnsX, Outcome)

                                    If iRtn < 1 Then
                                        Outcome = "Error Persisting Order Inventory - Packages"
                                        oSQLTrnsX.Rollback()
                                        oSQLTrnsX.Dispose()
                                        ErrorMgr(0, Outcome, "Order.PersistOrder", msConfigUtilAppName)
                                        Return False
                                    Else
                                        'Action
                                        oInvX.OrderI_intInventoryIdI = iRtn

                                        ' Seq advances only after a successful save. A failure
                                        ' returns before the next item is reached.
                                        Seq += 1
                                        'Hold a List of  DB records that needs to be preserved
                                        'Build a Buffer of QUOTED Comma delimeted sPackageInventoryList
                                        sPackageInventoryList &= CStr(iRtn) & ", "
                                    End If
                                Next 'Package Concession

                            End If

                        End If

                    Next 'Ticket
                Next 'Session


                'Save Concession Inventory using the SQL Transaction
                'Do the processing for each part of a Transaction in this loop

                For Each oInvX In Concessions

                    ReDim aParams(1, 32) 'Note this works since it is not yet USED

                    aParams(0, 0) = "@UserId" : aParams(1, 0) = UserId
                    aParams(0, 1) = "@OrderI_intInventoryId" : aParams(1, 1) = oInvX.OrderI_intInventoryId

                    aParams(0, 2) = "@Item_strItemId" : aParams(1, 2) = oInvX.Item_strItemId
                    aParams(0, 3) = "@OrderI_intPriceInCents" : aParams(1, 3) = oInvX.OrderI_intPriceInCents
                    aParams(0, 4) = "@OrderI_intQty" : aParams(1, 4) = oInvX.OrderI_intQty
                    aParams(0, 5) = "@OrderI_intSequence" : aParams(1, 5) = oInvX.OrderI_intSequence
                    aParams(0, 6) = "@OrderI_intPackageGroupNo" : aParams(1, 6) = oInvX.OrderI_intPackageGroupNo

                    'Concession Child Items must have a Parent Package Type Code
                    aParams(0, 7) = "@OrderI_strParentTTypeCode" : aParams(1, 7) = oInvX.OrderI_strParentTTypeCode
                    aParams(0, 8) = "@OrderI_strStatus" : aParams(1, 8) = oInvX.OrderI_strStatus
                    'CUSTOMISATIONS
                    aParams(0, 9) = "@Item_strItemDescription" : aParams(1, 9) = oInvX.Item_strItemDescription
                    aParams(0, 10) = "@Item_strItemDescriptionAlt" : aParams(1, 10) = oInvX.Item_strItemDescriptionAlt
                    aParams(0, 11) = "@STax_strCode" : aParams(1, 11) = oInvX.STax_strCode
                    aParams(0, 12) = "@OrderI_intSessionId" : aParams(1, 12) = oInvX.SessionID
                    aParams(0, 13) = "@OrderI_strDeliveryCode" : aParams(1, 13) = oInvX.DeliveryCode
                    ' Back-order is sent as "Y" or "N".
                    aParams(0, 14) = "@OrderI_strBackOrdered" : aParams(1, 14) = IIf(oInvX.BackOrder, "Y", "N")
                    aParams(0, 15) = "@OrderI_strShippingCode" : aParams(1, 15) = oInvX.ShippingCode
                    aParams(0, 16) = "@OrderI_strVoucherBarcode" : aParams(1, 16) = oInvX.VoucherBarcode
                    aParams(0, 17) = "@OrderI_strPromoCode" : aParams(1, 17) = oInvX.PromotionCode
                    aParams(0, 18) = "@OrderI_strPromoRptCode" : aParams(1, 18) = oInvX.PromotionReportCode
                    'Discount Properties
                    aParams(0, 19) = "@OrderI_intDiscountInCents"
                    aParams(0, 20) = "@OrderI_intDiscountQty"
                    aParams(0, 21) = "@OrderI_strDiscRptCode"
                    aParams(0, 22) = "@OrderI_decDiscLtyPointsCost"
                    ' A standalone item is discounted only when ApplyDiscount is set and
                    ' DiscountQty is above zero, and only DiscountQty units are reported. For
                    ' example, price 500, discounted 350 and DiscountQty 1 of 3 send 150 and 1.
                    If (oInvX.ApplyDiscount And oInvX.DiscountQty > 0) Then
                        aParams(1, 19) = oInvX.OrderI_intPriceInCents - oInvX.DiscountPrice
                        aParams(1, 20) = oInvX.DiscountQty

                        If oInvX.DiscountCodeToApply = "" = False Then
                            aParams(1, 21) = oInvX.DiscountCodeToApply
                        End If
                        aParams(1, 22) = oInvX.DiscountPointsCost
                    End If

                    aParams(0, 23) = "@OrderI_intLoyaltyRecognitionId" : aParams(1, 23) = oInvX.LoyaltyRecognitionId
                    aParams(0, 24) = "@OrderI_strIsLoyaltyMembershipActivation" : aParams(1, 24) = IIf(oInvX.IsLoyaltyMembershipActivation, "Y", "N")
                    ' A sequence of 0 is sent as Nothing rather than "0".
                    aParams(0, 25) = "@OrderI_intLoyaltyRecognitionSequence" : aParams(1, 25) = IIf(oInvX.LoyaltyRecognitionSequence = 0, Nothing, oInvX.LoyaltyRecognitionSequence)
                    aParams(0, 26) = "@OrderI_strPurchaseType" : aParams(1, 26) = oInvX.PurchaseType
                    'Head Item Code
                    aParams(0, 27) = "@Item_strMasterItemCode" : aParams(1, 27) = oInvX.HeadOfficeItemCode

                    aParams(0, 28) = "@OrderI_strGetBarcodeFromVGC" : aParams(1, 28) = IIf(oInvX.GetBarcodeFromVGC, "Y", "N")

                    'Head Office Item key
                    aParams(0, 29) = "@OrderI_strItemHOPK" : aParams(1, 29) = oInvX.ItemHOPK

                    aParams(0, 30) = "@OrderI_intItemSequence" : aParams(1, 30) = Seq
                    aParams(0, 31) = "@OrderI_strParentItemId" : aParams(1, 31) = oInvX.ParentItemId

                    ' The parent master item code is always sent empty.
                    aParams(0, 32) = "@OrderI_strParentMasterItemCode" : aParams(1, 32) = ""

                    iRtn = moData.ExecuteReturnCmd("spSaveOrderInvDetail", aParams, oSQLTrnsX, Outcome)
                    ' iRtn is reused by the package child calls below, so the new inventory ID is
                    ' copied here first. The success check and write-back further down must use
                    ' intInventoryId, not iRtn.
                    Dim intInventoryId As Integer = iRtn
                    'Delete existing Package Child Items of this Inventory record
                    aParams = New String(1, 0) {} : aParams(0, 0) = "@OrderI_intInventoryId" : aParams(1, 0) = intInventoryId
                    ' The stored child rows of this inventory record are always removed and
                    ' rebuilt from PackageChildItems. Each save therefore replaces the child set
                    ' instead of adding to it. This call runs before intInventoryId is checked.
                    moData.ExecuteReturnCmd("spDeleteOrderInvPackageChildren", aParams, oSQLTrnsX, Outcome)

                    ' Children are written only when the parent row was saved with an ID of 1 or
                    ' more and PackageChildItems is not Nothing. An empty list leaves the record
                    ' with no child rows.
                    If intInventoryId >= 1 AndAlso oInvX.PackageChildItems IsNot Nothing Then
                        For Each item As ConcessionPackageChildItem In oInvX.PackageChildItems
                            ReDim aParams(1, 5)
                            aParams(0, 0) = "@OrderI_intInventoryId" : aParams(1, 0) = intInventoryId
                            aParams(0, 1) = "@Item_strItemId" : aParams(1, 1) = item.ItemId
                            aParams(0, 2) = "@OrderIPC_intPriceInCents" : aParams(1, 2) = item.PriceInCents
                            aParams(0, 3) = "@OrderIPC_intQty" : aParams(1, 3) = item.Quantity
                            aParams(0, 4) = "@OrderIPC_strParentAlternateItemId" : aParams(1, 4) = item.ParentAlternateItemId
                            aParams(0, 5) = "@Order_strUserId" : aParams(1, 5) = UserId
                            iRtn = moData.ExecuteReturnCmd("spAddOrderInvPackageChild", aParams, oSQLTrnsX, Outcome)
                            ' A child that returns an ID below 1 rolls back the whole transaction
                            ' before returning False.
                            If iRtn < 1 Then
                                Outcome = "Error Persisting Order Inventory - Package Children"
                                oSQLTrnsX.Rollback()
                                oSQLTrnsX.Dispose()
                                ErrorMgr(0, Outcome, "Order.PersistOrder", msConfigUtilAppName)
                                Return False
                            End If
                        Next
                    End If

                    ' A failed parent save rolls back everything written so far in this call.
                    If intInventoryId < 1 Then
                        Outcome = "Error Persisting Order Inventory"
                        oSQLTrnsX.Rollback()
                        oSQLTrnsX.Dispose()
                        ErrorMgr(0, Outcome, "Order.PersistOrder", msConfigUtilAppName)
                        Return False
                    Else
                        'Action
                        oInvX.OrderI_intInventoryIdI = intInventoryId

                        Seq += 1
                        'Hold a List of  DB records that needs to be preserved
                        'Build a Buffer of QUOTED Comma delimeted sInventoryList
                        sInventoryList &= CStr(intInventoryId) & ", "
                    End If

                Next

                'Do the processing for each part of a Delivery, for this loop
                For Each oDelX In Deliveries

                    ReDim aParams(1, 28) 'Note this works since it is not yet USED

                    aParams(0, 0) = "@UserId" : aParams(1, 0) = UserId
                    aParams(0, 1) = "@OrderD_intDeliveryId" : aParams(1, 1) = oDelX.DeliveryID
                    aParams(0, 2) = "@OrderD_strDeliveryCode" : aParams(1, 2) = oDelX.DeliveryOrderCode
                    aParams(0, 3) = "@OrderD_strDeliveryMethod" : aParams(1, 3) = oDelX.DeliveryMethodCode
                    aParams(0, 4) = "@OrderD_strDeliveryComments" : aParams(1, 4) = oDelX.DeliveryComments
                    aParams(0, 5) = "@OrderD_strGiftMessage" : aParams(1, 5) = oDelX.GiftMessage
                    aParams(0, 6) = "@OrderD_strIsGiftWrapped" : aParams(1, 6) = IIf(oDelX.IsGiftWrapped, "Y", "N")

                    aParams(0, 7) = "@OrderD_strBillingName" : aParams(1, 7) = oDelX.BillingName
                    aParams(0, 8) = "@OrderD_strBillingCompanyName" : aParams(1, 8) = oDelX.BillingCompanyName
                    aParams(0, 9) = "@OrderD_strBillingAddress1" : aParams(1, 9) = oDelX.BillingAddress1
                    aParams(0, 10) = "@OrderD_strBillingAddress2" : aParams(1, 10) = oDelX.BillingAddress2
                    aParams(0, 11) = "@OrderD_strBillingAddress3" : aParams(1, 11) = oDelX.BillingAddress3
                    aParams(0, 12) = "@OrderD_strBillingAddress4" : aParams(1, 12) = oDelX.BillingAddress4
                    aParams(0, 13) = "@OrderD_strBillingTown" : aParams(1, 13) = oDelX.BillingTown
                    aParams(0, 14) = "@OrderD_strBillingCountry" : aParams(1, 14) = oDelX.BillingCountry
                    aParams(0, 15) = "@OrderD_strBillingPostcode" : aParams(1, 15) = oDelX.BillingPostcode
                    aParams(0, 16) = "@OrderD_strBillingPhoneNumber" : aParams(1, 16) = oDelX.BillingPhoneNo
                    aParams(0, 17) = "@OrderD_strBillingEmail" : aParams(1, 17) = oDelX.BillingEmail
                    aParams(0, 18) = "@OrderD_strDeliveryName" : aParams(1, 18) = oDelX.DeliveryName
                    aParams(0, 19) = "@OrderD_strDeliveryCompanyName" : aParams(1, 19) = oDelX.DeliveryCompanyName
                    aParams(0, 20) = "@OrderD_strDeliveryAddress1" : aParams(1, 20) = oDelX.DeliveryAddress1
                    aParams(0, 21) = "@OrderD_strDeliveryAddress2" : aParams(1, 21) = oDelX.DeliveryAddress2
                    aParams(0, 22) = "@OrderD_strDeliveryAddress3" : aParams(1, 22) = oDelX.DeliveryAddress3
                    aParams(0, 23) = "@OrderD_strDeliveryAddress4" : aParams(1, 23) = oDelX.DeliveryAddress4
                    aParams(0, 24) = "@OrderD_strDeliveryTown" : aParams(1, 24) = oDelX.DeliveryTown
                    aParams(0, 25) = "@OrderD_strDeliveryCountry" : aParams(1, 25) = oDelX.DeliveryCountry
                    aParams(0, 26) = "@OrderD_strDeliveryPostcode" : aParams(1, 26) = oDelX.DeliveryPostcode
                    aParams(0, 27) = "@OrderD_strDeliveryPhoneNumber" : aParams(1, 27) = oDelX.DeliveryPhoneNo
                    aParams(0, 28) = "@OrderD_strDeliveryEmail" : aParams(1, 28) = oDelX.DeliveryEmail

                    ' The returned delivery ID is written back to the object and kept in
                    ' sDeliveryList, so the cleanup keeps this row.
                    iRtn = moData.ExecuteReturnCmd("spSaveOrderDeliveryDetail", aParams, oSQLTrnsX, Outcome)

                    If iRtn < 1 Then
                        Outcome = "Error Persisting Order Deliveries"
                        oSQLTrnsX.Rollback()
                        oSQLTrnsX.Dispose()
                        ErrorMgr(0, Outcome, "Order.PersistOrder", msConfigUtilAppName)
                        Return False
                    Else
                        'Action
                        oDelX.DeliveryID_I = iRtn
                        'Hold a List of  DB records that need to be preserved
                        'Build a Buffer of QUOTED Comma delimeted sDeliveryList
                        sDeliveryList &= CStr(iRtn) & ", "
                    End If

                Next


                'Commit the Transaction
                Try
                    ' The cleanup deletes below come after this commit and are not part of it. If
                    ' one fails, the method returns False with the order rows already committed.
                    oSQLTrnsX.Commit()
                Catch ex As SqlException
                    ' Only SqlException is caught here; any other exception from Commit reaches
                    ' the outer Catch.
                    Try
                        oSQLTrnsX.Rollback()
                    Catch
                    End Try
                    Outcome = "Error Committing DB Commands: " & ex.Message.ToString
                    Utility.ErrorMgr(0, Outcome, "Order.PersistOrder", msConfigUtilAppName)
                    Return False
                End Try

                'Now run a post commit sweep to remove any deleted tickets
                If sTicketList.Length > 0 Then

                    'Trim only if > 1 chars present
                    sTicketList = Left(sTicketList, Len(sTicketList) - 2)

                    ' The two trailing characters have been cut, so "101, 102, " becomes "101,
                    ' 102". Every ticket row for msUserID whose ID is not in the list is deleted.
                    ' The list must therefore hold every row to keep, including the IDs of "D"
                    ' tickets.
                    sSQL = "DELETE FROM T FROM tblOrderTicket T   " & _
                        "WHERE T.OrderT_intTicketId NOT IN(" & sTicketList & ") AND " & _
                        "T.Order_strUserId = " & DataServices.SQLStr(msUserID)
                Else
                    ' With no ticket IDs collected, every ticket row for msUserID is deleted.
                    sSQL = "DELETE FROM tblOrderTicket  WHERE Order_strUserId = " & DataServices.SQLStr(msUserID)
                End If

                ' A negative result means failure. Deleting zero rows is a normal outcome.
                iRtn = .ExecuteSQL(sSQL, Outcome)

                If iRtn < 0 Then
                    Outcome = "Error Cleaning Removed Tickets"
                    Utility.ErrorMgr(0, Outcome, "Order.PersistOrder", msConfigUtilAppName)
                    Return False
                End If

                'Delete Product Inventory where tblOrderInventory.OrderI_intInventoryId not in the list of InventoryIDs (aka sInventoryList) & Order_strUserId = msUserID
                If sInventoryList.Length > 0 Then

                    'Trim only if > 1 chars present
                    sInventoryList = Left(sInventoryList, Len(sInventoryList) - 2)

                    ' Standalone cleanup only touches rows with an empty
                    ' OrderI_strParentTTypeCode, and package cleanup only rows with a non-empty
                    ' one. Each list therefore keeps and deletes only its own kind of row.
                    sSQL = "DELETE FROM I FROM tblOrderInventory I  " & _
                        "WHERE I.OrderI_intInventoryId NOT IN(" & sInventoryList & ") AND " & _
                        "I.Order_strUserId = " & DataServices.SQLStr(msUserID) &
                        " AND OrderI_strParentTTypeCode = ''"
                Else
                    ' With no standalone items saved, all standalone inventory rows for msUserID
                    ' are removed. Package rows are left to the next step.
                    sSQL = "DELETE FROM tblOrderInventory   WHERE Order_strUserId = " & DataServices.SQLStr(msUserID) & 
                           " AND OrderI_strParentTTypeCode = ''"

                End If

                iRtn = .ExecuteSQL(sSQL, Outcome)

                If iRtn < 0 Then
                    Outcome = "Error Cleaning Removed Inventory"
                    Utility.ErrorMgr(0, Outcome, "Order.PersistOrder", msConfigUtilAppName)
                    Return False
                End If

                'Delete Package Inventory where tblOrderInventory.OrderI_intInventoryId not in the list of InventoryIDs (aka sPackageInventoryList) & Order_strUserId = msUserID
                If sPackageInventoryList.Length > 0 Then

                    'Trim only if > 1 chars present
                    sPackageInventoryList = Left(sPackageInventoryList, Len(sPackageInventoryList) - 2)

                    sSQL = "DELETE FROM I FROM tblOrderInventory I  " & _
                        "WHERE I.OrderI_intInventoryId NOT IN(" & sPackageInventoryList & ") AND " & _
                        "I.Order_strUserId = " & DataServices.SQLStr(msUserID) &
                        " AND OrderI_strParentTTypeCode <> ''"
                Else
                    ' With no package concessions saved, every package inventory row for msUserID
                    ' is removed.
                    sSQL = "DELETE FROM tblOrderInventory   WHERE Order_strUserId = " & DataServices.SQLStr(msUserID) & 
                            " AND OrderI_strParentTTypeCode <> ''"
                End If

                iRtn = .ExecuteSQL(sSQL, Outcome)

                If iRtn < 0 Then
                    Outcome = "Error Cleaning Removed Inventory - Packages"
                    Utility.ErrorMgr(0, Outcome, "Order.PersistOrder", msConfigUtilAppName)
                    Return False
                End If

                If sDeliveryList.Length > 0 Then

                    'Trim only if > 1 chars present
                    sDeliveryList = Left(sDeliveryList, Len(sDeliveryList) - 2)

                    sSQL = "DELETE FROM D FROM tblOrderDelivery D   " & _
                        "WHERE D.OrderD_intDeliveryId NOT IN(" & sDeliveryList & ") AND " & _
                        "D.Order_strUserId = " & DataServices.SQLStr(msUserID)
                Else
                    ' With no deliveries saved, every delivery row for msUserID is removed.
                    sSQL = "DELETE FROM tblOrderDelivery  WHERE Order_strUserId = " & DataServices.SQLStr(msUserID)
                End If

                iRtn = .ExecuteSQL(sSQL, Outcome)

                If iRtn < 0 Then
                    Outcome = "Error Cleaning Removed Deliveries"
                    Utility.ErrorMgr(0, Outcome, "Order.PersistOrder", msConfigUtilAppName)
                    Return False
                End If

            End With 'moData

            Return True


        Catch ex As Exception

            ' oSQLTrnsX is Nothing if the exception came before the transaction was obtained, and
            ' this guard skips Rollback in that case.
            If Not oSQLTrnsX Is Nothing Then
                oSQLTrnsX.Rollback()
            End If
            Outcome = ex.Message.ToString
            Utility.ErrorMgr(0, Outcome, "Order.PersistOrder", msConfigUtilAppName)
            Return False

        Finally
            ' Finally runs on every Return in the Try. The transaction and moData are therefore
            ' disposed on success and on failure, including paths that already disposed the
            ' transaction.
            If Not oSQLTrnsX Is Nothing Then
                oSQLTrnsX.Dispose()
            End If
            moData.Dispose()
            'IMPORTANT in the case of a web server we should not close the connection here
        End Try

    End Function

#End Region 'Persistance Re-Designed 30th October 2003




End Class
