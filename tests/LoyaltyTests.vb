Imports Calrevel.Connect.WebClient
Imports Calrevel.Loyalty.Interpreter

''' <summary>
''' The loyalty member's login, upkeep, points and browser session, through the
''' order as the web site calls it, against the Sales Server stand-in's loyalty desk (the seed
''' member of stubs/SalesServer/Loyalty/LoyaltyDesk.vb).
''' </summary>
Public Class LoyaltyTests

    ''' <summary>
    ''' Card and member ID of the seeded member. Tests log in with the card and then compare the
    ''' loaded member's MemberID with MemberId.
    ''' </summary>
    Private Const MemberCard As String = "6001000000000001"
    Private Const MemberId As String = "900000001"
    ''' <summary>
    ''' Given as the via-Sales-Server flag to every loyalty call.
    ''' LocalLoyaltyClientReachesTheSameMember passes False instead and must still reach the same
    ''' member.
    ''' </summary>
    Private Const ViaSalesServer As Boolean = True

    ''' <summary>A member of its own, joined through the order as the web site's join page does.</summary>
    Private Function JoinNewMember(order As Order) As LoyaltyMember
        ' The "N" format gives 32 hex digits with no dashes. Ten of them make the user name,
        ' password and email new on every call, so repeated runs never clash with a member joined
        ' earlier.
        Dim tag = Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim builder As New MsgBuilder()
        builder.BuildCreateMember(New LoyaltyMember With {.FirstName = "New", .LastName = "Joiner", .UserName = "user" & tag,
                                                          .Password = "pw" & tag, .Email = tag & "@example.com", .ClubID = "1"})
        Dim loyaltyReturn As Integer, outcome As String = ""
        Dim member As LoyaltyMember = Nothing
        ' Two codes are checked separately: the method's return value and loyaltyReturn, the
        ' loyalty desk's own answer. Both must be 0, and member comes back filled so that callers
        ' can use its MemberID and CardNumber.
        Assert.Equal(0, order.CreateLoyaltyMember(order.UserId, builder, loyaltyReturn, ViaSalesServer, "", "", member, outcome))
        Assert.Equal(0, loyaltyReturn)
        Return member
    End Function

    <Fact>
    Public Sub MemberLogsInWithCardAndIsWelcomedFromTheSavedOrder()
        Dim loyaltyReturn As Integer, welcome As String = ""
        Using order = NewOrder()
            ' This overload ties the login to browser "BROWSER1". The welcome is then fetched by
            ' app and user ID through Order.LoyaltyMemberGetWelcome rather than from this
            ' instance's member data.
            Assert.Equal(0, order.ValidateLoyaltyMember(MemberCard, loyaltyReturn, ViaSalesServer, "", False, "BROWSER1", ""))
            Assert.Equal(0, loyaltyReturn)
            Assert.Equal(MemberId, order.LoyaltyMemberData.MemberID)
            Assert.True(Order.LoyaltyMemberGetWelcome(AppId, order.UserId, welcome))
            Assert.Contains("Double points every Tuesday", welcome)
        End Using
    End Sub

    <Fact>
    Public Sub LoginWithWrongPasswordIsRefusedAndLeavesNoMember()
        Dim loyaltyReturn As Integer
        Using order = NewOrder()
            ' A wrong password gives 3 and leaves LoyaltyMemberData at Nothing. The same order can
            ' still log in afterwards, with 0 and the seeded member.
            Assert.Equal(3, order.ValidateLoyaltyMember("testmember", "wrong", loyaltyReturn, ViaSalesServer, "", ""))
            Assert.Null(order.LoyaltyMemberData)
            Assert.Equal(0, order.ValidateLoyaltyMember("testmember", "secret", loyaltyReturn, ViaSalesServer, "", ""))
            Assert.Equal(MemberId, order.LoyaltyMemberData.MemberID)
        End Using
    End Sub

    <Fact>
    Public Sub MemberSearchFindsTheMemberAndRefreshReloadsIt()
        Dim outcome As String = "", loyaltyReturn As Integer
        Using order = NewOrder()
            ' Only the email criterion is filled. Assert.Single makes an empty result and a result
            ' of several members both fail.
            Assert.Equal(0, order.LoyaltyMemberSearch("", "", "", "member@example.com", ViaSalesServer, "", outcome))
            Assert.Equal(MemberId, Assert.Single(order.LoyaltyMemberList).MemberID)
            ' Before any login the order holds no member, so the refresh returns False. After the
            ' card login the same call returns True and reloads the data.
            Assert.False(order.RefreshLoyatyMemberData(loyaltyReturn, ViaSalesServer, "", ""))
            Assert.Equal(0, order.ValidateLoyaltyMember(MemberCard, loyaltyReturn, ViaSalesServer, "", ""))
            Assert.True(order.RefreshLoyatyMemberData(loyaltyReturn, ViaSalesServer, "", ""))
            Assert.Equal(MemberCard, order.LoyaltyMemberData.CardNumber)
        End Using
    End Sub

    <Fact>
    Public Sub JoinedMemberIsUpdatedGivenANewCardAndDeleted()
        Dim loyaltyReturn As Integer, outcome As String = ""
        Using order = NewOrder()
            Dim member = JoinNewMember(order)
            ' The joined member must have a MemberID, and its CardNumber is used straight away to
            ' log in. This sets the order's member for the update, card and delete calls that
            ' follow.
            Assert.NotEqual("", member.MemberID)
            Assert.Equal(0, order.ValidateLoyaltyMember(member.CardNumber, loyaltyReturn, ViaSalesServer, "", ""))

            member.LastName = "Renamed"
            Dim builder As New MsgBuilder()
            builder.BuildUpdateMember(member)
            ' The update message is built from the changed member object. On 0 the order's own
            ' LoyaltyMemberData shows the new last name without a separate refresh.
            Assert.Equal(0, order.UpdateLoyaltyMember(order.UserId, builder, loyaltyReturn, ViaSalesServer, "", "", outcome))
            Assert.Equal("Renamed", order.LoyaltyMemberData.LastName)

            ' An email that another member holds is refused; the order keeps the saved member.
            member.Email = "member@example.com"
            builder = New MsgBuilder()
            builder.BuildUpdateMember(member)
            ' The duplicate email is answered with 4.
            Assert.Equal(4, order.UpdateLoyaltyMember(order.UserId, builder, loyaltyReturn, ViaSalesServer, "", "", outcome))
            Assert.Equal("Renamed", order.LoyaltyMemberData.LastName)

            ' Ticks from the seventh digit on follow "6009". For an 18-digit tick count that adds
            ' 12 digits, giving a 16-character card like MemberCard. Ticks change every 100 ns, so
            ' each run asks for a different card.
            Dim newCard = "6009" & DateTime.Now.Ticks.ToString().Substring(6)
            Assert.Equal(0, order.ReplaceLoyaltyCard(newCard, ViaSalesServer, "", outcome))
            ' ReplaceLoyaltyCard returns 0, but the new number is only checked after a refresh
            ' reloads the member.
            Assert.True(order.RefreshLoyatyMemberData(loyaltyReturn, ViaSalesServer, "", ""))
            Assert.Equal(newCard, order.LoyaltyMemberData.CardNumber)

            ' A delete with a member present gives 0 and clears LoyaltyMemberData. A second
            ' delete, with no member left, gives 1. Only loyaltyReturn is then checked for the
            ' deleted member's card, and it must be 2.
            Assert.Equal(0, order.DeleteLoyaltyMember(ViaSalesServer, "", outcome))
            Assert.Null(order.LoyaltyMemberData)
            Assert.Equal(1, order.DeleteLoyaltyMember(ViaSalesServer, "", outcome))
            order.ValidateLoyaltyMember(newCard, loyaltyReturn, ViaSalesServer, "", "")
            Assert.Equal(2, loyaltyReturn)
        End Using
    End Sub

    <Fact>
    Public Sub MembershipIsDeactivatedValidatedAndMovedToANewCard()
        Dim loyaltyReturn As Integer, outcome As String = "", xml As String = ""
        Using order = NewOrder()
            Dim member = JoinNewMember(order)
            ' The call's return value and the desk's code differ here. While the membership is
            ' deactivated, validation still returns 0 but sets loyaltyReturn to 8. Reactivating it
            ' brings loyaltyReturn back to 0.
            Assert.True(order.LoyaltySetMembershipActivated(member.MemberID, False, "", ViaSalesServer, outcome))
            Dim builder As New MsgBuilder()
            builder.BuildValidateMembership(member.MemberID)
            Assert.Equal(0, order.LoyaltyValidateMembership(builder, loyaltyReturn, ViaSalesServer, "", outcome))
            Assert.Equal(8, loyaltyReturn)
            Assert.True(order.LoyaltySetMembershipActivated(member.MemberID, True, "", ViaSalesServer, outcome))
            builder = New MsgBuilder()
            builder.BuildValidateMembership(member.MemberID)
            Assert.Equal(0, order.LoyaltyValidateMembership(builder, loyaltyReturn, ViaSalesServer, "", outcome))
            Assert.Equal(0, loyaltyReturn)

            ' The reference data is loaded through the same order, and its Clubs must include
            ' "Gold Club".
            Dim reference = order.LoadLoyaltyMemberReferenceData(loyaltyReturn, ViaSalesServer, "", outcome)
            Assert.Contains(reference.Clubs, Function(c) c.Name = "Gold Club")

            Dim nextCard As String = ""
            ' The desk hands out the next card number, and the member is transferred to club "1"
            ' on it. The returned xml must name the card, and logging in with it must load the
            ' same MemberID.
            Assert.Equal(0, order.LoyaltyGetNextCardNumber(nextCard, loyaltyReturn, ViaSalesServer, "", outcome))
            Assert.Equal(0, order.LoyaltyTransferMember(member.MemberID, "1", nextCard, xml, ViaSalesServer, "", outcome))
            Assert.Contains(nextCard, xml)
            Assert.Equal(0, order.ValidateLoyaltyMember(nextCard, loyaltyReturn, ViaSalesServer, "", ""))
            Assert.Equal(member.MemberID, order.LoyaltyMemberData.MemberID)
        End Using
    End Sub

    <Fact>
    Public Sub PointsEarnedShowInHistoryAndPayForARewardItem()
        Dim loyaltyReturn As Integer, outcome As String = "", xml As String = ""
        Dim transactionId As String = "", sequenceNo As String = "", pointId As String = ""
        Using order = NewOrder()
            Dim member = JoinNewMember(order)
            Assert.Equal(0, order.ValidateLoyaltyMember(member.CardNumber, loyaltyReturn, ViaSalesServer, "", ""))
            Dim builder As New MsgBuilder()
            ' Adds 1000 points to the member. The transaction ID returned must be non-empty,
            ' because the history check below finds the entry by it.
            builder.BuildTransPoints(member.MemberID, "1", 1000D, "Welcome bonus")
            Assert.Equal(0, order.LoyaltyPointsTransaction(builder, transactionId, sequenceNo, pointId, loyaltyReturn, ViaSalesServer, "", outcome))
            Assert.NotEqual("", transactionId)

            Dim history As IEnumerable(Of MemberTransaction) = Nothing
            ' History is given back through the ByRef-style parameter. The entry must match both
            ' the transaction ID and the 1000 points.
            Assert.Equal(0, order.LoyaltyMemberTransactionHistory(member.MemberID, "", 10, Date.MinValue, Date.MinValue, history, ViaSalesServer, "", outcome))
            Assert.Contains(history, Function(t) t.TransactionID = transactionId AndAlso t.Points = 1000D)

            Assert.Equal(0, order.LoyaltyGetRewardItems(member.MemberID, xml, ViaSalesServer, "", outcome))
            Assert.Contains("R-CON-0001", xml)
            ' R-CON-0001 must first appear among the member's reward items and is then redeemed.
            ' The updated points drop from the 1000 earned to 500.
            Assert.Equal(0, order.LoyaltyRedeemRewardItems(member.MemberID, "", "", "", "1", "R-CON-0001", "", xml, ViaSalesServer, "", outcome))
            Dim points As Double
            Assert.Equal(0, order.LoyaltyMbrGetUpdatedPoints(ViaSalesServer, "", points))
            Assert.Equal(500.0, points)
            ' A hold that the loyalty desk never made can be neither voided nor completed.
            builder = New MsgBuilder()
            builder.BuildVoidRecognition(member.MemberID, "NO-SUCH-HOLD")
            Assert.NotEqual(0, order.VoidLoyaltyRecognition(builder, loyaltyReturn, ViaSalesServer, "", outcome))
            builder = New MsgBuilder()
            builder.BuildCompleteTransaction(member.MemberID, "NO-SUCH-HOLD")
            Assert.NotEqual(0, order.CompleteLoyaltyTransaction(builder, loyaltyReturn, ViaSalesServer, "", outcome))
        End Using
    End Sub

    <Fact>
    Public Sub PointsDiscountPricesTheTicketAndNeedsEnoughPoints()
        Dim loyaltyReturn As Integer
        Using order = NewOrder()
            ' The adult ticket is added at AdultPriceCents so the points discount has a ticket to
            ' price. The discounted price is 500 below it and the cost is 500 points.
            Dim session = order.Sessions.Add(SessionId)
            Assert.True(session.Tickets.Add(AdultTicket, 1, AdultPriceCents))
            Dim tickets As ArrayList = Nothing, concessions As ArrayList = Nothing

            Assert.Equal(0, order.ValidateLoyaltyMember(JoinNewMember(order).CardNumber, loyaltyReturn, ViaSalesServer, "", ""))
            Assert.True(order.ItemsAvailableForLtyPointsDiscountPayment(tickets, concessions))
            Dim ticket = DirectCast(Assert.Single(tickets), Ticket)
            Assert.Equal(AdultPriceCents - 500, ticket.DiscountPrice)
            Assert.Equal(500D, ticket.DiscountPointsCost)
            ticket.ApplyDiscount = True
            ' The freshly joined member cannot cover the 500-point cost, so the check refuses the
            ' applied discount.
            Assert.False(order.CheckLtyPointsDiscountPaymentIsValid())

            Assert.Equal(0, order.ValidateLoyaltyMember(MemberCard, loyaltyReturn, ViaSalesServer, "", ""))
            ' After logging in as the seeded member the items are listed again, and the same
            ' applied discount now passes.
            Assert.True(order.ItemsAvailableForLtyPointsDiscountPayment(tickets, concessions))
            ticket.ApplyDiscount = True
            Assert.True(order.CheckLtyPointsDiscountPaymentIsValid())
        End Using
    End Sub

    <Fact>
    Public Sub MemberTicketNeedsEnoughPoints()
        Dim loyaltyReturn As Integer
        Using order = NewOrder()
            Dim session = order.Sessions.Add(SessionId)
            Assert.Equal(0, order.ValidateLoyaltyMember(JoinNewMember(order).CardNumber, loyaltyReturn, ViaSalesServer, "", ""))
            ' The "LTY|" prefix selects the four-argument Add, which returns a Tickets.AddReturn
            ' code rather than a Boolean. For the new member that code is EXCEEDEDPOINTS.
            Assert.Equal(CInt(Tickets.AddReturn.EXCEEDEDPOINTS), session.Tickets.Add("LTY|" & AdultTicket, 1, AdultPriceCents, False))
        End Using
    End Sub

    <Fact>
    Public Sub PointsDiscountListsTheItemsOfAnOrderWithNoSession()
        Dim loyaltyReturn As Integer
        Using order = NewOrder()
            ' Concessions only, with no session. The ticket list comes back empty, and of items
            ' 0001 and 0003 only 0001 qualifies for a points discount.
            Assert.True(order.Concessions.Add("0001", 1))
            Assert.True(order.Concessions.Add("0003", 2))
            Dim tickets As ArrayList = Nothing, concessions As ArrayList = Nothing
            Assert.Equal(0, order.ValidateLoyaltyMember(MemberCard, loyaltyReturn, ViaSalesServer, "", ""))
            Assert.True(order.ItemsAvailableForLtyPointsDiscountPayment(tickets, concessions))
            Assert.Empty(tickets)
            Assert.Equal("0001", DirectCast(Assert.Single(concessions), Concession).Item_strItemId)
        End Using
    End Sub

    <Fact>
    Public Sub PointsDiscountLargerThanTheItemPriceIsRefused()
        Dim loyaltyReturn As Integer
        ' 5.00 off the 4.50 soft drink, for points.
        OfflineTests.Sql("INSERT INTO tblConcessionDiscount (Cinema_strID, DiscountT_strCode, Item_strID, DiscountT_strLoyaltyOnly, DiscountR_strRptCode, DiscountR_curPriceOff) " &
                         "VALUES (@p0, @p1, @p2, 'Y', @p1, @p3)", CinemaId, "LTYPTS", "0002", 5D)
        ' The inserted row uses @p1 as both discount code and report code. The Finally block
        ' deletes it even when an assertion fails, so the discount does not reach other tests'
        ' orders.
        Try
            Using order = NewOrder()
                Assert.True(order.Concessions.Add("0002", 1))
                Dim tickets As ArrayList = Nothing, concessions As ArrayList = Nothing
                Assert.Equal(0, order.ValidateLoyaltyMember(MemberCard, loyaltyReturn, ViaSalesServer, "", ""))
                ' With a discount larger than the item's price nothing qualifies, so the method
                ' returns False.
                Assert.False(order.ItemsAvailableForLtyPointsDiscountPayment(tickets, concessions))
            End Using
        Finally
            OfflineTests.Sql("DELETE FROM tblConcessionDiscount WHERE Cinema_strID = @p0 AND Item_strID = @p1", CinemaId, "0002")
        End Try
    End Sub

    <Fact>
    Public Sub ItemPaidWithPointsShowsItsPointsInTheOrderValue()
        Dim loyaltyReturn As Integer, outcome As String = ""
        Using order = NewOrder()
            Assert.True(order.Sessions.Add(SessionId).Tickets.Add(AdultTicket, 1, AdultPriceCents))
            Assert.True(order.Concessions.Add("0001", 1))
            Dim tickets As ArrayList = Nothing, concessions As ArrayList = Nothing
            Assert.Equal(0, order.ValidateLoyaltyMember(MemberCard, loyaltyReturn, ViaSalesServer, "", ""))
            Assert.True(order.ItemsAvailableForLtyPointsDiscountPayment(tickets, concessions))
            Dim popcorn = DirectCast(Assert.Single(concessions), Concession)
            ' Applying, quantity 1 and both promotion codes are set from DiscountCodeToApply
            ' before ordering. Tickets, then concessions, then the order value are processed.
            ' After that the item's points cost is positive and equals LtyTotalPointsConcessions.
            popcorn.ApplyDiscount = True
            popcorn.DiscountQty = 1
            popcorn.PromotionCode = popcorn.DiscountCodeToApply
            popcorn.PromotionReportCode = popcorn.DiscountCodeToApply
            Assert.Equal(0, order.OrderTickets(SessionId, outcome))
            Assert.Equal(0, order.OrderConcessions(False, outcome))
            Assert.Equal(0, order.ProcessOrderValue(outcome))
            Assert.True(popcorn.DiscountPointsCost > 0)
            Assert.Equal(CLng(popcorn.DiscountPointsCost), order.LtyTotalPointsConcessions)
        End Using
    End Sub

    <Fact>
    Public Sub MemberRatesAMovie()
        Dim loyaltyReturn As Integer, outcome As String = ""
        Using order = NewOrder()
            Dim rating As New Calrevel.Loyalty.Interpreter.RequestParameters.MemberRatingRequestParameters With {
                .MemberId = MemberId, .MovieId = "HO00000001", .MovieName = "The Long Voyage", .Rating = 4, .CinemaId = CinemaId}
            ' Before any login the rating is refused with -3. After the card login the same
            ' request gives 0.
            Assert.Equal(-3, order.SendMovieFeedbackForLoyaltyMember(rating, ViaSalesServer, "", outcome))
            Assert.Equal(0, order.ValidateLoyaltyMember(MemberCard, loyaltyReturn, ViaSalesServer, "", ""))
            Assert.Equal(0, order.SendMovieFeedbackForLoyaltyMember(rating, ViaSalesServer, "", outcome))
        End Using
    End Sub

    <Fact>
    Public Sub LocalLoyaltyClientReachesTheSameMember()
        Dim loyaltyReturn As Integer
        Using order = NewOrder()
            ' False skips the Sales Server route, yet the same MemberId must load.
            Assert.Equal(0, order.ValidateLoyaltyMember(MemberCard, loyaltyReturn, False, "", ""))
            Assert.Equal(MemberId, order.LoyaltyMemberData.MemberID)
        End Using
    End Sub

    <Fact>
    Public Sub BrowserSessionKeepsTheLoginAliveUntilAnotherBrowserOrTheTimeoutEndsIt()
        Dim loyaltyReturn As Integer, outcome As String = "", welcome As String = ""
        Using order = NewOrder()
            ' The login is bound to BROWSER-A. The instance check and refresh, the shared expiry
            ' reset and the cleanup with a 1200 timeout all leave it alive. The shared check by
            ' user ID, app and connection then confirms this.
            Assert.Equal(0, order.ValidateLoyaltyMember(MemberCard, loyaltyReturn, ViaSalesServer, "", False, "BROWSER-A", ""))
            Assert.True(order.CheckBrowserSession("BROWSER-A", outcome))
            Assert.True(order.RefreshBrowserSession("BROWSER-A", 1200, 600, outcome))
            Assert.True(Order.ResetLoyaltyExpiry(order.UserId, 1200, 600, AppId, ConnectionString, outcome))
            Assert.True(order.OrderExDataCleanup(1200, outcome))
            Assert.True(Order.CheckBrowserSession("BROWSER-A", order.UserId, AppId, ConnectionString, outcome))

            ' A check from BROWSER-B fails and ends the login. From then on BROWSER-A is refused
            ' as well, and no welcome is returned for the user.
            Assert.False(order.CheckBrowserSession("BROWSER-B", outcome))
            Assert.False(order.CheckBrowserSession("BROWSER-A", outcome))
            Assert.False(Order.LoyaltyMemberGetWelcome(AppId, order.UserId, welcome))

            Assert.Equal(0, order.ValidateLoyaltyMember(MemberCard, loyaltyReturn, ViaSalesServer, "", False, "BROWSER-A", ""))
            ' After 2.1 s the refresh with a one-second timeout returns False. The login still
            ' checks True after the cleanup with a 3600 s timeout.
            Threading.Thread.Sleep(2100)
            Assert.False(order.RefreshBrowserSession("BROWSER-A", 1, 600, outcome))
            ' (a cleanup with so short a timeout would end other tests' logins too)
            Assert.True(Order.OrderExDataCleanup(3600, AppId, ConnectionString, outcome))
            Assert.True(order.CheckBrowserSession("BROWSER-A", outcome))
        End Using
    End Sub

End Class
