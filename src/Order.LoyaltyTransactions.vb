' Order's loyalty work is built here: moving a member to another club, getting the next card
' number, posting points, activating a card, listing and redeeming rewards, validating, voiding or
' completing a recognition, and reading a member's transaction history. Alongside that sit helpers
' that store and delete order print streams and build payment log text. Each method that sends a
' loyalty request takes the request type, delimited parameters and often data-item XML from a
' MsgBuilder. It sends them through ExecuteLoyaltyRequest, or through ExecuteLoyaltyRequestLocal
' with the local settings when LoyaltyViaSalesSrvr is False. In most of them Interpreter.MsgReader
' reads the response only when that transport call returns 0. Failures go to Utility.ErrorMgr
' under msConfigUtilAppName, and an exception usually yields -3.
Imports System.Web
Imports System.Text
Imports Calrevel.EF
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient
Imports System.Linq

Imports Calrevel.Connect.WebClient.Enums
Imports Calrevel.Connect.WebClient.Dtos
Imports Calrevel.Connect.WebClient.BookingMappers

Imports Calrevel.SalesServer.Data
Imports Calrevel.Loyalty
Imports Calrevel.Loyalty.Interpreter

Partial Public Class Order : Implements IDisposable

#Region "Class variables"
#End Region

#Region "Loyalty Parameters"

  ''' <summary>
  ''' Returns the points number with the decimal separator based on the supplied  currency.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function LtyPointsToDecimal(ByVal Points As String) As String
      ' The current culture's currency separator is passed as the target, so the result keeps that
      ' separator and can be read back with CDec under the same culture, which is how
      ' LtyTotalPointsIsAffordable uses it.
      Return LtyPointsToDecimal(Points, _
                                NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator.ToString)
  End Function

  ''' <summary>
  ''' Returns the points number with the decimal separator based on the supplied  currency.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function LtyPointsToDecimal(ByVal Points As String, ByVal DecimalSeparator As String) As String
      ' Points arrive as whole hundredths and are scaled down by 100. For example, "1250" becomes
      ' 12.5, and if the current separator is "." and DecimalSeparator is "," the result is
      ' "12,5".
      Dim loyDeci As Decimal
      ' ToString on the Decimal writes the current culture's separator, so that separator is the
      ' one swapped for the requested one.
      Dim rsvpSep As String = NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator.ToString
      Try
          ' CDec parses with the current culture, so a non-numeric or empty Points string throws
          ' and the Catch below handles it.
          loyDeci = CDec(Points)
          loyDeci = loyDeci / 100
          Dim loyDeciStr As String = loyDeci.ToString
          loyDeciStr = loyDeciStr.Replace(rsvpSep, DecimalSeparator)

          Return loyDeciStr
      Catch ex As Exception
          Dim sOutcome As String = ex.Message.ToString
          ' log and display error message - no entry in language label file as should never occur
          Utility.ErrorMgr(0, sOutcome, "Order.LtyPointsToDecimal", msConfigUtilAppName)
          ' On failure the input is returned unscaled, so callers get the raw hundredths string
          ' instead of an error value.
          Return Points
      End Try
  End Function
  ''' <summary>
  ''' Returns true if the current order can be afforded based on the user total Pts. available for the order
  ''' </summary>
  ''' <param name="Points">Parameter added for the cached value of points taken from the session</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function LtyTotalPointsIsAffordable(ByVal Points As String) As Boolean
      Try

          ' Booking fees, concessions and tickets are each turned from hundredths into a decimal
          ' and summed. For example, "200", "350" and "1000" give 2 + 3.5 + 10 = 15.5.
          Dim ltyExchangeAdjustManualAssignement As Decimal = CDec(LtyPointsToDecimal(LtyTotalPointsBookingFees))
          ltyExchangeAdjustManualAssignement += CDec(LtyPointsToDecimal(LtyTotalPointsConcessions))
          ltyExchangeAdjustManualAssignement += CDec(LtyPointsToDecimal(LtyTotalPointsTickets))

          ' When the order costs no points (sum zero or less), it is affordable without Points
          ' ever being parsed.
          If ltyExchangeAdjustManualAssignement > 0 Then
              Dim _memberPoints As Decimal = CDec(Points)
              ' With a total of 15.5, Points "20" leaves 4.5 and gives True, while "15" leaves
              ' -0.5 and gives False; an exact match leaves 0 and counts as affordable.
              _memberPoints -= ltyExchangeAdjustManualAssignement
              If _memberPoints < 0 Then
                  Return False
              Else
                  Return True
              End If
          Else
              Return True
          End If
      Catch ex As Exception
          Dim sOutcome As String = ex.Message.ToString
          ' log and display error message - no entry in language label file as should never occur
          Utility.ErrorMgr(0, sOutcome, "Order.LtyTotalPointsIsAffordable", msConfigUtilAppName)
          ' Any parse failure, in the order totals or in Points, is logged and treated as not
          ' affordable.
          Return False
      End Try
  End Function
  ''' <summary>
  ''' Builds a transfer-member request and sends it. The result is the transport code, and XMLString
  ''' receives the raw response only when that code is 0; otherwise XMLString keeps whatever the
  ''' caller passed in. -3 means an exception, with its message in Outcome.
  ''' </summary>
  Public Function LoyaltyTransferMember(ByVal CurrentMemberID As String, ByVal NewClubId As String, ByVal NewCardNumber As String, ByRef XMLString As String, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef Outcome As String, Optional ByVal CustomerLanguageTag As String = "") As Integer

      Dim sReqXml As String = ""
      Dim sRespXML As String
      Dim ltyReturnValue As Long

      Dim MsgBuilder As MsgBuilder

      Dim sReqActionType As String = ""
      Dim sReqDelimParams As String = ""

      Try
          MsgBuilder = New MsgBuilder()
          ' The builder fills RequestType, RequestDelimParams and RequestDataItemNodes, which the
          ' next lines read; they must be read after this Build call.
          MsgBuilder.BuildTransferMember(CurrentMemberID, NewClubId, NewCardNumber, CustomerLanguageTag)
          sReqActionType = MsgBuilder.RequestType

          sReqDelimParams = MsgBuilder.RequestDelimParams
          sReqXml = MsgBuilder.RequestDataItemNodes

          'Execute command
          If LoyaltyViaSalesSrvr = True Then
              ltyReturnValue = ExecuteLoyaltyRequest(sReqActionType, sReqDelimParams, sReqXml, sRespXML, Outcome)
          Else
              ' The local path takes an empty first argument plus LoyaltyLocalSettings, where the
              ' sales-server path takes neither.
              ltyReturnValue = ExecuteLoyaltyRequestLocal("", sReqActionType, sReqDelimParams, sReqXml, LoyaltyLocalSettings, sRespXML, Outcome)
          End If
          ' If command executed succesfully…
          If ltyReturnValue = 0 Then
              XMLString = sRespXML
          End If
          ' The service's own response code is not read here, so 0 only says the request got
          ' through; callers must read XMLString to learn the outcome.
          LoyaltyTransferMember = CInt(ltyReturnValue)
      Catch ex As Exception

          Outcome = ex.Message.ToString
          ' log and display error message - no entry in language label file as should never occur
          Utility.ErrorMgr(0, Outcome, "Order.LoyaltyTransferMember", msConfigUtilAppName)
          Return -3

      Finally
          If Not MsgBuilder Is Nothing Then MsgBuilder = Nothing
      End Try

  End Function

  Public Function LoyaltyGetNextCardNumber(ByRef NextCardNumber As String, ByRef LoyaltyReturn As Int32, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef Outcome As String) As Integer
      ' Passes Nothing for both the club and the activate item code, and leaves the language tag
      ' at its default of Nothing.
      Return LoyaltyGetNextCardNumber(Nothing, Nothing, NextCardNumber, LoyaltyReturn, LoyaltyViaSalesSrvr, LoyaltyLocalSettings, Outcome)
  End Function
  ''' <summary>
  ''' Returns the transport code when the request fails, otherwise the service's code from the
  ''' response. -3 means an exception. NextCardNumber and LoyaltyReturn are written only when the
  ''' transport call returns 0.
  ''' </summary>
  Public Function LoyaltyGetNextCardNumber(ByVal ClubId As Int32?, ByVal ActivateItemCode As String, ByRef NextCardNumber As String, ByRef LoyaltyReturn As Int32, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef Outcome As String, Optional ByVal CustomerLanguageTag As String = Nothing) As Integer

      Dim sReqXml As String = ""
      Dim sRespXML As String
      Dim ltyReturnValue As Long

      Dim MsgBuilder As MsgBuilder

      Dim sReqActionType As String = ""
      Dim sReqDelimParams As String = ""

      Try
          MsgBuilder = New MsgBuilder()
          ' The request parameters come from
          ' GetNextCardNumberRequestParameters.FromDefaultFactory, so a Nothing club or item code
          ' is handled there, not here.
          MsgBuilder.BuildGetNextCardNumber(Interpreter.RequestParameters.GetNextCardNumberRequestParameters.FromDefaultFactory(ClubId, ActivateItemCode, CustomerLanguageTag))
          sReqActionType = MsgBuilder.RequestType

          sReqDelimParams = MsgBuilder.RequestDelimParams
          sReqXml = MsgBuilder.RequestDataItemNodes

          'Execute command
          If LoyaltyViaSalesSrvr = True Then
              ltyReturnValue = ExecuteLoyaltyRequest(sReqActionType, sReqDelimParams, sReqXml, sRespXML, Outcome)
          Else
              ltyReturnValue = ExecuteLoyaltyRequestLocal("", sReqActionType, sReqDelimParams, sReqXml, LoyaltyLocalSettings, sRespXML, Outcome)
          End If
          ' If command executed succesfully…
          If ltyReturnValue = 0 Then
              Dim sLoyaltyOutcome As String = ""
              ' The reader sets LoyaltyReturn and a service message in sLoyaltyOutcome, and also
              ' writes Outcome, replacing any transport text.
              NextCardNumber = Interpreter.MsgReader.NextCardNumber(sRespXML, LoyaltyReturn, sLoyaltyOutcome, Outcome)

              If LoyaltyReturn <> 0 Then
                  Utility.ErrorMgr(LoyaltyReturn, sLoyaltyOutcome, "Order.LoyaltyGetNextCardNumber", msConfigUtilAppName)
              End If
              ' The service's code replaces the transport's 0, so a rejected request surfaces as a
              ' non-zero result even though the call itself worked.
              ltyReturnValue = LoyaltyReturn
          End If
          LoyaltyGetNextCardNumber = CInt(ltyReturnValue)
      Catch ex As Exception

          Outcome = ex.Message.ToString
          ' log and display error message - no entry in language label file as should never occur
          Utility.ErrorMgr(0, Outcome, "Order.LoyaltyGetNextCardNumber", msConfigUtilAppName)
          Return -3

      Finally
          If Not MsgBuilder Is Nothing Then MsgBuilder = Nothing
      End Try

  End Function

  Public Function LoyaltyPointsTransaction(ByVal MsgBuilder As MsgBuilder, ByRef TransactionID As String, ByRef SequenceNo As String, ByRef PointID As String, ByRef LoyaltyReturn As Int32, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef Outcome As String) As Integer
      ' Forwards with String.Empty for the error description, which is passed by reference, so any
      ' text the reader writes into it is thrown away.
      Return Me.LoyaltyPointsTransaction(MsgBuilder, TransactionID, SequenceNo, PointID, LoyaltyReturn, LoyaltyViaSalesSrvr, LoyaltyLocalSettings, Outcome, String.Empty)
  End Function
  ''' <summary>
  ''' Sends a points request that the caller has already built; this method does not create or
  ''' release the MsgBuilder. On a 0 transport code, TransPts fills TransactionID, SequenceNo,
  ''' PointID, LoyaltyReturn, Outcome and ErrorDescription, and the service code becomes the result.
  ''' </summary>
  Public Function LoyaltyPointsTransaction(ByVal MsgBuilder As MsgBuilder, ByRef TransactionID As String, ByRef SequenceNo As String, ByRef PointID As String, ByRef LoyaltyReturn As Int32, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef Outcome As String, ByRef ErrorDescription As String) As Integer

      Dim sReqXml As String = ""
      Dim sRespXML As String
      Dim ltyReturnValue As Long
      Dim sReqActionType As String = ""
      Dim sReqDelimParams As String = ""

      Try

          ' A MsgBuilder of Nothing throws here and is reported as -3 by the Catch.
          sReqActionType = MsgBuilder.RequestType
          sReqDelimParams = MsgBuilder.RequestDelimParams
          sReqXml = MsgBuilder.RequestDataItemNodes

          'Execute command
          If LoyaltyViaSalesSrvr = True Then
              ltyReturnValue = ExecuteLoyaltyRequest(sReqActionType, sReqDelimParams, sReqXml, sRespXML, Outcome)
          Else
              ltyReturnValue = ExecuteLoyaltyRequestLocal("", sReqActionType, sReqDelimParams, sReqXml, LoyaltyLocalSettings, sRespXML, Outcome)
          End If

          ' If command executed succesfully…
          If ltyReturnValue = 0 Then
              Interpreter.MsgReader.TransPts(sRespXML, TransactionID, SequenceNo, PointID, LoyaltyReturn, Outcome, ErrorDescription)
              ltyReturnValue = LoyaltyReturn
          End If

          ' This check runs whether or not the transport succeeded. After a transport failure,
          ' LoyaltyReturn still holds the value the caller passed in, and that value decides
          ' whether a log entry is written.
          If LoyaltyReturn <> 0 Then
              Utility.ErrorMgr(LoyaltyReturn, Outcome, "Order.LoyaltyPointsTransaction", msConfigUtilAppName)
          End If

          Return CInt(ltyReturnValue)

      Catch ex As Exception

          Outcome = ex.Message.ToString
          ' log and display error message - no entry in language label file as should never occur
          Utility.ErrorMgr(0, Outcome, "Order.LoyaltyPointsTransaction", msConfigUtilAppName)
          Return -3

      End Try

  End Function

  ''' --------------------------------------------------------------------------
  ''' <summary>
  ''' Method enables the membership card to be either activated or deactivated.
  ''' </summary>
  ''' <param name="MembershipID"></param>
  ''' <param name="IsActivated"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function LoyaltySetMembershipActivated(ByVal MembershipID As String, ByVal IsActivated As Boolean, ByVal LoyaltyLocalSettings As String, ByVal LoyaltyViaSalesSrvr As Boolean, ByRef Outcome As String, Optional ByVal CustomerLanguageTag As String = "") As Boolean
      ' Declared Int32 here, unlike the Long used by the other request methods, because
      ' MsgReader.ActivateMember writes the service code back into it by reference.
      Dim sReqXml As String = ""
      Dim sRespXML As String
      Dim ltyReturnValue As Int32

      Dim sLoyaltyOutcome As String = ""

      Dim MsgBuilder As MsgBuilder

      Dim sReqActionType As String = ""
      Dim sReqDelimParams As String = ""

      Try
          MsgBuilder = New MsgBuilder()
          ' The same builder call serves both directions, with IsActivated choosing between
          ' activation and deactivation of the card.
          MsgBuilder.BuildActivateMember(MembershipID, IsActivated, CustomerLanguageTag)
          sReqActionType = MsgBuilder.RequestType

          sReqDelimParams = MsgBuilder.RequestDelimParams
          sReqXml = MsgBuilder.RequestDataItemNodes

          If LoyaltyViaSalesSrvr = True Then
              ltyReturnValue = ExecuteLoyaltyRequest(sReqActionType, sReqDelimParams, sReqXml, sRespXML, Outcome)
          Else
              ltyReturnValue = ExecuteLoyaltyRequestLocal("", sReqActionType, sReqDelimParams, sReqXml, LoyaltyLocalSettings, sRespXML, Outcome)
          End If

          ' The response is read whatever the transport call returned, and the reader overwrites
          ' ltyReturnValue. So only the service code it writes decides the Boolean result; a
          ' transport failure code is never checked on its own.
          Interpreter.MsgReader.ActivateMember(sRespXML, ltyReturnValue, sLoyaltyOutcome, Outcome)

          If ltyReturnValue = 0 Then
              Return True
          Else
              ' The service message in sLoyaltyOutcome is logged with code 0, while Outcome keeps
              ' whatever the reader wrote, for the caller.
              Utility.ErrorMgr(0, sLoyaltyOutcome, "Order.LoyaltySetMembershipActivated", msConfigUtilAppName)
              Return False
          End If

      Catch ex As Exception

          Outcome = ex.Message.ToString
          ' log and display error message - no entry in language label file as should never occur
          Utility.ErrorMgr(0, Outcome, "Order.LoyaltySetMembershipActivated", msConfigUtilAppName)
          Return False

      Finally
          If Not MsgBuilder Is Nothing Then MsgBuilder = Nothing
      End Try

  End Function

#End Region


  ''' <summary>
  ''' Saves specified Print Stream with other details by executing 'spSaveOrderPrint'
  ''' </summary>
  ''' <param name="Outcome"></param>
  ''' <param name="PrintStream"></param>
  ''' <returns>Boolean</returns>
  ''' <remarks></remarks>
  Private Function SavePrintStream(ByRef Outcome As String, ByVal PrintStream As String, ByVal PrintDocType As String, Optional ByVal CustomerName As String = "") As Boolean
      ' A fresh SqlCommand is filled with the parameters of spSaveOrderPrint and run through
      ' moData, whose connection EstablishDataConnection prepares first.
      Dim oCommand As SqlCommand
      Dim oDataServices As New DataServices(msConfigUtilAppName, msConnectionString, msUserID, msTransIdTemp)
      Dim lngErrNum As Integer
      oCommand = New SqlCommand

      Try
          EstablishDataConnection()

          oCommand.CommandType = CommandType.StoredProcedure
          oCommand.CommandText = "spSaveOrderPrint"

          With oCommand.Parameters

              .Add("@Order_strUserId", SqlDbType.NVarChar)
              .Item("@Order_strUserId").Value = UserId

              .Add("@OrderP_strPrintDocType", SqlDbType.NVarChar)
              .Item("@OrderP_strPrintDocType").Value = PrintDocType

              .Add("@OrderP_strPrintSteam", SqlDbType.NVarChar)
              .Item("@OrderP_strPrintSteam").Value = PrintStream

              .Add("@OrderP_strCinemaID", SqlDbType.VarChar)
              .Item("@OrderP_strCinemaID").Value = CinemaID

              .Add("@OrderP_intCalrevelBookingNumber", SqlDbType.Int)
              ' Offline orders have no normal booking number yet, so their offline transaction
              ' number is stored in the same column.
              If IsOfflineTransaction Then
                  .Item("@OrderP_intCalrevelBookingNumber").Value = OfflineTransNumber
              Else
                  .Item("@OrderP_intCalrevelBookingNumber").Value = CalrevelBookingNumber
              End If

              .Add("@OrderP_strCustomerEmail", SqlDbType.NVarChar)
              .Item("@OrderP_strCustomerEmail").Value = CustomerEmail

              .Add("@OrderP_strCustomerName", SqlDbType.NVarChar)
              .Item("@OrderP_strCustomerName").Value = CustomerName

              .Add("@OrderP_strCustomerAddress1", SqlDbType.NVarChar)
              .Item("@OrderP_strCustomerAddress1").Value = CustomerAddress1

              .Add("@OrderP_strCustomerAddress2", SqlDbType.NVarChar)
              .Item("@OrderP_strCustomerAddress2").Value = CustomerAddress2

              .Add("@OrderP_strCustomerZipCode", SqlDbType.VarChar)
              .Item("@OrderP_strCustomerZipCode").Value = CustomerZipCode

          End With

          ' ExecuteCmd returns -1 on failure, with its message in Outcome. Any other value,
          ' including 0 rows, counts as saved.
          lngErrNum = moData.ExecuteCmd(oCommand, Outcome)

          If lngErrNum = -1 Then
              ' Log and display error. - No entry in language labels as should really never occur
              Utility.ErrorMgr(0, Outcome, "Order.SavePrintStream", msConfigUtilAppName)
              Return False
          End If

          Return True

      Catch ex As Exception
          ' Log and display error. - No entry in language labels as should really never occur
          Utility.ErrorMgr(0, ex.Message.ToString, "Order.SavePrintStream", msConfigUtilAppName)
          Return False
      Finally
          If Not oCommand Is Nothing Then
              ' Only the reference is cleared; the command is not disposed here.
              oCommand = Nothing
          End If
      End Try
  End Function

  ''' <summary>
  ''' Removes the saved print rows for the current UserId through spDeleteOrderPrint. It returns
  ''' False on a negative result without logging, or on an exception, which is logged.
  ''' </summary>
  Private Function DeleteOrderPrint() As Boolean

      Dim sSql As String
      Dim saProcParams(,) As String
      Dim lngErrNum As Integer
      Dim sOutcome As String = ""

      Try
          EstablishDataConnection()

          sSql = "spDeleteOrderPrint"

          ' The parameter array has two rows and one column: row 0 holds the parameter name and
          ' row 1 its value, one column per parameter.
          ReDim saProcParams(1, 0)
          saProcParams(0, 0) = "@UserId"
          saProcParams(1, 0) = UserId

          lngErrNum = moData.ExecuteCmd(sSql, saProcParams, sOutcome)

          If lngErrNum < 0 Then
              Return False
          End If

          Return True


      Catch ex As Exception
          sOutcome = ex.Message.ToString
          ' log and display error message - no entry in language label file as should never occur
          Utility.ErrorMgr(0, sOutcome, "Order.DeleteOrderPrint", msConfigUtilAppName)
          Return False
      End Try

  End Function

  ''' <summary>
  ''' To get Payment log Data for supplied loyal customer and supplied Payment collection
  ''' </summary>
  ''' <param name="BookingName"></param>
  ''' <param name="UnpaidBooking"></param>
  ''' <param name="PayDataCollection"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function GetPaymentLogDataForTransaction(ByVal BookingName As String, ByVal UnpaidBooking As Boolean, ByVal PayDataCollection() As PaymentData) As String
      ' Builds a readable log entry for each payment in turn; an empty array gives an empty
      ' string. The array itself must not be Nothing, since For Each on it would throw and there
      ' is no handler here.
      Dim sbPaymentLogDataCollection As New StringBuilder
      Dim sCardNumber As String

      Dim sCardExpiryMonth As String, sCardExpiryYear As String, sCardIssueNumber As String, sCardValidFromMonth As String, sCardValidFromYear As String
      Dim lPmntValueCents As Long
      Dim htExtraParams As Hashtable
      ' Not initialised, so numbering starts at 0 for the first payment and goes up by one each
      ' pass.
      Dim nPmntNumber As Integer
      For Each oPmntData As PaymentData In PayDataCollection

          lPmntValueCents = oPmntData.PaymentValueinCents
          ' prepare the log
          sCardNumber = oPmntData.CardNumber
          ' An empty card number is logged as "OTHER" before masking, so non-card payments still
          ' show a value.
          If sCardNumber = "" Then sCardNumber = "OTHER"

          Dim sCardType As String = oPmntData.CardType
          sCardExpiryMonth = oPmntData.CardExpiryMonth
          sCardExpiryYear = oPmntData.CardExpiryYear
          sCardValidFromMonth = oPmntData.CardValidFromMonth
          sCardValidFromYear = oPmntData.CardValidFromYear
          sCardIssueNumber = oPmntData.CardIssueNumber
          Dim sPaymentWSCode As String = oPmntData.PaymentWSCode
          htExtraParams = oPmntData.PaymentExtraParams

          ' AppendLine puts a line break after the number, so each entry's fields sit on their own
          ' line. The next entry's number is appended straight after the previous fields, for
          ' example "...APPLICATION_TRANSACTION: 7; PaymentNumber: 1; ".
          sbPaymentLogDataCollection.AppendLine("PaymentNumber: " & nPmntNumber & "; ")

          sbPaymentLogDataCollection.Append("Accepted: " & IIf(oPmntData.AlreadyPaid, "YES", "NO") & "; ")
          ' The card number always goes through Utility.MaskCreditCardData before it reaches the
          ' log text.
          sbPaymentLogDataCollection.Append("CardNo: " & Utility.MaskCreditCardData(sCardNumber) & "; ")
          sbPaymentLogDataCollection.Append("CardType: " & sCardType & "; ")
          sbPaymentLogDataCollection.Append("PaymentType: " & oPmntData.PaymentTypeCode & "; ")
          sbPaymentLogDataCollection.Append("OrderPaymentID: " & oPmntData.OrderPaymentID & "; ")
          sbPaymentLogDataCollection.Append("CardExpiryMonth: " & sCardExpiryMonth & "; ")
          sbPaymentLogDataCollection.Append("CardExpiryYear: " & sCardExpiryYear & "; ")
          sbPaymentLogDataCollection.Append("PaymentValue(cents): " & lPmntValueCents & "; ")
          sbPaymentLogDataCollection.Append("BookingName: " & BookingName & "; ")
          sbPaymentLogDataCollection.Append("Unpaid: " & IIf(UnpaidBooking, "Y", "N") & "; ")
          sbPaymentLogDataCollection.Append("RemoteAuthorisation: " & IIf(oPmntData.RemotePayment, "Y", "N") & "; ")
          ' Every entry carries the same order-level transaction number, mnCalrevelTransNumber, so
          ' all payments of one call can be matched up.
          sbPaymentLogDataCollection.Append("APPLICATION_TRANSACTION: " & mnCalrevelTransNumber & "; ")
          nPmntNumber += 1
      Next
      Return sbPaymentLogDataCollection.ToString()
  End Function


