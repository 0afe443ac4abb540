' Stand-in for the loyalty system behind the cinema's Sales Server: the loyalty desk that answers
' the Sales Server command LoyaltyRequest. It keeps the members in memory and does the work of each
' request that the loyalty interpreter stand-in's MsgBuilder builds (stubs/Loyalty/MsgBuilder.vb);
' the message format is in stubs/Loyalty/LoyaltyXml.vb (this program references the stand-in
' library, Calrevel.Stubs).
'
' How the Sales Server stand-in calls it: one desk per server (New LoyaltyDesk()), and for each
' LoyaltyRequest command desk.Handle(Param4, returnData) (Param4 holds the whole request; Param1 the
' request type and Param5 the data items repeat parts of it; Handle(Param1, Param4, Param5, ..)
' takes all three). Handle returns 0 when it answered (the loyalty code is inside the answer), 1
' when the text is no loyalty request. The Sales Server replies with the data fields
' [0, returnData], i.e. "|clientid|h1|h2|h3|h4|0|<LoyaltyResponse ...>|": src/Order.LoyaltyMembers.vb reads the
' answer from the second data field. returnData holds no "|".
'
' Loyalty codes in the answer: 0 OK, 1 nothing found, 2 member not found, 3 wrong password,
' 4 card number / user name / email already in use, 5 not enough points, 6 a parameter is
' missing, 7 recognition not available (or not enough left), 8 membership not activated or
' expired, 9 unknown request type, 99 error.
'
' Seed (for the example and the tests):
'   member 900000001 (the loyalty member number of db/90_data.sql's web member), card
'   6001000000000001, club 1 ("Gold Club"), user name "testmember", password "secret",
'   email "member@example.com", Test Member, activated;
'   balance type 1 "Points" with 2500 points (history: one EARN of 2500);
'   recognitions: ticket R-TKT-A001 on ticket type A001 (half price, 100 points, 4 left),
'   concession R-CON-0001 on item 0001 Popcorn Large (free, 500 points, 2 left; also a reward item),
'   discount R-DSC-PTS code LTYPTS ("discount convert points", 100 points per currency unit),
'   advance booking R-ADV (48 hours earlier booking, 60 minutes earlier seating);
'   one message M1 "Double points every Tuesday".
'   A new member gets card numbers from 6001000000000002 on, member ids from 900000002 on, balance
'   type 1 with 0 points, and the same recognitions (fresh quantities).
Option Strict On
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Xml.Linq
Imports Calrevel.Loyalty.Interpreter
Imports Calrevel.Stubs.Loyalty

