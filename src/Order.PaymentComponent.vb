Imports Calrevel.Connect.WebClient.VPL
Imports visVSSProxy
Imports Calrevel.SalesServer.Client.Seating
Imports Calrevel.Interpreters.WebLoyaltyInterpreter
Imports Calrevel.Connect.WebClient.Utility

Imports Calrevel.Connect.WebClient.Extensions
Imports Calrevel.Connect.WebClient.Mappers

Partial Public Class Order : Implements IDisposable


#Region " Payment "

    ''' <summary>
    ''' Make the Calrevel Payment request
    ''' </summary>
    ''' <param name="RequestType">Request Type - Debit or Credit</param>
    ''' <param name="PaymentValueinCents">Amount requested by the Customer in this</param>
    ''' <param name="PaymentWSCode">code for the cinema where the transaction takes place</param>
    ''' <param name="CardNumber">Credit Card Number</param>
    ''' <param name="CardType">Card Type - Not used but may differ in future</param>
    ''' <param name="CardExpiryMonth">Card Expiry Month</param>
    ''' <param name="CardExpiryYear">Card Expiry Year</param>
    ''' <param name="CardValidFromMonth">Valid From Month</param>
    ''' <param name="CardValidFromYear">Valid From Year</param>
    ''' <param name="CardIssueNumber">Card Issue Number</param>
    ''' <param name="CardCVC">CVC Number from the back of thew card</param>
    ''' <param name="UseRemotePayment">Use Remote (True)/Local (False) Payment comp</param>
    ''' <param name="oSalesSrvr">OUT - Sales Server Proxy</param>
    ''' <param name="TransIdTemp">Transaction ID to use to make the payment request</param>
    ''' <param name="PaymentExtraParams">IN/OUT - Extra fields to be sent to the Payment component - usually card holder and address details</param>
    ''' <param name="ExpectedExtraParams">Name of the Extra Params prodided in param PaymentExtraParams - semi-colon delimited</param>
    ''' <param name="AppId">The Id of the Application that is requesting the data - Usually config tool or session key - for logging</param>
    ''' <param name="Outcome">OUT - Optional Outcome - primarily for error messages</param>
    ''' <returns>Zero if OK otherwise negative error code - caller should check only for zero or not zero</returns>
    ''' <remarks>
    ''' PaymentValueinCents could be negative in the case of a giftcard being used to purchase
    ''' REQUIRES as a minimum the Sales Server interface method
    ''' Calrevel payment component is optional depedning on value of UseRemotePayment
    ''' ExpectedExtraParams Can be: CARD_HOLDER;CARD BILL_ADDR1;BILL_ADDR2;BILL_ADDR3;BILL_ADDR4;POSTCODE;TOWN;COUNTY;COUNTRY
    ''' </remarks>
    Friend Shared Function CalrevelPaymentRequest(ByVal RequestType As String, ByVal PaymentValueinCents As Long, _
                                               ByVal PaymentWSCode As String, ByVal CardNumber As String, _
                                               ByRef CardType As String, ByVal CardExpiryMonth As String, _
                                               ByVal CardExpiryYear As String, ByVal CardValidFromMonth As String, _
                                               ByVal CardValidFromYear As String, ByVal CardIssueNumber As String, _
                                               ByVal CardCVC As String, ByVal UseRemotePayment As Boolean, _
                                               ByRef oSalesSrvr As ISalesSrvrProxy, ByVal TransIdTemp As String, _
                                               ByRef PaymentExtraParams As Hashtable, ByVal ExpectedExtraParams As String, _
                                               ByVal AppId As String, ByRef Outcome As String) As Integer


        ' REQUIRES a Sales Server interface method
        ' Calrevel payment component is optional depedning on value of UseRemotePayment
        Dim sErrTxt As String = ""
        ' Return codes: 0 means approved. -3 means an exception or that the component could
        ' not be created. -6 means no reply data, and -13 means the local Request returned
        ' False. -14 means refused or no approval, and -17, -18 and -28 come from remote error
        ' codes as mapped below. PaymentExtraParams is read to build the request and is then
        ' updated with the reply fields.
        Dim sCardExpiry As String = ""
        Dim sValidFromCombined As String = ""
        Dim sPayParams As String = ""
        Dim sReturnString As String = ""
        Dim sFirstChar As String
        Dim oVPResponse As Integer
        Dim asVPRetData() As String
        Dim sRetDataName As String = ""
        Dim sRetData As String = ""
        Dim sErrDesc As String = ""
        Dim sErrCode As String = ""
        Dim aParam() As String
        Dim oVSSParamsDic As VSSParameters
        Dim bSetOK As Boolean = False
        Dim oParamDict As IDictionaryEnumerator

        oVSSParamsDic = Nothing
        Try
            ' Validate some key elements
            If CardExpiryYear.ToString <> "" Then
                ' Builds the expiry as YYYYMM. Year "27" becomes "2027", then month "3" is
                ' padded to "03", giving "202703". An empty year leaves only the month. A
                ' non-numeric month makes CLng throw, which returns -3.
                If CardExpiryYear.Length = 2 Then
                    '2 year digit - must be part of this year
                    sCardExpiry = "20" & CardExpiryYear
                Else
                    ' is a 4 char year
                    sCardExpiry = CardExpiryYear
                End If
            End If
            If CardExpiryMonth.ToString <> "" Then
                sCardExpiry = sCardExpiry & Format(CLng(CardExpiryMonth), "00")
            End If
            If CardValidFromYear.ToString <> "" Then
                ' Two-digit years 91 to 99 become 1991 to 1999, and every other two-digit
                ' value becomes 20xx, so "95" gives "1995" and "05" gives "2005". A year of
                ' any other length leaves only the month; for example, year "3" with month "7"
                ' gives "07".
                If CardValidFromYear.Length = 2 Then
                    ' year stated in terms of 2 digit year
                    If CLng(CardValidFromYear) > 90 And CLng(CardValidFromYear) <= 99 Then
                        'last century
                        sValidFromCombined = "19" & CardValidFromYear
                    Else
                        ' 2000s
                        sValidFromCombined = "20" & CardValidFromYear
                    End If
                ElseIf CardValidFromYear.Length = 4 Then
                    ' year states as 4 digit - use directly
                    sValidFromCombined = CardValidFromYear
                Else
                    ' unknown format
                End If
            End If
            If CardValidFromMonth.ToString <> "" Then
                sValidFromCombined = sValidFromCombined & Format(CLng(CardValidFromMonth), "00")
            End If
            ' Stored in the caller's table, which is passed ByRef. It is sent with the other
            ' extra params below and is still in that table after this returns.
            If CardCVC <> "" Then
                PaymentExtraParams.Item("CARD_CVC") = CardCVC
            End If

            ' The request string is a leading "|" followed by name|value| pairs, for example
            ' "|CARD_NO|...|AMOUNT|1250|CLIENT_ID|...|". A "|" in an extra param's value is sent
            ' as a space, so it cannot shift later pairs. A negative amount is written as, for example,
            ' "-500".
            sPayParams = "|"
            ' add params that are common to settle and reserve Sales/Web Server interfaces
            sPayParams = sPayParams & "CARD_NO" & "|" & CardNumber & "|"
            sPayParams = sPayParams & "CARD_EXPIRY" & "|" & sCardExpiry & "|"
            sPayParams = sPayParams & "AMOUNT" & "|" & CStr(PaymentValueinCents) & "|"
            sPayParams = sPayParams & "CLIENT_ID" & "|" & PaymentWSCode & "|"
            sPayParams = sPayParams & "CARD_VALID_FROM" & "|" & sValidFromCombined & "|"
            sPayParams = sPayParams & "CARD_ISSUE_NO" & "|" & CardIssueNumber & "|"
            ' optional extra params added here

            oParamDict = PaymentExtraParams.GetEnumerator
            ' Hashtable order is unspecified, so the extra params follow the fixed ones in no
            ' set order, and the receiver must match them by name.
            Do Until oParamDict.MoveNext = False
                sPayParams = sPayParams & oParamDict.Key & "|" & Replace(oParamDict.Value & "", "|", " ") & "|"
            Loop

            If UseRemotePayment Then
                ' use remote payment Sales Server interface
                ' divert to Sales Server
                Utility.InitVSSParams(oVSSParamsDic)
                ' Param2 carries the same fixed source name as the local component call
                ' further down, so both paths send the same request text.
                oVSSParamsDic.Param1 = RequestType
                oVSSParamsDic.Param2 = "CALREVEL_WEB"
                oVSSParamsDic.Param3 = sPayParams
                LogTrace("Order", "CalrevelPaymentRequest", $"PAYMENTREQUEST to SalesServer for TransIdTemp {TransIdTemp}")
                Dim logger = New Calrevel.Connect.WebClient.Loggers.DiagnosticLogger("PaymentRequest")
                ' The TransId key applies only to log entries written during ExecVSSCmd.
                Using (logger.WithKeyValue("TransId", TransIdTemp))
                    oVPResponse = oSalesSrvr.ExecVSSCmd(TransIdTemp, "PaymentRequest", oVSSParamsDic, sReturnString, Outcome)
                End Using
                LogTrace("Order", "CalrevelPaymentRequest", $"PAYMENTREQUEST to SalesServer for TransIdTemp {TransIdTemp} completed with status {oVPResponse}")
                ' Error tokens are matched anywhere in the split reply, and the following
                ' element is taken as the value. A token in the last slot raises
                ' IndexOutOfRangeException and ends in -3. Hashtable.Add throws if the key
                ' already exists, so a table that still holds PAYMENT_ERROR_CODE or
                ' PAYMENT_ERROR_DESCRIPTION also ends in -3.
                If oVPResponse <> 0 Then
                    ' failed
                    asVPRetData = sReturnString.Split(CChar("|"))
                    For iDataCounter As Integer = 0 To asVPRetData.GetUpperBound(0)
                        If asVPRetData(iDataCounter) = "ERROR_DESCRIPTION" Then
                            Outcome = asVPRetData(iDataCounter + 1)
                            PaymentExtraParams.Add("PAYMENT_ERROR_DESCRIPTION", Outcome)
                        End If
                        If asVPRetData(iDataCounter) = "ERROR_CODE" Then
                            sErrCode = asVPRetData(iDataCounter + 1)
                            PaymentExtraParams.Add("PAYMENT_ERROR_CODE", sErrCode)
                        End If
                    Next

                    ' Maps the gateway error code to a return value. A leading digit gives
                    ' -14, and a "VPM" prefix in any case gives -17. Exactly "VCWEB-1000"
                    ' gives -28. Anything else, including an empty or missing code, gives -18.
                    If IsNumeric(Left(sErrCode, 1)) Then
                        ' Numaric error - assume payment refused
                        Return -14
                    Else
                        ' not a number
                        If UCase(Left(sErrCode, 3)) = "VPM" Then
                            ' PAymetn manager error
                            Return -17
                        Else
                            If sErrCode = "VCWEB-1000" Then
                                ' VCWEB-1000 Web role unauthorised
                                Return -28
                            Else
                                ' Unknown Error
                                Return -18
                            End If
                        End If
                    End If
                Else
                    ' A zero status with no reply data is treated as a failure, not as
                    ' approval.
                    If sReturnString.Length = 0 Then
                        Outcome = "Error No Return Data From Remote Payment Request"
                        Return -6
                    End If


                    ' vspstart vspend for spaces
                    ' returns "OK"
                    sFirstChar = Left(sReturnString, 1)
                    For i As Integer = 1 To 6
                        sReturnString = sReturnString.Substring(CInt(sReturnString.IndexOf(sFirstChar) + 1))
                    Next
                End If
            Else
                ' use local payment component
                ' DIRECT CALL MUST RETURN EXACT COPY OF OLD COMPONENT
                Dim objVP As Object
                Try
                    ' Late-bound COM call, so the component must be registered on the machine
                    ' running this code, or CreateObject throws and -3 is returned.
                    objVP = CreateObject("CalrevelPayment.PMAppInterfaceV2")

                    ' Request returns False on failure and fills sReturnString through the
                    ' by-reference argument.
                    If Not objVP.Request(RequestType, "CALREVEL_WEB", sPayParams, sReturnString) Then
                        ' failed
                        Outcome = "Error Executing Payment Request"
                        ErrorMgr(-13, Outcome, "Order.CalrevelPaymentRequest", AppId)
                        Return -13
                    End If
                Catch excCreate As Exception
                    ErrorMgr(-3, "Could Not Create Calrevel Payment Component: " _
                             & excCreate.Message.ToString, "Order.CalrevelPaymentRequest", AppId)
                    Return -3
                Finally
                    ' Runs on every exit, including the Returns above, so the COM reference is
                    ' released even when Request fails. If CreateObject threw, objVP is still
                    ' Nothing and nothing is released.
                    If Not objVP Is Nothing Then
                        If System.Runtime.InteropServices.Marshal.IsComObject(objVP) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objVP)
                        objVP = Nothing
                    End If
                End Try
            End If

            ' Both paths reach here. Exactly one leading character is dropped. The remote
            ' reply has already been shortened above, but the local reply has not. After this,
            ' the parse below expects a name at every even index, starting at 0.
            If sReturnString.Length > 0 Then
                ' remove the "OK" token
                ' vspstart vspend for spaces
                sReturnString = Right(sReturnString, sReturnString.Length - 1)
            Else
                ' oops no data
                Outcome = "Error No Return Data From Remote Payment Request"
                Return -6
            End If

            ' Now parse the return parameters

            Dim asParamArray() As String = ExpectedExtraParams.Split(CChar(";"))

            ' ExpectedExtraParams must not be Nothing, because the Split above would throw and
            ' return -3. An empty string splits to a single empty name.
            aParam = sReturnString.Split(CChar("|"))

            ' Fields are read as name/value pairs, with names at even indexes. A name in the
            ' last slot has no value. The named branches below swallow that
            ' IndexOutOfRangeException, but the RESPONSE_CODE check does not, so that case
            ' ends in the outer Catch with -3.
            For iDataCounter = 0 To aParam.GetUpperBound(0) Step 2
                If aParam(iDataCounter) = "RESPONSE_CODE" Then
                    ' Anything other than exactly "00" is a rejection, including "0" or " 00".
                    ' Parsing continues over the remaining pairs, so later fields such as
                    ' AUTH_ID are still recorded.
                    If aParam(iDataCounter + 1) <> "00" Then
                        ' reject
                        ' This should be one of the Response Code to be expected and catered for
                        ' This is possibly where we could develop response table to code response codes
                        ' as per error code messages reported back in text.  Would allow more flexibility
                        ' in display errors to web users.
                        ' -1 Reference which key to use to look up error response on return

                        'Add these params to the log
                        ' as params are taken direct form the payment Component/PaymentGAteway
                        ' Whe can be confident they will bee unique and therefore present no danger
                        ' to destruction of other values within the table that are still required
                        ' by calling program or later versions of web server.
                        ' WARNING Each call to Order.PaymentConfirm only logs ONE value for each Param.
                        '         Therefore a Reserve followed by a settlement will only log the last
                        '         values added to the Param colleciton.
                        If PaymentExtraParams.ContainsKey("PAYMENT_ERROR_CODE") Then
                            ' These keys are updated in place, unlike the remote-error path
                            ' above, so a table that already holds them does not throw here.
                            PaymentExtraParams.Item("PAYMENT_ERROR_CODE") = aParam(iDataCounter + 1)
                        Else
                            PaymentExtraParams.Add("PAYMENT_ERROR_CODE", aParam(iDataCounter + 1))
                        End If
                        ' Searches the whole reply, so RESPONSE_TEXT may come before or after
                        ' RESPONSE_CODE. Only its first occurrence is used.
                        For iDataCounter2 = 0 To aParam.GetUpperBound(0) Step 2
                            If aParam(iDataCounter2) = "RESPONSE_TEXT" Then
                                Outcome = aParam(iDataCounter2 + 1)
                                If PaymentExtraParams.ContainsKey("PAYMENT_ERROR_DESCRIPTION") Then
                                    PaymentExtraParams.Item("PAYMENT_ERROR_DESCRIPTION") = Outcome
                                Else
                                    PaymentExtraParams.Add("PAYMENT_ERROR_DESCRIPTION", Outcome)
                                End If
                                Exit For
                            End If
                        Next
                        ' Cleared on rejection, so the caller gets the gateway text only
                        ' through PAYMENT_ERROR_DESCRIPTION, not through Outcome.
                        Outcome = ""
                        CalrevelPaymentRequest = -14
                    Else
                        ' passed
                        CalrevelPaymentRequest = 0
                        bSetOK = True
                    End If
                Else
                    ' Handle other parameter pairs if necessary
                    If aParam(iDataCounter) = "RESPONSE_TEXT" Then
                        ' RESPONSE_TEXT is read only by the rejection search above. Skipping
                        ' it here keeps it out of the caller-field matching below.
                        Continue For
                    ElseIf aParam(iDataCounter) = "AMOUNT" Then
                        ' Log request amount - VisaUK amount can be different from the PaymentValueinCents value sent
                        Try
                            ' Empty values are not stored, so any value the caller's table
                            ' already holds under that key is kept. The Try swallows the case
                            ' of a name with no value after it.
                            If aParam(iDataCounter + 1) <> "" Then
                                If PaymentExtraParams.ContainsKey("AMOUNT") Then
                                    PaymentExtraParams.Item("AMOUNT") = aParam(iDataCounter + 1)
                                Else
                                    PaymentExtraParams.Add("AMOUNT", aParam(iDataCounter + 1))
                                End If
                            End If
                        Catch
                        End Try
                    ElseIf aParam(iDataCounter) = "CASH_AMOUNT" Then
                        ' Log request cash_amount - in case the caller has to refund any amounts in the case
                        ' of a split tender transaction
                        Try
                            If aParam(iDataCounter + 1) <> "" Then
                                If PaymentExtraParams.ContainsKey("CASH_AMOUNT") Then
                                    PaymentExtraParams.Item("CASH_AMOUNT") = aParam(iDataCounter + 1)
                                Else
                                    PaymentExtraParams.Add("CASH_AMOUNT", aParam(iDataCounter + 1))
                                End If
                            End If
                        Catch
                        End Try
                    ElseIf aParam(iDataCounter) = "CARD_TYPE" Then
                        ' If the card Type is returned set the Value var up to return it
                        Try
                            If aParam(iDataCounter + 1) <> "" Then
                                ' CardType is passed by reference and is changed only when the
                                ' reply has a non-empty CARD_TYPE.
                                CardType = aParam(iDataCounter + 1)
                            End If
                        Catch
                        End Try
                    ElseIf aParam(iDataCounter) = "RETURN_PAYTRANSREF" Then
                        ' Delta sends back this to be logged in the Payment table so log it
                        ' If the card Type is returned set the Value var up to return it
                        Try
                            If aParam(iDataCounter + 1) <> "" Then
                                If PaymentExtraParams.ContainsKey("RETURN_PAYTRANSREF") Then
                                    PaymentExtraParams.Item("RETURN_PAYTRANSREF") = aParam(iDataCounter + 1)
                                Else
                                    PaymentExtraParams.Add("RETURN_PAYTRANSREF", aParam(iDataCounter + 1))
                                End If
                            End If
                        Catch
                        End Try
                    ElseIf aParam(iDataCounter) = "CARD_CATEGORY" Then
                        ' If the card category is capture (International Card) log it
                        Try
                            If aParam(iDataCounter + 1) <> "" Then
                                If PaymentExtraParams.ContainsKey("CARD_CATEGORY") Then
                                    PaymentExtraParams.Item("CARD_CATEGORY") = aParam(iDataCounter + 1)
                                Else
                                    PaymentExtraParams.Add("CARD_CATEGORY", aParam(iDataCounter + 1))
                                End If
                            End If
                        Catch
                        End Try
                    ElseIf aParam(iDataCounter) = "PRINT_STREAM" Then
                        ' Delta send pritn stream back if error occurs? We will log it in the db as well
                        Try
                            If aParam(iDataCounter + 1) <> "" Then
                                If PaymentExtraParams.ContainsKey("PRINT_STREAM") Then
                                    PaymentExtraParams.Item("PRINT_STREAM") = aParam(iDataCounter + 1)
                                Else
                                    PaymentExtraParams.Add("PRINT_STREAM", aParam(iDataCounter + 1))
                                End If
                            End If
                        Catch
                        End Try
                    ElseIf aParam(iDataCounter) = "PA_REQ" Then
                        ' Verified By VISA Payment Auth request - to be sent over to banks ACS Server
                        Try
                            If aParam(iDataCounter + 1) <> "" Then
                                If PaymentExtraParams.ContainsKey("PA_REQ") Then
                                    PaymentExtraParams.Item("PA_REQ") = aParam(iDataCounter + 1)
                                Else
                                    PaymentExtraParams.Add("PA_REQ", aParam(iDataCounter + 1))
                                End If
                            End If
                        Catch
                        End Try
                    ElseIf aParam(iDataCounter) = "AUTH_ID" Then
                        ' Verified By VISA - to be logged in The Web Payment Report
                        Try
                            If aParam(iDataCounter + 1) <> "" Then
                                If PaymentExtraParams.ContainsKey("AUTH_ID") Then
                                    PaymentExtraParams.Item("AUTH_ID") = aParam(iDataCounter + 1)
                                Else
                                    PaymentExtraParams.Add("AUTH_ID", aParam(iDataCounter + 1))
                                End If
                            End If
                        Catch
                        End Try

                    ElseIf aParam(iDataCounter) = "ACS_URL" Then
                        ' Verified By VISA Payment Auth request - to be sent over to banks ACS Server
                        Try
                            If aParam(iDataCounter + 1) <> "" Then
                                If PaymentExtraParams.ContainsKey("ACS_URL") Then
                                    PaymentExtraParams.Item("ACS_URL") = aParam(iDataCounter + 1)
                                Else
                                    PaymentExtraParams.Add("ACS_URL", aParam(iDataCounter + 1))
                                End If
                            End If
                        Catch
                        End Try
                    ElseIf aParam(iDataCounter) = "AUTHORISATIONCODE" Then
                        'log the authcode in the webpayment table which is passed in the paramLog object
                        Try
                            If aParam(iDataCounter + 1) <> "" Then
                                If PaymentExtraParams.ContainsKey("AUTHORISATIONCODE") Then
                                    PaymentExtraParams.Item("AUTHORISATIONCODE") = aParam(iDataCounter + 1)
                                Else
                                    PaymentExtraParams.Add("AUTHORISATIONCODE", aParam(iDataCounter + 1))
                                End If
                            End If
                        Catch
                        End Try
                    ElseIf aParam(iDataCounter) = "TRANSID" Then
                        'log the TRANSID in the webpayment table which is passed in the paramLog object
                        Try
                            If aParam(iDataCounter + 1) <> "" Then
                                If PaymentExtraParams.ContainsKey("TRANSID") Then
                                    PaymentExtraParams.Item("TRANSID") = aParam(iDataCounter + 1)
                                Else
                                    PaymentExtraParams.Add("TRANSID", aParam(iDataCounter + 1))
                                End If
                            End If
                        Catch
                        End Try

                    ElseIf aParam(iDataCounter) = "EFTSN" Then
                        'log the EFTSN in the webpayment table which is passed in the paramLog object
                        Try
                            If aParam(iDataCounter + 1) <> "" Then
                                If PaymentExtraParams.ContainsKey("EFTSN") Then
                                    PaymentExtraParams.Item("EFTSN") = aParam(iDataCounter + 1)
                                Else
                                    PaymentExtraParams.Add("EFTSN", aParam(iDataCounter + 1))
                                End If
                            End If
                        Catch
                        End Try
                    ElseIf aParam(iDataCounter) = "CONFIRMCMD" Then
                        'log the CONFIRMCMD in the webpayment table which is passed in the paramLog object
                        Try
                            If aParam(iDataCounter + 1) <> "" Then
                                If PaymentExtraParams.ContainsKey("CONFIRMCMD") Then
                                    PaymentExtraParams.Item("CONFIRMCMD") = aParam(iDataCounter + 1)
                                Else
                                    PaymentExtraParams.Add("CONFIRMCMD", aParam(iDataCounter + 1))
                                End If
                            End If
                        Catch
                        End Try
                    ElseIf aParam(iDataCounter) = "CONTACTREF" Then
                        'log the CONTACTREF in the webpayment table which is passed in the paramLog object
                        Try
                            If aParam(iDataCounter + 1) <> "" Then
                                If PaymentExtraParams.ContainsKey("CONTACTREF") Then
                                    PaymentExtraParams.Item("CONTACTREF") = aParam(iDataCounter + 1)
                                Else
                                    PaymentExtraParams.Add("CONTACTREF", aParam(iDataCounter + 1))
                                End If
                            End If
                        Catch
                        End Try
                    ElseIf aParam(iDataCounter) = "CARD_BALANCE" Then
                        ' CARD_BALANCE in the webpayment table which is passed in the paramLog object
                        Try
                            If aParam(iDataCounter + 1) <> "" Then
                                If PaymentExtraParams.ContainsKey("CARD_BALANCE") Then
                                    PaymentExtraParams.Item("CARD_BALANCE") = aParam(iDataCounter + 1)
                                Else
                                    PaymentExtraParams.Add("CARD_BALANCE", aParam(iDataCounter + 1))
                                End If
                            End If
                        Catch
                        End Try
                    ElseIf aParam(iDataCounter) = "CARD_TOKEN" Then
                        ' CARD_TOKEN in the webpayment table which is passed in the paramLog object
                        Try
                            If aParam(iDataCounter + 1) <> "" Then
                                If PaymentExtraParams.ContainsKey("CARD_TOKEN") Then
                                    PaymentExtraParams.Item("CARD_TOKEN") = aParam(iDataCounter + 1)
                                Else
                                    PaymentExtraParams.Add("CARD_TOKEN", aParam(iDataCounter + 1))
                                End If
                            End If
                        Catch
                        End Try
                    Else
                        ' Handle other extra parameters requested by caller
                        For iFields = 0 To asParamArray.Length - 1

                            ' Names are compared exactly and case-sensitively. Names already
                            ' handled by a fixed branch above, such as AMOUNT, never reach
                            ' this loop even if the caller lists them. An empty expected name
                            ' matches the empty field left after a trailing "|", and the Try
                            ' swallows its missing value.
                            If aParam(iDataCounter) = asParamArray(iFields) Then
                                ' This is one of the additional params expected by Caller Session (if any) so log them in the webpayment table
                                Try
                                    If aParam(iDataCounter + 1) <> "" Then
                                        If PaymentExtraParams.ContainsKey(asParamArray(iFields)) Then
                                            PaymentExtraParams.Item(asParamArray(iFields)) = aParam(iDataCounter + 1)
                                        Else
                                            PaymentExtraParams.Add(asParamArray(iFields), aParam(iDataCounter + 1))
                                        End If
                                    End If
                                Catch
                                End Try
                            End If
                        Next
                    End If
                End If
            Next

            ' The result depends only on bSetOK; these Returns replace the values assigned to
            ' CalrevelPaymentRequest inside the loop. A reply with no RESPONSE_CODE pair
            ' returns -14.
            If bSetOK = True Then
                Return 0
            Else
                Return -14
            End If

        Catch excCalrevelPay As Exception
            ' Every failure not handled above returns -3 with the exception message in
            ' Outcome. This includes bad month or year text, a Nothing table, and out-of-range
            ' indexes.
            Outcome = excCalrevelPay.Message.ToString
            Return -3
        Finally
        End Try
    End Function


    ''' <summary>
    ''' Log the results of a calrevel payment
    ''' </summary>
    ''' <param name="CalrevelPaymentTransNumber">This should be the Calrevel payment component TransNumber as this is required for reversal/refund</param>
    ''' <param name="BankTransNumber">from the returned param string</param>
    ''' <param name="AuthCode">from the returned param string</param>
    ''' <param name="ResponseCode">'00' or some other soft failure code</param>
    ''' <param name="ConnectorName">The name of the bank connector used for the transaction</param>
    ''' <param name="PaymentValueinCents">The value of the transaction in cents</param>
    ''' <param name="ClientId">The id of the cinema where the transaction took place</param>
    ''' <param name="CardNumber">The 16 digit card number</param>
    ''' <param name="UseRemotePayment">Use Remote (True)/Local (False) Payment comp</param>
    ''' <param name="CardType">The type of card (Visa, MasterCard, Switch etc... )</param>
    ''' <param name="PaymentLogExtraParams">Extra params to be logged</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LogWebPaymentRequest(ByVal CalrevelPaymentTransNumber As String, ByVal BankTransNumber As String, ByVal AuthCode As String, ByVal ResponseCode As String, _
    ByVal ConnectorName As String, ByVal PaymentValueinCents As Long, ByVal ClientId As String, _
    ByVal CardNumber As String, ByVal UseRemotePayment As Boolean, ByVal CardType As String, ByRef PaymentLogExtraParams As Hashtable) As Boolean

        ' If the client cannot be created, the error is logged and vssClient stays Nothing.
        ' The history call below still runs with it.
        Dim clientFactory As Vss.VssClientFactory
        Dim vssClient As IVSSClient

        Try
            clientFactory = New Vss.VssClientFactory(moData, msClientID, _enableSalesServerDecompression)
            vssClient = clientFactory.Create(msCinemaID)
        Catch e As Exception
            Utility.ErrorMgr(-1, "Could not Log Web Payment Request - Sales Server unreachable", "Order.CalrevelPaymentRequest", msConfigUtilAppName)
        End Try


        Dim response As LogWebPaymentResponse = Services.WebPaymentHistoryService.LogWebPaymentRequest(TransIdTemp, vssClient, PaymentValueinCents, CalrevelPaymentTransNumber, _
                                                    BankTransNumber, AuthCode, ConnectorName, CardNumber, _
                                                    ClientId, ResponseCode, CardType, PaymentLogExtraParams, UseRemotePayment)

        Return HandleLogWebPaymentResponse(response)
    End Function

    ''' <summary>
    ''' A Nothing response counts as success. Only a non-null failed response is passed to
    ''' ErrorMgr with its own code and returns False.
    ''' </summary>
    Private Function HandleLogWebPaymentResponse(response As LogWebPaymentResponse) As Boolean
        If response IsNot Nothing AndAlso Not response.Succeeded Then
            Utility.ErrorMgr(response.ResponseCode, response.ErrorMessage, "Order.CalrevelPaymentRequest", msConfigUtilAppName)
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' Confirms the payment and books the seats, concessions etc
    ''' </summary>
    ''' <param name="oSalesSrvr"></param>
    ''' <param name="BookingName"></param>
    ''' <param name="PayDataCollection"></param>
    ''' <param name="PaymentValueinCents"></param>
    ''' <param name="CardNumber"></param>
    ''' <param name="Outcome"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' 
    ''' If the transaction is an unpaid and/or unreserved booking, this method will make the booking, otherwise
    ''' calling BookComplete tells the svr to commit the paid and/or reserved booking. The data to be booked should
    ''' have been acquired and stored previously using the GetBookingDetails method, so after this call,
    ''' product delivery can be executed.
    ''' 
    ''' In the case where the confirmation is failed by config tool, control will be passed immediately back to the caller,
    ''' rather than executing the payment confirmation code.
    ''' 
    ''' </remarks>
    Friend Function PaymentConfirm(ByRef oSalesSrvr As ISalesSrvrProxy, ByVal BookingName As String, ByVal UnpaidBooking As Boolean, ByRef PayDataCollection() As PaymentData, ByRef PayData As PaymentData, ByVal PaymentValueinCents As Integer, _
                            ByVal CardNumber As String, ByVal CardType As String, ByVal CardExpiryMonth As String, ByVal CardExpiryYear As String, _
                            ByVal CardHash As String, ByVal PaymentExtraParams As Collections.Hashtable, ByVal userLanguageTag As String, ByRef Outcome As String) As Integer

        ' Offline transactions report success without any sales server call.
        If IsOfflineTransaction Then
            Return 0
        End If

        ' When PaymentConfirmed is already True, a repeated call returns 0 without confirming
        ' again.
        If PaymentConfirmed Then
            'PaymentConfirm already called on this order
            Return 0
        End If

        Dim salesServerBookingType As visVSSProxy.DataTypes.BookingType
        Dim iRetVal As Integer
        Dim spdher As ExtendedVSSResponse

        Dim vssClient As IVSSClient = Nothing

        ' On failure, TryCreateVssClient supplies the return code in iRetVal and may set
        ' Outcome. ConfirmPayment is not reached.
        If Not TryCreateVssClient(UnpaidBooking, BookingName, PayDataCollection, Outcome, vssClient, iRetVal) Then
            Return iRetVal
        End If

        salesServerBookingType = GetSalesServerBookingType(PayDataCollection, UnpaidBooking, Outcome)

        Dim logger = New Calrevel.Connect.WebClient.Loggers.DiagnosticLogger("PaymentOkEx")
        ' The UserSessionId and TransIdTemp keys apply only to log entries written during
        ' ConfirmPayment.
        Using (logger.WithKeyValue("UserSessionId", UserId).WithKeyValue("TransIdTemp", TransIdTemp))
            spdher = Vss.PaymentConfirmation.ConfirmPayment(msTransIdTemp, salesServerBookingType, BookingName, PaymentValueinCents, PayData, oSalesSrvr.CinemaAllowsVoucherRedemption, CardNumber, _
                                              CardType, CardExpiryMonth, CardExpiryYear, PaymentExtraParams, CardHash, userLanguageTag, vssClient, msCustPhone, CustomerEmail, PickupComments, CustomerPickupName)
        End Using

        ' The return value and Outcome come from HandlePaymentOkResponse, based on spdher.
        Return HandlePaymentOkResponse(PayDataCollection, UnpaidBooking, Outcome, BookingName, spdher)
    End Function

#End Region


End Class
