' Stand-in for the maker's loyalty interpreter library: MsgBuilder, which builds a loyalty request
' (RequestType, RequestDelimParams, RequestDataItemNodes) for src/ and for the web site that calls
' src/ (Order.CreateLoyaltyMember, UpdateLoyaltyMember, LoyaltyPointsTransaction,
' ValidateLoyaltyRecognition, VoidLoyaltyRecognition, CompleteLoyaltyTransaction and
' LoyaltyValidateMembership take a MsgBuilder built by their caller). The text format is in
' LoyaltyXml.vb; the request types are those that the loyalty desk of the Sales Server stand-in
' answers.
Imports System.Globalization
Imports Calrevel.Loyalty.Interpreter.RequestParameters
Imports Calrevel.Stubs.Loyalty

Namespace Calrevel.Loyalty.Interpreter

    Public Class MsgBuilder

        Private _requestType As String = ""
        Private ReadOnly _pairs As New List(Of KeyValuePair(Of String, String))
        Private _dataItems As XElement

        ''' <summary>The request type of the last Build call.</summary>
        Public ReadOnly Property RequestType As String
            Get
                Return _requestType
            End Get
        End Property

        ''' <summary>The whole request as one delimited text (what the LoyaltyRequest command carries).</summary>
        Public ReadOnly Property RequestDelimParams As String
            Get
                If _requestType = "" Then Return ""
                Return LoyaltyXml.EncodeRequest(_requestType, _pairs, RequestDataItemNodes)
            End Get
        End Property

        ''' <summary>The data item nodes (a &lt;DataItems&gt; element), or "" when the request has none.</summary>
        Public ReadOnly Property RequestDataItemNodes As String
            Get
                If _dataItems Is Nothing OrElse Not _dataItems.HasElements Then Return ""
                Return _dataItems.ToString(SaveOptions.DisableFormatting)
            End Get
        End Property

        Private Sub Start(requestType As String)
            _requestType = requestType
            _pairs.Clear()
            _dataItems = Nothing
        End Sub

        Private Sub Add(name As String, value As Object)
            _pairs.Add(New KeyValuePair(Of String, String)(name, LoyaltyXml.FormatValue(value)))
        End Sub

        Private Sub AddMemberNode(member As LoyaltyMember)
            If _dataItems Is Nothing Then _dataItems = New XElement("DataItems")
            _dataItems.Elements("Member").Remove()
            _dataItems.Add(LoyaltyXml.MemberToXml(member, True))
        End Sub

        ' ---- member lookup ----

        ''' <summary>Mode MEMBERID: Params(0) member id. CARDNUMBER: Params(0) card number, (1) club id,
        ''' (2) language. USERNAME: (0) user name, (1) password, (2) club id, (3) language. EMAIL: (0) email,
        ''' (1) password, (2) club id, (3) language. False (and nothing built) when the key is missing.</summary>
        Public Function BuildReturnMember(mode As String, params As String(), clientClass As String) As Boolean
            Dim key As String = If(params IsNot Nothing AndAlso params.Length > 0, params(0), "")
            If String.IsNullOrWhiteSpace(key) Then Return False
            Dim p = Function(i As Integer) If(params.Length > i, If(params(i), ""), "")
            Select Case UCase(If(mode, ""))
                Case "MEMBERID"
                    Return BuildReturnMember(ReturnMemberRequestParameters.FromMemberIdFactory(key, "", clientClass))
                Case "CARDNUMBER"
                    Dim r = ReturnMemberRequestParameters.FromCardNumberFactory(key, p(1), clientClass)
                    r.CustomerLanguageTag = p(2)
                    Return BuildReturnMember(r)
                Case "USERNAME"
                    Dim r = ReturnMemberRequestParameters.FromUserNamePasswordFactory(key, p(1), p(2), clientClass)
                    r.CustomerLanguageTag = p(3)
                    Return BuildReturnMember(r)
                Case "EMAIL"
                    Dim r = ReturnMemberRequestParameters.FromEmailPasswordFactory(key, p(1), p(2), clientClass)
                    r.CustomerLanguageTag = p(3)
                    Return BuildReturnMember(r)
                Case Else
                    Return False
            End Select
        End Function

        Public Function BuildReturnMember(parameters As ReturnMemberRequestParameters) As Boolean
            If parameters Is Nothing Then Return False
            Start("ReturnMember")
            With parameters
                Add("MemberId", .MemberId) : Add("CardNumber", .CardNumber) : Add("UserName", .UserName) : Add("Email", .Email)
                Add("Password", .Password) : Add("ClubId", .ClubId) : Add("SalesChannel", .SalesChannel)
                Add("Language", .CustomerLanguageTag) : Add("LookupMode", .ReturnMemberMode.ToString())
                Dim modes = If(.ReturnMemberModes, New List(Of ReturnMemberMode))
                Add("ReturnModes", String.Join(",", modes.Select(Function(m) m.ToString())))
            End With
            Return True
        End Function

        Public Sub BuildMemberSearch(details As MemberSearchDetails)
            Start("MemberSearch")
            With details
                Add("FirstName", .FirstName) : Add("LastName", .LastName) : Add("HomePhone", .HomePhone) : Add("Email", .Email)
                Add("UserName", .UserName) : Add("CardNumber", .CardNumber) : Add("ReturnFormat", .ReturnFormat) : Add("Language", .CustomerLanguageTag)
            End With
        End Sub

        Public Sub BuildReturnReferenceData(clientClass As String, Optional posType As String = Nothing)
            Start("ReturnReferenceData")
            Add("SalesChannel", clientClass) : Add("PosType", posType)
        End Sub

        ' ---- member upkeep ----

        ''' <summary>Join: the member (with user name, password, email ...) goes in the data items;
        ''' an empty card number asks for the next free one.</summary>
        Public Sub BuildCreateMember(member As LoyaltyMember)
            Start("CreateMember")
            AddMemberNode(member)
        End Sub

        ''' <summary>Update: the member (found by MemberID) takes the fields given; an empty password keeps the old one.</summary>
        Public Sub BuildUpdateMember(member As LoyaltyMember)
            Start("UpdateMember")
            Add("MemberId", member.MemberID)
            AddMemberNode(member)
        End Sub

        Public Sub BuildDeleteMember(member As LoyaltyMember)
            Start("DeleteMember")
            Add("MemberId", member.MemberID) : Add("CardNumber", member.CardNumber)
        End Sub

        Public Sub BuildReplaceCard(member As LoyaltyMember, newCardNumber As String, Optional customerLanguageTag As String = "")
            Start("ReplaceCard")
            Add("MemberId", member.MemberID) : Add("CardNumber", member.CardNumber) : Add("NewCardNumber", newCardNumber) : Add("Language", customerLanguageTag)
        End Sub

        Public Sub BuildTransferMember(currentMemberId As String, newClubId As String, newCardNumber As String, Optional customerLanguageTag As String = "")
            Start("TransferMember")
            Add("MemberId", currentMemberId) : Add("NewClubId", newClubId) : Add("NewCardNumber", newCardNumber) : Add("Language", customerLanguageTag)
        End Sub

        Public Sub BuildGetNextCardNumber(parameters As GetNextCardNumberRequestParameters)
            Start("GetNextCardNumber")
            Add("ClubId", If(parameters.ClubId.HasValue, parameters.ClubId.Value.ToString(CultureInfo.InvariantCulture), ""))
            Add("ActivateItemCode", parameters.ActivateItemCode) : Add("Language", parameters.CustomerLanguageTag)
        End Sub

        Public Sub BuildActivateMember(membershipId As String, isActivated As Boolean, Optional customerLanguageTag As String = "")
            Start("ActivateMember")
            Add("MemberId", membershipId) : Add("Activated", isActivated) : Add("Language", customerLanguageTag)
        End Sub

        Public Sub BuildActivateMember(member As LoyaltyMember, isActivated As Boolean, Optional customerLanguageTag As String = "")
            BuildActivateMember(member.MemberID, isActivated, customerLanguageTag)
        End Sub

        ''' <summary>Adds the member's details to an activation, so that the member is updated with them
        ''' as it is activated. The flags say which details go: personal, contact, preferences.</summary>
        Public Sub BuildActivateMemberSubNodes(member As LoyaltyMember, includePersonal As Boolean, includeContact As Boolean, includePreferences As Boolean)
            Dim copy = LoyaltyXml.CloneMember(member)
            Dim blank As New LoyaltyMember()
            If Not includePersonal Then
                copy.Title = blank.Title : copy.FirstName = blank.FirstName : copy.LastName = blank.LastName : copy.FullName = ""
                copy.Gender = blank.Gender : copy.DateOfBirth = blank.DateOfBirth
            End If
            If Not includeContact Then
                copy.Email = "" : copy.HomePhone = "" : copy.MobilePhone = "" : copy.Address1 = "" : copy.Address2 = ""
                copy.City = "" : copy.State = "" : copy.ZipCode = ""
            End If
            If Not includePreferences Then copy.PreferredCinemaId = "" : copy.ContactByEmail = False
            AddMemberNode(copy)
        End Sub

        ''' <summary>Checks that a membership (member id or card number) exists, is activated and not expired.</summary>
        Public Sub BuildValidateMembership(memberId As String, Optional cardNumber As String = "")
            Start("ValidateMembership")
            Add("MemberId", memberId) : Add("CardNumber", cardNumber)
        End Sub

        ' ---- points, rewards, history ----

        ''' <summary>Adds (points &gt; 0) or spends (points &lt; 0) points of a balance type.</summary>
        Public Sub BuildTransPoints(memberId As String, balanceTypeId As String, points As Decimal, description As String,
                                    Optional cinemaId As String = "", Optional reference As String = "")
            Start("TransPoints")
            Add("MemberId", memberId) : Add("BalanceTypeId", balanceTypeId) : Add("Points", points)
            Add("Description", description) : Add("CinemaId", cinemaId) : Add("Reference", reference)
        End Sub

        Public Sub BuildReturnTransactions(memberId As String, mode As String, numOfTransactions As Integer, dateFrom As Date, dateTo As Date, Optional customerLanguageTag As String = "")
            Start("ReturnTransactions")
            Add("MemberId", memberId) : Add("Mode", mode) : Add("Count", numOfTransactions)
            Add("DateFrom", dateFrom) : Add("DateTo", dateTo) : Add("Language", customerLanguageTag)
        End Sub

        ''' <summary>Asks for the reward items the member can redeem.</summary>
        Public Sub BuildManualRecognitionWithId(memberId As String)
            Start("ManualRecognition")
            Add("MemberId", memberId)
        End Sub

        Public Sub BuildRedeemManualRecognition(memberId As String, cardNumber As String, itemGroup As String, itemClass As String, itemCode As String,
                                                qty As Integer, recognitionId As String, complexId As String)
            Start("RedeemManualRecognition")
            Add("MemberId", memberId) : Add("CardNumber", cardNumber) : Add("ItemGroup", itemGroup) : Add("ItemClass", itemClass)
            Add("ItemCode", itemCode) : Add("Quantity", qty) : Add("RecognitionId", recognitionId) : Add("ComplexId", complexId)
        End Sub

        ''' <summary>Holds qty of a recognition for a sale; the answer's TransactionId names the hold.</summary>
        Public Sub BuildValidateRecognition(memberId As String, recognitionId As String, qty As Integer, Optional cinemaId As String = "")
            Start("ValidateRecognition")
            Add("MemberId", memberId) : Add("RecognitionId", recognitionId) : Add("Quantity", qty) : Add("CinemaId", cinemaId)
        End Sub

        ''' <summary>Releases a hold made by ValidateRecognition.</summary>
        Public Sub BuildVoidRecognition(memberId As String, transactionId As String)
            Start("VoidRecognition")
            Add("MemberId", memberId) : Add("TransactionId", transactionId)
        End Sub

        ''' <summary>Completes a hold: the points are spent and the quantity taken.</summary>
        Public Sub BuildCompleteTransaction(memberId As String, transactionId As String)
            Start("CompleteTransaction")
            Add("MemberId", memberId) : Add("TransactionId", transactionId)
        End Sub

        ' ---- messages, ratings ----

        Public Sub BuildMessageResponse(memberId As String, recognitionId As String, messageId As String, messageData As String)
            Start("MessageResponse")
            Add("MemberId", memberId) : Add("RecognitionId", recognitionId) : Add("MessageId", messageId) : Add("MessageData", messageData)
        End Sub

        Public Sub BuildMemberRating(parameters As MemberRatingRequestParameters)
            Start("MemberRating")
            With parameters
                Add("MemberId", .MemberId) : Add("MovieId", .MovieId) : Add("MovieName", .MovieName) : Add("Rating", .Rating)
                Add("Comment", .Comment) : Add("CinemaId", .CinemaId) : Add("Language", .CustomerLanguageTag)
            End With
        End Sub

    End Class

End Namespace
