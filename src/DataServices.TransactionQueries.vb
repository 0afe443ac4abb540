' Runs the SQL behind order confirmation flags, confirmation tracking, transaction search, the
' card wallet, membership items and the address verification setting. Every method first calls
' EstablishConnection and then runs its command on moCnn through ExecuteCmd, GetScalar, GetDataSet
' or ExecuteQuery. Failures are logged through ErrorMgr, and callers get False or Nothing. The
' stored-procedure lookups also report through a ByRef Outcome string and dispose the instance in
' Finally. The email-sent flag is written by UpdateOrderHistoryEmailSent and read back by
' GetOrderHistoryEmailSent. The access token that SaveCardToWallet has the database generate is
' the key the other wallet methods use.
Imports System.Data.SqlClient
Imports System.Data.DataTableExtensions

Imports Calrevel.Connect.WebClient.dsTableAdapters


Partial Public NotInheritable Class DataServices
    Implements IDisposable

#Region "Monitor Order Update"

    ''' <summary>
    ''' Marks the order history row for one cinema and transaction number as having had its
    ''' confirmation email sent. Returns True only when ExecuteCmd reports exactly one affected row.
    ''' No match, several matches, a connection failure or an exception all give False, and the last
    ''' two are logged first.
    ''' </summary>
    Public Function UpdateOrderHistoryEmailSent(CinemaId As String, TransNo As Integer) As Boolean
        Dim oCmd As New SqlCommand
        Dim sErrText As String = String.Empty

        Try

            If Not EstablishConnection(sErrText) Then
                ErrorMgr(0, String.Format("Failed to establish a data connection ({0})", sErrText), "DataServices.UpdateOrderHistoryEmailSent")
                Return False
            End If

            Dim query As String = "UPDATE tblOrderHistory SET OrderH_strEmailConfirmationSent = 'Y' WHERE OrderH_strCinemaId = @CinemaId AND OrderH_intCalrevelTransNumber = @TransNo"

            oCmd.Connection = moCnn
            oCmd.CommandText = query
            ' A Nothing cinema ID is sent as DBNull, which an = comparison does not match under
            ' SQL Server's default ANSI_NULLS, so the update touches zero rows and the method
            ' returns False.
            oCmd.Parameters.AddWithValue("@CinemaId", If(CinemaId, CObj(DBNull.Value)))
            oCmd.Parameters.AddWithValue("@TransNo", TransNo)

            Dim records As Integer
            records = ExecuteCmd(oCmd, sErrText)

            Return records = 1

        Catch oException As Exception

            ErrorMgr(0, oException.Message, "DataServices.UpdateOrderHistoryEmailSent")
            Return False

        End Try

    End Function
#End Region


