Imports Calrevel.Connect.DTO
Imports System.Data.SqlClient
Imports Calrevel.Common

Partial Public NotInheritable Class DataServices
    Implements IDisposable

#Region "Class Variables"

    'vars used when calling updated DB functions
    '(BK-161) should be OK (3/16/2007)
    
#End Region
    
#Region "Methods"

    ''' <summary>
    ''' Creates a verification row for a change of email address.
    ''' </summary>
    ''' <param name="LoyaltyMembershipNumber">The member membership number for which the verification is being created.</param>
    ''' <param name="NewEmailAddress">The new email address.</param>
    ''' <param name="IsVerified">Indicates whether the request for changing email address is verified.</param>
    ''' <param name="VerificationCode">The verification code for the change of email address.</param>
    ''' <param name="Outcome">Outputs the success/failure message of the operation.</param>
    ''' <returns>True, if the operation succeeded.</returns>
    '''
    Public Function CreateLoyaltyMemberEmailChangeVerification(ByVal LoyaltyMembershipNumber As String, _
                              ByVal NewEmailAddress As String, _
                              ByVal IsVerified As Boolean, _
                              ByVal VerificationCode As String, _
                              ByRef Outcome As String) As Boolean

        Dim ds As DataSet
        Dim cmd As SqlCommand
        Dim parms(1, 3) As String
        Dim ConnectionString As String = ""
        Try

            ' VB string comparison treats Nothing as equal to "", so this first test already
            ' rejects both. Or evaluates both sides, which is harmless here because neither
            ' comparison throws.
            If LoyaltyMembershipNumber = "" Or LoyaltyMembershipNumber Is Nothing Then
                Outcome = "Must specify a Loyalty Membership Number."
                Return False
            End If

            If NewEmailAddress = "" Or NewEmailAddress Is Nothing Then
                Outcome = "Must specify an email address."
                Return False
            End If

            If Not (EstablishConnection(ConnectionString)) Then
                Outcome = "Could not establish a database connection."
                Return False
            End If

            Dim spName As String = "spCreateLoyaltyEmailChangeVerification"

            cmd = New SqlCommand()
            cmd.CommandType = System.Data.CommandType.StoredProcedure
            cmd.CommandText = spName
            With cmd.Parameters
                .Add("@LoyaltyMemberEmailChange_strLoyaltyMembershipNo", SqlDbType.VarChar)
                .Item("@LoyaltyMemberEmailChange_strLoyaltyMembershipNo").Value = LoyaltyMembershipNumber
                .Add("@LoyaltyMemberEmailChange_strNewEmailAddress", SqlDbType.NVarChar)
                .Item("@LoyaltyMemberEmailChange_strNewEmailAddress").Value = NewEmailAddress
                .Add("@LoyaltyMemberEmailChange_intVerified", SqlDbType.Int)
                ' The procedure takes the flag as an Int, so True is sent as 1 and False as 0.
                If IsVerified Then
                    .Item("@LoyaltyMemberEmailChange_intVerified").Value = 1
                Else
                    .Item("@LoyaltyMemberEmailChange_intVerified").Value = 0
                End If
                .Add("@LoyaltyMemberEmailChange_strVerificationCode", SqlDbType.NVarChar)
                ' VerificationCode is not checked above like the number and address. Utility.Nz is
                ' given DBNull.Value as its fallback for this parameter.
                .Item("@LoyaltyMemberEmailChange_strVerificationCode").Value = Utility.Nz(VerificationCode, DBNull.Value)
            End With

            ' A result of zero or less from ExecuteCmd counts as failure. A call that runs without
            ' an exception but yields zero still returns False.
            If ExecuteCmd(cmd, ConnectionString) <= 0 Then
                Outcome = "Could not execute the stored procedure with parameters (" & LoyaltyMembershipNumber & "," & NewEmailAddress & "," & IsVerified & "," & VerificationCode & ")."
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.CreateLoyaltyMemberEmailChangeVerification", msConfigUtilAppName)
            Return False

        Finally
            If (Not ds Is Nothing) Then
                ds.Dispose()
                ds = Nothing
            End If
            If (Not cmd Is Nothing) Then
                cmd = Nothing
            End If
            ' This Finally runs on every exit, including the validation returns above, so each
            ' call ends by disposing this instance. Treat a DataServices object as good for one
            ' method call only.
            Me.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Gets the details of a member for a change of email address.
    ''' </summary>
    ''' <param name="LoyaltyMembershipNumber">The loyalty membership number of the member whose detals are requested.</param>
    ''' <param name="Outcome">Outputs the success/failure message of the operation.</param>
    ''' <returns>Dataset of the details of a member for change of email address. Nothing, in case of failure.</returns>
    '''
    Public Function GetLoyaltyMemberEmailChangeVerification(ByVal LoyaltyMembershipNumber As String, _
                                                            ByRef Outcome As String) As DataSet


        Dim ConnectionString As String = ""
        ' Parms holds parameter names in row 0 and their values in row 1, one column per
        ' parameter. The bounds (1, 0) therefore give exactly one parameter.
        Dim Parms(1, 0) As String
        ' Outcome starts as OUT_OK and is overwritten only on failure paths, so a caller can
        ' compare it with "OK" after a normal return.
        Outcome = OUT_OK

        Try

            If Not (EstablishConnection(ConnectionString)) Then
                Outcome = "Could not establish a database connection:" & ConnectionString
                Return Nothing
            End If
            Parms(0, 0) = "@LoyaltyMemberEmailChange_strLoyaltyMembershipNo"
            Parms(1, 0) = LoyaltyMembershipNumber
            ' The Return expression is evaluated before the Finally block runs, so the DataSet is
            ' fetched before Me.Dispose is called.
            Return GetDataSet("spGetLoyaltyEmailChangeVerification", Parms, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetLoyaltyMemberEmailChangeVerification", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Updates the Loyalty email change verification parameters: Verified and Timeofrequest.
    ''' </summary>
    ''' <param name="LoyaltyMembershipNumber">The Loyalty membershipnumber of the member for which Loyalty email change verification is updated.</param>
    ''' <param name="NewEmailAddress">The new email address of the member</param>
    ''' <param name="TimeOfRequest">The time of request.</param>
    ''' <param name="IsVerified">Indicates whether the request for changing email address is verified.</param>
    ''' <param name="Outcome">Outputs the success/failure message of the operation.</param>
    ''' <returns>True, if the operation succeeded.</returns>
    '''
    Public Function LoyaltyEmailChangeVerification(ByVal LoyaltyMembershipNumber As String, _
                ByVal NewEmailAddress As String, _
                ByVal TimeOfRequest As Date, _
                ByVal IsVerified As Boolean, _
                ByRef Outcome As String) As Boolean

        Dim ds As DataSet
        Dim cmd As SqlCommand
        Dim ConnectionString As String = ""
        Try

            ' As above, an empty or Nothing membership number is rejected before any connection is
            ' attempted.
            If LoyaltyMembershipNumber = "" Or LoyaltyMembershipNumber Is Nothing Then
                Outcome = "Must specify a Loyalty Membership Number."
                Return False
            End If

            If NewEmailAddress = "" Or NewEmailAddress Is Nothing Then
                Outcome = "Must specify an email address."
                Return False
            End If

            If Not (EstablishConnection(ConnectionString)) Then
                Outcome = "Could not establish a database connection:" & ConnectionString
                Return False
            End If

            Dim spName As String = "spLoyaltyEmailChangeVerification"

            cmd = New SqlCommand()
            cmd.CommandType = System.Data.CommandType.StoredProcedure
            cmd.CommandText = spName
            With cmd.Parameters
                .Add("@LoyaltyMemberEmailChange_strLoyaltyMembershipNo", SqlDbType.VarChar)
                .Item("@LoyaltyMemberEmailChange_strLoyaltyMembershipNo").Value = LoyaltyMembershipNumber
                .Add("@LoyaltyMemberEmailChange_strNewEmailAddress", SqlDbType.NVarChar)
                .Item("@LoyaltyMemberEmailChange_strNewEmailAddress").Value = NewEmailAddress
                .Add("@LoyaltyMemberEmailChange_dtmTimeOfRequest", SqlDbType.DateTime)
                ' An unset Date (Date.MinValue) lies outside the SQL datetime range. Sending it
                ' makes the call throw, so it ends in the Catch with False.
                .Item("@LoyaltyMemberEmailChange_dtmTimeOfRequest").Value = TimeOfRequest
                .Add("@LoyaltyMemberEmailChange_intVerified", SqlDbType.Int)
                ' The same mapping applies here: True is sent as 1 and False as 0.
                If IsVerified Then
                    .Item("@LoyaltyMemberEmailChange_intVerified").Value = 1
                Else
                    .Item("@LoyaltyMemberEmailChange_intVerified").Value = 0
                End If
            End With

            ' As in the create method, a zero or negative result from ExecuteCmd returns False
            ' without an exception.
            If ExecuteCmd(cmd, ConnectionString) <= 0 Then
                Outcome = "Could not execute the stored procedure with parameters (" & LoyaltyMembershipNumber & "," & NewEmailAddress & "," & TimeOfRequest & "," & IsVerified & ")."
                Return False
            Else
                Outcome = ConnectionString
                Return True
            End If

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.LoyaltyEmailChangeVerification", msConfigUtilAppName)
            Return False

        Finally
            If (Not ds Is Nothing) Then
                ds.Dispose()
                ds = Nothing
            End If
            If (Not cmd Is Nothing) Then
                cmd = Nothing
            End If
            Me.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Updates Members table to active when provided with the accounts generated
    ''' ID from MSCSS and the Calrevel generated ID which was returned and stored with the
    ''' account details so there is a link between MSCSS and Calrevel.
    ''' </summary>
    ''' <param name="MemberId">Unique account identifier from MSCSS.</param>
    ''' <param name="Outcome">Outputs the success/failure message of the operation</param>
    ''' <returns>The value returned by the activation stored procedure; 0 if no connection could be established or an error occurred.</returns>
    '''
    Public Function MemberActivation(ByVal MemberId As String, _
                                ByRef Outcome As String) As Integer

        Dim ConnectionString As String = ""
        Dim Parms(1, 0) As String
        Outcome = OUT_OK

        Try

            If Not (EstablishConnection(ConnectionString)) Then
                Outcome = "Could Not Activate Member: " & ConnectionString
                Return 0
            End If
            Parms(0, 0) = "@Members_strMSCSSID"
            Parms(1, 0) = MemberId
            Return ExecuteReturnCmd("spMemberActivation", Parms, Outcome)

        Catch ex As Exception
            ' This Catch has no Return, so the function ends with the Integer default of 0. That
            ' is the same value as the no-connection path, and Outcome carries the difference.
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.MemberActivation", msConfigUtilAppName)

        Finally
            Me.Dispose()
        End Try

    End Function

    'GetMemberLoyaltyLink(string MembershipNumber, string Outcome) retrieves the 
    'Member_strMSCSSID field in a DataSet for the given MembershipNumber.  Outcome
    'evalues to "OK" or is set to an error message.  The DataSet is returned.
    '(BK-150) "OK" checked (03/12/2007)
    Public Function GetMemberLoyaltyLink(ByVal LoyaltyMembershipNumber As String, ByRef Outcome As String) As DataSet

        Dim ConnectionString As String = ""
        Dim Parms(1, 0) As String
        Outcome = OUT_OK

        Try

            If Not (EstablishConnection(ConnectionString)) Then
                Outcome = "Could Not Retrieve Member: " & ConnectionString
                Return Nothing
            End If
            Parms(0, 0) = "@MemberLoyaltyLink_strLoyaltyMembershipNo"
            Parms(1, 0) = LoyaltyMembershipNumber
            Return GetDataSet("spGetMemberLoyaltyLink", Parms, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetMemberLoyaltyLink", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try

    End Function

    'GetOrderHistoryByEmail(string MemberEmail, string Outcome)  retrieves a dataset
    'of the order history corresponding to the given MemberEmail (best match)
    'Outcome is set to "OK" or to an error message.
    '
    Public Function GetOrderHistoryByEmail(ByVal MemberEmail As String, ByRef Outcome As String) As DataSet

        Dim ConnectionString As String = ""
        Dim Parms(1, 0) As String
        Outcome = OUT_OK

        Try

            If Not (EstablishConnection(ConnectionString)) Then
                Outcome = "Could Not Retrieve Order History By Email: " & ConnectionString
                Return Nothing
            End If

            Parms(0, 0) = "@OrderH_strEmail"
            Parms(1, 0) = MemberEmail
            Return GetDataSet("spGetOrderHByEmail", Parms, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetOrderHistoryByEmail", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try

    End Function

    'GetOrderHistory(string MemberEmail, string LoyaltyMemberId, string Outcome) retrieves 
    'the proper dataset corresponding to the LoyaltyMemberId and/or MemberEmail provided.  
    'If the MemberEmail is provided, an attempt will be made to find a match by email
    'first and if no match is found, then matching by LoyaltyMemberId will be attempted.
    'All tables join to the OrderHistory table by OrderH_strEmail' And 'OrderH_strLoyaltyMemberId.
    'Outcome is set to "OK" or to an error message.
    '
    Public Function GetOrderHistory(ByVal MemberEmail As String, ByVal LoyaltyMemberId As String, ByRef Outcome As String) As DataSet

        Dim ConnectionString As String = ""
        Dim Parms(1, 1) As String
        Outcome = OUT_OK

        Try

            If Not (EstablishConnection(ConnectionString)) Then
                Outcome = "Could Not Retrieve Order History: " & ConnectionString
                Return Nothing
            End If

            Parms(0, 0) = "@OrderH_strEmail"
            Parms(1, 0) = MemberEmail
            Parms(0, 1) = "@OrderH_strLoyaltyMemberId"
            Parms(1, 1) = LoyaltyMemberId
            ' Both values are always sent, even when one of them is empty or Nothing. Choosing
            ' between them is left to spGetOrderHistory.
            Return GetDataSet("spGetOrderHistory", Parms, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetOrderHistory", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Calls spGetOrderHistorySeat for one booking number and seat mode. It returns Nothing with
    ''' Outcome set when no connection can be made or an exception occurs.
    ''' </summary>
    Public Function GetOrderHistorySeat(ByVal intCalrevelBookingNumber As Integer, ByVal GetSeatMode As OrderHistorySeat, ByRef Outcome As String) As DataSet

        Dim ConnectionString As String = ""
        Dim Parms(1, 1) As String
        Outcome = OUT_OK

        Try

            If Not (EstablishConnection(ConnectionString)) Then
                Outcome = "Could Not Retrieve Order History: " & ConnectionString
                Return Nothing
            End If

            Parms(0, 0) = "@OrderH_intCalrevelBookingNumber"
            ' The Integer booking number is stored as its decimal text, because every Parms value
            ' is a String.
            Parms(1, 0) = intCalrevelBookingNumber
            Parms(0, 1) = "@OrderH_ohsSeatMode"
            ' Parms is a String array, so the procedure receives the mode's underlying number as
            ' text, not the enum member's name.
            Parms(1, 1) = GetSeatMode
            Return GetDataSet("spGetOrderHistorySeat", Parms, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetOrderHistorySeat", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try

    End Function

    'CheckPaymentPromotionsOnTicket(string CardNumber, string TickeTypeCode, string CinemaId, string Outcome) checks to 
    'see if the current card number fits the range for the given ticket type code
    'if so then it returns true and outcome is ok if not retruns false, errors are caught and outcome is set to err msg
    '(3/16/2007)
    Public Function CheckPaymentPromotionsOnTicket(ByVal CardNumber As String, _
                                                   ByVal TicketTypeCode As String, _
                                                   ByVal CinemaId As String, ByRef Outcome As String) As Boolean
        Dim ConnectionString As String = ""
        Dim Parms(1, 2) As String
        Dim sb As New System.Text.StringBuilder
        Outcome = OUT_OK

        Try

            If Not (EstablishConnection(ConnectionString)) Then
                Outcome = "Could Not Verify Payment for this ticket type: " & ConnectionString
                Return False
            Else
                ' Only the first six characters of the card are sent, and shorter input is padded
                ' with zeros. So "4111" becomes "411100" and an empty string becomes "000000". A
                ' Nothing card number throws here and ends in the Catch, which returns False with
                ' the exception text in Outcome.
                CardNumber = Left(CardNumber.ToString, 6).PadRight(6, "0"c)
                'To ensure that no letter character is passed to the Stored Proc.
                For i As Integer = 0 To CardNumber.Length - 1
                    ' Letters and digits pass through unchanged, and any other character, such as
                    ' a space or dash, becomes "0". So "4111-2" is sent as "411102". The value
                    ' built in sb is always exactly six characters long.
                    If System.Text.RegularExpressions.Regex.IsMatch(CardNumber.Substring(i, 1), "[A-Za-z0-9]") Then
                        sb.Append(CardNumber.Substring(i, 1))
                    Else
                        sb.Append("0")
                    End If
                Next

                Parms(0, 0) = "@CardNumber"
                Parms(1, 0) = sb.ToString
                Parms(0, 1) = "@TicketTypeCode"
                Parms(1, 1) = TicketTypeCode
                Parms(0, 2) = "@CinemaId"
                Parms(1, 2) = CinemaId
                ' Any positive scalar means the card prefix fits a range for this ticket type at
                ' this cinema. A zero result and every failure path both come back as False, so
                ' check Outcome to tell them apart.
                Return (GetScalar("spCheckCardRangeForTicketType", Parms, Outcome) > 0)
            End If

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.CheckPaymentPromotionsOnTicket", msConfigUtilAppName)
            Return False
        Finally
            Me.Dispose()
        End Try

    End Function

    'GetCinemaServerOffset(string CinemaID, string Outcome) retrieves the server offset for the given cinema.
    Public Function GetCinemaServerOffset(ByVal CinemaID As String, ByRef Outcome As String) As Integer

        Dim ConnectionString As String = ""
        Dim Parms(1, 0) As String
        Dim ServerOffset As Integer = 0
        Outcome = OUT_OK

        Try

            If Not (EstablishConnection(ConnectionString)) Then
                Outcome = "Could Not Retrieve cinema server offset: " & ConnectionString
                Return 0
            End If
            Parms(0, 0) = "@CinemaID"
            Parms(1, 0) = CinemaID
            ' Zero is returned both for a real offset of zero and for every failure. Only Outcome
            ' tells the two apart.
            ServerOffset = GetScalar("spGetCinemaServerOffset", Parms, Outcome)
            Return ServerOffset

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetCinemaServerOffset", msConfigUtilAppName)
            Return 0
        Finally
            Me.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns True only when spGetNumActivePromotions gives a count above zero for this cinema at
    ''' the current time. False covers both no promotions and any failure, which Outcome
    ''' distinguishes.
    ''' </summary>
    Public Function HasActivePromotions(ByVal CinemaId As String, ByRef Outcome As String) As Boolean

        Dim ConnectionString As String = ""
        Dim Parms(1, 1) As String
        Outcome = OUT_OK

        Try

            If Not (EstablishConnection(ConnectionString)) Then
                Outcome = "Could Not Check for promotions: " & ConnectionString
                Return False
            End If
            Parms(0, 0) = "@Cinema_strID"
            Parms(1, 0) = CinemaId
            Parms(0, 1) = "@CurrentDateTime"
            ' Now() is this web server's local clock, formatted for SQL, and no cinema server
            ' offset is applied to it here.
            Parms(1, 1) = Utility.FormatDateStringSQL(Now(), True)
            If GetScalar("spGetNumActivePromotions", Parms, Outcome) > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.HasActivePromotions", msConfigUtilAppName)
            Return False
        Finally
            Me.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the scalar from spGetPromotionItemCount for one cinema, operator and promotion code
    ''' at the current time. It returns 0 with Outcome set when no connection can be made or an
    ''' exception occurs.
    ''' </summary>
    Public Function GetPromotionItemCount(ByVal CinemaId As String, ByVal CinOpCode As String, ByVal PromoCode As String, ByRef Outcome As String) As Integer
        Dim ConnectionString As String = ""
        Dim Parms(1, 3) As String
        Outcome = OUT_OK

        Try

            If Not (EstablishConnection(ConnectionString)) Then
                Outcome = "Could Not Retrieve Promotion Count: " & ConnectionString
                Return 0
            End If
            Parms(0, 0) = "@Cinema_strID"
            Parms(1, 0) = CinemaId
            Parms(0, 1) = "@CinOperator_strCode"
            Parms(1, 1) = CinOpCode
            Parms(0, 2) = "@PromotionH_strPromCode"
            Parms(1, 2) = PromoCode
            Parms(0, 3) = "@CurrentDateTime"
            ' Now() is taken from this web server's clock, the same as in HasActivePromotions.
            Parms(1, 3) = Utility.FormatDateStringSQL(Now(), True)

            ' Zero is returned both when there are no items and on every failure, so callers
            ' should check Outcome.
            Return GetScalar("spGetPromotionItemCount", Parms, Outcome)
        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetPromotionItemCount", msConfigUtilAppName)
            Return 0
        Finally
            Me.Dispose()
        End Try
    End Function

    'GetOrderHistoryID (string CinemaID, string TransNo, string Outcome) accepts a calrevel
    'transaction id number and uses it to retrieve the web db generated unique id from the 
    'OrderH_intID field in the OrderHistory table.  The Id field is returned if the operation
    'is successful, otherwise a null value returned and the failure message is output in the
    'Outcome variable.
    '
    Public Function GetOrderHistoryID(ByVal CinemaID As String, ByVal TransNo As String, ByRef Outcome As String) As String
        ' The short overload passes Nothing as the booking number value and otherwise forwards
        ' everything unchanged.
        Return GetOrderHistoryID(CinemaID, TransNo, Nothing, Outcome)
    End Function

    ''' <summary>
    ''' Overloaded method for the one above to include BookingNumber
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetOrderHistoryID(ByVal CinemaID As String, ByVal TransNo As String, ByVal [BookingNo] As String, ByRef Outcome As String) As String

        Dim ConnectionString As String = ""
        Dim Parms(1, 2) As String
        Outcome = OUT_OK

        Try

            If Not (EstablishConnection(ConnectionString)) Then
                Outcome = "Could Not Retrieve Order History ID: " & ConnectionString
                Return Nothing
            End If

            ' Only the transaction number is validated, and only after the connection step, so bad
            ' input still costs a connection attempt. IsNumeric also accepts signed or decimal
            ' text, so this is a format check, not a range check.
            If Not IsNumeric(TransNo) Then
                Outcome = "Transaction Number is in an invalid format"
                Utility.ErrorMgr(-3, Outcome, "DataServices.GetOrderHistoryID", msConfigUtilAppName)
                Return Nothing
            End If

            Parms(0, 0) = "@OrderH_strCinemaId"
            Parms(1, 0) = CinemaID
            Parms(0, 1) = "@OrderH_intCalrevelTransNumber"
            Parms(1, 1) = TransNo
            Parms(0, 2) = "@OrderH_intCalrevelBookingNumber"
            Parms(1, 2) = [BookingNo]

            ' The scalar is handed back as a String, and Nothing is returned on every failure
            ' path.
            Return GetScalar("spGetOrderHID", Parms, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetOrderHistoryID", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try

    End Function

    'GetOrderConfirmationByHID (string OrderHistoryID, string Outcome) accepts a calrevel
    'transaction id number and uses it to retrieve the webdb's OrderConfirmationTable
    'dataset.  
    'The dataset is returned if the operation is successful, otherwise a null value 
    'returned and the failure message is output in the Outcome variable.
    '
    Public Function GetOrderConfirmationByHID(ByVal OrderHistoryID As String, ByRef Outcome As String) As DataSet

        Dim ConnectionString As String = ""
        Dim Parms(1, 0) As String
        Outcome = OUT_OK

        Try

            If Not (EstablishConnection(ConnectionString)) Then
                Outcome = "Could Not Retrieve Order Confirmation by History ID: " & ConnectionString
                Return Nothing
            End If

            ' IsNumeric is checked only after a connection is set up. Text with a sign or decimal
            ' point also passes this check.
            If Not IsNumeric(OrderHistoryID) Then
                Outcome = "Order History ID is in an invalid format"
                Utility.ErrorMgr(-3, Outcome, "DataServices.GetOrderConfirmationByHID", msConfigUtilAppName)
                Return Nothing
            End If

            Parms(0, 0) = "@OrderH_intID"
            Parms(1, 0) = OrderHistoryID
            Return GetDataSet("spGetOrderConfirmationByHID", Parms, Outcome)

        Catch ex As Exception
            ' Outcome is not set in this Catch, so after an exception it can still read OUT_OK.
            ' Test the result for Nothing rather than relying on Outcome.
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetOrderConfirmationByHID", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try

    End Function

    'GetOrderConfirmationTicketListByHID (string OrderHistory, string Outcome) accepts a 
    'calrevel transaction id number and uses it to retrieve a compressed form of the 
    'OrderConfirmationTable data including only:
    'Ticket SKU (PriceType), Ticket Name, Ticket Qty, and Ticket Total
    'The dataset is returned if the operation is successful, otherwise a null value 
    'returned and the failure message is output in the Outcome variable.
    '
    Public Function GetOrderConfirmationTicketListByHID(ByVal OrderHistoryID As String, ByRef Outcome As String) As DataSet

        Dim ConnectionString As String = ""
        Dim Parms(1, 0) As String
        Outcome = OUT_OK

        Try

            If Not (EstablishConnection(ConnectionString)) Then
                Outcome = "Could Not Retrieve Order Confirmation Ticket List by History ID: " & ConnectionString
                Return Nothing
            End If

            If Not IsNumeric(OrderHistoryID) Then
                Outcome = "Order History ID is in an invalid format"
                Utility.ErrorMgr(-3, Outcome, "DataServices.GetOrderConfirmationTicketListByHID", msConfigUtilAppName)
                Return Nothing
            End If

            Parms(0, 0) = "@OrderH_intID"
            Parms(1, 0) = OrderHistoryID
            Return GetDataSet("spGetOrderConfirmationTicketListByHID", Parms, Outcome)

        Catch ex As Exception
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetOrderConfirmationTicketListByHID", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try

    End Function

    'GetOrderConfirmationInventoryByHID (string OrderHistoryID, string Outcome) accepts a
    'transaction id number and uses it to retrieve a data set of the inventory information
    'for each order that is part of the transaction. It includes: next button link url, next
    'button text, buy more link url, buy more text, next button text, promotion title, and
    'promotion blurb.
    'The dataset is returned if the operation is successful, otherwise a null value 
    'returned and the failure message is output in the Outcome variable.
    '
    Public Function GetOrderConfirmationInventoryByHID(ByVal OrderHistoryID As String, ByRef Outcome As String) As DataSet

        Dim ConnectionString As String = ""
        Dim Parms(1, 0) As String
        Outcome = OUT_OK

        Try
            If Not (EstablishConnection(ConnectionString)) Then
                Outcome = "Could Not Retrieve Order Confirmation Inventory by History ID: " & ConnectionString
                Return Nothing
            End If

            If Not IsNumeric(OrderHistoryID) Then
                Outcome = "Order History ID is in an invalid format"
                Utility.ErrorMgr(-3, Outcome, "DataServices.GetOrderConfirmationInventoryByHID", msConfigUtilAppName)
                Return Nothing
            End If

            Parms(0, 0) = "@OrderH_intID"
            Parms(1, 0) = OrderHistoryID
            Return GetDataSet("spGetOrderConfirmationInventoryByHID", Parms, Outcome)
        Catch ex As Exception
            ' This Catch leaves Outcome as OUT_OK, so callers must check for a Nothing result.
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetOrderConfirmationInventoryByHID", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try

    End Function

    'GetOrderConfirmationSeatDataByHID (string OrderHistoryID, string Outcome) accepts a
    'transaction id number and uses it to retrieve the seat data for any seats used or 
    'refunded as part of the order or refund that had occurred.
    'The dataset is returned if the operation is successful, otherwise a null value 
    'returned and the failure message is output in the Outcome variable.
    '
    Public Function GetOrderConfirmationSeatDataByHID(ByVal OrderHistoryID As String, ByRef Outcome As String) As DataSet
        Dim ConnectionString As String = ""
        Dim Parms(1, 0) As String
        Outcome = OUT_OK

        Try
            If Not (EstablishConnection(ConnectionString)) Then
                Outcome = "Could Not Retrieve Order Confirmation Seat Data by History ID: " & ConnectionString
                Return Nothing
            End If

            If Not IsNumeric(OrderHistoryID) Then
                Outcome = "Order History ID is in an invalid format"
                Utility.ErrorMgr(-3, Outcome, "DataServices.GetOrderConfirmationSeatDataByHID", msConfigUtilAppName)
                Return Nothing
            End If

            Parms(0, 0) = "@OrderH_intID"
            Parms(1, 0) = OrderHistoryID
            Return GetDataSet("spGetOrderConfirmationSeatDataByHID", Parms, Outcome)
        Catch ex As Exception
            ' Outcome is not set in this Catch, so after an exception it can still read OUT_OK.
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetOrderConfirmationSeatDataByHID", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try
    End Function

    'GetOrderConfirmationPaymentDataByHID (string OrderHistoryID, string Outcome) accepts a
    'transaction id number and uses it to retrieve the payment details as to how the 
    'order was paid for.
    'The dataset is returned if the operation is successful, otherwise a null value will be
    'returned and the failure message is output in the Outcome variable.
    Public Function GetOrderConfirmationPaymentDataByHID(ByVal OrderHistoryID As String, ByRef Outcome As String) As DataSet
        Dim ConnectionString As String = ""
        Dim Parms(1, 0) As String
        Outcome = OUT_OK

        Try
            If Not (EstablishConnection(ConnectionString)) Then
                Outcome = "Could Not Retrieve Order Confirmation Payment Data by History ID: " & ConnectionString
                Return Nothing
            End If

            If Not IsNumeric(OrderHistoryID) Then
                Outcome = "Order History ID is in an invalid format"
                Utility.ErrorMgr(-3, Outcome, "DataServices.GetOrderConfirmationPaymentDataByHID", msConfigUtilAppName)
                Return Nothing
            End If

            Parms(0, 0) = "@OrderH_intID"
            Parms(1, 0) = OrderHistoryID
            Return GetDataSet("spGetOrderConfirmationPaymentDataByHID", Parms, Outcome)
        Catch ex As Exception
            ' Outcome is not set in this Catch, so after an exception it can still read OUT_OK.
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetOrderConfirmationPaymentDataByHID", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Calls spGetOrderHRefundDetail for one cinema and booking number. It returns Nothing with
    ''' Outcome set on every failure path, including a booking number below 1.
    ''' </summary>
    Public Function GetOrderHistoryRefundDetail(ByVal CinemaID As String, ByVal BookingNumber As Integer, ByRef Outcome As String) As DataSet

        Dim ConnectionString As String = ""
        Dim Parms(1, 1) As String
        Outcome = OUT_OK

        Try

            If Not (EstablishConnection(ConnectionString)) Then
                Outcome = "Could Not Retrieve Order History ID: " & ConnectionString
                Return Nothing
            End If

            ' Zero and negative booking numbers are rejected before the procedure is called.
            ' Errors in this method are logged under the name GetOrderHistoryTransactionNumber,
            ' not the method's own name.
            If BookingNumber < 1 Then
                Outcome = "Invalid Booking Number"
                Utility.ErrorMgr(-3, Outcome, "DataServices.GetOrderHistoryTransactionNumber", msConfigUtilAppName)
                Return Nothing
            End If

            Parms(0, 0) = "@OrderH_strCinemaId"
            Parms(1, 0) = CinemaID
            Parms(0, 1) = "@OrderH_intCalrevelBookingNumber"
            Parms(1, 1) = BookingNumber

            Return GetDataSet("spGetOrderHRefundDetail", Parms, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetOrderHistoryTransactionNumber", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try
    End Function

#End Region

End Class