#Region "Session Method versions"

  ''' --------------------------------------------------------------------------
  ''' <summary>
  ''' Returns membership rewards available to redeem
  ''' </summary>
  ''' <param name="MemberID">VIP Card Number</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function LoyaltyGetRewardItems(ByVal MemberID As String, ByRef XMLString As String, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef Outcome As String) As Integer

      Dim sReqXml As String = ""
      Dim sRespXML As String
      Dim ltyReturnValue As Long

      Dim lngErrNum As Integer
      Dim sLtyQueryReturnValue As Long
      Dim sLtyQueryReturn As String = ""

      Dim MsgBuilder As MsgBuilder

      Dim sReqActionType As String = ""
      Dim sReqDelimParams As String = ""
      lngErrNum = 0

      Dim sLoyaltyOutcome As String = ""
      Dim sOutcome As String = ""

      Try
          MsgBuilder = New MsgBuilder()

          ' The request is built from LoyaltyMemberData.MemberID held on the order.
          MsgBuilder.BuildManualRecognitionWithId(LoyaltyMemberData.MemberID)

          sReqActionType = MsgBuilder.RequestType

          ' This request has no data-item XML, so the overloads of both execute methods used below
          ' take only the type and the delimited parameters.
          sReqDelimParams = MsgBuilder.RequestDelimParams

          'Execute command
          If LoyaltyViaSalesSrvr = True Then
              ltyReturnValue = ExecuteLoyaltyRequest(sReqActionType, sReqDelimParams, sRespXML, Outcome)
          Else
              ltyReturnValue = ExecuteLoyaltyRequestLocal("", sReqActionType, sReqDelimParams, LoyaltyLocalSettings, sRespXML, Outcome)
          End If

          ' If command executed succesfully…
          If ltyReturnValue = 0 Then
              ' On a 0 transport code the raw response goes back to the caller unparsed, and the
              ' service's own code is not checked. Otherwise XMLString is left as passed in.
              XMLString = sRespXML
          End If
          LoyaltyGetRewardItems = CInt(ltyReturnValue)
      Catch ex As Exception

          Outcome = ex.Message.ToString
          ' log and display error message - no entry in language label file as should never occur
          Utility.ErrorMgr(0, Outcome, "Order.LoyaltyGetRewardItems", msConfigUtilAppName)
          Return -3

      Finally
          If Not MsgBuilder Is Nothing Then MsgBuilder = Nothing
      End Try
  End Function

  ''' --------------------------------------------------------------------------
  ''' <summary>
  ''' Redeem Item
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function LoyaltyRedeemRewardItems(ByVal MemberID As String, ByVal ItemGroup As String, ByVal ItemClass As String, ByVal ItemCode As String, ByVal Qty As String, ByVal RecongitionId As String, ByVal ComplexId As String, ByRef XMLString As String, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef Outcome As String) As Integer

      Dim sReqXml As String = ""
      Dim sRespXML As String
      Dim ltyReturnValue As Long

      Dim lngErrNum As Integer
      Dim sLtyQueryReturnValue As Long
      Dim sLtyQueryReturn As String = ""

      Dim MsgBuilder As MsgBuilder

      Dim sReqActionType As String = ""
      Dim sReqDelimParams As String = ""
      lngErrNum = 0

      Dim sLoyaltyOutcome As String = ""
      Dim sOutcome As String = ""

      Try
          MsgBuilder = New MsgBuilder()
          ' CInt(Qty) throws on a non-numeric quantity, which ends in the Catch with -3. The
          ' member comes from LoyaltyMemberData.MemberID, and the second argument is always empty.
          MsgBuilder.BuildRedeemManualRecognition(LoyaltyMemberData.MemberID, "", ItemGroup, ItemClass, ItemCode, CInt(Qty), RecongitionId, ComplexId)
          sReqActionType = MsgBuilder.RequestType

          sReqDelimParams = MsgBuilder.RequestDelimParams
          sReqXml = MsgBuilder.RequestDataItemNodes

          'Execute command
          If LoyaltyViaSalesSrvr = True Then
              ltyReturnValue = ExecuteLoyaltyRequest(sReqActionType, sReqDelimParams, sReqXml, sRespXML, Outcome)
          Else
              ltyReturnValue = ExecuteLoyaltyRequestLocal("", sReqActionType, sReqDelimParams, sReqXml, LoyaltyLocalSettings, sRespXML, Outcome)
          End If

          ' If command executed succesfully…
          If ltyReturnValue = 0 Then
              ' As with the reward list, the response is handed back raw, and the return value
              ' reflects only the transport.
              XMLString = sRespXML
          End If
          LoyaltyRedeemRewardItems = CInt(ltyReturnValue)
      Catch ex As Exception

          Outcome = ex.Message.ToString
          ' log and display error message - no entry in language label file as should never occur
          Utility.ErrorMgr(0, Outcome, "Order.LoyaltyGetRewardItems", msConfigUtilAppName)
          Return -3

      Finally
          If Not MsgBuilder Is Nothing Then MsgBuilder = Nothing
      End Try
  End Function

  ''' --------------------------------------------------------------------------
  ''' <summary>
  ''' Only used when recognize is unsuccesfull
  ''' </summary>
  ''' <param name="MsgBuilder"></param>
  ''' <param name="TransactionID"></param>
  ''' <param name="LoyaltyReturn"></param>
  ''' <param name="Outcome"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ValidateLoyaltyRecognition(ByVal MsgBuilder As MsgBuilder, ByRef TransactionID As String, ByRef LoyaltyReturn As Int32, ByRef CustomLoyaltyOutcome As String, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef Outcome As String) As Integer

      ' Runs a recognition request the caller has built and does not release it. TransactionID,
      ' LoyaltyReturn and CustomLoyaltyOutcome change only when the transport call returns 0;
      ' otherwise the transport code is returned and they keep their incoming values.
      Dim sReqXml As String = ""
      Dim sRespXML As String
      Dim ltyReturnValue As Long
      Dim sReqActionType As String = ""
      Dim sReqDelimParams As String = ""

      Try

          sReqActionType = MsgBuilder.RequestType
          sReqDelimParams = MsgBuilder.RequestDelimParams
          sReqXml = MsgBuilder.RequestDataItemNodes

          'Execute command
          If LoyaltyViaSalesSrvr = True Then
              ltyReturnValue = ExecuteLoyaltyRequest(sReqActionType, sReqDelimParams, sReqXml, sRespXML, Outcome)
          Else
              ltyReturnValue = ExecuteLoyaltyRequestLocal("", sReqActionType, sReqDelimParams, sReqXml, LoyaltyLocalSettings, sRespXML, Outcome)
          End If

          ' If command executed succesfully…
          If ltyReturnValue = 0 Then

              ' The reader returns the transaction ID and sets the service code and Outcome. The
              ' message is then copied so the caller holds it even if Outcome is later
              ' overwritten.
              TransactionID = Interpreter.MsgReader.ValidateRecognition(sRespXML, LoyaltyReturn, Outcome)
              CustomLoyaltyOutcome = Outcome
              ltyReturnValue = LoyaltyReturn
          End If

          Return CInt(ltyReturnValue)

      Catch ex As Exception

          Outcome = ex.Message.ToString
          ' log and display error message - no entry in language label file as should never occur
          Utility.ErrorMgr(0, Outcome, "Order.ValidateLoyaltyRecognition", msConfigUtilAppName)
          Return -3

      End Try

  End Function

  ''' --------------------------------------------------------------------------
  ''' <summary>
  ''' Void the supplied Request
  ''' </summary>
  ''' <param name="MsgBuilder"></param>
  ''' <param name="LoyaltyReturn"></param>
  ''' <param name="LoyaltyViaSalesSrvr"></param>
  ''' <param name="LoyaltyLocalSettings"></param>
  ''' <param name="Outcome"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function VoidLoyaltyRecognition(ByVal MsgBuilder As MsgBuilder, ByRef LoyaltyReturn As Int32, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef Outcome As String) As Integer

      Try
          ' The helper's result is returned: the transport code when the request fails,
          ' otherwise the loyalty service's code. Only an exception gives -3.
          Return PerformPreBuiltLoyaltyRequest(MsgBuilder, LoyaltyReturn, LoyaltyViaSalesSrvr, LoyaltyLocalSettings, Outcome)

      Catch ex As Exception
          Outcome = ex.Message.ToString
          ' log and display error message - no entry in language label file as should never occur
          Utility.ErrorMgr(0, Outcome, "Order.VoidLoyaltyRecognition", msConfigUtilAppName)
          Return -3
      End Try

  End Function

  ''' --------------------------------------------------------------------------
  ''' <summary>
  ''' Complete the request
  ''' </summary>
  ''' <param name="MsgBuilder"></param>
  ''' <param name="LoyaltyReturn"></param>
  ''' <param name="LoyaltyViaSalesSrvr"></param>
  ''' <param name="LoyaltyLocalSettings"></param>
  ''' <param name="Outcome"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function CompleteLoyaltyTransaction(ByVal MsgBuilder As MsgBuilder, ByRef LoyaltyReturn As Int32, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef Outcome As String) As Integer

      Try
          ' As with the void call, the helper's result is returned, so a service error or a
          ' transport failure gives a non-zero code. An exception
          ' thrown by the helper lands in the Catch below and gives -3.
          Return PerformPreBuiltLoyaltyRequest(MsgBuilder, LoyaltyReturn, LoyaltyViaSalesSrvr, LoyaltyLocalSettings, Outcome)
      Catch ex As Exception
          Outcome = ex.Message.ToString
          ' log and display error message - no entry in language label file as should never occur
          Utility.ErrorMgr(0, Outcome, "Order.CompleteLoyaltyTransaction", msConfigUtilAppName)
          Return -3
      End Try
  End Function
  ''' --------------------------------------------------------------------------
  ''' <summary>
  ''' Execute the specified XML request
  ''' </summary>
  ''' <param name="MsgBuilder"></param>
  ''' <param name="LoyaltyReturn"></param>
  ''' <param name="LoyaltyViaSalesSrvr"></param>
  ''' <param name="LoyaltyLocalSettings"></param>
  ''' <param name="Outcome"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function PerformPreBuiltLoyaltyRequest(ByVal MsgBuilder As MsgBuilder, ByRef LoyaltyReturn As Int32, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef Outcome As String) As Integer

      ' Sends a request built by the caller and reads only the generic response code. It has no
      ' error handling of its own, so exceptions reach VoidLoyaltyRecognition or
      ' CompleteLoyaltyTransaction, which log them and return -3.
      Dim sReqXml As String = ""
      Dim sRespXML As String
      Dim ltyReturnValue As Long
      Dim sReqActionType As String = ""
      Dim sReqDelimParams As String = ""

      sReqActionType = MsgBuilder.RequestType
      sReqDelimParams = MsgBuilder.RequestDelimParams
      sReqXml = MsgBuilder.RequestDataItemNodes

      If LoyaltyViaSalesSrvr = True Then
          ltyReturnValue = ExecuteLoyaltyRequest(sReqActionType, sReqDelimParams, sReqXml, sRespXML, Outcome)
      Else
          ltyReturnValue = ExecuteLoyaltyRequestLocal("", sReqActionType, sReqDelimParams, sReqXml, LoyaltyLocalSettings, sRespXML, Outcome)
      End If

      If ltyReturnValue = 0 Then
          ' Response sets LoyaltyReturn and Outcome. When the transport code is non-zero it is not
          ' called, and LoyaltyReturn keeps the caller's value.
          Interpreter.MsgReader.Response(sRespXML, LoyaltyReturn, Outcome)
          ltyReturnValue = LoyaltyReturn
      End If

      Return CInt(ltyReturnValue)

  End Function


  ''' --------------------------------------------------------------------------
  ''' <summary>
  ''' Return Members transaction History
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function LoyaltyMemberTransactionHistory(ByVal MemberID As String, ByRef XMLString As String, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef Outcome As String) As Integer
      ' Shortest form: empty Mode and language tag, with the count and dates filled in by the next
      ' overload.
      Return LoyaltyMemberTransactionHistory(MemberID, "", XMLString, LoyaltyViaSalesSrvr, LoyaltyLocalSettings, Outcome, "")
  End Function

  ''' --------------------------------------------------------------------------
  ''' <summary>
  ''' Return Members transaction History according to passed mode
  ''' </summary>
  ''' <param name="MemberID"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function LoyaltyMemberTransactionHistory(ByVal MemberID As String, ByVal Mode As String, ByRef XMLString As String, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef Outcome As String, Optional ByVal CustomerLanguageTag As String = "") As Integer
      ' Fixes the history size at 20 transactions and passes DateTime.MinValue for both dates, so
      ' the request carries no date range set by the caller.
      Return LoyaltyMemberTransactionHistory(MemberID, Mode, 20, DateTime.MinValue, DateTime.MinValue, XMLString, LoyaltyViaSalesSrvr, LoyaltyLocalSettings, Outcome, CustomerLanguageTag)
  End Function

  Public Function LoyaltyMemberTransactionHistory(ByVal MemberID As String, ByVal Mode As String, ByVal NumOfTransactions As Integer, ByVal DateFrom As DateTime, ByVal DateTo As DateTime, ByRef XMLString As String, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef Outcome As String, Optional ByVal customerLanguageTag As String = "") As Integer
      ' Supplies 0 as the initial response code, so callers of this overload never see the
      ' service's own code.
      Return LoyaltyMemberTransactionHistory(MemberID, Mode, NumOfTransactions, DateFrom, DateTo, XMLString, LoyaltyViaSalesSrvr, LoyaltyLocalSettings, Outcome, 0, customerLanguageTag)
  End Function


  ''' <summary>
  ''' Sends a return-transactions request and hands back the raw response in XMLString when the
  ''' transport call returns 0. The result is that transport code alone; the service's code comes
  ''' back separately through loyaltyResponseCode, so callers must check both.
  ''' </summary>
  Public Function LoyaltyMemberTransactionHistory(ByVal MemberID As String, ByVal Mode As String, ByVal NumOfTransactions As Integer, ByVal DateFrom As DateTime, ByVal DateTo As DateTime, ByRef XMLString As String, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef Outcome As String, ByRef loyaltyResponseCode As Integer, Optional ByVal customerLanguageTag As String = "") As Integer

      Dim sReqXml As String = ""
      Dim sRespXML As String
      Dim ltyReturnValue As Long

      Dim lngErrNum As Integer
      Dim LtyQueryReturnValue As Long
      Dim LtyQueryReturn As String = ""

      Dim MsgBuilder As MsgBuilder

      Dim sReqActionType As String = ""
      Dim sReqDelimParams As String = ""
      lngErrNum = 0

      Dim sLoyaltyOutcome As String = ""
      Dim sOutcome As String = ""
      Dim sError As String = ""

      Try
          MsgBuilder = New MsgBuilder()

          ' The member comes from LoyaltyMemberData.MemberID, and the mode, count, dates and
          ' language tag are passed through unchanged.
          MsgBuilder.BuildReturnTransactions(LoyaltyMemberData.MemberID, Mode, NumOfTransactions, DateFrom, DateTo, customerLanguageTag)

          sReqActionType = MsgBuilder.RequestType

          ' Only the type and delimited parameters are used, so the execute overloads without
          ' data-item XML are called below.
          sReqDelimParams = MsgBuilder.RequestDelimParams

          ' Execute command	
          If LoyaltyViaSalesSrvr = True Then
              ltyReturnValue = ExecuteLoyaltyRequest(sReqActionType, sReqDelimParams, sRespXML, Outcome)
          Else
              ltyReturnValue = ExecuteLoyaltyRequestLocal("", sReqActionType, sReqDelimParams, LoyaltyLocalSettings, sRespXML, Outcome)
          End If

          ' If command executed succesfully…
          If ltyReturnValue = 0 Then

              ' This four-argument Response reads the service code into loyaltyResponseCode and
              ' its message into sError, and also writes Outcome.
              Interpreter.MsgReader.Response(sRespXML, loyaltyResponseCode, sError, Outcome)
              ' Codes 0 and 1 are both treated as normal and not logged; any other service code is
              ' logged with its message.
              If (loyaltyResponseCode <> 0 AndAlso loyaltyResponseCode <> 1) Then
                  Utility.ErrorMgr(loyaltyResponseCode, sError, "Order.LoyaltyMemberTransactionHistory", msConfigUtilAppName)
              End If
              ' The raw response is returned even when the service reported an error code, so
              ' XMLString alone does not show whether the history is valid.
              XMLString = sRespXML
          End If
          LoyaltyMemberTransactionHistory = CInt(ltyReturnValue)
      Catch ex As Exception
          Outcome = ex.Message.ToString
          ' log and display error message - no entry in language label file as should never occur
          Utility.ErrorMgr(0, Outcome, "Order.LoyaltyMemberTransactionHistory", msConfigUtilAppName)
          Return -3
      Finally
          If Not MsgBuilder Is Nothing Then MsgBuilder = Nothing
      End Try

  End Function

  ''' <summary>
  ''' Get Member Transaction History
  ''' </summary>
  ''' <param name="MemberID">Membership code</param>
  ''' <param name="Mode">Analysislevel</param>
  ''' <param name="NumOfTransactions">Number of transactions to retrieve</param>
  ''' <param name="DateFrom">Starting date of the report</param>
  ''' <param name="DateTo">Ending date of the report</param>
  ''' <returns>The loyalty request result</returns>
  ''' <remarks></remarks>
  Public Function LoyaltyMemberTransactionHistory(ByVal MemberID As String, ByVal Mode As String, ByVal NumOfTransactions As Integer, ByVal DateFrom As DateTime, ByVal DateTo As DateTime, ByRef MemberTransactionHistory As IEnumerable(Of MemberTransaction), ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef Outcome As String, Optional ByVal customerLanguageTag As String = "") As Integer
      ' Forwards to the overload that takes the typed history and a response code, passing 0 for
      ' the code, which is then lost to this caller.
      Return LoyaltyMemberTransactionHistory(MemberID, Mode, NumOfTransactions, DateFrom, DateTo, MemberTransactionHistory, LoyaltyViaSalesSrvr, LoyaltyLocalSettings, Outcome, 0, customerLanguageTag)
  End Function

#End Region

End Class