#Region "Track Order Confirmation"

    ''' <summary>
    ''' Records a first-time notification by passing isResent False, which is stored as "N"; the
    ''' phone and email are passed through unchanged.
    ''' </summary>
    Public Function UpdateOrderConfirmationTrackingSent(orderHistoryId As Integer, Optional phoneNumber As String = Nothing, Optional emailAddress As String = Nothing) As Boolean
        Return UpdateOrderConfirmationTracking(orderHistoryId, False, phoneNumber, emailAddress)
    End Function

    ''' <summary>
    ''' Records a repeat notification by passing isResent True, which is stored as "Y".
    ''' </summary>
    Public Function UpdateOrderConfirmationTrackingResent(orderHistoryId As Integer, Optional phoneNumber As String = Nothing, Optional emailAddress As String = Nothing) As Boolean
        Return UpdateOrderConfirmationTracking(orderHistoryId, True, phoneNumber, emailAddress)
    End Function

    ''' <summary>
    ''' Inserts a new tracking row on every call rather than updating one, so each send and resend
    ''' adds history. The timestamp comes from the database server's GETDATE(), not the web server
    ''' clock. Returns True only when exactly one row is inserted.
    ''' </summary>
    Public Function UpdateOrderConfirmationTracking(orderHistoryId As Integer, isResent As Boolean, Optional phoneNumber As String = Nothing, Optional emailAddress As String = Nothing) As Boolean
        Dim oCmd As New SqlCommand
        Dim sErrText As String = String.Empty

        Try
            If Not EstablishConnection(sErrText) Then
                ErrorMgr(0, String.Format("Failed to establish a data connection ({0})", sErrText), "DataServices.UpdateOrderConfirmationHistory")
                Return False
            End If

            ' The XML literal holds the multi-line SQL; .Value gives its text and Trim removes the
            ' surrounding whitespace, while the inner newlines and indentation do not affect the
            ' statement.
            Dim query As String = <sql>INSERT INTO [dbo].[tblOrderConfirmTracking]
                                                       ([OrderH_intID]
                                                       ,[OCTrack_dtmNotificationSent]
                                                       ,[OCTrack_strIsResent]
                                                       ,[OCTrack_strEmail]
                                                       ,[OCTrack_strPhone])
                                                        VALUES(
                                                       @OrderHistoryId
                                                       ,GETDATE()
                                                       ,@IsResent
                                                       ,@Email
                                                       ,@Phone)</sql>.Value.Trim

            oCmd.Connection = moCnn
            oCmd.CommandText = query
            oCmd.Parameters.AddWithValue("@OrderHistoryId", orderHistoryId)
            oCmd.Parameters.AddWithValue("@IsResent", If(isResent, "Y", "N"))
            ' Omitted contact details are stored as DBNull, so a tracking row may carry neither an
            ' email nor a phone.
            oCmd.Parameters.AddWithValue("@Email", If(emailAddress, CObj(DBNull.Value)))
            oCmd.Parameters.AddWithValue("@Phone", If(phoneNumber, CObj(DBNull.Value)))

            Dim records As Integer
            records = ExecuteCmd(oCmd, sErrText)

            Return records = 1

        Catch oException As Exception

            ErrorMgr(0, oException.Message, "DataServices.UpdateOrderConfirmationHistory")
            Return False

        End Try

    End Function

#End Region


#Region "Get DataSet"
    ''' <summary>
    ''' Reads the email-sent flag. Only an exact stored "Y" gives True; a value that Nz replaces
    ''' with "N" reads as False, as do a connection failure and an exception.
    ''' </summary>
    Public Function GetOrderHistoryEmailSent(CinemaId As String, TransNo As Integer) As Boolean
        Dim sErrText As String = String.Empty

        Try

            If Not EstablishConnection(sErrText) Then
                ErrorMgr(0, String.Format("Failed to establish a data connection ({0})", sErrText), "DataServices.UpdateOrderHistoryEmailSent")
                Return False
            End If

            ' The cinema ID passes through SQLStr before being placed in the statement, and
            ' TransNo is formatted as a bare integer, so TransNo 42 ends the WHERE clause with "=
            ' 42".
            Dim query As String = String.Format("SELECT OrderH_strEmailConfirmationSent FROM tblOrderHistory WHERE OrderH_strCinemaId = {0} AND OrderH_intCalrevelTransNumber = {1}", SQLStr(CinemaId), TransNo)

            Dim emailSent = CStr(Nz(GetScalar(query, sErrText), "N"))
            Return emailSent = "Y"

        Catch oException As Exception

            ErrorMgr(0, oException.Message, "DataServices.UpdateOrderHistoryEmailSent")
            Return False

        End Try

    End Function

#End Region


