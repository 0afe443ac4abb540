Imports Calrevel.Connect.WebClient.Loggers
Imports visVSSProxy
Namespace Services
''' <summary>
''' Service for logging web transaction history on CalrevelIT database
''' </summary>
''' <remarks></remarks>
Public Class WebPaymentHistoryService

    ''' <summary>
    ''' Logs web payment request in CalrevelIT database for historic purposes
    ''' </summary>
    ''' <param name="calrevelPaymentTransNumber"></param>
    ''' <param name="bankTransNumber"></param>
    ''' <param name="connectorName"></param>
    ''' <param name="clientId"></param>
    ''' <param name="responseCode"></param>
    ''' <param name="cardNumber">The whole card number, partial card number or other unique identifier.
    ''' <para>For non-card payments this value may optionally be the receipt number, invoice number, or cheque number.</para></param>
    ''' <param name="cardType">For non-card payments this may optionally be "ACCOUNT", "CASH" or "CHEQUE".</param>
    ''' <param name="paymentLogExtraParams">Other content to add to the log record, specified as key/value combinations</param>
    ''' <param name="useRemotePayment">Uses the remote call (vssClient.PaymentRequest) instead of the local call (CalrevelPayment.PMAppInterfaceV2.Request)</param>
    ''' <param name="vssClient">V4 client for remote calls (IVSSClient.PaymentRequest)</param>
    Public Shared Function LogWebPaymentRequest(ByVal transIdTemp As String, ByVal vssClient As IVSSClient, ByVal paymentValueinCents As Long, ByVal calrevelPaymentTransNumber As String, ByVal bankTransNumber As String, ByVal authCode As String, ByVal connectorName As String, ByVal cardNumber As String, ByVal clientId As String, ByVal responseCode As String, ByVal cardType As String, ByVal paymentLogExtraParams As Hashtable, ByVal useRemotePayment As Boolean) As LogWebPaymentResponse
        ' Errors never leave this method as exceptions. Any failure, including one from the remote
        ' call, is returned as a Failure with code -3.
        Try
            Dim guidTag As String = ""
            Dim vppInterface As Object = Nothing
            Dim VSSInputData As String = BuildLogWebPaymentRequestData(paymentValueinCents, calrevelPaymentTransNumber, bankTransNumber, authCode, connectorName, cardNumber, clientId, responseCode, cardType, paymentLogExtraParams)

            If useRemotePayment Then
                ' The Using block disposes the diagnostic logger after the response is converted,
                ' even if PaymentRequest throws.
                Using diag = New DiagnosticLogger("PaymentRequest").WithKeyValue("TransId", transIdTemp)
                    Dim response = vssClient.PaymentRequest(transIdTemp, "LOGPAYMENTHISTORY", "CALREVEL_WEB", VSSInputData)
                    Return LogWebPaymentResponse.FromVssResponse(response)
                End Using
            Else

                Try
                    ' The component is created by ProgID with late binding, so an unregistered
                    ' component shows up only at run time and is caught below.
                    vppInterface = CreateObject("CalrevelPayment.PMAppInterfaceV2")
                    ' Only a False result counts as a failure. Any other result falls through to
                    ' Success.
                    If Not vppInterface.Request("LOGPAYMENTHISTORY", "CALREVEL_WEB", VSSInputData, guidTag) Then
                        Return LogWebPaymentResponse.Failure(-3, "Error Logging Web Payment Request.  Check VISTAIT tblPaymentLog for transaction details.")
                    End If
                Catch pmAppError As Exception
                    ' Exceptions from both creating the component and calling Request end up here.
                    Return LogWebPaymentResponse.Failure(-3, "Could Not Create Calrevel Payment Component: " + pmAppError.Message.ToString())
                Finally
                    ' The COM object is released on every path, including the early Returns, so it
                    ' is not held until garbage collection.
                    If Not IsNothing(vppInterface) Then
                        If System.Runtime.InteropServices.Marshal.IsComObject(vppInterface) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(vppInterface)
                        vppInterface = Nothing
                    End If
                End Try
            End If
            ' Reached only on the local path after Request succeeded. The remote path returns its
            ' own response above.
            Return LogWebPaymentResponse.Success()
        Catch ex As Exception
            Return LogWebPaymentResponse.Failure(-3, "Error Logging Web Payment Request - " + ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Builds data string to log web payment transactions to the payment log table on the CalrevelIT database
    ''' </summary>
    ''' <param name="calrevelPaymentTransNumber"></param>
    ''' <param name="bankTransNumber"></param>
    ''' <param name="connectorName"></param>
    ''' <param name="clientId"></param>
    ''' <param name="responseCode"></param>
    ''' <param name="cardNumber">The whole card number, partial card number or other unique identifier.
    ''' <para>For non-card payments this value may optionally be the receipt number, invoice number, or cheque number.</para></param>
    ''' <param name="cardType">For non-card payments this may optionally be "ACCOUNT", "CASH" or "CHEQUE".</param>
    ''' <param name="paymentLogExtraParams"></param>
    Private Shared Function BuildLogWebPaymentRequestData(ByVal paymentValueinCents As Long, ByVal calrevelPaymentTransNumber As String, ByVal bankTransNumber As String, ByVal authCode As String, ByVal connectorName As String, ByVal cardNumber As String, ByVal clientId As String, ByVal responseCode As String, ByVal cardType As String, ByVal paymentLogExtraParams As Hashtable) As String
        Dim returnLogData As String
        Dim enumerateExtraParams As IDictionaryEnumerator
        ' The record is a leading separator followed by KEY|VALUE| pairs, for example
        ' "|AMOUNT|1250|CLIENT_ID|...". A separator in an extra param's value is written as a
        ' space, so the key/value pairing cannot shift.
        Const ITEM_SEPARATOR As String = "|"

        ' Initialise variables
        returnLogData = ITEM_SEPARATOR

        ' Local server time as 14 digits, with no time zone.
        returnLogData = returnLogData & "DATETIME" & ITEM_SEPARATOR & Format(Now, "yyyyMMddHHmmss") & ITEM_SEPARATOR
        ' Whole cents, so a payment of 12.50 is written as 1250.
        returnLogData = returnLogData & "AMOUNT" & ITEM_SEPARATOR & paymentValueinCents & ITEM_SEPARATOR
        returnLogData = returnLogData & "VISTAPAYMENT_TRANSNUMBER" & ITEM_SEPARATOR & calrevelPaymentTransNumber & ITEM_SEPARATOR
        returnLogData = returnLogData & "BANK_TRANSNUMBER" & ITEM_SEPARATOR & bankTransNumber & ITEM_SEPARATOR
        returnLogData = returnLogData & "AUTHORISATIONCODE" & ITEM_SEPARATOR & authCode & ITEM_SEPARATOR
        returnLogData = returnLogData & "CONNECTORNAME" & ITEM_SEPARATOR & connectorName & ITEM_SEPARATOR
        ' Only the masked card number is written to the log.
        returnLogData = returnLogData & "CARD_NO" & ITEM_SEPARATOR & Utility.MaskCreditCardData(cardNumber) & ITEM_SEPARATOR
        returnLogData = returnLogData & "CLIENT_ID" & ITEM_SEPARATOR & clientId & ITEM_SEPARATOR
        returnLogData = returnLogData & "TRANSACTIONTYPE" & ITEM_SEPARATOR & "PURCHASE" & ITEM_SEPARATOR
        returnLogData = returnLogData & "RESPONSECODE" & ITEM_SEPARATOR & responseCode & ITEM_SEPARATOR

        ' Pass card type if provided (optional field)
        If Not String.IsNullOrEmpty(cardType) Then
            ' Card type is upper-cased so that "cash" and "CASH" are logged the same way.
            returnLogData = returnLogData & "CARDTYPE" & ITEM_SEPARATOR & cardType.ToUpper() & ITEM_SEPARATOR
        End If

        ' Append any additional parameters provided for the web payment record
        enumerateExtraParams = paymentLogExtraParams.GetEnumerator
        While enumerateExtraParams.MoveNext()
            ' The key match is exact and case-sensitive, so a key such as "order_content" would
            ' still be written.
            If enumerateExtraParams.Key.Equals("ORDER_CONTENT") Then
                ' Order content is not written to the payment log
                Continue While
            End If
            ' Hashtable order is not defined, so the extra pairs appear in no fixed order.
            returnLogData = returnLogData & (enumerateExtraParams.Key & ITEM_SEPARATOR & Replace(enumerateExtraParams.Value & "", ITEM_SEPARATOR, " ") & ITEM_SEPARATOR)
        End While

        Return returnLogData
    End Function

End Class
End Namespace
