' Sales Server stand-in: the payment host behind the PaymentRequest command (and so behind the
' local payment module stand-in CalrevelPayment.PMAppInterfaceV2, which hands its requests
' here). Requests are KEY|value| lists (CARD_NO, CARD_EXPIRY yyyyMM, AMOUNT, ...); replies are
' a one-character lead "|" then KEY|value| pairs: RESPONSE_CODE ("00" approved), RESPONSE_TEXT,
' AUTH_ID, RETURN_PAYTRANSREF, TRANSID, CARD_TYPE, CARD_CATEGORY, CARD_TOKEN, AMOUNT, and for
' gift cards CARD_BALANCE and CARD_EXPIRY.
'
' Rules: a card payment is approved when the number passes the Luhn check and the expiry is not
' past ("14" invalid card number, "54" expired card otherwise). A CARD_TOKEN that the host issued
' with an earlier charge pays with the card it stands for (a saved card; the expiry is checked
' as above); one it never issued is declined ("14"). An approved payment's reply carries its card
' receipt in PRINT_STREAM, a receipt stream as SalesServerCore.ReceiptStream makes them. A gift
' card (one of the cards listed below) pays from its balance ("51" when the balance is short);
' CARD_BALANCE tells its balance. A REFUND goes back to a card that the host has charged (found
' by CARD_TOKEN or card number) up to what is left of those charges ("12" otherwise); to a gift
' card it adds to the balance. A VOID_PURCHASE reverses one charge by its PAYMENT_TRANSNUMBER (RETURN_PAYTRANSREF).
' LOGPAYMENTHISTORY keeps the record in the payment log. Every charge, refund and void is kept
' in the host's ledger.
'
' Gift cards (Luhn-valid, expiry 2030-12): 6280000000000008 balance 5000 cents,
' 6280000000000016 balance 2000, 6280000000000024 balance 0.
Imports System.Security.Cryptography
Imports System.Text

