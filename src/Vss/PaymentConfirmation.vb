' Confirms a payment with the sales server by calling PaymentOkEx on a supplied VSS client. The
' call passes a pipe-delimited payment data string built from the card details and the PaymentData
' record. ConfirmPayment settles the amount and the voucher flag, then relies on
' BuildPaymentOkPaymentDataString, which fills each blank argument from PaymentData before
' appending KEY|value| pairs. The sales server's reply is returned unchanged and is not inspected
' here.
Imports System.Text
Imports Calrevel.EL

Namespace Vss
Public Class PaymentConfirmation

    Public Shared Function ConfirmPayment(ByVal transIdTemp As String, ByVal bookingType As visVSSProxy.DataTypes.BookingType, ByVal BookingName As String, ByVal PaymentValueinCents As Integer, ByRef PayData As PaymentData, ByVal cinemaAllowsVoucherRedemption As Boolean, ByVal CardNumber As String, ByVal CardType As String, ByVal CardExpiryMonth As String, ByVal CardExpiryYear As String, ByVal PaymentExtraParams As Hashtable, ByVal CardHash As String, ByVal userLanguageTag As String, ByVal vssClient As visVSSProxy.IVSSClient, CustomerPhone As String, CustomerEmail As String, PickupComments As String, CustomerPickupName As String) As visVSSProxy.ExtendedVSSResponse
        Dim vssreply As visVSSProxy.ExtendedVSSResponse

        ' Confirm payment (blocked)? (Not using ticket buttons stuff in Skin object)
        If PaymentValueinCents = 0 Then PaymentValueinCents = CInt(PayData.PaymentValueinCents)

        ' Voucher redemption is sent as "Y" when the cinema allows it and as an empty string
        ' otherwise.
        Dim voucherRedeemFlag As String = ""
        If cinemaAllowsVoucherRedemption Then voucherRedeemFlag = "Y"

        ' Create PaymentOk structure a la VSS
        Dim PaymentOkPaymentData As String = BuildPaymentOkPaymentDataString(CardNumber, PayData, BookingName, CardType, CardExpiryMonth, CardExpiryYear, PaymentExtraParams, CardHash, userLanguageTag, CustomerPhone, CustomerEmail, PickupComments, CustomerPickupName)

        vssreply = vssClient.PaymentOkEx(transIdTemp, PaymentValueinCents, bookingType, PaymentOkPaymentData, voucherRedeemFlag)

        Return vssreply
    End Function

    ''' <summary>
    ''' Produces a string that opens with "|" and ends every key and every value with "|", for
    ''' example "|PAYMENTCATEGORY|CREDIT|CARDNUMBER|CASH|CARDTYPE|...". Free-text fields such as the
    ''' card name, phone, email, comments and pickup name have "|" replaced with a space so they
    ''' cannot break the delimiting.
    ''' </summary>
    Private Shared Function BuildPaymentOkPaymentDataString(ByVal CardNumber As String, ByRef PayData As PaymentData, ByVal BookingName As String, ByVal CardType As String, ByVal CardExpiryMonth As String, ByVal CardExpiryYear As String, ByVal PaymentExtraParams As Hashtable, ByVal CardHash As String, ByVal userLanguageTag As String, CustomerPhone As String, CustomerEmail As String, PickupComments As String, CustomerPickupName As String) As String

        Dim PaymentOkPaymentData As New StringBuilder
        Dim contained_formatted_expirydate As Boolean

        ' Explicit arguments win. An empty string falls back to the value held on PayData, while
        ' the extra params fall back only when they are Nothing.
        If CardType = "" Then CardType = PayData.CardType
        If CardExpiryMonth = "" Then CardExpiryMonth = PayData.CardExpiryMonth
        If CardExpiryYear = "" Then CardExpiryYear = PayData.CardExpiryYear

        If PaymentExtraParams Is Nothing Then PaymentExtraParams = PayData.PaymentExtraParams

        ' With no card number from either source, the payment is sent as "CASH".
        If CardNumber = "" Then
            If PayData.CardNumber = "" Then CardNumber = "CASH" Else CardNumber = PayData.CardNumber
        End If

        Dim authCode As String
        ' The bank reference takes precedence as the auth code. The RETURN_PAYTRANSREF extra param
        ' is used only when the bank reference is empty.
        If Not String.IsNullOrEmpty(PayData.BankReference) Then
            authCode = PayData.BankReference
        Else
            authCode = CStr(Utility.Nz(PaymentExtraParams("RETURN_PAYTRANSREF"), ""))
        End If

        ' Exactly one of PAYMENTCATEGORY or PAYTYPECODE is written. The type code is used when
        ' present; otherwise the category worked out below is used, with CREDIT substituted when
        ' it comes out empty.
        Dim paymentCategory As String
        ' Use the type code if the category is not supplied
        If PayData.PaymentTypeCode = "" Then
            ' Payment category
            paymentCategory = CStr(Utility.Nz(PaymentExtraParams("CARD_CATEGORY"), PayData.PaymentTenderCategory))
            If paymentCategory = "" Then paymentCategory = "CREDIT"
            PaymentOkPaymentData.Append("|PAYMENTCATEGORY|" & paymentCategory & "|")
        Else
            PaymentOkPaymentData.Append("|PAYTYPECODE|" & PayData.PaymentTypeCode & "|")
        End If
        ' Payment card no
        ' Payment card name(owner)
        PaymentOkPaymentData.Append("CARDNUMBER|" & CardNumber & "|" & "CARDTYPE|" & CardType & "|" & "CARDNAME|" & Replace(IIf(PayData.NameOnCard = "", BookingName, PayData.NameOnCard) & "", "|", " ") & "|")

        ' CARDEXPIRY is written when either part is non-blank, so a year with a blank month still
        ' produces an entry.
        contained_formatted_expirydate = (Not String.IsNullOrWhiteSpace(CardExpiryMonth)) OrElse (Not String.IsNullOrWhiteSpace(CardExpiryYear))

        If contained_formatted_expirydate Then
            ' In order to set correct data, ensure month has an absolute value or
            ' reset value if month is not numeric.
            CardExpiryMonth = CardExpiryMonth.Trim()
            ' A blank or non-numeric month becomes "00" so the conversion below cannot fail. For
            ' example, a month of " 7" with year "31" is written as "31/07".
            If Not IsNumeric(CardExpiryMonth) Then CardExpiryMonth = "00"

            Dim monthNumber As Integer = CType(CardExpiryMonth, Integer)
            CardExpiryMonth = Format$(monthNumber, "00") ' Format value with two characters e.g. 02
            Dim formattedExpiryDate As String
            formattedExpiryDate = CardExpiryYear & "/" & CardExpiryMonth
            ' Payment card expiry date yyyy/mm
            PaymentOkPaymentData.Append("CARDEXPIRY|" & formattedExpiryDate & "|")
        End If
        PaymentOkPaymentData.Append("CUSTPHONE|" & Replace(CustomerPhone & "", "|", " ") & "|")

        ' BOOKINGREF is always written, as Y or N taken from PayData.UseAsBookingRef.
        If PayData.UseAsBookingRef Then PaymentOkPaymentData.Append("BOOKINGREF|Y|") Else PaymentOkPaymentData.Append("BOOKINGREF|N|")

        PaymentOkPaymentData.Append("AUTHCODE|" & authCode & "|")

        If Not String.IsNullOrEmpty(CardHash) Then
            PaymentOkPaymentData.Append("CARD_HASH|" & CardHash & "|")
        End If
        If Not String.IsNullOrEmpty(PayData.CustomerTaxName) Then
            PaymentOkPaymentData.AppendFormat("CUSTOMERTAXNAME|{0}|", PayData.CustomerTaxName)
        End If
        If Not String.IsNullOrEmpty(PayData.CustomerTaxNumber) Then
            PaymentOkPaymentData.AppendFormat("CUSTOMERTAXNUMBER|{0}|", PayData.CustomerTaxNumber)
        End If
        If Not String.IsNullOrEmpty(CustomerEmail) Then
            PaymentOkPaymentData.AppendFormat("EMAIL|{0}|", Replace(CustomerEmail, "|", " "))
        End If
        If Not String.IsNullOrWhiteSpace(PickupComments) Then ' Send this to the sales server if not blank - for possible logging
            PaymentOkPaymentData.AppendFormat("BOOKINGCOMMENTS|{0}|", Replace(PickupComments, "|", " "))
        End If
        If Not String.IsNullOrWhiteSpace(CustomerPickupName) Then
            PaymentOkPaymentData.AppendFormat("BOOKINGPICKUPNAME|{0}|", Replace(CustomerPickupName, "|", " "))
        End If

        If Not String.IsNullOrWhiteSpace(userLanguageTag) Then
            PaymentOkPaymentData.AppendFormat("USERLANG|{0}|", userLanguageTag)
        End If

        ' Loyalty Information from to sales server payment data
        If String.Equals(PayData.PaymentTenderCategory, "LOYALTY", StringComparison.OrdinalIgnoreCase) Then
            ' Loyalty values are read from PayData's own extra params, not from the
            ' PaymentExtraParams argument.
            Dim balancetypeId = PayData.PaymentExtraParams("BALANCETYPEID")
            PaymentOkPaymentData.AppendFormat("LOYALTYBALANCETYPEID|{0}|", balancetypeId)
            ' The required value is scaled by 100 into a whole number, so 12.5 is sent as 1250.
            Dim loyaltyPointsCost As Long = CLng(PayData.PaymentExtraParams("VALUEREQUIRED") * 100)
            PaymentOkPaymentData.AppendFormat("LOYALTYPOINTSCOST|{0}|", loyaltyPointsCost)
        End If

        ' Added only when the key exists, so payments without a token omit the field.
        If PaymentExtraParams.ContainsKey("CARD_TOKEN") Then
            PaymentOkPaymentData.AppendFormat("CARD_TOKEN|{0}|", PaymentExtraParams("CARD_TOKEN"))
        End If

        Return PaymentOkPaymentData.ToString()
    End Function

End Class
End Namespace
