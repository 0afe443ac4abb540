' Provides the Order class's data-access routines for loyalty session records, web payment temp
' data, temporary user id mappings and voucher validation. Instance methods open the shared moData
' connection through EstablishDataConnection and dispose and clear it in Finally, so each call
' opens a fresh connection. Shared overloads build their own DataServices from an application id
' and connect string, so they work without an Order instance. Paired instance and shared methods
' funnel into common private shared helpers, so both paths run identical SQL. Failures are
' reported through the ByRef Outcome string and Utility.ErrorMgr, and the methods return False,
' Nothing or a result code instead of throwing.
Imports Calrevel.Loyalty.Interpreter
Imports System.Web
Imports visVSSSoap
Imports visOrderDetails.ticket.Request
Imports visOrderDetails.Request
Imports visOrderDetails.Response
Imports visOrderDetails
Imports visLoyaltyInterpreter
Imports visVSSProxy
Imports visSeatingData
Imports Microsoft.Practices.ServiceLocation

Partial Public Class Order
	Implements IDisposable

#Region " Private Declarations "

#End Region

#Region " Loyalty "
	''' <summary>
	''' Delegates to the overload that returns the history as XML, then builds MemberTransaction
	''' objects through MsgReader only when the result code is 0. On any other code
	''' MemberTransactionHistory keeps whatever the caller passed in. The code itself is returned
	''' unchanged, so callers can inspect loyaltyResponseCode and Outcome.
	''' </summary>
	Public Function LoyaltyMemberTransactionHistory(ByVal MemberID As String, ByVal Mode As String, ByVal NumOfTransactions As Integer, ByVal DateFrom As Date, ByVal DateTo As Date, ByRef MemberTransactionHistory As IEnumerable(Of MemberTransaction), ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef Outcome As String, ByRef loyaltyResponseCode As Integer, Optional ByVal customerLanguageTag As String = "") As Integer
		Dim memberTransactionHistoryXml As String
		Dim success As Integer = Me.LoyaltyMemberTransactionHistory(MemberID, Mode, NumOfTransactions, DateFrom, DateTo, memberTransactionHistoryXml, LoyaltyViaSalesSrvr, LoyaltyLocalSettings, Outcome, loyaltyResponseCode, customerLanguageTag)
		' Zero is the only success case; parsing a failed reply would overwrite the caller's
		' collection with whatever XML came back.
		If success = 0 Then
			MemberTransactionHistory = MsgReader.LoadMemberTransactionHistory(memberTransactionHistoryXml)
		End If
		Return success
	End Function


#End Region