Namespace Calrevel.Stubs.SalesServer

    Public Class LedgerEntry
        Public PayTransRef As String
        Public Kind As String               ' PURCHASE, REFUND, VOID
        Public CardNumber As String
        Public CardToken As String
        Public AmountCents As Integer
        Public Stamp As DateTime = DateTime.Now
        Public Voided As Boolean
        Public TransIdTemp As String
    End Class

    Public Class GiftCard
        Public Number As String
        Public BalanceCents As Integer
        Public Expiry As String             ' yyyyMM
    End Class

    Public Class PaymentHost

        Public ReadOnly Ledger As New List(Of LedgerEntry)
        Public ReadOnly GiftCards As New Dictionary(Of String, GiftCard)
        Public ReadOnly PaymentLog As New List(Of String)
        Private _nextRef As Integer = 1
        Private ReadOnly _random As New Random()
        Private ReadOnly _merchant As Func(Of String)

        Public Sub New(merchant As Func(Of String))
            _merchant = merchant
            For Each seed In {New Object() {"6280000000000008", 5000}, New Object() {"6280000000000016", 2000}, New Object() {"6280000000000024", 0}}
                GiftCards(CStr(seed(0))) = New GiftCard With {.Number = CStr(seed(0)), .BalanceCents = CInt(seed(1)), .Expiry = "203012"}
            Next
        End Sub

        Public Shared Function LuhnValid(number As String) As Boolean
            If String.IsNullOrEmpty(number) OrElse number.Length < 12 OrElse number.Length > 19 OrElse Not number.All(AddressOf Char.IsDigit) Then Return False
            Dim sum As Integer = 0
            Dim doubleIt As Boolean = False
            For i As Integer = number.Length - 1 To 0 Step -1
                Dim d As Integer = AscW(number(i)) - AscW("0"c)
                If doubleIt Then
                    d *= 2
                    If d > 9 Then d -= 9
                End If
                sum += d
                doubleIt = Not doubleIt
            Next
            Return sum Mod 10 = 0
        End Function

        Public Shared Function CardToken(number As String) As String
            Using sha As SHA1 = SHA1.Create()
                Dim h As Byte() = sha.ComputeHash(Encoding.ASCII.GetBytes("calrevel-token:" & number))
                Return "TK" & BitConverter.ToString(h, 0, 10).Replace("-", "")
            End Using
        End Function

        Public Shared Function CardTypeOf(number As String) As String
            If number.StartsWith("4") Then Return "VISA"
            If number.Length >= 2 AndAlso (number.StartsWith("34") OrElse number.StartsWith("37")) Then Return "AMEX"
            If number.Length >= 2 AndAlso "51,52,53,54,55,22,23,24,25,26,27".Split(","c).Contains(number.Substring(0, 2)) Then Return "MASTERCARD"
            Return "CARD"
        End Function

        ''' <summary>Parses a KEY|value| list (with or without a leading "|").</summary>
        Public Shared Function ParsePairs(data As String) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            If String.IsNullOrEmpty(data) Then Return result
            Dim f As String() = data.Trim("|"c).Split("|"c)
            For i As Integer = 0 To f.Length - 2 Step 2
                If f(i) <> "" AndAlso Not result.ContainsKey(f(i)) Then result(f(i)) = f(i + 1)
            Next
            Return result
        End Function

        Private Shared Function Pairs(ParamArray kv As String()) As String
            Dim sb As New StringBuilder("|")
            For i As Integer = 0 To kv.Length - 2 Step 2
                sb.Append(kv(i)).Append("|").Append(If(kv(i + 1), "").Replace("|", "/")).Append("|")
            Next
            Return sb.ToString()
        End Function

        Private Function NewRef() As String
            _nextRef += 1
            Return "PT" & DateTime.Now.ToString("yyMMdd") & (_nextRef - 1).ToString("000000")
        End Function

        ''' <summary>
        ''' Carries out one request; returns the Sales Server return code (0 when the request was
        ''' carried out, whether approved or declined; 5 when it can't be) and the reply pairs.
        ''' </summary>
        Public Function Handle(requestType As String, source As String, data As String, transIdTemp As String, ByRef reply As String) As Integer
            Dim p As Dictionary(Of String, String) = ParsePairs(data)
            Dim kind As String = If(requestType, "").Trim().ToUpperInvariant()
            Select Case kind
                Case "PURCHASE", "SALE"
                    reply = Purchase(p, transIdTemp)
                    Return 0
                Case "REFUND"
                    reply = Refund(p, transIdTemp)
                    Return 0
                Case "VOID_PURCHASE", "VOID"
                    reply = Void(p)
                    Return 0
                Case "CARD_BALANCE", "BALANCE"
                    reply = Balance(p)
                    Return 0
                Case "LOGPAYMENTHISTORY"
                    PaymentLog.Add(String.Format("{0:yyyyMMddHHmmss} {1} {2} {3}", DateTime.Now, transIdTemp, source, data))
                    reply = Pairs("RESPONSE_CODE", "00", "RESPONSE_TEXT", "Logged")
                    Return 0
                Case Else
                    reply = Pairs("ERROR_CODE", "VPM-0001", "ERROR_DESCRIPTION", "Unknown payment request type: " & requestType)
                    Return 5
            End Select
        End Function

        Private Shared Function Get_(p As Dictionary(Of String, String), key As String) As String
            Dim v As String = Nothing
            Return If(p.TryGetValue(key, v), If(v, "").Trim(), "")
        End Function

        ''' <summary>"" when the card may be used; otherwise the decline's code and text.</summary>
        Private Function CheckCard(number As String, expiry As String, ByRef code As String, ByRef text As String) As Boolean
            If Not LuhnValid(number) Then
                code = "14" : text = "Invalid card number"
                Return False
            End If
            Dim gift As GiftCard = Nothing
            If GiftCards.TryGetValue(number, gift) AndAlso expiry = "" Then expiry = gift.Expiry
            If expiry.Length <> 6 OrElse Not expiry.All(AddressOf Char.IsDigit) Then
                code = "54" : text = "Card expiry missing or invalid"
                Return False
            End If
            Dim y As Integer = CInt(expiry.Substring(0, 4)), m As Integer = CInt(expiry.Substring(4, 2))
            If m < 1 OrElse m > 12 OrElse y * 100 + m < DateTime.Today.Year * 100 + DateTime.Today.Month Then
                code = "54" : text = "Expired card"
                Return False
            End If
            Return True
        End Function

        Private Function Purchase(p As Dictionary(Of String, String), transIdTemp As String) As String
            Dim number As String = Get_(p, "CARD_NO")
            Dim expiry As String = Get_(p, "CARD_EXPIRY")
            Dim token As String = Get_(p, "CARD_TOKEN")
            Dim amount As Integer
            If Not Integer.TryParse(Get_(p, "AMOUNT"), amount) OrElse amount < 0 Then
                Return Pairs("RESPONSE_CODE", "13", "RESPONSE_TEXT", "Invalid amount")
            End If
            If token <> "" Then
                Dim issued As LedgerEntry = Ledger.FirstOrDefault(Function(e) e.CardToken = token)
                If issued Is Nothing Then Return Pairs("RESPONSE_CODE", "14", "RESPONSE_TEXT", "Unknown card token", "AMOUNT", CStr(amount))
                number = issued.CardNumber
            End If
            Dim code As String = "", text As String = ""
            If Not CheckCard(number, expiry, code, text) Then Return Pairs("RESPONSE_CODE", code, "RESPONSE_TEXT", text, "AMOUNT", CStr(amount))
            Dim gift As GiftCard = Nothing
            Dim isGift As Boolean = GiftCards.TryGetValue(number, gift)
            If isGift AndAlso gift.BalanceCents < amount Then
                Return Pairs("RESPONSE_CODE", "51", "RESPONSE_TEXT", "Insufficient funds", "CARD_BALANCE", CStr(gift.BalanceCents), "AMOUNT", CStr(amount))
            End If
            If isGift Then gift.BalanceCents -= amount
            Dim entry As New LedgerEntry With {.PayTransRef = NewRef(), .Kind = "PURCHASE", .CardNumber = number, .CardToken = CardToken(number),
                                               .AmountCents = amount, .TransIdTemp = transIdTemp}
            Ledger.Add(entry)
            Dim auth As String = _random.Next(100000, 999999).ToString()
            Dim cardType As String = If(isGift, "GIFTCARD", CardTypeOf(number))
            Dim receipt As String = SalesServerCore.Fields("documentType", "CardReceipt", "Merchant", _merchant(), "Date", entry.Stamp.ToString("yyyyMMddHHmmss"),
                                                           "CardType", cardType, "CardNumber", number.Substring(0, 6) & New String("."c, number.Length - 10) & number.Substring(number.Length - 4),
                                                           "Amount", SalesServerCore.Money(amount), "AuthCode", auth, "PaymentRef", entry.PayTransRef)
            Dim result As New List(Of String) From {
                "RESPONSE_CODE", "00", "RESPONSE_TEXT", "Approved", "AUTH_ID", auth, "AUTHORISATIONCODE", auth,
                "RETURN_PAYTRANSREF", entry.PayTransRef, "TRANSID", entry.PayTransRef,
                "CARD_TYPE", cardType, "CARD_CATEGORY", If(isGift, "GIFTCARD", "CREDIT"),
                "CARD_TOKEN", entry.CardToken, "AMOUNT", CStr(amount), "PRINT_STREAM", receipt}
            If isGift Then result.AddRange({"CARD_BALANCE", CStr(gift.BalanceCents), "CARD_EXPIRY", gift.Expiry})
            Return Pairs(result.ToArray())
        End Function

        Private Function Refund(p As Dictionary(Of String, String), transIdTemp As String) As String
            Dim number As String = Get_(p, "CARD_NO")
            Dim token As String = Get_(p, "CARD_TOKEN")
            Dim amount As Integer
            If Not Integer.TryParse(Get_(p, "AMOUNT"), amount) OrElse amount <= 0 Then
                Return Pairs("RESPONSE_CODE", "13", "RESPONSE_TEXT", "Invalid amount")
            End If
            ' The charges this refund may go back to: by token, else by the full card number.
            Dim matches As List(Of LedgerEntry)
            If token <> "" Then
                matches = Ledger.Where(Function(e) e.CardToken = token).ToList()
            ElseIf LuhnValid(number) Then
                matches = Ledger.Where(Function(e) e.CardNumber = number).ToList()
            Else
                Return Pairs("RESPONSE_CODE", "14", "RESPONSE_TEXT", "Card not identified for refund")
            End If
            Dim net As Integer = matches.Where(Function(e) Not e.Voided).Sum(Function(e) If(e.Kind = "PURCHASE", e.AmountCents, -e.AmountCents))
            If matches.Count = 0 OrElse net < amount Then
                Return Pairs("RESPONSE_CODE", "12", "RESPONSE_TEXT", String.Format("Refund exceeds the card's charges ({0} cents left)", Math.Max(0, net)))
            End If
            Dim cardNumber As String = matches(0).CardNumber
            Dim gift As GiftCard = Nothing
            Dim isGift As Boolean = GiftCards.TryGetValue(cardNumber, gift)
            If isGift Then gift.BalanceCents += amount
            Dim entry As New LedgerEntry With {.PayTransRef = NewRef(), .Kind = "REFUND", .CardNumber = cardNumber, .CardToken = matches(0).CardToken,
                                               .AmountCents = amount, .TransIdTemp = transIdTemp}
            Ledger.Add(entry)
            Dim result As New List(Of String) From {
                "RESPONSE_CODE", "00", "RESPONSE_TEXT", "Refunded", "AUTH_ID", _random.Next(100000, 999999).ToString(),
                "RETURN_PAYTRANSREF", entry.PayTransRef, "TRANSID", entry.PayTransRef,
                "CARD_TYPE", If(isGift, "GIFTCARD", CardTypeOf(cardNumber)), "CARD_TOKEN", entry.CardToken, "AMOUNT", CStr(amount)}
            If isGift Then result.AddRange({"CARD_BALANCE", CStr(gift.BalanceCents)})
            Return Pairs(result.ToArray())
        End Function

        Private Function Void(p As Dictionary(Of String, String)) As String
            Dim ref As String = Get_(p, "PAYMENT_TRANSNUMBER")
            Dim entry As LedgerEntry = Ledger.FirstOrDefault(Function(e) e.PayTransRef = ref AndAlso e.Kind = "PURCHASE")
            If entry Is Nothing Then Return Pairs("RESPONSE_CODE", "12", "RESPONSE_TEXT", "No such payment: " & ref)
            If entry.Voided Then Return Pairs("RESPONSE_CODE", "12", "RESPONSE_TEXT", "Payment already voided: " & ref)
            entry.Voided = True
            Dim gift As GiftCard = Nothing
            Dim result As New List(Of String) From {"RESPONSE_CODE", "00", "RESPONSE_TEXT", "Voided", "RETURN_PAYTRANSREF", ref, "AMOUNT", CStr(entry.AmountCents)}
            If GiftCards.TryGetValue(entry.CardNumber, gift) Then
                gift.BalanceCents += entry.AmountCents
                result.AddRange({"CARD_BALANCE", CStr(gift.BalanceCents)})
            End If
            Ledger.Add(New LedgerEntry With {.PayTransRef = NewRef(), .Kind = "VOID", .CardNumber = entry.CardNumber, .CardToken = entry.CardToken,
                                             .AmountCents = entry.AmountCents, .TransIdTemp = entry.TransIdTemp})
            Return Pairs(result.ToArray())
        End Function

        Private Function Balance(p As Dictionary(Of String, String)) As String
            Dim number As String = Get_(p, "CARD_NO")
            Dim gift As GiftCard = Nothing
            If Not GiftCards.TryGetValue(number, gift) Then
                Return Pairs("RESPONSE_CODE", "14", "RESPONSE_TEXT", "Not a gift card")
            End If
            Return Pairs("RESPONSE_CODE", "00", "RESPONSE_TEXT", "Balance", "CARD_TYPE", "GIFTCARD", "CARD_BALANCE", CStr(gift.BalanceCents), "CARD_EXPIRY", gift.Expiry)
        End Function

    End Class

End Namespace