#Region "Get DataSet"
    ''' <summary>
    ''' Outcome starts as OUT_OK and is replaced by the connection message or the exception message,
    ''' with Nothing returned in those cases. spGetCinemasAll is run with no parameters.
    ''' </summary>
    Public Function GetCinemasAll(ByRef Outcome As String) As DataSet
        Dim ErrText As String = ""
        Outcome = OUT_OK

        Try
            If Not EstablishConnection(ErrText) Then
                Outcome = "Could Not Retrieve Cinemas: " & ErrText
                Return Nothing
            End If

            Return GetDataSet("spGetCinemasAll", Nothing, Outcome)

        Catch oException As Exception
            Outcome = oException.Message
            ErrorMgr(0, oException.Message, "DataServices.GetCinemasAll", msConfigUtilAppName)
            Return Nothing
        Finally
            ' Finally runs Me.Dispose on every exit, including the early Return Nothing after a
            ' failed connection and the Return in the Catch, so each dataset method here ends by
            ' disposing the instance it ran on.
            Me.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Follows the GetCinemasAll pattern for spGetMoviesHistory, using the GetDataSet overload that
    ''' takes only the procedure name and Outcome.
    ''' </summary>
    Public Function GetMoviesHistory(ByRef Outcome As String) As DataSet
        Dim ErrText As String = ""
        Outcome = OUT_OK

        Try
            If Not EstablishConnection(ErrText) Then
                Outcome = "Could Not Retrieve Movies: " & ErrText
                Return Nothing
            End If

            Return GetDataSet("spGetMoviesHistory", Outcome)

        Catch oException As Exception
            Outcome = oException.Message
            ErrorMgr(0, oException.Message, "DataServices.GetMoviesHistory", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Paged lookup by booking ID. StartIndex and MaxRows go to the procedure as the page window,
    ''' the returned DataSet holds that page, and RowCount receives the procedure's output row
    ''' count.
    ''' </summary>
    Public Function GetTransactionsByBookingId(CalrevelBookingId As String, StartIndex As Integer, MaxRows As Integer,
              ByRef RowCount As Integer, ByRef Outcome As String) As DataSet
        Dim ErrText As String = ""
        ' Parm is 2 rows by N columns: row 0 holds parameter names, row 1 their values, one column
        ' per parameter, so Parm(1, 2) gives three parameters. Integer arguments are converted to
        ' strings when stored.
        Dim Parm(1, 2) As String
        ' ParmO describes the single output parameter down its one column: row 0 is the name, row
        ' 1 the DbType, row 2 the size, and row 3 is read back after GetDataSet.
        Dim ParmO(3, 0) As Object
        Dim Rtn As DataSet
        Outcome = OUT_OK

        Try
            'Establish Connection
            If Not EstablishConnection(ErrText) Then
                Outcome = "Could Not Retrieve Transactions: " & ErrText
                Return Nothing
            End If

            'Set Up Params
            Parm(0, 0) = "@strCalrevelBookingId"
            Parm(1, 0) = CalrevelBookingId
            Parm(0, 1) = "@intStartRowIndex"
            Parm(1, 1) = StartIndex
            Parm(0, 2) = "@intMaximumRows"
            Parm(1, 2) = MaxRows

            ParmO(0, 0) = "@intRowCount"
            ParmO(1, 0) = DbType.Int16
            ParmO(2, 0) = 16

            ''Execute Query
            Rtn = GetDataSet("spGetTransactionsByBookingId", Parm, ParmO, Outcome)
            ' The Object in ParmO(3, 0) is converted implicitly to Integer. If GetDataSet throws,
            ' this line is skipped and RowCount keeps its incoming value.
            RowCount = ParmO(3, 0)
            Return Rtn

        Catch oException As Exception
            Outcome = oException.Message
            ErrorMgr(0, oException.Message, "DataServices.GetTransactionsByBookingId", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Same paging contract as GetTransactionsByBookingId, keyed on cinema ID plus transaction
    ''' number, so Parm has four columns.
    ''' </summary>
    Public Function GetTransactionsByCinemaAndTransactionId(CinemaId As String, CalrevelTransNumber As Integer, StartIndex As Integer, MaxRows As Integer,
              ByRef RowCount As Integer, ByRef Outcome As String) As DataSet
        Dim ErrText As String = ""
        Dim Parm(1, 3) As String
        Dim ParmO(3, 0) As Object
        Dim Rtn As DataSet
        Outcome = OUT_OK

        Try
            'Establish Connection
            If Not EstablishConnection(ErrText) Then
                Outcome = "Could Not Retrieve Transactions: " & ErrText
                Return Nothing
            End If

            'Set Up Params
            Parm(0, 0) = "@strCinemaId"
            Parm(1, 0) = CinemaId
            Parm(0, 1) = "@intCalrevelTransNumber"
            Parm(1, 1) = CalrevelTransNumber
            Parm(0, 2) = "@intStartRowIndex"
            Parm(1, 2) = StartIndex
            Parm(0, 3) = "@intMaximumRows"
            Parm(1, 3) = MaxRows

            ParmO(0, 0) = "@intRowCount"
            ParmO(1, 0) = DbType.Int16
            ParmO(2, 0) = 16

            ''Execute Query
            Rtn = GetDataSet("spGetTransactionsByCinemaAndTransactionId", Parm, ParmO, Outcome)
            RowCount = ParmO(3, 0)
            Return Rtn

        Catch oException As Exception
            Outcome = oException.Message
            ErrorMgr(0, oException.Message, "DataServices.GetTransactionsByCinemaAndTransactionId", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Same paging contract, keyed on the payment reference alone, giving three Parm columns.
    ''' </summary>
    Public Function GetTransactionsByPaymentReference(PaymentReference As String, StartIndex As Integer, MaxRows As Integer,
          ByRef RowCount As Integer, ByRef Outcome As String) As DataSet
        Dim ErrText As String = ""
        Dim Parm(1, 2) As String
        Dim ParmO(3, 0) As Object
        Dim Rtn As DataSet
        Outcome = OUT_OK

        Try
            'Establish Connection
            If Not EstablishConnection(ErrText) Then
                Outcome = "Could Not Retrieve Transactions: " & ErrText
                Return Nothing
            End If

            'Set Up Params
            Parm(0, 0) = "@strPaymentReference"
            Parm(1, 0) = PaymentReference
            Parm(0, 1) = "@intStartRowIndex"
            Parm(1, 1) = StartIndex
            Parm(0, 2) = "@intMaximumRows"
            Parm(1, 2) = MaxRows

            ParmO(0, 0) = "@intRowCount"
            ParmO(1, 0) = DbType.Int16
            ParmO(2, 0) = 16

            ''Execute Query
            Rtn = GetDataSet("spGetTransactionsByPaymentReference", Parm, ParmO, Outcome)
            RowCount = ParmO(3, 0)
            Return Rtn

        Catch oException As Exception
            Outcome = oException.Message
            ErrorMgr(0, oException.Message, "DataServices.GetTransactionsByPaymentReference", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Combines nine filters with the paging pair, so Parm has eleven columns, indexes 0 to 10.
    ''' String filters are passed exactly as given, so how a Nothing or empty filter narrows the
    ''' search is decided inside spGetTransactionsByComplexFilter.
    ''' </summary>
    Public Function GetTransactionsByComplexFilter(DateFrom As DateTime, DateTo As DateTime,
              CinemaId As String, TransactionStatus As String, Movie As String, Email As String,
              FirstName As String, LastName As String, CardNumber As String,
              StartIndex As Integer, MaxRows As Integer,
              ByRef RowCount As Integer, ByRef Outcome As String) As DataSet
        Dim ErrText As String = ""
        Dim Parm(1, 10) As String
        Dim ParmO(3, 0) As Object
        Dim Rtn As DataSet
        Outcome = OUT_OK

        Try
            'Establish Connection
            If Not EstablishConnection(ErrText) Then
                Outcome = "Could Not Retrieve Transactions: " & ErrText
                Return Nothing
            End If

            'Set Up Params
            Parm(0, 0) = "@dtmFrom"
            ' Date.MinValue acts as "no date": it becomes Nothing for the parameter, while any
            ' other date is formatted by Utility.FormatDateStringSQL with True as its second
            ' argument. The same rule applies to DateTo below.
            Parm(1, 0) = IIf(DateFrom = Date.MinValue, Nothing, Utility.FormatDateStringSQL(DateFrom, True))
            Parm(0, 1) = "@dtmTo"
            Parm(1, 1) = IIf(DateTo = Date.MinValue, Nothing, Utility.FormatDateStringSQL(DateTo, True))
            Parm(0, 2) = "@strCinemaId"
            Parm(1, 2) = CinemaId
            Parm(0, 3) = "@strTransactionStatus"
            Parm(1, 3) = TransactionStatus
            Parm(0, 4) = "@strMovieName"
            Parm(1, 4) = Movie
            Parm(0, 5) = "@strEmail"
            Parm(1, 5) = Email
            Parm(0, 6) = "@strFirstName"
            Parm(1, 6) = FirstName
            Parm(0, 7) = "@strLastName"
            Parm(1, 7) = LastName
            Parm(0, 8) = "@strCard"
            Parm(1, 8) = CardNumber
            Parm(0, 9) = "@intStartRowIndex"
            Parm(1, 9) = StartIndex
            Parm(0, 10) = "@intMaximumRows"
            Parm(1, 10) = MaxRows

            ParmO(0, 0) = "@intRowCount"
            ParmO(1, 0) = DbType.Int16
            ParmO(2, 0) = 16

            ''Execute Query
            Rtn = GetDataSet("spGetTransactionsByComplexFilter", Parm, ParmO, Outcome)
            RowCount = ParmO(3, 0)
            Return Rtn

        Catch oException As Exception
            Outcome = oException.Message
            ErrorMgr(0, oException.Message, "DataServices.GetTransactionsByComplexFilter", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Detail lookup by numeric order history ID. The String overload below searches by user ID
    ''' through a different procedure, and the argument's type decides which one runs.
    ''' </summary>
    Public Function GetTransactionDetails(OrderHistoryId As Integer, ByRef Outcome As String) As DataSet
        Dim ErrText As String = ""
        Dim Parm(1, 0) As String
        Outcome = OUT_OK

        Try
            'Establish Connection
            If Not EstablishConnection(ErrText) Then
                Outcome = "Could Not Retrieve Transaction Details: " & ErrText
                Return Nothing
            End If

            'Set Up Params
            Parm(0, 0) = "@intOrderHistoryId"
            Parm(1, 0) = OrderHistoryId

            ''Execute Query
            Return GetDataSet("spGetTransactionDetailsByOrderHistoryId", Parm, Outcome)

        Catch oException As Exception
            Outcome = oException.Message
            ErrorMgr(0, oException.Message, "DataServices.GetTransactionDetails", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' User ID overload; Outcome and Dispose behave as in the order history ID version.
    ''' </summary>
    Public Function GetTransactionDetails(UserId As String, ByRef Outcome As String) As DataSet
        Dim ErrText As String = ""
        Dim Parm(1, 0) As String
        Outcome = OUT_OK

        Try
            'Establish Connection
            If Not EstablishConnection(ErrText) Then
                Outcome = "Could Not Retrieve Transaction Details: " & ErrText
                Return Nothing
            End If

            'Set Up Params
            Parm(0, 0) = "@strUserId"
            Parm(1, 0) = UserId

            ''Execute Query
            Return GetDataSet("spGetTransactionDetailsByOrderUserId", Parm, Outcome)

        Catch oException As Exception
            Outcome = oException.Message
            ErrorMgr(0, oException.Message, "DataServices.GetTransactionDetails", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try

    End Function

#End Region


#Region " Client Error Handler "

    ''' =====================================================================
    ''' <summary>
    '''     Prints Client Error Messages
    ''' </summary>
    ''' <param name="ErrNumber">Error number</param>
    ''' <param name="ErrMsg">Message</param>
    ''' <param name="ErrSource">Procedure Name</param>
    ''' <param name="ErrLogAppID">App ID under which error will be logged</param>
    ''' <remarks>
    '''     Also Logs Error in a file Log based on application settings. 
    '''     Error would automatically be raised. Errors shall be <b>logged</b> for the following
    '''     scenarios in the Client:
    '''     <list type="bullet">
    '''         <item>When a web method, or a static function in CMW class fails</item>
    '''         <item>When an error is raised on the Client Layer (on aspx pages)</item>
    '''     </list>
    ''' </remarks>
    ''' =====================================================================
    Public Shared Sub ClientErrorMgr(ByVal ErrNumber As Integer, ByVal ErrMsg As String,
            ByVal ErrSource As String, ByVal ErrLogAppID As String)

        ' The configured client app ID, falling back to "CalrevelWebClient" when WebClientAppID is
        ' not set.
        Dim sErrLogAppID As String = GetSetting("WebClientAppID", IniSections.GENERAL, "CalrevelWebClient")
        Dim SkipPhysicalLog As Boolean

        ' Nothing is logged unless EnableClientErrorLog is exactly "Y", and it defaults to "N", so
        ' an unset value disables client error logging entirely.
        If GetSetting("EnableClientErrorLog", IniSections.LOGGING, "N") = "Y" Then
            ' From here on ErrLogAppID always equals the configured WebClientAppID, or
            ' "CalrevelWebClient" when that setting is missing.
            If ErrLogAppID <> sErrLogAppID Then ErrLogAppID = sErrLogAppID
            ' SkipPhysicalLog is the inverse of WriteClientLogToFile, so the file write happens
            ' only when that setting is exactly "Y".
            If GetSetting("WriteClientLogToFile", IniSections.LOGGING, "N") = "Y" Then SkipPhysicalLog = False Else SkipPhysicalLog = True
            ErrorMgr(ErrNumber, ErrMsg, ErrSource, ErrLogAppID, SkipPhysicalLog)
        End If

    End Sub

#End Region

#Region "Order Confirmation"

#Region "Card Wallet"

    ''' <summary>
    ''' Saves a card for uid only when no row already has the same uid, card token and expiry, so
    ''' repeated saves do not duplicate rows. The row's access token is generated by NEWID() in the
    ''' database. GetWalletCardToken, UpdateWalletCardLastUsedDate and RemoveCardFromWallet all key
    ''' on that token.
    ''' </summary>
    Friend Function SaveCardToWallet(uid As String, card64 As String, cardExpiry As String, cardToken As String) As Boolean
        Dim oCmd As New SqlCommand
        Dim sErrText As String = String.Empty

        Dim query As String

        Try
            ' A connection failure returns False here without being passed to ErrorMgr.
            If Not EstablishConnection(sErrText) Then Return False

            Dim NL = vbNewLine
            ' The fragments are joined with vbNewLine into one batch, so the existence check and
            ' the insert run as a single command.
            Dim sql = {"IF NOT EXISTS (",
                       " SELECT 1 FROM tblCardWallet",
                       vbTab & "WHERE",
                       vbTab & vbTab & "CardWallet_strUID = @UID",
                       vbTab & vbTab & "AND CardWallet_strCardToken = @CardToken",
                       vbTab & vbTab & "AND CardWallet_strCardExpiry = @CardExpiry",
                       vbTab & ")",
                       "BEGIN",
                       vbTab & "INSERT INTO tblCardWallet (",
                       vbTab & vbTab & "CardWallet_strUID,",
                       vbTab & vbTab & "CardWallet_strAccessToken,",
                       vbTab & vbTab & "CardWallet_strCard64,",
                       vbTab & vbTab & "CardWallet_strCardExpiry,",
                       vbTab & vbTab & "CardWallet_strCardToken,",
                       vbTab & vbTab & "CardWallet_dtmCreated)",
                       vbTab & "SELECT",
                       vbTab & vbTab & "@UID,",
                       vbTab & vbTab & "NEWID(),",
                       vbTab & vbTab & "@Card64,",
                       vbTab & vbTab & "@CardExpiry,",
                       vbTab & vbTab & "@CardToken,",
                       vbTab & vbTab & "GETDATE()",
                       "END"}

            query = String.Join(NL, sql)

            oCmd.Connection = moCnn
            oCmd.CommandText = query
            oCmd.Parameters.AddWithValue("@UID", uid)
            oCmd.Parameters.AddWithValue("@Card64", card64)
            oCmd.Parameters.AddWithValue("@CardExpiry", cardExpiry)
            oCmd.Parameters.AddWithValue("@CardToken", cardToken)
            ' The affected-row count is ignored, so a skipped insert for a card already stored
            ' still reaches Return True. False comes only from a connection failure or an
            ' exception, and the Catch does not log.
            ExecuteCmd(oCmd, sErrText)

        Catch
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns the access token, encoded card and expiry of uid's unexpired cards, never the card
    ''' token itself. It gives Nothing when no rows match or the connection fails.
    ''' </summary>
    Friend Function GetWalletCards(uid As String) As DataSet
        Dim sErrText As String = String.Empty
        Dim ds As DataSet = Nothing
        Dim query As String

        Try
            If Not EstablishConnection(sErrText) Then Return Nothing

            ' The fragments are joined with single spaces, producing one-line SQL.
            Dim NL = " "
            ' The uid is passed through SQLStr and placed directly into the WHERE clause.
            Dim sql = {"SELECT CardWallet_strAccessToken, CardWallet_strCard64, CardWallet_strCardExpiry",
                       "FROM tblCardWallet",
                       "WHERE CardWallet_strUID = " & SQLStr(uid),
                       "AND CardWallet_strCardExpiry >= CONVERT(varchar, GETDATE(), 112)"}

            query = String.Join(NL, sql)

            ds = GetDataSet(query, sErrText)
            ' Callers see Nothing both for "no cards" and for failure, so they cannot tell the two
            ' apart from the result.
            If Not HasRows(ds) Then Return Nothing

        Catch oException As Exception
            ' After logging, execution falls through to Return ds, which is still Nothing unless
            ' GetDataSet had already returned.
            ErrorMgr(0, oException.Message, "DataServices.GetWalletCards")
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Maps an access token back to the card token, encoded card and expiry. Unlike GetWalletCards
    ''' it applies no expiry or owner filter. It gives Nothing when nothing matches or the
    ''' connection fails.
    ''' </summary>
    Friend Function GetWalletCardToken(accessToken As String) As DataSet
        Dim sErrText As String = String.Empty
        Dim ds As DataSet = Nothing
        Dim query As String

        Try
            If Not EstablishConnection(sErrText) Then Return Nothing

            query = "SELECT CardWallet_strCardToken, CardWallet_strCard64, CardWallet_strCardExpiry FROM tblCardWallet WHERE " & _
                    "CardWallet_strAccessToken = " & SQLStr(accessToken)

            ds = GetDataSet(query, sErrText)
            If Not HasRows(ds) Then Return Nothing

        Catch oException As Exception
            ErrorMgr(0, oException.Message, "DataServices.GetWalletCardToken")
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Stamps the last-used time on the row for this access token. Returns True only when exactly
    ''' one row is updated, so an unknown token gives False.
    ''' </summary>
    Friend Function UpdateWalletCardLastUsedDate(accessToken As String) As Boolean
        Dim oCmd As New SqlCommand
        Dim sErrText As String = String.Empty

        Dim query As String

        Try
            If Not EstablishConnection(sErrText) Then
                ErrorMgr(0, String.Format("Failed to establish a data connection ({0})", sErrText), "DataServices.UpdateWalletCardLastUsedDate")
                Return False
            End If

            Dim NL = " "
            Dim sql = {"UPDATE tblCardWallet",
                       "SET CardWallet_dtmLastUsed = GETDATE()",
                       "WHERE CardWallet_strAccessToken = @AccessToken"}

            query = String.Join(NL, sql)

            oCmd.Connection = moCnn
            oCmd.CommandText = query
            ' A Nothing token is sent as DBNull, which matches no row under the default
            ' ANSI_NULLS, so the method returns False.
            oCmd.Parameters.AddWithValue("@AccessToken", If(accessToken, CObj(DBNull.Value)))

            Dim records As Integer = ExecuteCmd(oCmd, sErrText)
            If records <> 1 Then Return False

        Catch oException As Exception
            ErrorMgr(0, oException.Message, "DataServices.UpdateWalletCardLastUsedDate")
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Deletes the wallet row for an access token. When uniqueAccountId is given, the row must also
    ''' belong to that account. Returns True whenever the command runs without an exception, whether
    ''' it deleted zero rows or several.
    ''' </summary>
    Friend Function RemoveCardFromWallet(accessToken As String, Optional uniqueAccountId As String = Nothing) As Boolean
        Dim oCmd As New SqlCommand
        Dim sErrText As String = String.Empty
        Dim query As String

        Try
            If Not EstablishConnection(sErrText) Then Return False

            query = "DELETE FROM tblCardWallet WHERE CardWallet_strAccessToken = @AccessToken"
            ' The extra clause and its parameter both depend on the same IsNullOrEmpty test, which
            ' keeps the SQL and the parameter list in step. An empty account ID is treated like
            ' Nothing and does not narrow the delete.
            If Not String.IsNullOrEmpty(uniqueAccountId) Then
                query += " AND CardWallet_strUID = @UniqueAccountId"
            End If

            oCmd.Connection = moCnn
            oCmd.CommandText = query
            oCmd.Parameters.AddWithValue("@AccessToken", accessToken)
            If Not String.IsNullOrEmpty(uniqueAccountId) Then
                oCmd.Parameters.AddWithValue("@UniqueAccountId", uniqueAccountId)
            End If
            ExecuteCmd(oCmd, sErrText)
        Catch oException As Exception
            ErrorMgr(0, oException.Message, "DataServices.RemoveCardFromWallet")
            Return False
        End Try

        Return True
    End Function

#End Region

#End Region

#Region "Items"
    ''' <summary>
    ''' Loads the requested items for one cinema, one row per item with its lowest alternate
    ''' sequence. An empty list returns Nothing before connecting. There is no Try block, so query
    ''' errors reach the caller.
    ''' </summary>
    Public Function GetMembershipItems(items As IList(Of String), cinemaId As String, ByRef outcome As String, Optional isRenew As Boolean = False) As DataSet
        If Not items.Any() Then Return Nothing
        If Not EstablishConnection(outcome) Then Return Nothing

        ' {0} is later replaced by the item parameter names. The LEFT OUTER JOIN keeps items that
        ' have no alternates, leaving their sequence NULL, and MIN with GROUP BY folds several
        ' alternates into one row.
        Dim query As String = <sql>
                                        SELECT Item.Item_strID, Item.Item_strDescription, Item.Item_intPrice, Item.Item_strExtendedDescription, 
                                               Item.Item_strAltExtendedDescription, Item.Item_strItemDescriptionAlt,
                                               MIN(Alt.ItemAlt_intSequence) AS ItemAlt_intSequence
                                        FROM tblConcessonItems Item
                                        LEFT OUTER JOIN tblConcessionItemAlternates Alt
                                        ON Alt.ItemAlt_strID = Item.Item_strID
                                        AND Alt.Cinema_strID = Item.Cinema_strID
                                        WHERE Item.Item_strID in ({0})
                                        AND Item.Cinema_strID = @CinemaId
                                 </sql>.Value.Trim

        ' Unless renewing, only items with Item_strRedeemable 'L' are returned. The condition is
        ' appended before GROUP BY because it belongs to the WHERE clause.
        If Not isRenew Then
            query &= " AND Item_strRedeemable = 'L'"
        End If

        query &= " GROUP BY Item.Item_strID, Item.Item_strDescription, Item.Item_intPrice, Item.Item_strExtendedDescription, Item.Item_strAltExtendedDescription, Item.Item_strItemDescriptionAlt"

        Dim cmd As New SqlCommand
        cmd.Parameters.AddWithValue("@CinemaId", cinemaId)

        ' Builds one named parameter per item. Three items give "@ItemId0, @ItemId1, @ItemId2"
        ' inside IN (...), with each value bound separately.
        Dim itemParams(items.Count - 1) As String
        For i = 0 To itemParams.Length - 1
            itemParams(i) = String.Format("@ItemId{0}", i)
            cmd.Parameters.AddWithValue(itemParams(i), items(i))
        Next

        cmd.CommandText = String.Format(query, String.Join(", ", itemParams))
        cmd.Connection = moCnn

        ' Nothing is passed as ExecuteQuery's second argument.
        Return ExecuteQuery(cmd, Nothing)

    End Function

#End Region

    ''' <summary>
    ''' True when at least one tblAddressModuleConfig row has status 'A'. The result of
    ''' EstablishConnection is ignored, and with no Try block any exception from the query or from
    ''' CInt reaches the caller.
    ''' </summary>
    Public Function IsAddressVerificationEnabled() As Boolean
        EstablishConnection(Nothing)

        Dim query As XElement = <sql>
                                SELECT count(*)
                                FROM tblAddressModuleConfig
                                WHERE AMC_strStatus = 'A'
                            </sql>

        ' CStr on the XElement yields its text content, the bare SELECT statement.
        Return CInt(GetScalar(CStr(query), Nothing)) > 0

    End Function

End Class
