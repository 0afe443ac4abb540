#Region " Imports "

Imports System.Text
Imports System.Math
Imports Calrevel.SalesServer.Client.Seating

#End Region

Partial Public Class Order
    Implements IDisposable

#Region " Data "
    ' For each Cinema there is a unique Order object
    ' Each WebClient class can have one cinema order
    ' Each Order object can have one data connection
    ' Each Order object can only talk to one Cinema at a time
    ' However the DB thats being shared by all Cinemas

    ' Order properties
    ' Increment OfflineTransNo to avoid key violation

#End Region


#Region "Loyalty Points Discount"
    ''' <summary>
    ''' This checks the tickets and concessions to see if any have available ply loyalty points discounts. Those that are, return validated Tickets and Concessions. This uses transient methods to achieve results.
    ''' </summary>
    ''' <returns>True or False</returns>
    Public Function ItemsAvailableForLtyPointsDiscountPayment(ByRef TicketsAvailableForDiscount As ArrayList,
                                                              ByRef ConcessionsAvailableForDiscount As ArrayList) As Boolean
        Dim l_Data As String(,)
        Dim LtyDiscounts As List(Of Loyalty.Interpreter.Discount)
        Dim LtyDisc As Loyalty.Interpreter.Discount
        Dim LoyaltyPointsDiscountRptCodes As New ArrayList
        Dim TicketDiscountData As DataSet
        Dim Session As Session
        Dim Ticket As Ticket
        Dim Concession As Concession
        Dim row As DataRow
        Dim Outcome As String
        Try
            ' The ByRef lists are always replaced, so with no member the caller gets empty lists
            ' and True.
            TicketsAvailableForDiscount = New ArrayList
            ConcessionsAvailableForDiscount = New ArrayList

            ' Without member data nothing is checked and True is returned with empty lists.
            If LoyaltyMemberData IsNot Nothing Then
                If Not EstablishDataConnection() Then
                    Call ErrorMgr(-2, "Failed to connect to DB.", "Order.ItemsAvailableForLtyPointsDiscountPayment", Me.msConfigUtilAppName)
                    Return False
                End If

                'get a list of discounts available from the member
                LtyDiscounts = (From disc In LoyaltyMemberData.GetDiscountListForSaleTime(Now).ToArray() Select DirectCast(disc, Loyalty.Interpreter.Discount)).ToList
                If LtyDiscounts Is Nothing Then LtyDiscounts = New List(Of Loyalty.Interpreter.Discount)
                'get a list of loyalty points discount rpt codes
                For Each LtyDisc In LtyDiscounts
                    ' Compared in lower case, so the price type matches in any letter case.
                    If LtyDisc.GetPriceType.ToLower = "discount convert points" Then
                        LoyaltyPointsDiscountRptCodes.Add(LtyDisc.CalrevelID)
                    End If
                Next

                'if ticket or concession is eligible for the points discount, make a discount object and send to sales server to validate
                For Each LtyRptCode As String In LoyaltyPointsDiscountRptCodes
                    ' Tickets are matched per session, since the ticket discounts are looked up by
                    ' cinema and session.
                    For Each Session In Sessions
                        'tickets first
                        ReDim l_Data(1, 3)
                        l_Data(0, 0) = "@Cinema_strID" : l_Data(1, 0) = Session.CinemaId
                        l_Data(0, 1) = "@Session_strID" : l_Data(1, 1) = Session.SessionId.ToString
                        l_Data(0, 2) = "@DiscTicket_strRptCode" : l_Data(1, 2) = LtyRptCode
                        l_Data(0, 3) = "@DiscTicket_strLoyaltyOnly" : l_Data(1, 3) = "Y"
                        TicketDiscountData = moData.GetDataSet("spGetTicketDiscounts", l_Data, Outcome)
                        ' Always finds a match because every code in LoyaltyPointsDiscountRptCodes
                        ' was taken from LtyDiscounts; with duplicate CalrevelIDs the first
                        ' discount wins.
                        LtyDisc = (From disc In LtyDiscounts Where disc.CalrevelID = LtyRptCode).First
                        If Outcome = "OK" And DataServices.HasRows(TicketDiscountData) Then
                            For Each Ticket In Session.Tickets
                                ' A ticket is only priced once: the first rpt code that matches it
                                ' wins, and later codes skip it.
                                If Not TicketsAvailableForDiscount.Contains(Ticket) Then
                                    For Each row In TicketDiscountData.Tables(0).Rows
                                        If Ticket.TicketType = row("TType_strCode") Then
                                            'only bother checking this and even calling the setDisc...if the discount is of type TICKET MGR
                                            'IMPORTANT--set the types of discounts on this ticket
                                            If SetLoyaltyPointsDiscountOnTicket(Ticket, LtyDisc, row("DiscTicket_strRptCode"), row("DiscPrice_strPriceOffVariable") = "Y", Nz(row("DiscPrice_curPriceOff"), 0), row("DiscPrice_strPercVariable") = "Y", Nz(row("DiscPrice_curPercDiscount"), 0), Nz(row("DiscPrice_curFixedPrice"), 0)) = False Then
                                                Call ErrorMgr(-3, "Discount price is an invalid amount.", "Order.ItemsAvailableForLtyPointsDiscountPayment", Me.msConfigUtilAppName)
                                                Return False
                                            Else
                                                TicketsAvailableForDiscount.Add(Ticket)
                                            End If
                                            ' Only the first matching row is applied to a ticket.
                                            Exit For
                                        End If
                                    Next
                                End If
                            Next Ticket
                        End If
                    Next Session

                    'now do concessions
                    ReDim l_Data(1, 2)
                    l_Data(0, 0) = "@Cinema_strID" : l_Data(1, 0) = CinemaID
                    l_Data(0, 1) = "@DiscountT_strCode" : l_Data(1, 1) = LtyRptCode
                    l_Data(0, 2) = "@DiscountT_strLoyaltyOnly" : l_Data(1, 2) = "Y"
                    TicketDiscountData = moData.GetDataSet("spGetConcessionDiscounts", l_Data, Outcome)
                    If Outcome = "OK" And DataServices.HasRows(TicketDiscountData) Then
                        ' Concessions are order-wide, so they are looked up once per rpt code
                        ' rather than per session.
                        For Each Concession In Concessions
                            If Not ConcessionsAvailableForDiscount.Contains(Concession) Then
                                For Each row In TicketDiscountData.Tables(0).Rows
                                    If Concession.Item_strItemId = row("Item_strID") Then
                                        If SetLoyaltyPointsDiscountOnConcession(Concession, LtyDisc, row("DiscountR_strRptCode"), row("DiscountR_strPriceOffVariable") = "Y", Nz(row("DiscountR_curPriceOff"), 0), row("DiscountR_strPercVariable") = "Y", Nz(row("DiscountR_curDiscPercent"), 0), Nz(row("DiscountR_curFixedPrice"), 0)) = False Then
                                            Call ErrorMgr(-3, "Discount price is an invalid amount.", "Order.ItemsAvailableForLtyPointsDiscountPayment", Me.msConfigUtilAppName)
                                            Return False
                                        End If
                                        ConcessionsAvailableForDiscount.Add(Concession)
                                        ' Only the first matching row is applied to a concession.
                                        Exit For
                                    End If
                                Next
                            End If
                        Next Concession
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            Call ErrorMgr(-3, ex.Message.ToString, "Order.ItemsAvailableForLtyPointsDiscountPayment", Me.msConfigUtilAppName)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets the code, price in cents, points cost and loyalty IDs on the ticket and on any package
    ''' contents. Returns False if any resulting price is negative.
    ''' </summary>
    Private Function SetLoyaltyPointsDiscountOnTicket(ByRef LtyDiscountTicket As Ticket,
                                                      ByVal Discount As Loyalty.Interpreter.Discount,
                                                      ByVal DiscountRptCode As String,
                                                      ByVal IsPriceOffVariable As Boolean,
                                                      ByVal PriceOff As Decimal,
                                                      ByVal IsPercentVariable As Boolean,
                                                      ByVal PercentDiscount As Decimal,
                                                      ByVal FixedPrice As Decimal) As Boolean
        Dim LtyCost As Decimal
        'IMPORTANT-- size has to be approved before it will be put on this ticket, so it will not be checked here
        LtyDiscountTicket.DiscountCodeToApplyI = DiscountRptCode
        LtyDiscountTicket.DiscountPriceI = LtyDiscountTicket.TicketPriceinCents
        ' Variable discounts leave the price at full, so PriceforCostCalc below is 0 and the
        ' points cost is calculated for a zero saving.
        If IsPriceOffVariable Or IsPercentVariable Then
            'I Think we dont care about this since it is already set to the full ticket price
        ElseIf PriceOff > 0 Then
            ' Prices are in cents while PriceOff and FixedPrice are currency units, hence * 100.
            ' Example: 1200 cents with PriceOff 2.50 gives 1200 - 250 = 950.
            LtyDiscountTicket.DiscountPriceI = LtyDiscountTicket.DiscountPrice - PriceOff * 100
        ElseIf PercentDiscount > 0 Then
            ' Example: 1200 cents at 20 percent gives 1200 - 240 = 960.
            LtyDiscountTicket.DiscountPriceI = LtyDiscountTicket.DiscountPrice - (LtyDiscountTicket.DiscountPrice * (PercentDiscount / 100))
        Else
            ' Reached when PriceOff and PercentDiscount are both 0 or less; a null fixed price
            ' comes through Nz as 0, so the item is priced at 0.
            LtyDiscountTicket.DiscountPriceI = FixedPrice * 100
        End If

        Dim PriceforCostCalc As Decimal
        ' The points cost is based on the amount saved, in currency units. Example: 1200 - 950 =
        ' 250 cents gives 2.50.
        PriceforCostCalc = (LtyDiscountTicket.TicketPriceinCents - LtyDiscountTicket.DiscountPrice) / 100 'passing in ticket full price - the discount
        LtyCost = Discount.CalcPointsCost(PriceforCostCalc)
        LtyDiscountTicket.DiscountPointsCostI = LtyCost
        LtyDiscountTicket.LoyaltyRecognitionId = Discount.RecognitionID
        LtyDiscountTicket.LoyaltyBalanceTypeId = Discount.BalanceTypeID

        ' Each package member gets the same discount parameters applied to its own price; the
        ' first failing member stops the loop and returns False, with this ticket's values already
        ' set.
        If LtyDiscountTicket.IsTicketPackage Then
            For Each Ticket As Ticket In LtyDiscountTicket.PackageTickets
                If Not SetLoyaltyPointsDiscountOnTicket(Ticket, Discount, DiscountRptCode, IsPriceOffVariable, PriceOff, IsPercentVariable, PercentDiscount, FixedPrice) Then
                    Return False
                End If
            Next
            For Each Concession As Concession In LtyDiscountTicket.PackageConcessions
                If Not SetLoyaltyPointsDiscountOnConcession(Concession, Discount, DiscountRptCode, IsPriceOffVariable, PriceOff, IsPercentVariable, PercentDiscount, FixedPrice) Then
                    Return False
                End If
            Next
        End If

        ' A price off larger than the price leaves a negative amount; False makes the caller stop
        ' and report an invalid amount.
        If LtyDiscountTicket.DiscountPrice >= 0 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Same pricing as for tickets, priced from OrderI_intPriceInCents, and without packages.
    ''' </summary>
    Private Function SetLoyaltyPointsDiscountOnConcession(ByRef LtyDiscountConc As Concession,
                                                          ByVal Discount As Loyalty.Interpreter.Discount,
                                                          ByVal DiscountRptCode As String,
                                                          ByVal IsPriceOffVariable As Boolean,
                                                          ByVal PriceOff As Decimal,
                                                          ByVal IsPercentVariable As Boolean,
                                                          ByVal PercentDiscount As Decimal,
                                                          ByVal FixedPrice As Decimal) As Boolean
        Dim LtyCost As Decimal
        LtyDiscountConc.DiscountCodeToApplyI = DiscountRptCode
        LtyDiscountConc.DiscountPriceI = LtyDiscountConc.OrderI_intPriceInCents
        If IsPriceOffVariable Or IsPercentVariable Then
            'I Think we dont care about this since it is already set to the full ticket price
        ElseIf PriceOff > 0 Then
            LtyDiscountConc.DiscountPriceI = LtyDiscountConc.DiscountPrice - PriceOff * 100
        ElseIf PercentDiscount > 0 Then
            LtyDiscountConc.DiscountPriceI = LtyDiscountConc.DiscountPrice - (LtyDiscountConc.DiscountPrice * (PercentDiscount / 100))
        Else
            LtyDiscountConc.DiscountPriceI = FixedPrice * 100
        End If

        Dim PriceforCostCalc As Decimal
        ' Example: 400 cents at a fixed price of 1.50 gives 400 - 150 = 250 cents, passed as 2.50.
        PriceforCostCalc = (LtyDiscountConc.OrderI_intPriceInCents - LtyDiscountConc.DiscountPrice) / 100 'passing in full price - the discount
        LtyCost = Discount.CalcPointsCost(PriceforCostCalc)
        LtyDiscountConc.DiscountPointsCostI = LtyCost
        LtyDiscountConc.LoyaltyRecognitionId = Discount.RecognitionID
        LtyDiscountConc.LoyaltyBalanceTypeId = Discount.BalanceTypeID

        If LtyDiscountConc.DiscountPrice >= 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Compares the points chosen per balance type with the member's stored balance copy, not a
    ''' fresh one. Returns False when there is no member.
    ''' </summary>
    Public Function CheckLtyPointsDiscountPaymentIsValid() As Boolean
        'Check that we arent using more loyalty points to pay for discounts then are available (based on user input, not current DB balance
        If LoyaltyMemberData IsNot Nothing Then
            Dim MemberPointsUsageHash As New Hashtable
            'First Hash all tickets and concessions who have the discounts applied by type ID
            For Each Session As Session In Sessions
                For Each Ticket As Ticket In Session.Tickets
                    ' Only items with a discount both chosen and coded count against the balance.
                    If Ticket.ApplyDiscount And Ticket.DiscountCodeToApply <> "" Then
                        If MemberPointsUsageHash.ContainsKey(Ticket.LoyaltyBalanceTypeId) Then
                            ' Hashtable values come back as Object, so the running total is
                            ' converted back to Decimal before adding.
                            MemberPointsUsageHash(Ticket.LoyaltyBalanceTypeId) = Ticket.DiscountPointsCost + CDec(MemberPointsUsageHash(Ticket.LoyaltyBalanceTypeId))
                        Else
                            MemberPointsUsageHash.Add(Ticket.LoyaltyBalanceTypeId, Ticket.DiscountPointsCost)
                        End If
                    End If
                Next
            Next

            Dim Concession As Concession
            For Each Concession In Concessions
                If Concession.ApplyDiscount And Concession.DiscountCodeToApply <> "" Then
                    If MemberPointsUsageHash.ContainsKey(Concession.LoyaltyBalanceTypeId) Then
                        ' Concession points are charged per unit. Example: 50 points with
                        ' DiscountQty 3 adds 150.
                        MemberPointsUsageHash(Concession.LoyaltyBalanceTypeId) = (Concession.DiscountPointsCost * Concession.DiscountQty) + CDec(MemberPointsUsageHash(Concession.LoyaltyBalanceTypeId))
                    Else
                        MemberPointsUsageHash.Add(Concession.LoyaltyBalanceTypeId, (Concession.DiscountPointsCost * Concession.DiscountQty))
                    End If
                End If
            Next

            'At this point we should have all balance IDs in the hash with the number of points needed to pay for them, cycle through our member balance list
            'and check if we are using more points then are allowed
            For Each LoyaltyBalance As Loyalty.Interpreter.BalanceType In LoyaltyMemberData.BalanceList
                If MemberPointsUsageHash.ContainsKey(LoyaltyBalance.BalanceTypeID) Then
                    'if the points we are wanting to use is more then the user has available in our current copy of the balance then bounce them
                    If MemberPointsUsageHash(LoyaltyBalance.BalanceTypeID) > LoyaltyBalance.PointsRemaining Then
                        Return False
                    End If
                End If
            Next
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region " Member Info "
    ' set member info , This is the only Order member that uses sales server directly
    ' rather then through VSS
    Private Function SetMemberInfo(ByVal MemberMustExist As Boolean) As Integer
        ' Passing Nothing makes the member info call build and initialise its own proxy.
        Return SetMemberInfo(Nothing, MemberMustExist)
    End Function
    ''' <summary>
    ''' Returns NO_ERROR, -19, -20 or -21; every exception becomes -20.
    ''' </summary>
    Private Function SetMemberInfo(ByVal salesServer As ISalesSrvrProxy, ByVal memberMustExist As Boolean, ByVal cardNumber As String, ByVal memberId As String, ByVal memberFullName As String, ByVal memberIsSignedIn As Boolean) As Integer
        Dim lnStat As Integer
        Dim lsOut As String = ""
        Dim lsErr As String = ""
        Dim lsMemberInfo As String
        Dim loVSSParams As VSSParameters = Nothing
        ' -20 for generic error till SalesServer error values are finalized 
        Try
            ' don't waste time w/ VSS command if not loyalty member and we don't have one yet
            If memberIsSignedIn = True And moLoyaltyMemberData Is Nothing And memberMustExist = False Then
                Return NO_ERROR
            End If
            ' Without a temporary or offline transaction number there is no transaction to attach
            ' member info to.
            If msTransIdTemp = "" And mnOfflineTransNo <= 0 Then Return NO_ERROR
            InitVSSParams(loVSSParams)
            ' Use supplied Sales Server Proxy if avail and initialised, otherwise create new one or follow directions
            ' for moving to offline session to avoid opening sockets that cinema cannot support for connections from this server
            If salesServer Is Nothing Then
                salesServer = SalesSrvrProxy.CreateProxy(msConfigUtilAppName, msConnectionString, msUserID, _enableSalesServerDecompression)
                If salesServer.Init(msCinemaID, msClientID, Me.IsOfflineTransaction, Me.IsOfflineUpload, False, msClientClass) = False Then
                    ' When the cinema cannot be reached but the proxy says to process offline, an
                    ' offline transaction number is set and processing continues.
                    If salesServer.ProcessOffline Then
                        If SetOfflineTransNo() = False Then
                            lsErr = "Could Not Connect To Cinema"
                            Return -20
                        End If
                    Else
                        lsErr = "Could Not Connect To Cinema"
                        Return -20
                    End If
                End If
            End If

            ' call will be made later
            If memberIsSignedIn AndAlso moLoyaltyMemberData Is Nothing AndAlso memberMustExist Then
                Return -19
            End If
            If memberIsSignedIn AndAlso moLoyaltyMemberData Is Nothing AndAlso memberMustExist = False Then
                ' Sending an empty member string signs the transaction on as guest.
                loVSSParams.Param1 = ""  'Clear the member info in the Sales Server because we want to sign on as guest now
            Else
                ' call will be made later, no need to record this VSS info
                If Not memberIsSignedIn AndAlso moLoyaltyMemberData IsNot Nothing AndAlso LoyaltyCheckPointsBalance("") Then
                    Return -21
                End If

                ' Fields are separated by "|" and values are inserted as they are, so the member
                ' fields must not contain "|".
                lsMemberInfo = "|MEMBERNO|" & memberId & _
                             "|MEMBERCARDNO|" & cardNumber & _
                             "|MEMBERNAME|" & memberFullName & "|"
                loVSSParams.Param1 = lsMemberInfo
            End If
            ' handle remote offiline orders
            ' note this must come before this transaction eg add member info command
            If Not IsOfflineTransaction Then
                loVSSParams.Param2 = "Y"
                lnStat = salesServer.ExecVSSCmd(msTransIdTemp, "SetMemberInfo", loVSSParams, lsOut, lsErr)
                If lnStat <> NO_ERROR Then
                    Return -20
                End If
            End If
            Return NO_ERROR
        Catch ex As Exception
            Return -20
        End Try
    End Function
    ''' <summary>
    ''' With no member data nothing is sent and NO_ERROR is returned; otherwise the stored member
    ''' details are sent as signed in.
    ''' </summary>
    Private Function SetMemberInfo(ByVal salesServer As ISalesSrvrProxy, ByVal memberMustExist As Boolean) As Integer
        If moLoyaltyMemberData Is Nothing Then
            Return NO_ERROR
        Else
            Return SetMemberInfo(salesServer, memberMustExist, LoyaltyMemberData.CardNumber, LoyaltyMemberData.MemberID, LoyaltyMemberData.FullName, True)
        End If
    End Function
    Private Function SetMemberInfoOnPayment(ByVal SalesServer As ISalesSrvrProxy, ByVal MemberCard As String, ByVal MemberID As String, ByVal MemberName As String) As Integer
        Dim lnStat As Integer
        Dim lsOut As String
        Dim lsErr As String
        Dim loVSSParams As VSSParameters = Nothing
        ' -20 for generic error till SalesServer error values are finalized 
        Try
            ' Nothing is turned into "" so the empty check and the concatenation below work.
            If MemberID Is Nothing Then
                MemberID = ""
            End If
            If MemberCard Is Nothing Then
                MemberCard = ""
            End If
            If MemberName Is Nothing Then
                MemberName = ""
            End If
            ' A card number or a member ID is needed; a name alone sends nothing.
            If MemberCard = "" And MemberID = "" Then Return NO_ERROR
            If msTransIdTemp = "" Then Return NO_ERROR
            ' Offline transactions return NO_ERROR without informing the Sales Server.
            If IsOfflineTransaction Then Return NO_ERROR
            InitVSSParams(loVSSParams)
            ' Use supplied Sales Server Proxy if avail and initialised, otherwise create new one 
            If SalesServer Is Nothing Then
                SalesServer = SalesSrvrProxy.CreateProxy(msConfigUtilAppName, msConnectionString, msUserID, _enableSalesServerDecompression)
                If SalesServer.Init(msCinemaID, msClientID, Me.IsOfflineTransaction, Me.IsOfflineUpload, False, msClientClass) = False Then
                    lsErr = "Could Not Connect To Cinema"
                    Return -20
                End If
            End If

            loVSSParams.Param1 = "|MEMBERNO|" & MemberID & _
                                "|MEMBERCARDNO|" & MemberCard & _
                                "|MEMBERNAME|" & MemberName & "|"
            'Inform Sales Server of Participating In Loyalty Program
            loVSSParams.Param2 = "Y"

            lnStat = SalesServer.ExecVSSCmd(msTransIdTemp, "SetMemberInfo", loVSSParams, lsOut, lsErr)
            If lnStat <> NO_ERROR Then
                Return -20
            End If
            Return NO_ERROR
        Catch ex As Exception
            Return -20
        End Try
    End Function
    'Used to delete the LTY member # and name from the ORderEx table 
    Private Function DeleteOrderExData() As Boolean
        Dim lsOutcome As String = ""
        Try
            EstablishDataConnection()
            Dim Data(1, 0) As String
            Data(0, 0) = "@UserId" : Data(1, 0) = Me.UserId
            ' A result of 0 from ExecuteCmd counts as failure.
            If (moData.ExecuteCmd("spDeleteOrderExData", Data, lsOutcome) = 0) Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            lsOutcome = ex.Message.ToString
            ErrorMgr(0, lsOutcome, "Order.DeleteOrderExData", Me.msConfigUtilAppName)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Owns its own DataServices and always disposes it in Finally; Outcome carries the connection
    ''' or exception message.
    ''' </summary>
    Private Shared Function DeleteOrderExData(ByVal UserID As String, ByVal DBAppId As String, ByVal ConnectString As String, ByRef Outcome As String) As Boolean
        Dim data(,) As String
        Dim moData As DataServices = Nothing
        Dim lsOutcome As String = ""

        Try
            moData = New DataServices(DBAppId, ConnectString)
            If moData.EstablishConnection(Outcome) = False Then
                Outcome = "Error Refreshing Browser session - Could Not Connect to DB "
                Return False
            End If
            ReDim data(1, 0)
            data(0, 0) = "@UserId" : data(1, 0) = UserID

            If (moData.ExecuteCmd("spDeleteOrderExData", data, lsOutcome) = 0) Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Outcome = ex.Message.ToString
            ErrorMgr(0, Outcome, "Order.DeleteOrderExData", DBAppId)
            Return False
        Finally
            If moData IsNot Nothing Then moData.Dispose() : moData = Nothing
        End Try
    End Function
    Private Function EstablishDataConnection() As Boolean
        Dim lsOutcome As String = ""

        Try
            ' The connection is built once and reused, so the transaction ID it holds is the one
            ' current at the first call.
            If moData Is Nothing Then moData = New DataServices(Me.msConfigUtilAppName, Me.msConnectionString, Me.msUserID, msTransIdTemp)
            If (moData.EstablishConnection(lsOutcome) = False) Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            ' Clearing moData makes the next call build a new connection.
            moData.Dispose() : moData = Nothing
            Return False
        End Try
    End Function
    Public Shared Function LoyaltyMemberGetWelcome(ByVal ConfigUtilAppID As String, ByVal CurrentLoggedInOperator As String, ByRef HTMLWelcome As String) As Boolean
        Dim mobjCustomerData As DataServices = Nothing
        Dim GetOrderParams As Hashtable
        Dim lsOutcome As String = ""
        Dim msErr As String = ""
        Dim LoyaltyMember As Loyalty.Interpreter.LoyaltyMember
        Dim OrderWrkData As DataSet
        Dim lsWlcomText, lsMsgTemp As String
        Dim sbWelcomText As StringBuilder
        Dim ListOfMessages() As String
        Dim lsTemp As String = ""
        Dim lsTime As String = ""
        Dim lnErrId As Integer = 0
        Dim liWelcomeMessageCount As Integer = 0
        Try
            sbWelcomText = New StringBuilder
            lsMsgTemp = ""
            lsTemp = ""
            liWelcomeMessageCount = 0
            ' Call resources method to retrieve any welcome message 
            GetOrderParams = New Hashtable
            GetOrderParams.Add("@UserId", CurrentLoggedInOperator)
            mobjCustomerData = New DataServices(ConfigUtilAppID)
            OrderWrkData = mobjCustomerData.GetSQLDataSet("spGetOrderExData", GetOrderParams, lsOutcome)
            If OrderWrkData IsNot Nothing Then
                ' Only the first row's OrderEx_strMsg is read; with no dataset it stays "".
                lsTime = OrderWrkData.Tables(0).Rows(0).Item("OrderEx_strMsg")
            End If
            LoyaltyMember = LoyaltyMemberDataTranslation(lsTime, lnErrId)
            If LoyaltyMember IsNot Nothing Then
                'Get HTML from Loyalty Member Object for Login Upper
                lsWlcomText = Nz(LoyaltyMember.DisplayHTML, "")
                Try
                    If lsWlcomText <> "" Then
                        ' Keeps only the text between the first <body> and the next </body>;
                        ' without a <body> tag the index fails, the catch below skips the body
                        ' text, and the messages are still added.
                        ListOfMessages = Split(lsWlcomText, "<body>")
                        lsWlcomText = ListOfMessages(1)
                        ListOfMessages = Split(lsWlcomText, "</body>")
                        lsWlcomText = ListOfMessages(0)
                        sbWelcomText.Append(lsWlcomText)
                        lsTemp = sbWelcomText.ToString
                    End If
                Catch ex As Exception
                    'If unable to parse Welcome Message when Loyalty system is not configured
                End Try
                'Get welcome message from Loyalty Member Object for Login Lower
                For Each MemberMessages As Loyalty.Interpreter.Message In LoyaltyMember.MessageList
                    lsMsgTemp = Nz(MemberMessages.MessageText, "")
                    ' Separating div for welcome messages
                    lsMsgTemp = "<div class='speech-prompt-content-subtext'>" & lsMsgTemp & "</div>"
                    lsTemp = lsTemp & lsMsgTemp
                    liWelcomeMessageCount = liWelcomeMessageCount + 1
                Next
            Else
                ' No member means False, and HTMLWelcome is left unchanged.
                Return False
            End If
            HTMLWelcome = lsTemp
            Return True
        Catch ex As Exception
            msErr = ex.Message
            Return False
        Finally
            If Not mobjCustomerData Is Nothing Then
                mobjCustomerData.Dispose()
                mobjCustomerData = Nothing
            End If
        End Try
    End Function

    Public Function LoyaltyMbrGetUpdatedPoints(ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef Points As Double) As Integer
        Dim LoyaltyErrValue() As String
        Dim ValidateMbrOutcome As Integer = 0
        Dim ReturnValue As Integer
        Dim oErrId As Integer = 0
        Dim msSQL As String = ""

        Try
            ReDim LoyaltyErrValue(0)
            ' With no member data this throws, and the catch returns -22.
            LoyaltyErrValue(0) = moLoyaltyMemberData.MemberID
            ValidateMbrOutcome = ValidateLoyaltyMember(ValidateLoyaltyMemberMode.MemberID, LoyaltyErrValue, oErrId, LoyaltyViaSalesSrvr, LoyaltyLocalSettings, False, "", msSQL)
            If ValidateMbrOutcome = NO_ERROR And oErrId = NO_ERROR Then
                For Each loBalType As Loyalty.Interpreter.BalanceType In moLoyaltyMemberData.BalanceList
                    ' Only the first balance type's points are returned; with an empty
                    ' BalanceList, Points keeps its input value.
                    Points = Convert.ToDouble(loBalType.PointsRemaining)
                    Exit For
                Next
            Else
                ' -24 from validation is passed through; any other failure becomes -22.
                If ValidateMbrOutcome = -24 Then
                    ReturnValue = -24
                    Exit Try
                Else
                    ReturnValue = -22
                    Exit Try
                End If
            End If

            ' Runs only after a successful refresh; a failed delete returns -23 even though Points
            ' is already set.
            If DeleteOrderExData() = False Then
                ReturnValue = -23
                Exit Try
            End If

            ReturnValue = NO_ERROR
        Catch ex As Exception
            ReturnValue = -22
        End Try
        Return ReturnValue
    End Function

#End Region

End Class