#Region " Temp User Id/Order Data Storage Functions "

	''' <summary>
	''' Compares the browser session stored for this order's UserId with the supplied one and
	''' returns True only on a match against the trimmed stored value. When there is no row, it
	''' returns False and leaves the table alone. When the stored session is NULL or different, it
	''' deletes the row through DeleteOrderExData, so an old session cannot be reused.
	''' </summary>
	Public Function CheckBrowserSession(ByVal BrowserSession As String, ByRef Outcome As String) As Boolean
		Dim ds As DataSet = Nothing
		Dim sSQL As String

		Try

			If EstablishDataConnection() = False Then
				Outcome = "Error Checking Browser session - Could Not Connect to DB"
				Return False
			End If

			' sSQL starts as Nothing, which the & operator treats as an empty string, so the first
			' concatenation yields the plain SELECT text.
			sSQL = sSQL & "SELECT OrderEx_strBrowserSession "
			sSQL = sSQL & "FROM tblOrderExData "
			sSQL = sSQL & "WHERE Order_strUserId = " & DataServices.SQLStr(UserId) & " "

			ds = moData.GetDataSet(sSQL, Outcome)
			If ds Is Nothing Then
				Outcome = "Error Reading Browser Session Data"
				Return False
			End If

			' No row means no session was recorded for this user; Outcome is left as the data
			' layer set it.
			If ds.Tables(0).Rows.Count = 0 Then
				Return False
			End If

			If ds.Tables(0).Rows(0).Item(0) Is DBNull.Value Then
				DeleteOrderExData()
				Return False
			End If

			' Only the stored value is trimmed, so padding in the column does not cause a
			' mismatch, but a supplied BrowserSession with surrounding spaces will not match.
			If Trim(CStr(ds.Tables(0).Rows(0).Item(0))) = BrowserSession Then
				Return True
			Else
				DeleteOrderExData()
				Return False
			End If

		Catch ex As Exception
			Outcome = ex.Message.ToString()
			Utility.ErrorMgr(0, Outcome, "Order.CheckBrowserSession", msConfigUtilAppName)
			Return False

		Finally
			If Not ds Is Nothing Then
				ds.Dispose()
				ds = Nothing
			End If
			' moData is disposed and cleared on every exit path, so each instance method must call
			' EstablishDataConnection again before its next use of moData.
			If Not (moData Is Nothing) Then
				moData.Dispose()
				moData = Nothing
			End If
		End Try

	End Function

	''' <summary>
	''' Serving Popup Blocker Frustrated Users.
	''' </summary>
	''' <param name="BrowserSession">Browser Session Object</param>
	''' <param name="UserID">UserId</param>
	''' <param name="DBAppId">Data base Application ID.</param>
	''' <param name="ConnectString">Connection String for the DataBase</param>
	''' <param name="Outcome">Return with response </param>
	''' <returns>true/false wether success or not </returns>
	Public Shared Function CheckBrowserSession(ByVal BrowserSession As String, ByVal UserID As String, ByVal DBAppId As String, ByVal ConnectString As String, ByRef Outcome As String) As Boolean
		Dim ds As DataSet = Nothing
		Dim sSQL As String
		Dim objData As DataServices = Nothing
		' Uses the same decision rules as the instance overload but takes the user id as a
		' parameter and opens its own DataServices. A NULL or mismatched session is deleted
		' through the shared DeleteOrderExData overload with the same connection details.
		Try
			objData = New Calrevel.Connect.WebClient.DataServices(DBAppId, ConnectString)
			If objData.EstablishConnection(Outcome) = False Then
				Outcome = "Error Refreshing Browser session - Could Not Connect to DB "
				Return False
			End If

			sSQL = sSQL & "SELECT OrderEx_strBrowserSession "
			sSQL = sSQL & "FROM tblOrderExData "
			sSQL = sSQL & "WHERE Order_strUserId = " & DataServices.SQLStr(UserID) & " "

			ds = objData.GetDataSet(sSQL, Outcome)
			If ds Is Nothing Then
				Outcome = "Error Reading Browser Session Data"
				Return False
			End If

			If ds.Tables(0).Rows.Count = 0 Then
				Return False
			End If

			If ds.Tables(0).Rows(0).Item(0) Is DBNull.Value Then
				DeleteOrderExData(UserID, DBAppId, ConnectString, Outcome)
				Return False
			End If

			If Trim(CStr(ds.Tables(0).Rows(0).Item(0))) = BrowserSession Then
				Return True
			Else
				DeleteOrderExData(UserID, DBAppId, ConnectString, Outcome)
				Return False
			End If

		Catch ex As Exception
			Outcome = ex.Message.ToString()
			Utility.ErrorMgr(0, Outcome, "Order.CheckBrowserSession", DBAppId)
			Return False

		Finally
			If Not ds Is Nothing Then
				ds.Dispose()
				ds = Nothing
			End If
			If Not (objData Is Nothing) Then
				objData.Dispose()
				objData = Nothing
			End If
		End Try

	End Function

	''' <summary>
	''' Opens the instance connection and passes it, with this order's UserId, to the private shared
	''' ResetLoyaltyExpiry. The instance and shared refresh paths therefore send the same
	''' stored-procedure call; moData is released afterwards.
	''' </summary>
	Public Function RefreshBrowserSession(ByVal BrowserSession As String, ByVal LoyaltyTimeout As Integer, ByVal SecsToRefresh As Integer, ByRef Outcome As String) As Boolean

		Try

			If EstablishDataConnection() = False Then
				Outcome = "Error Refreshing Browser session - Could Not Connect to DB "
				Return False
			End If

			Return ResetLoyaltyExpiry(BrowserSession, UserId, LoyaltyTimeout, SecsToRefresh, moData, msConfigUtilAppName, Outcome)

		Catch ex As Exception
			Outcome = ex.Message.ToString()
			Utility.ErrorMgr(0, Outcome, "Order.RefreshBrowserSession", msConfigUtilAppName)
			Return False

		Finally
			If Not (moData Is Nothing) Then
				moData.Dispose()
				moData = Nothing
			End If
		End Try

	End Function

	''' <summary>
	''' Serving Popup Blocker Frustrated Users.
	''' </summary>
	''' <param name="DBAppId">Data base Application ID.</param>
	''' <param name="ConnectString">Connection String for the DataBase</param>
	''' <param name="Outcome">Return with response </param>
	''' <returns>true/false wether success or not </returns>
	Public Shared Function ResetLoyaltyExpiry(ByVal UserSessionId As String, ByVal LoyaltyTimeout As Integer, ByVal SecsToRefresh As Integer, ByVal DBAppId As String, ByVal ConnectString As String, ByRef Outcome As String) As Boolean

		Dim objDataSvcs As DataServices = Nothing
		Try
			Dim browserSession As String
			Dim success As Boolean = False


			' This connection is used only for the refresh itself; the browser-session lookup
			' below receives DBAppId and ConnectString and works from those.
			objDataSvcs = New Calrevel.Connect.WebClient.DataServices(DBAppId, ConnectString)
			If objDataSvcs.EstablishConnection(Outcome) = False Then
				Outcome = "Error Refreshing Browser session - Could Not Connect to DB "
				Return False
			End If

			browserSession = GetLoyaltyBrowserSession(UserSessionId, DBAppId, ConnectString, Outcome)

			' A null, empty or whitespace browser session ends the call with False before any
			' refresh is attempted, and Outcome keeps whatever the lookup set.
			If String.IsNullOrWhiteSpace(browserSession) Then
				Return False
			End If

			Return ResetLoyaltyExpiry(browserSession, UserSessionId, LoyaltyTimeout, SecsToRefresh, objDataSvcs, DBAppId, Outcome)

		Catch ex As Exception
			Outcome = ex.Message.ToString()
			Utility.ErrorMgr(0, Outcome, "Order.RefreshBrowserSession", DBAppId)
			Return False

		Finally
			If Not objDataSvcs Is Nothing Then
				objDataSvcs.Dispose()
				objDataSvcs = Nothing
			End If
		End Try
	End Function

	''' <summary>
	''' Serving Popup Blocker Frustrated Users.
	''' </summary>
	''' <param name="BrowserSessionId">Browser Session Identifier.</param>
	''' <param name="UserSessionId">UserId</param>
	''' <param name="objData">An instance of dataservices class (with database connection).</param>
	''' <param name="DBAppId">Data base Application ID.</param>
	''' <param name="Outcome">Return with response </param>
	''' <returns>true/false wether success or not </returns>
	Private Shared Function ResetLoyaltyExpiry(ByVal BrowserSessionId As String, ByVal UserSessionId As String, ByVal LoyaltyTimeout As Integer, ByVal SecsToRefresh As Integer, ByVal objData As DataServices, ByVal DBAppId As String, ByRef Outcome As String) As Boolean
		Dim params As String(,)

		Try
			' params is a two-row array: row 0 holds parameter names and row 1 the matching
			' values, column by column. New String(1, 3) gives upper bounds 1 and 3, so there are
			' four columns. Timeouts are sent as text; for example, a LoyaltyTimeout of 1200
			' becomes "1200".
			params = New String(1, 3) {}
			params(0, 0) = "@UserID" : params(1, 0) = UserSessionId
			params(0, 1) = "@BrowserSession" : params(1, 1) = BrowserSessionId
			params(0, 2) = "@LoyaltyStandardTimeout" : params(1, 2) = CStr(LoyaltyTimeout)
			params(0, 3) = "@LoyaltyTicketTimeout" : params(1, 3) = CStr(SecsToRefresh)
			' Only a result of exactly 0 counts as failure; any other value, including a negative
			' one, returns True.
			If objData.ExecuteCmd("spRefreshOrderExData", params, Outcome) = 0 Then
				Return False
			End If
			Return True
		Catch ex As Exception
			Outcome = ex.Message.ToString()
			Utility.ErrorMgr(0, Outcome, "Order.RefreshBrowserSession", DBAppId)
			Return False
		End Try
	End Function

	Public Function OrderExDataCleanup(ByVal LoyaltyTimeout As Integer, ByRef Outcome As String) As Boolean
		Dim sSQL As String = "" 'assignment here to supress warning

		Try
			' EstablishDataConnection fills moData, which LoyaltyDataCleanup then connects through
			' again before running the delete.
			If EstablishDataConnection() = False Then
				Outcome = "Error cleaning up loyalty sessions - Could Not Connect to DB "
				Return False
			End If

			Return LoyaltyDataCleanup(LoyaltyTimeout, msConfigUtilAppName, moData, Outcome)

		Catch ex As Exception
			Outcome = ex.Message.ToString()
			Utility.ErrorMgr(0, Outcome, "Order.OrderExDataCleanup", msConfigUtilAppName)
			Return False

		Finally
			If Not (moData Is Nothing) Then
				moData.Dispose()
				moData = Nothing
			End If
		End Try

	End Function

	''' <summary>
	''' OrderExDataCleanup - Serving Popup Blocker Frustrated Users.
	''' </summary>
	''' <param name="DBAppId">Data base Application ID.</param>
	''' <param name="ConnectString">Connection String for the DataBase</param>
	''' <param name="Outcome">Return with response </param>
	''' <returns>true/false wether success or not </returns>
	Public Shared Function OrderExDataCleanup(ByVal LoyaltyTimeout As Integer, ByVal DBAppId As String, ByVal ConnectString As String, ByRef Outcome As String) As Boolean
		Dim sSQL As String = "" 'assignment here to supress warning
		Dim objData As DataServices = Nothing

		Try
			' The shared overload does not open the connection here; LoyaltyDataCleanup calls
			' EstablishConnection on the object it receives.
			objData = New Calrevel.Connect.WebClient.DataServices(DBAppId, ConnectString)
			Return LoyaltyDataCleanup(LoyaltyTimeout, DBAppId, objData, Outcome)

		Catch ex As Exception
			Outcome = ex.Message.ToString()
			Utility.ErrorMgr(0, Outcome, "Order.OrderExDataCleanup", DBAppId)
			Return False

		Finally
			If Not (objData Is Nothing) Then
				objData.Dispose()
				objData = Nothing
			End If
		End Try

	End Function

	''' <summary>
	''' Deletes every tblOrderExData row whose timestamp is older than LoyaltyTimeout seconds,
	''' measured against the database server's current time. It calls EstablishConnection on objData
	''' itself. The instance wrapper passes a DataServices already set up by
	''' EstablishDataConnection, and the shared wrapper passes one that has not been connected yet.
	''' </summary>
	Private Shared Function LoyaltyDataCleanup(ByVal LoyaltyTimeout As Integer, ByVal DBAppId As String, ByVal objData As DataServices, ByRef Outcome As String) As Boolean

		Try
			Dim sSQL As String = "DELETE FROM tblOrderExData "
			' For example, LoyaltyTimeout 900 produces "WHERE OrderEx_dtmDateTime < dateadd(ss,
			' -900, getdate())", which removes rows last stamped more than fifteen minutes ago.
			sSQL = sSQL & "WHERE OrderEx_dtmDateTime < dateadd(ss, -" & LoyaltyTimeout & ", getdate())"

			If objData.EstablishConnection(Outcome) = False Then
				Outcome = "Error cleaning up loyalty sessions - Could Not Connect to DB "
				Return False
			End If

			' The ExecuteSQL result is not inspected, so True means the statement was issued
			' without an exception, not that any rows were removed.
			objData.ExecuteSQL(sSQL, Outcome)

			Return True
		Catch ex As Exception
			Outcome = ex.Message.ToString()
			Utility.ErrorMgr(0, Outcome, "Order.OrderExDataCleanup", DBAppId)
			Return False
		End Try
	End Function

#End Region

#Region " Web Payment Gateway Data Functions "

	''' <summary>
	''' Records web payment data to a temp storage table.
	''' </summary>
	Public Function RecordWebPaymentData(ByVal PayData As PaymentData, ByVal CardType As String, ByVal BankService As String, ByVal CustName As String, ByVal ZipCode As String, ByVal MobileMake As String, ByVal MobileModel As String, ByVal SMSChecked As Boolean, ByVal LoyaltyCardNumber As String, ByVal Language As String, ByVal GatewayAuthID As String, ByVal CalrevelTransRef As String, ByVal CreditCardTwoPhase As String, ByVal token As String, ByRef Outcome As String) As String

		' Returns the strings that CStr produces from a Boolean ("True" or "False") rather than a
		' Boolean, so callers compare text. Every PaymentData field is coalesced from Nothing to
		' an empty string before it is stored.
		Try
			Dim params As Collections.Specialized.NameValueCollection
			Dim result As Integer

			If EstablishDataConnection() = False Then
				Outcome = "Error recording web payment data - Could Not Connect to DB "
				Return CStr(False)
			End If

			'key order data
			Dim PayWSCode As String = If(PayData.PaymentWSCode, "")
			Dim CardNo As String = If(PayData.CardNumber, "")
			Dim CardExpiryMth As String = If(PayData.CardExpiryMonth, "")
			Dim CardExpiryYr As String = If(PayData.CardExpiryYear, "")
			Dim CardValidFromMth As String = If(PayData.CardValidFromMonth, "")
			Dim CardValidFromYr As String = If(PayData.CardValidFromYear, "")
			Dim CardIssueNum As String = If(PayData.CardIssueNumber, "")

			'mask card no
			CardNo = Utility.MaskCreditCardData(Trim(CardNo))

			Dim CardCVC As String = ""

			' The card number sent below is the value returned by Utility.MaskCreditCardData for
			' the trimmed input, not the raw PaymentData value.
			params = New Collections.Specialized.NameValueCollection()
			params.Add("@OrderWP_strUserId", UserId)
			params.Add("@OrderWP_strCardType", CardType)
			params.Add("@OrderWP_strBankService", BankService)
			params.Add("@OrderWP_strWSCode", PayWSCode)
			' Email and phone come from the current Order instance rather than from the method's
			' parameters.
			params.Add("@OrderWP_strEmail", CustomerEmail)
			params.Add("@OrderWP_strPhone", CustomerPhone)
			params.Add("@OrderWP_strCustName", CustName)
			params.Add("@OrderWP_strCardNumber", CardNo)
			params.Add("@OrderWP_strCardExpiryMonth", CardExpiryMth)
			params.Add("@OrderWP_strCardExpiryYear", CardExpiryYr)
			params.Add("@OrderWP_strZipCode", ZipCode)
			params.Add("@OrderWP_strMobileMake", MobileMake)
			params.Add("@OrderWP_strMobileModel", MobileModel)
			' The SMS flag is stored as "Y" or "N".
			params.Add("@OrderWP_strSMSChecked", If(SMSChecked, "Y", "N"))
			params.Add("@OrderWP_strLoyaltyCardNumber", LoyaltyCardNumber)
			params.Add("@OrderWP_strLanguage", Language)
			params.Add("@OrderWP_strGatewayAuthID", GatewayAuthID)
			params.Add("@OrderWP_strCalrevelTransRef", CalrevelTransRef)
			params.Add("@OrderWP_strCardValidMonth", CardValidFromMth)
			params.Add("@OrderWP_strCardValidYear", CardValidFromYr)
			params.Add("@OrderWP_strCardIssueNum", CardIssueNum)
			params.Add("@OrderWP_strCardCVC", CardCVC)
			' The attempt number is "0" when CardType is null or empty and "1" otherwise.
			params.Add("@OrderWP_intAttemptNumber", If(String.IsNullOrEmpty(CardType), "0", "1"))
			params.Add("@OrderWP_strToken", token)

			result = moData.ExecuteCmd("spSaveOrderWebPaymentData", params, Outcome)

			' ExecuteCmd results below 1 are failures; the data layer's Outcome is prefixed,
			' logged and the text "False" returned.
			If result < 1 Then
				Outcome = "Error Recording Web Payment Data: " & Outcome
				Utility.ErrorMgr(0, Outcome, "Order.RecordWebPaymentData", msConfigUtilAppName)
				Return CStr(False)
			End If

			Return CStr(True)

		Catch ex As Exception
			' Outcome is not set in this catch; only the full exception text, including the stack
			' trace, goes to the error log.
			Utility.ErrorMgr(0, ex.ToString(), "Order.RecordWebPaymentData", msConfigUtilAppName)
			Return CStr(False)

		Finally

			If Not (moData Is Nothing) Then
				moData.Dispose()
				moData = Nothing
			End If

		End Try

	End Function

	''' <summary>
	''' Reads back, through spGetOrderWebPaymentData, the payment row saved for the given user id.
	''' Returns Nothing on connection failure or exception.
	''' </summary>
	Public Function GetWebPaymentData(ByVal UserID As String, ByRef Outcome As String) As DataSet
		Dim params As String(,)

		Try
			If Me.EstablishDataConnection() = False Then
				Outcome = "Error retrieving web payment data - Could Not Connect to DB "
				Return Nothing
			End If

			params = New String(1, 0) {}
			params(0, 0) = "@OrderWP_strUserId" : params(1, 0) = UserID

			' A DataSet is disconnected from its source, so the returned object stays readable
			' after the Finally block disposes moData.
			Return moData.GetDataSet("spGetOrderWebPaymentData", params, Outcome)

		Catch ex As Exception
			Utility.ErrorMgr(0, ex.Message.ToString(), "Order.GetWebPaymentData", Me.msConfigUtilAppName)
			Return Nothing
		Finally
			If Not (moData Is Nothing) Then
				moData.Dispose()
				moData = Nothing
			End If
		End Try
	End Function

	''' <summary>
	''' Updates card details on the stored payment row for UserID. Optional arguments that are left
	''' out are sent as Nothing, and the card number passes through Utility.MaskCreditCardData
	''' before it is sent.
	''' </summary>
	Public Function UpdateWebPaymentCardData(ByVal UserID As String, ByVal CardNo As String, ByRef Outcome As String, Optional ByVal CardType As String = Nothing, Optional ByVal CardExpiry As Nullable(Of DateTime) = Nothing, Optional ByVal CardValidFrom As Nullable(Of DateTime) = Nothing, Optional ByVal GatewayAuthId As String = Nothing) As Boolean
		Dim params As String(,)
		Dim result As Integer

		Try

			If EstablishDataConnection() = False Then
				Outcome = "Error updating web payment data - Could Not Connect to DB "
				Return False
			End If

			params = New String(1, 8) {}
			params(0, 0) = "@UserId" : params(1, 0) = UserID
			params(0, 1) = "@OrderWP_strCardNumber" : params(1, 1) = Utility.MaskCreditCardData(CardNo)
			params(0, 2) = "@OrderWP_strCardType" : params(1, 2) = CardType
			' Each date is split into a two-digit month and a four-digit year string; a March
			' expiry gives "03" for the month. A missing date sends Nothing for both parts.
			params(0, 3) = "@OrderWP_strCardExpiryMonth" : params(1, 3) = If(CardExpiry.HasValue, CardExpiry.Value.ToString("MM"), Nothing)
			params(0, 4) = "@OrderWP_strCardExpiryYear" : params(1, 4) = If(CardExpiry.HasValue, CardExpiry.Value.ToString("yyyy"), Nothing)
			params(0, 5) = "@OrderWP_strCardValidMonth" : params(1, 5) = If(CardValidFrom.HasValue, CardValidFrom.Value.ToString("MM"), Nothing)
			params(0, 6) = "@OrderWP_strCardValidYear" : params(1, 6) = If(CardValidFrom.HasValue, CardValidFrom.Value.ToString("yyyy"), Nothing)
			' The WS code here comes from Me.ClientID, whereas RecordWebPaymentData stores
			' PayData.PaymentWSCode.
			params(0, 7) = "@OrderWP_strWSCode" : params(1, 7) = Me.ClientID
			params(0, 8) = "@OrderWP_strGatewayAuthID" : params(1, 8) = GatewayAuthId

			result = moData.ExecuteCmd("spUpdateWebPaymentCardData", params, Outcome)

			' Any positive result is success; zero or a negative result returns False with Outcome
			' as the data layer left it.
			If result > 0 Then
				Return True
			Else
				Return False
			End If

		Catch ex As Exception
			Utility.ErrorMgr(0, ex.Message.ToString(), "Order.UpdateWebPaymentCardData", Me.msConfigUtilAppName)
			Return False
		Finally
			If Not (moData Is Nothing) Then
				moData.Dispose()
				moData = Nothing
			End If

		End Try

	End Function

	Public Function SetWebPaymentErrorMessage(ByVal ErrorMessage As String, ByVal ErrorMessageAlt As String, ByRef Outcome As String) As Boolean
		Dim params As String(,)
		Dim result As Integer

		Try
			If EstablishDataConnection() = False Then
				Outcome = "Error writing web payment error - Could Not Connect to DB "
				Return False
			End If

			' Both messages are stored against this order's UserId rather than a passed-in id, and
			' a positive ExecuteCmd result is treated as success.
			params = New String(1, 2) {}
			params(0, 0) = "@OrderWP_strUserId" : params(1, 0) = Me.UserId
			params(0, 1) = "@OrderWP_strErrorMessage" : params(1, 1) = ErrorMessage
			params(0, 2) = "@OrderWP_strErrorMessageAlt" : params(1, 2) = ErrorMessageAlt

			result = moData.ExecuteCmd("spSetWebPaymentErrorMessage", params, Outcome)

			If result > 0 Then
				Return True
			Else
				Return False
			End If

		Catch ex As Exception
			Utility.ErrorMgr(0, ex.Message.ToString(), "Order.SetWebPaymentErrorMessage", msConfigUtilAppName)
			Return False

		Finally
			If Not (moData Is Nothing) Then
				moData.Dispose()
				moData = Nothing
			End If

		End Try

	End Function

#End Region

#Region " Temp User Id/Order Data Storage Functions "

	''' <summary>
	''' Inserts UserId into temp storage table (tblOrderIDTemp) to allow for cancellation of transaction in case of aborted redirects.
	''' </summary>
	''' <param name="UserID">Instance UserId.</param>
	''' <param name="TempUserID">Temporary UserId.  Will remain as Temp UserId unless successful Token Request returns a value.</param>
	''' <param name="DBAppID">Application ID for HiQ Logs.</param>
	''' <param name="ConnectString">Connect string to indicate Database connect string.</param>
	''' <param name="Outcome">String returned containing any errors.</param>
	''' <returns>Boolean.  True=User ID Validated; False=failed validation.</returns>
	Public Shared Function SetTempUserID(ByVal UserID As String, ByVal TempUserID As String, ByVal DBAppID As String, ByVal ConnectString As String, ByRef Outcome As String) As Boolean
		' Stores the TempUserID-to-UserID pairing through spSetTempUserID, so GetUserIDFromTemp
		' can resolve the temporary id later. A connection failure or any result below 1 is logged
		' and returns False.
		Dim params As String(,)
		Dim result As Integer
		Dim objData As DataServices = Nothing

		Try

			objData = New Calrevel.Connect.WebClient.DataServices(DBAppID, ConnectString)

			If objData.EstablishConnection(Outcome) = False Then
				Outcome = "Error setting temporary user id - Could Not Connect to DB "
				Utility.ErrorMgr(0, Outcome, "Order.SetTempUserID", DBAppID)
				Return False
			End If

			' ReDim params(1, 1) gives a name row and a value row across two columns, one column
			' per stored-procedure parameter.
			ReDim params(1, 1)
			params(0, 0) = "@Order_strUserID" : params(1, 0) = UserID
			params(0, 1) = "@OrderIDT_strTempUserID" : params(1, 1) = TempUserID

			result = objData.ExecuteCmd("spSetTempUserID", params, Outcome)

			If result < 1 Then
				Utility.ErrorMgr(0, "Error setting temporary user id. Cmd Response - " & Outcome, "Order.SetTempUserID", DBAppID)
				Return False
			End If

			Return True

		Catch ex As Exception
			Outcome = ex.Message.ToString()
			Utility.ErrorMgr(0, Outcome, "Order.SetTempUserID", DBAppID)
			Return False

		Finally
			If Not (objData Is Nothing) Then
				objData.Dispose()
				objData = Nothing
			End If

		End Try

	End Function

	Public Shared Function GetUserIDFromTemp(ByVal TempUserID As String, ByVal DBAppID As String, ByVal ConnectString As String, ByRef Outcome As String) As String
		' This overload logs every error by passing SuppressError as False.
		Return GetUserIDFromTemp(TempUserID, DBAppID, ConnectString, False, Outcome)
	End Function

	''' <summary>
	''' Resolves a temporary id back to the UserID stored by SetTempUserID through a scalar query.
	''' It returns Nothing when no value comes back, the connection fails or an exception occurs.
	''' SuppressError only skips the ErrorMgr calls; Outcome still carries the reason.
	''' </summary>
	Public Shared Function GetUserIDFromTemp(ByVal TempUserID As String, ByVal DBAppID As String, ByVal ConnectString As String, ByVal SuppressError As Boolean, ByRef Outcome As String) As String
		Dim params As String(,)
		Dim result As Object
		Dim objData As DataServices = Nothing

		Try

			objData = New Calrevel.Connect.WebClient.DataServices(DBAppID, ConnectString)

			If objData.EstablishConnection(Outcome) = False Then
				Outcome = "Error getting user id from temp storage - Could Not Connect to DB "
				If SuppressError = False Then
					Utility.ErrorMgr(0, Outcome, "Order.GetUserIDFromTemp", DBAppID)
				End If
				Return Nothing
			End If

			ReDim params(1, 0)
			params(0, 0) = "@OrderIDT_strTempUserID" : params(1, 0) = TempUserID

			result = objData.GetScalar("spGetUserIDFromTemp", params, Outcome)

			If result Is Nothing Then
				If Not SuppressError Then
					' An Outcome of "OK" with no value means the query ran but matched nothing, so
					' a descriptive message is logged in place of the bare status.
					If Outcome = "OK" Then
						Utility.ErrorMgr(0, "Temp User ID could not be found. ID may have been cleared, or the user started another order.", "Order.GetUserIDFromTemp", DBAppID)
					Else
						Utility.ErrorMgr(0, Outcome, "Order.GetUserIDFromTemp", DBAppID)
					End If
				End If
				Return Nothing
			Else
				' CStr turns whatever scalar type the procedure returns into the user id string.
				Return CStr(result)
			End If

		Catch ex As Exception
			Outcome = ex.Message.ToString()
			If SuppressError = False Then
				Utility.ErrorMgr(0, Outcome, "Order.GetUserIDFromTemp", DBAppID)
			End If
			Return Nothing

		Finally
			If Not (objData Is Nothing) Then
				objData.Dispose()
				objData = Nothing
			End If

		End Try

	End Function

	''' <summary>
	''' Removes the temporary id mapping for UserID. Nothing is returned, so problems reach the
	''' caller only through Outcome and the error log.
	''' </summary>
	Public Shared Sub DeleteTempUserID(ByVal UserID As String, ByVal DBAppID As String, ByVal ConnectString As String, ByRef Outcome As String)
		Dim params As String(,)
		Dim result As Integer
		Dim objData As DataServices = Nothing

		Try

			objData = New Calrevel.Connect.WebClient.DataServices(DBAppID, ConnectString)

			If objData.EstablishConnection(Outcome) = False Then
				Outcome = "Error deleting temporary user id - Could Not Connect to DB "
				Utility.ErrorMgr(0, Outcome, "Order.DeleteTempUserID", DBAppID)
				Return
			End If

			ReDim params(1, 0)
			params(0, 0) = "@Order_strUserID" : params(1, 0) = UserID

			result = objData.ExecuteCmd("spDeleteTempUserID", params, Outcome)

			' Only results of -2 or lower are logged; 0 and -1 pass without an error entry.
			If result <= -2 Then
				Utility.ErrorMgr(0, "Error deleting temporary user id. Cmd Response - " & Outcome, "Order.DeleteTempUserID", DBAppID)
			End If

		Catch ex As Exception
			Outcome = ex.Message.ToString()
			Utility.ErrorMgr(0, Outcome, "Order.DeleteTempUserID", DBAppID)

		Finally
			If Not (objData Is Nothing) Then
				objData.Dispose()
				objData = Nothing
			End If

		End Try

	End Sub

#End Region

#Region " Voucher Validation Send a seatings "

	''' <summary>
	''' Voucher Validation
	''' </summary>
	''' <param name="CommenceOrder">Set to FALSE if the order is already started - if the order has not been started validation will fail.</param>
	''' <param name="VoucherBarcode">Voucher barcode from voucher. If missing ORPIN is used to retrieve it.</param>
	''' <param name="SessionId">Session id for the message - used to pick up reply from VSS.</param>
	''' <param name="IndividualValidation">boolean indicating if is perform full or individual oneweb validation</param>
	''' <param name="TicketTypeCode">Used to return ticket type code associated with voucher</param>
	''' <param name="Outcome">Used to return any errors</param>
	''' <returns>0 = function successful 
	'''           -29 = OVV validation not supported by cinema 
	'''           -51 = cinema is in offline mode
	'''           -3 = problem recognising response from cinema
	'''           other = Web Service Error Code from Registration call</returns>
	Public Function ValidateVoucher(ByVal CommenceOrder As Boolean, ByVal VoucherBarcode As String, ByVal SessionId As String, ByVal IndividualValidation As Boolean, ByRef TicketTypeCode As String, ByRef Outcome As String) As Integer
		' Passes an empty provided PIN, so the first validation goes out without one; the
		' VoucherPINRequired output of the full overload is not available through this overload.
		Return ValidateVoucher(CommenceOrder, VoucherBarcode, SessionId, IndividualValidation, TicketTypeCode, Outcome, "")
	End Function

	''' <summary>
	''' Registers with the cinema, initialises a sales server proxy and sends VoucherValidate, then
	''' maps the result code. A reply of 0 sets TicketTypeCode from the first reply item. Code 45
	''' either asks for a PIN (-38) or marks the voucher invalid (45). Registration and Init
	''' failures return their code or -1. A parse failure or exception gives -3, and an unsupported
	''' cinema gives -29. Any other VSS code is returned as it is.
	''' </summary>
	Public Function ValidateVoucher(ByVal CommenceOrder As Boolean, _
													ByVal VoucherBarcode As String, _
													ByVal SessionId As String, _
													ByVal IndividualValidation As Boolean, _
													ByRef TicketTypeCode As String, _
													ByRef Outcome As String, _
													ByVal VoucherPINProvided As String, _
													Optional ByRef VoucherPINRequired As String = "") As Integer

		Dim objRes As Collection
		Dim pinValue As String
		Dim pinDescription As String
		Dim ticketTypeValue As String
		Dim VssPars As Utility.VSSParameters
		Dim rVal As Integer
		' The proxy is created outside the Try, so a failure while creating it propagates to the
		' caller instead of returning -3. Once it exists, Finally disposes it on every path.
		Dim salesServerProxy As ISalesSrvrProxy = SalesSrvrProxy.CreateProxy(msConfigUtilAppName, _
																			 msConnectionString, _
																			 msUserID, _
																			 Me._enableSalesServerDecompression)
		Dim Buffer As String = ""
		Dim strStatus As String = "OK"

		Try

			'Register
			rVal = RegisterCinema(strStatus, CommenceOrder)
			' Any non-zero registration code is returned unchanged; -1 only changes the wording of
			' Outcome.
			If rVal <> 0 Then
				Select Case rVal
					Case -1
						Outcome = "The Requested Cinema Could Not be contacted.  Result: " & strStatus
					Case Else
						Outcome = "The following problem was encountered Registering with the requested cinema: " & strStatus
				End Select
				Return rVal
			End If

			'Initialise
			If Not salesServerProxy.Init(msCinemaID, msClientID, IsOfflineTransaction, IsOfflineUpload, False, msClientClass) Then
				' An Init failure returns -1 without setting Outcome.
				Return -1
			End If

			'Setup the Parameters
			Utility.InitVSSParams(VssPars)
			' Param3 carries the validation mode as "Y" or "N", and Param4 carries the caller's
			' PIN.
			VssPars.Param1 = VoucherBarcode
			VssPars.Param2 = SessionId
			If IndividualValidation Then
				VssPars.Param3 = "Y"
			Else
				VssPars.Param3 = "N"
			End If
			VssPars.Param4 = VoucherPINProvided

			' Cinemas that do not allow voucher validation return -29 without any command being
			' sent.
			If salesServerProxy.CinemaAllowsVoucherValidation Then
				rVal = salesServerProxy.ExecVSSCmd(msTransIdTemp, "VoucherValidate", VssPars, Buffer, Outcome)
				Select Case rVal
					Case 0
						' objRes is a VB Collection, which is 1-based, so Item(1) is the first
						' parsed field; an empty collection is treated like a parse failure and
						' returns -3.
						If Not salesServerProxy.ParseVSSReturn(Buffer, objRes, Outcome) Then
							Return -3
						Else
							If objRes.Count >= 1 Then
								Buffer = CStr(objRes.Item(1))
							Else
								Outcome = "Error parsing voucher validation result. VSS.VoucherValidate Returned: " & Buffer
								Return -3
							End If
							TicketTypeCode = Buffer
						End If
					' Code 45 carries a pipe-separated KEY=VALUE reply. For example,
					' "ORPINREQ=Y|ORPIN=P1|ORPINDESC=Enter PIN|TICKETTYPE=T1" sets
					' VoucherPINRequired to "P1", TicketTypeCode to "T1" and Outcome to "Enter
					' PIN", then returns -38.
					Case 45
						'Voucher may require a PIN
						Dim messageSplit As String() = Buffer.Split("|"c)
						Dim pinRequiredFlag As Boolean = False

						For Each message As String In messageSplit
							If message = "ORPINREQ=Y" Then
								pinRequiredFlag = True

							ElseIf message.StartsWith("ORPIN=") Then
								' Taking the text after the first "=" keeps any later "="
								' characters as part of the value.
								pinValue = message.Substring(message.IndexOf("=") + 1)

							ElseIf message.StartsWith("ORPINDESC=") Then
								pinDescription = message.Substring(message.IndexOf("=") + 1)

							ElseIf message.StartsWith("TICKETTYPE=") Then
								ticketTypeValue = message.Substring(message.IndexOf("=") + 1)

							End If
						Next

						' Without an ORPINREQ=Y token the reply counts as an invalid voucher;
						' Outcome is set and the method falls through to return 45.
						If pinRequiredFlag Then
							VoucherPINRequired = pinValue
							TicketTypeCode = ticketTypeValue
							Outcome = pinDescription
							Return -38
						End If

						Outcome = "This order contains voucher tickets that are invalid"
					Case Else
						Dim s As String
						' The VSS code and details go only to the error log; the caller gets a
						' generic Outcome and the raw VSS code as the return value.
						s = "Error occurred while validating voucher. VSS Result Code:" & rVal & " Details:" & Outcome
						Outcome = "Error occurred while validating voucher."
						Utility.ErrorMgr(rVal, s, "Order.ValidateVoucher", msConfigUtilAppName)
				End Select
			Else
				Outcome = "OVV validation not supported by this cinema"
				Return -29
			End If

			Return rVal
		Catch ex As Exception
			Utility.ErrorMgr(-3, ex.Message.ToString(), "Order.ValidateVoucher", msConfigUtilAppName)
			Outcome = ex.Message.ToString()
			Return -3
		Finally
			If Not salesServerProxy Is Nothing Then
				salesServerProxy.Dispose()
				salesServerProxy = Nothing
			End If

		End Try
	End Function

#End Region


End Class