Public Class LoyaltyDesk

    Public Const OK As Integer = 0, NOTHING_FOUND As Integer = 1, MEMBER_NOT_FOUND As Integer = 2, WRONG_PASSWORD As Integer = 3,
                 IN_USE As Integer = 4, NOT_ENOUGH_POINTS As Integer = 5, MISSING_PARAMETER As Integer = 6,
                 NOT_AVAILABLE As Integer = 7, NOT_ACTIVE As Integer = 8, UNKNOWN_REQUEST As Integer = 9, FAILED As Integer = 99

    ''' <summary>A movie rating a member gave.</summary>
    Public Class MovieRating
        Public Property MemberId As String
        Public Property MovieId As String
        Public Property MovieName As String
        Public Property Rating As Integer
        Public Property Comment As String
        Public Property CinemaId As String
        Public Property RatedAt As Date
    End Class

    Private Class Hold
        Public MemberId As String
        Public Item As RecognitionItem
        Public Quantity As Decimal
        Public Points As Decimal
    End Class

    ''' <summary>Thrown by a handler to answer with a loyalty code.</summary>
    Private Class DeskError
        Inherits Exception
        Public ReadOnly Code As Integer
        Public Sub New(code As Integer, message As String)
            MyBase.New(message)
            Me.Code = code
        End Sub
    End Class

    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private ReadOnly _lock As New Object()
    Private ReadOnly _members As New List(Of LoyaltyMember)
    Private ReadOnly _history As New Dictionary(Of String, List(Of MemberTransaction))
    Private ReadOnly _holds As New Dictionary(Of String, Hold)
    Private ReadOnly _ratings As New List(Of MovieRating)
    Private ReadOnly _messageAnswers As New List(Of String())
    Private _nextMemberId As Long = 900000002
    Private _nextCardNumber As Long = 6001000000000002
    Private _nextTransaction As Integer = 1

    Public Sub New()
        Dim seed As New LoyaltyMember With {
            .MemberID = "900000001", .CardNumber = "6001000000000001", .ClubID = "1", .ClubName = "Gold Club",
            .UserName = "testmember", .Password = "secret", .Email = "member@example.com",
            .Title = "Mx", .FirstName = "Test", .LastName = "Member", .HomePhone = "0123456789", .IsActivated = True}
        GiveStandardRights(seed)
        seed.MessageList.Add(New Message With {.MessageID = "M1", .MessageText = "Double points every Tuesday"})
        _members.Add(seed)
        AddHistory(seed, "EARN", "Welcome bonus", "1", 2500, "", 0, "")
    End Sub

    ''' <summary>The movie ratings given so far (a copy).</summary>
    Public ReadOnly Property Ratings As List(Of MovieRating)
        Get
            SyncLock _lock
                Return New List(Of MovieRating)(_ratings)
            End SyncLock
        End Get
    End Property

    ''' <summary>A copy of the stored member with the given id, or Nothing.</summary>
    Public Function GetMember(memberId As String) As LoyaltyMember
        SyncLock _lock
            Dim m = _members.FirstOrDefault(Function(x) x.MemberID = memberId)
            Return If(m Is Nothing, Nothing, LoyaltyXml.CloneMember(m))
        End SyncLock
    End Function

    ''' <summary>Handles the LoyaltyRequest command from its three parameters: Param1 (request type),
    ''' Param4 (the request text) and Param5 (data items).</summary>
    Public Function Handle(requestType As String, requestText As String, dataItems As String, ByRef returnData As String) As Integer
        Dim req = LoyaltyXml.DecodeRequest(requestText)
        If Not req.ContainsKey("RequestType") OrElse req("RequestType") = "" Then req("RequestType") = If(requestType, "")
        If Not req.ContainsKey("DataItems") AndAlso Not String.IsNullOrEmpty(dataItems) Then req("DataItems") = dataItems
        Return Handle(req, returnData)
    End Function

    ''' <summary>Handles the LoyaltyRequest command from its request text (Param4).</summary>
    Public Function Handle(request As String, ByRef returnData As String) As Integer
        Return Handle(LoyaltyXml.DecodeRequest(request), returnData)
    End Function

    Private Function Handle(req As Dictionary(Of String, String), ByRef returnData As String) As Integer
        Dim type As String = Nothing
        If Not req.TryGetValue("RequestType", type) OrElse String.IsNullOrEmpty(type) Then
            returnData = "No loyalty request type"
            Return 1
        End If
        Dim reply As XElement
        SyncLock _lock
            Try
                reply = Answer(type, req)
            Catch ex As DeskError
                reply = LoyaltyXml.NewResponse(type, ex.Code, ex.Message)
            Catch ex As Exception
                reply = LoyaltyXml.NewResponse(type, FAILED, ex.Message)
            End Try
        End SyncLock
        returnData = LoyaltyXml.ToWire(reply)
        Return 0
    End Function

    Private Function Answer(type As String, req As Dictionary(Of String, String)) As XElement
        Select Case type
            Case "ReturnMember" : Return WithMember(type, ReturnMember(req))
            Case "MemberSearch" : Return MemberSearch(type, req)
            Case "CreateMember" : Return WithMember(type, CreateMember(req))
            Case "UpdateMember" : Return WithMember(type, UpdateMember(FindMember(req), req))
            Case "DeleteMember"
                Dim m = FindMember(req)
                _members.Remove(m)
                _history.Remove(m.MemberID)
                Return LoyaltyXml.NewResponse(type, OK, "Member deleted")
            Case "ReplaceCard"
                Dim m = FindMember(req)
                m.CardNumber = FreeCardNumber(Need(req, "NewCardNumber"), m)
                Return WithMember(type, m)
            Case "TransferMember"
                Dim m = FindMember(req)
                If Value(req, "NewCardNumber") <> "" Then m.CardNumber = FreeCardNumber(Value(req, "NewCardNumber"), m)
                If Value(req, "NewClubId") <> "" Then m.ClubID = Value(req, "NewClubId")
                Return WithMember(type, m)
            Case "GetNextCardNumber"
                Return LoyaltyXml.NewResponse(type, OK, "OK").AddTo(LoyaltyXml.ValuesElement("CardNumber", NextCardNumber()))
            Case "ActivateMember"
                Dim m = FindMember(req)
                If Value(req, "DataItems") <> "" Then UpdateMember(m, req)
                m.IsActivated = CBool(LoyaltyXml.ParseValue(Value(req, "Activated"), GetType(Boolean)))
                Return WithMember(type, m)
            Case "ValidateMembership"
                Dim m = FindMember(req)
                If Not m.IsActivated Then Throw New DeskError(NOT_ACTIVE, "Membership is not activated")
                If m.ExpiryDate <> Date.MinValue AndAlso m.ExpiryDate < Date.Now Then Throw New DeskError(NOT_ACTIVE, "Membership has expired")
                Return LoyaltyXml.NewResponse(type, OK, "Membership is valid")
            Case "TransPoints" : Return TransPoints(type, FindMember(req), req)
            Case "ReturnTransactions" : Return ReturnTransactions(type, FindMember(req), req)
            Case "ManualRecognition"
                Dim m = FindMember(req)
                Dim items = m.ConcessionList.Where(Function(c) c.IsOnSaleAt(Date.Now) AndAlso c.QtyAvailable > 0).ToList()
                Return LoyaltyXml.NewResponse(type, If(items.Count > 0, OK, NOTHING_FOUND), If(items.Count > 0, "OK", "No reward items")) _
                    .AddTo(New XElement("RewardItems", items.Select(Function(c) LoyaltyXml.ObjectElement("Concession", c))))
            Case "RedeemManualRecognition" : Return RedeemManualRecognition(type, FindMember(req), req)
            Case "ValidateRecognition" : Return ValidateRecognition(type, FindMember(req), req)
            Case "VoidRecognition"
                FindMember(req)
                If Not _holds.Remove(Need(req, "TransactionId")) Then Throw New DeskError(NOTHING_FOUND, "No such recognition hold")
                Return LoyaltyXml.NewResponse(type, OK, "Recognition released")
            Case "CompleteTransaction" : Return CompleteTransaction(type, FindMember(req), req)
            Case "MessageResponse"
                Dim m = FindMember(req)
                Dim msg = m.MessageList.FirstOrDefault(Function(x) x.MessageID = Value(req, "MessageId"))
                If msg Is Nothing Then Throw New DeskError(NOTHING_FOUND, "No such message")
                m.MessageList.Remove(msg)
                _messageAnswers.Add({m.MemberID, Value(req, "RecognitionId"), msg.MessageID, Value(req, "MessageData")})
                Return LoyaltyXml.NewResponse(type, OK, "Message answered")
            Case "MemberRating" : Return MemberRating(type, FindMember(req), req)
            Case "ReturnReferenceData" : Return ReferenceData(type)
            Case Else
                Throw New DeskError(UNKNOWN_REQUEST, "Unknown loyalty request: " & type)
        End Select
    End Function

    ' ---- members ----

    Private Function ReturnMember(req As Dictionary(Of String, String)) As LoyaltyMember
        ' The key: the one the lookup mode names, else the first given of member id, card, user name, email.
        Dim key As String = Value(req, "LookupMode")
        If key <> "UserNamePassword" AndAlso key <> "EmailPassword" AndAlso key <> "CardNumber" AndAlso key <> "MemberNumber" Then
            key = If(Value(req, "MemberId") <> "", "MemberNumber", If(Value(req, "CardNumber") <> "", "CardNumber", If(Value(req, "UserName") <> "", "UserNamePassword", "EmailPassword")))
        End If
        Dim m As LoyaltyMember
        Select Case key
            Case "UserNamePassword"
                Dim user As String = Need(req, "UserName")
                m = _members.FirstOrDefault(Function(x) Same(x.UserName, user))
            Case "EmailPassword"
                Dim email As String = Need(req, "Email")
                m = _members.FirstOrDefault(Function(x) Same(x.Email, email))
            Case "CardNumber"
                Dim card As String = Need(req, "CardNumber")
                m = _members.FirstOrDefault(Function(x) x.CardNumber = card)
            Case Else
                Dim id As String = Need(req, "MemberId")
                m = _members.FirstOrDefault(Function(x) x.MemberID = id)
        End Select
        If m Is Nothing Then Throw New DeskError(MEMBER_NOT_FOUND, "Member not found")
        If Value(req, "ClubId") <> "" AndAlso m.ClubID <> Value(req, "ClubId") Then Throw New DeskError(MEMBER_NOT_FOUND, "Member not found in this club")
        ' With a password the lookup is a login: the password must match.
        If Value(req, "Password") <> "" AndAlso m.Password <> Value(req, "Password") Then Throw New DeskError(WRONG_PASSWORD, "User name or password is not valid")
        Return m
    End Function

    ''' <summary>The member named by MemberId, else by CardNumber.</summary>
    Private Function FindMember(req As Dictionary(Of String, String)) As LoyaltyMember
        Dim id As String = Value(req, "MemberId"), card As String = Value(req, "CardNumber")
        If id = "" AndAlso card = "" Then Throw New DeskError(MISSING_PARAMETER, "A member id or card number is needed")
        Dim m = If(id <> "", _members.FirstOrDefault(Function(x) x.MemberID = id), _members.FirstOrDefault(Function(x) x.CardNumber = card))
        If m Is Nothing Then Throw New DeskError(MEMBER_NOT_FOUND, "Member not found")
        Return m
    End Function

    Private Function MemberSearch(type As String, req As Dictionary(Of String, String)) As XElement
        Dim first = Value(req, "FirstName"), last = Value(req, "LastName"), phone = Value(req, "HomePhone")
        Dim email = Value(req, "Email"), user = Value(req, "UserName"), card = Value(req, "CardNumber")
        If {first, last, phone, email, user, card}.All(Function(s) s = "") Then Throw New DeskError(MISSING_PARAMETER, "No search criteria")
        Dim hits = _members.Where(Function(m) (first = "" OrElse m.FirstName.StartsWith(first, StringComparison.OrdinalIgnoreCase)) AndAlso
                                            (last = "" OrElse Same(m.LastName, last)) AndAlso (phone = "" OrElse m.HomePhone = phone) AndAlso
                                            (email = "" OrElse Same(m.Email, email)) AndAlso (user = "" OrElse Same(m.UserName, user)) AndAlso
                                            (card = "" OrElse m.CardNumber = card)).ToList()
        Return LoyaltyXml.NewResponse(type, If(hits.Count > 0, OK, NOTHING_FOUND), If(hits.Count > 0, "OK", "No members found")) _
            .AddTo(New XElement("Members", New XAttribute("Count", hits.Count), hits.Select(Function(m) MemberElement(m))))
    End Function

    Private Function CreateMember(req As Dictionary(Of String, String)) As LoyaltyMember
        Dim given = MemberOf(req)
        If given.UserName = "" AndAlso given.Email = "" AndAlso given.CardNumber = "" Then Throw New DeskError(MISSING_PARAMETER, "A user name, email or card number is needed")
        CheckFree(given.UserName, given.Email, Nothing)
        Dim m As New LoyaltyMember()
        LoyaltyXml.CopyFields(given, m, "MemberID", "CardNumber", "IsBannedFromMakingUnpaidBookings", "DisplayHTML", "MemberLevel")
        m.MemberID = _nextMemberId.ToString(Inv) : _nextMemberId += 1
        m.CardNumber = If(given.CardNumber = "", NextCardNumber(), FreeCardNumber(given.CardNumber, Nothing))
        If m.ClubID = "" Then m.ClubID = "1" : m.ClubName = "Gold Club"
        GiveStandardRights(m)
        m.MessageList.Add(New Message With {.MessageID = "W" & m.MemberID, .MessageText = "Welcome to the club, " & m.FirstName & "!"})
        _members.Add(m)
        _history(m.MemberID) = New List(Of MemberTransaction)
        Return m
    End Function

    ''' <summary>Takes the personal fields of the member in the data items; an empty password keeps the old one.</summary>
    Private Function UpdateMember(m As LoyaltyMember, req As Dictionary(Of String, String)) As LoyaltyMember
        Dim given = MemberOf(req)
        CheckFree(given.UserName, given.Email, m)
        LoyaltyXml.CopyFields(given, m, "MemberID", "CardNumber", "ClubID", "ClubName", "Password", "IsActivated",
                              "IsBannedFromMakingUnpaidBookings", "DisplayHTML", "MemberLevel", "ExpiryDate")
        If given.Password <> "" Then m.Password = given.Password
        Return m
    End Function

    Private Shared Function MemberOf(req As Dictionary(Of String, String)) As LoyaltyMember
        Dim items As String = Value(req, "DataItems")
        If items = "" Then Throw New DeskError(MISSING_PARAMETER, "The member's data items are missing")
        Dim root = XElement.Parse(items)
        Dim el = If(root.Name.LocalName = "Member", root, root.Element("Member"))
        If el Is Nothing Then Throw New DeskError(MISSING_PARAMETER, "The member's data items are missing")
        Return LoyaltyXml.MemberFromXml(el)
    End Function

    Private Sub CheckFree(userName As String, email As String, self As LoyaltyMember)
        If userName <> "" AndAlso _members.Any(Function(x) x IsNot self AndAlso Same(x.UserName, userName)) Then Throw New DeskError(IN_USE, "User name already in use")
        If email <> "" AndAlso _members.Any(Function(x) x IsNot self AndAlso Same(x.Email, email)) Then Throw New DeskError(IN_USE, "Email already in use")
    End Sub

    Private Function FreeCardNumber(card As String, self As LoyaltyMember) As String
        If _members.Any(Function(x) x IsNot self AndAlso x.CardNumber = card) Then Throw New DeskError(IN_USE, "Card number already in use")
        Return card
    End Function

    Private Function NextCardNumber() As String
        Do
            Dim card As String = _nextCardNumber.ToString(Inv)
            _nextCardNumber += 1
            If Not _members.Any(Function(x) x.CardNumber = card) Then Return card
        Loop
    End Function

    ''' <summary>The standard balance and recognitions of a member.</summary>
    Private Shared Sub GiveStandardRights(m As LoyaltyMember)
        If m.BalanceList.Count = 0 Then m.BalanceList.Add(New BalanceType With {.BalanceTypeID = "1", .Name = "Points"})
        m.TicketTypeList.Add(New TicketType With {.RecognitionID = "R-TKT-A001", .CalrevelID = "A001", .Name = "Member Adult", .NameAlt = "Adulte membre",
                             .Description = "Adult ticket at half price", .MessageText = "Members save 50%", .QtyAvailable = 4, .SequenceNumber = 1,
                             .BalanceTypeID = "1", .PriceType = "discount percent", .Price = 50, .PointsCost = 100})
        m.ConcessionList.Add(New Concession With {.RecognitionID = "R-CON-0001", .CalrevelID = "0001", .Name = "Free Popcorn Large", .NameAlt = "Popcorn gratuit",
                             .Description = "A free large popcorn", .QtyAvailable = 2, .SequenceNumber = 1, .BalanceTypeID = "1",
                             .PriceType = "fixed price", .Price = 0, .PointsCost = 500})
        m.DiscountList.Add(New Discount With {.RecognitionID = "R-DSC-PTS", .CalrevelID = "LTYPTS", .Name = "Pay with points", .QtyAvailable = 99,
                           .SequenceNumber = 1, .BalanceTypeID = "1", .PriceType = "discount convert points", .PointsPerCurrencyUnit = 100})
        m.AdvanceBookingList.Add(New AdvanceBooking With {.RecognitionID = "R-ADV", .Name = "Early booking", .QtyAvailable = 1,
                                 .AdvanceBookingTimeInMinutes = 2880, .AdvanceSeatingTimeInMinutes = 60})
    End Sub

    ''' <summary>The member as answered: no password; its balances and welcome page as they are now.</summary>
    Private Function MemberElement(m As LoyaltyMember) As XElement
        Dim points = m.BalanceList.Sum(Function(b) b.PointsBalance)
        m.DisplayHTML = "<html><body><p>Welcome back, " & System.Net.WebUtility.HtmlEncode(m.FirstName) & "!</p><p>You have " &
                        points.ToString("0.##", Inv) & " points.</p></body></html>"
        Return LoyaltyXml.MemberToXml(m, False)
    End Function

    Private Function WithMember(type As String, m As LoyaltyMember) As XElement
        Return LoyaltyXml.NewResponse(type, OK, "OK").AddTo(MemberElement(m))
    End Function

    ' ---- points and recognitions ----

    Private Function TransPoints(type As String, m As LoyaltyMember, req As Dictionary(Of String, String)) As XElement
        Dim points As Decimal = CDec(LoyaltyXml.ParseValue(Need(req, "Points"), GetType(Decimal)))
        Dim bal = BalanceOf(m, Value(req, "BalanceTypeId"))
        If bal.PointsBalance + points - HeldPoints(m, bal.BalanceTypeID) < 0 Then Throw New DeskError(NOT_ENOUGH_POINTS, "Not enough points")
        Dim t = AddHistory(m, If(points >= 0, "EARN", "REDEEM"), Value(req, "Description"), bal.BalanceTypeID, points, "", 0, Value(req, "CinemaId"))
        Return WithMember(type, m).AddTo(LoyaltyXml.ValuesElement("TransactionId", t.TransactionID,
                                         "SequenceNo", _history(m.MemberID).Count.ToString(Inv), "PointId", bal.BalanceTypeID))
    End Function

    Private Function ReturnTransactions(type As String, m As LoyaltyMember, req As Dictionary(Of String, String)) As XElement
        Dim mode As String = Value(req, "Mode")
        Dim fromDate = CDate(LoyaltyXml.ParseValue(Value(req, "DateFrom"), GetType(Date)))
        Dim toDate = CDate(LoyaltyXml.ParseValue(Value(req, "DateTo"), GetType(Date)))
        Dim count As Integer = CInt(LoyaltyXml.ParseValue(Value(req, "Count"), GetType(Integer)))
        Dim list = HistoryOf(m).Where(Function(t) (mode = "" OrElse mode.Equals("ALL", StringComparison.OrdinalIgnoreCase) OrElse Same(t.TransactionType, mode)) AndAlso
                                          (fromDate = Date.MinValue OrElse t.TransactionDate >= fromDate) AndAlso
                                          (toDate = Date.MinValue OrElse t.TransactionDate <= toDate)).
                                Reverse().Take(If(count > 0, count, Integer.MaxValue)).ToList()
        Return LoyaltyXml.NewResponse(type, If(list.Count > 0, OK, NOTHING_FOUND), If(list.Count > 0, "OK", "No transactions")) _
            .AddTo(New XElement("Transactions", list.Select(Function(t) LoyaltyXml.ObjectElement("Transaction", t))))
    End Function

    Private Function RedeemManualRecognition(type As String, m As LoyaltyMember, req As Dictionary(Of String, String)) As XElement
        Dim id As String = Value(req, "RecognitionId"), code As String = Value(req, "ItemCode")
        Dim item As RecognitionItem = m.ConcessionList.FirstOrDefault(Function(c) (id <> "" AndAlso c.RecognitionID = id) OrElse (id = "" AndAlso code <> "" AndAlso c.CalrevelID = code))
        If item Is Nothing Then Throw New DeskError(NOT_AVAILABLE, "No such reward item")
        Dim t = Redeem(m, item, QuantityOf(req), Value(req, "ComplexId"))
        Return WithMember(type, m).AddTo(LoyaltyXml.ValuesElement("TransactionId", t.TransactionID))
    End Function

    Private Function ValidateRecognition(type As String, m As LoyaltyMember, req As Dictionary(Of String, String)) As XElement
        Dim item = Recognition(m, Need(req, "RecognitionId"))
        Dim qty = QuantityOf(req)
        Dim points = item.CalcPointsCost(0) * qty
        Dim held = _holds.Values.Where(Function(h) h.Item Is item).Sum(Function(h) h.Quantity)
        If Not item.IsOnSaleAt(Date.Now) OrElse item.QtyAvailable - held < qty Then Throw New DeskError(NOT_AVAILABLE, "Recognition not available")
        Dim bal = BalanceOf(m, item.BalanceTypeID)
        If bal.PointsBalance - HeldPoints(m, bal.BalanceTypeID) < points Then Throw New DeskError(NOT_ENOUGH_POINTS, "Not enough points")
        Dim holdId As String = "H" & (_nextTransaction).ToString(Inv)
        _nextTransaction += 1
        _holds(holdId) = New Hold With {.MemberId = m.MemberID, .Item = item, .Quantity = qty, .Points = points}
        Return LoyaltyXml.NewResponse(type, OK, "Recognition held").AddTo(LoyaltyXml.ValuesElement("TransactionId", holdId))
    End Function

    Private Function CompleteTransaction(type As String, m As LoyaltyMember, req As Dictionary(Of String, String)) As XElement
        Dim holdId As String = Need(req, "TransactionId")
        Dim h As Hold = Nothing
        If Not _holds.TryGetValue(holdId, h) OrElse h.MemberId <> m.MemberID Then Throw New DeskError(NOTHING_FOUND, "No such recognition hold")
        _holds.Remove(holdId)
        Dim t = Redeem(m, h.Item, h.Quantity, "")
        Return WithMember(type, m).AddTo(LoyaltyXml.ValuesElement("TransactionId", t.TransactionID))
    End Function

    ''' <summary>Takes qty of the recognition and its points, and records it.</summary>
    Private Function Redeem(m As LoyaltyMember, item As RecognitionItem, qty As Decimal, cinemaId As String) As MemberTransaction
        If Not item.IsOnSaleAt(Date.Now) OrElse item.QtyAvailable < qty Then Throw New DeskError(NOT_AVAILABLE, "Recognition not available")
        Dim points = item.CalcPointsCost(0) * qty
        Dim bal = BalanceOf(m, item.BalanceTypeID)
        If bal.PointsBalance - HeldPoints(m, bal.BalanceTypeID) < points Then Throw New DeskError(NOT_ENOUGH_POINTS, "Not enough points")
        item.QtyAvailable -= qty
        Return AddHistory(m, "REDEEM", item.Name, bal.BalanceTypeID, -points, item.RecognitionID, qty, cinemaId)
    End Function

    Private Function Recognition(m As LoyaltyMember, id As String) As RecognitionItem
        Dim all As IEnumerable(Of RecognitionItem) = m.TicketTypeList.Cast(Of RecognitionItem)().Concat(m.ConcessionList).Concat(m.DiscountList).Concat(m.AdvanceBookingList)
        Dim item = all.FirstOrDefault(Function(r) r.RecognitionID = id)
        If item Is Nothing Then Throw New DeskError(NOT_AVAILABLE, "No such recognition: " & id)
        Return item
    End Function

    Private Function BalanceOf(m As LoyaltyMember, balanceTypeId As String) As BalanceType
        Dim bal = If(balanceTypeId = "", m.BalanceList.FirstOrDefault(), m.GetBalance(balanceTypeId))
        If bal Is Nothing Then Throw New DeskError(NOT_AVAILABLE, "The member has no balance of type " & balanceTypeId)
        Return bal
    End Function

    Private Function HeldPoints(m As LoyaltyMember, balanceTypeId As String) As Decimal
        Return _holds.Values.Where(Function(h) h.MemberId = m.MemberID AndAlso Same(If(h.Item.BalanceTypeID = "", "1", h.Item.BalanceTypeID), balanceTypeId)).Sum(Function(h) h.Points)
    End Function

    Private Function HistoryOf(m As LoyaltyMember) As List(Of MemberTransaction)
        Dim list As List(Of MemberTransaction) = Nothing
        If Not _history.TryGetValue(m.MemberID, list) Then list = New List(Of MemberTransaction) : _history(m.MemberID) = list
        Return list
    End Function

    Private Function AddHistory(m As LoyaltyMember, kind As String, description As String, balanceTypeId As String, points As Decimal,
                                recognitionId As String, qty As Decimal, cinemaId As String) As MemberTransaction
        Dim bal = BalanceOf(m, balanceTypeId)
        bal.PointsBalance += points
        Dim t As New MemberTransaction With {.TransactionID = "T" & _nextTransaction.ToString(Inv), .TransactionDate = Date.Now, .TransactionType = kind,
                                             .Description = If(description, ""), .CinemaId = If(cinemaId, ""), .BalanceTypeID = bal.BalanceTypeID,
                                             .Points = points, .BalanceAfter = bal.PointsBalance, .RecognitionID = If(recognitionId, ""), .Quantity = qty}
        _nextTransaction += 1
        HistoryOf(m).Add(t)
        Return t
    End Function

    ' ---- ratings, reference data ----

    Private Function MemberRating(type As String, m As LoyaltyMember, req As Dictionary(Of String, String)) As XElement
        Dim movie As String = Need(req, "MovieId")
        Dim stars As Integer = CInt(LoyaltyXml.ParseValue(Value(req, "Rating"), GetType(Integer)))
        If stars < 0 OrElse stars > 10 Then Throw New DeskError(MISSING_PARAMETER, "Rating out of range")
        _ratings.RemoveAll(Function(r) r.MemberId = m.MemberID AndAlso r.MovieId = movie)
        _ratings.Add(New MovieRating With {.MemberId = m.MemberID, .MovieId = movie, .MovieName = Value(req, "MovieName"), .Rating = stars,
                                      .Comment = Value(req, "Comment"), .CinemaId = Value(req, "CinemaId"), .RatedAt = Date.Now})
        Return LoyaltyXml.NewResponse(type, OK, "Rating saved")
    End Function

    Private Shared Function ReferenceData(type As String) As XElement
        Dim list = Function(name As String, pairs As String()) New XElement(name,
            Enumerable.Range(0, pairs.Length \ 2).Select(Function(i) LoyaltyXml.ObjectElement("Item", New ReferenceItem With {.Code = pairs(2 * i), .Name = pairs(2 * i + 1)})))
        Return LoyaltyXml.NewResponse(type, OK, "OK").AddTo(New XElement("ReferenceData",
            list("Clubs", {"1", "Gold Club", "2", "Student Club"}),
            list("BalanceTypes", {"1", "Points"}),
            list("Titles", {"Mr", "Mr", "Ms", "Ms", "Mx", "Mx", "Dr", "Dr"}),
            list("Genders", {"M", "Male", "F", "Female", "X", "Other"}),
            list("Genres", {"ACT", "Action", "COM", "Comedy", "DRA", "Drama", "FAM", "Family"}),
            list("CinemaSites", {"0001", "Calrevel Cinema"})))
    End Function

    ' ---- helpers ----

    Private Shared Function Value(req As Dictionary(Of String, String), name As String) As String
        Dim v As String = Nothing
        Return If(req.TryGetValue(name, v), If(v, ""), "")
    End Function

    Private Shared Function Need(req As Dictionary(Of String, String), name As String) As String
        Dim v As String = Value(req, name)
        If v = "" Then Throw New DeskError(MISSING_PARAMETER, name & " is missing")
        Return v
    End Function

    Private Shared Function QuantityOf(req As Dictionary(Of String, String)) As Decimal
        Dim q As Decimal = CDec(LoyaltyXml.ParseValue(Value(req, "Quantity"), GetType(Decimal)))
        Return If(q <= 0, 1D, q)
    End Function

    Private Shared Function Same(a As String, b As String) As Boolean
        Return String.Equals(If(a, ""), If(b, ""), StringComparison.OrdinalIgnoreCase)
    End Function

End Class

Friend Module LoyaltyDeskXmlExtensions
    ''' <summary>Adds content to the element and hands the element back.</summary>
    <Runtime.CompilerServices.Extension>
    Friend Function AddTo(el As XElement, content As Object) As XElement
        el.Add(content)
        Return el
    End Function
End Module
