' Cancels a customer's order and records payment progress, using the sales server proxy and stored
' procedures through the shared moData connection. Cancel builds a proxy and hands it to
' CancelOrder, which asks the sales server to cancel the temporary transaction and then always
' runs CancelOrderLocal to release seats, delete the stored order and reset the order's fields.
' Several methods dispose moData in their Finally blocks, so each one calls
' EstablishDataConnection before touching the database. The same part also persists Y/N payment
' flags, logs orders that fail after charging, chooses the sales server booking type and sets up
' COM print objects.
Imports System.Net
Imports System.Data.SqlClient
Imports Calrevel.SalesServer.Client.Seating

Partial Public Class Order
    Implements IDisposable

#Region " Class-wide Declarations "
#End Region

    ''' <summary>
    ''' Returns a late-bound print object and reports through IsMultiLine which kind it is, or
    ''' returns Nothing if neither object can be created or neither accepts the template.
    ''' </summary>
    Private Function InitMadPrint(ByVal TemplatePath As String, ByRef IsMultiLine As Boolean) As Object

        Dim ObjectErrors, lReturn As Object

        Try
            ' CreateObject needs the COM class to be registered, so a failure here is logged with
            ' code -3 and ends the function early.
            lReturn = CreateObject("madPrinting.PrintMultiLine")
        Catch oErr As Exception
            ErrorMgr(-3, "Failed to initialise Mad Printing. Ensure madPrinting.dll is installed and registered. Details: " & oErr.ToString, "Order.InitMadPrint", msConfigUtilAppName)
            InitMadPrint = Nothing
            Exit Function
        End Try

        Try
            ' The multi-line object is tried first; only if it rejects the template is the
            ' single-output object created and given the same template.
            If lReturn.SetTemplate(TemplatePath) Then
                'multi-line template is valid
                IsMultiLine = True
                InitMadPrint = lReturn
                Exit Function
            Else
                ObjectErrors = lReturn.GetErrors()
                lReturn = CreateObject("madPrinting.PrintOutput")
                If lReturn.SetTemplate(TemplatePath) Then
                    IsMultiLine = False
                    InitMadPrint = lReturn
                    Exit Function
                Else
                    InitMadPrint = Nothing
                End If
            End If

        Catch oErr As Exception
            ErrorMgr(-3, "Failed to initialise Mad Printing.  Details: " & oErr.ToString, "Order.InitMadPrint", msConfigUtilAppName)
            InitMadPrint = Nothing
        Finally
            ' Runs on every path in this block, so GetErrors is also called on a successfully
            ' returned object; its result only goes into a local and is not returned.
            If Not lReturn Is Nothing Then
                ObjectErrors = lReturn.GetErrors
            End If
        End Try

    End Function

    ''' <summary>
    ''' Converts text to the OEM character set only when the print setting asks for it; otherwise
    ''' the text comes back unchanged.
    ''' </summary>
    Private Function CastCharToOEM(ByVal strText As String) As String
        Dim lpszDst As String = ""

        If mblnPrintUseAnsiToOEM Then
            ' CharToOem writes into the destination string, so a buffer of the same length is
            ' allocated before the call.
            lpszDst = Space(Len(strText))
            CharToOem(strText, lpszDst)
            CastCharToOEM = lpszDst
        Else
            CastCharToOEM = strText
        End If

    End Function

    ''' <summary>
    ''' Maps the order's state to a sales server booking type, letting a cinema-wide force-unpaid
    ''' setting override the caller's unpaidBooking.
    ''' </summary>
    Private Function GetSalesServerBookingType(ByVal payDataCollection() As PaymentData, ByVal unpaidBooking As Boolean, ByRef outcome As String) As visVSSProxy.DataTypes.BookingType
        Dim ForceUnpaidSetting As String = ""

        Dim honourFlag As Boolean = HonourForceUnpaidFlag(payDataCollection)
        If honourFlag = True Then
            ForceUnpaidSetting = CheckForceUnpaidSetting(unpaidBooking, outcome)
        End If

        ' When the setting is "V", nothing is assigned, so the function returns the enum's default
        ' value.
        If ForceUnpaidSetting <> "V" Then
            GetSalesServerBookingType = If(unpaidBooking, visVSSProxy.DataTypes.BookingType.Unpaid, visVSSProxy.DataTypes.BookingType.Paid)

            ' Explicit booking modes override the paid/unpaid default; Legacy keeps the value
            ' chosen from unpaidBooking.
            Select Case BookingMode
                Case BookingType.Legacy
                    ' Use default

                Case BookingType.UnpaidBooking
                    GetSalesServerBookingType = visVSSProxy.DataTypes.BookingType.Unpaid

                Case BookingType.ConfirmedUnpaidBooking
                    GetSalesServerBookingType = visVSSProxy.DataTypes.BookingType.ConfirmedUnpaid

                Case BookingType.PaidBooking, BookingType.ZeroValueBooking
                    GetSalesServerBookingType = visVSSProxy.DataTypes.BookingType.Paid
            End Select

        End If
    End Function

    ''' <summary>
    ''' The flag is honoured only when there is exactly one payment; an empty array or several
    ''' payments give False.
    ''' </summary>
    Private Function HonourForceUnpaidFlag(ByVal PayDataCollection() As PaymentData) As Boolean
        HonourForceUnpaidFlag = False
        If PayDataCollection.Length = 1 Then
            HonourForceUnpaidFlag = CBool(PayDataCollection(0).HonourForceUnpaidFlag)
        End If
    End Function

    ''' <summary>
    ''' Reads the cinema's force-unpaid setting and sets UnpaidBooking when it is "Y"; an empty
    ''' string means no connection, no data set or an error.
    ''' </summary>
    Private Function CheckForceUnpaidSetting(ByRef UnpaidBooking As Boolean, ByRef Outcome As String) As String
        Dim lsSQL(,) As String
        Dim loDataSet As DataSet
        Dim ForceUnpaidbookingSetting As String = ""

        Try
            If Not EstablishDataConnection() Then
                Outcome = "Could Not Connect to DB"
                Return ""
            End If

            ' Parameter arrays hold names in row 0 and values in row 1, with one column per
            ' parameter.
            ReDim lsSQL(1, 0)
            lsSQL(0, 0) = "@Cinema_strID"
            lsSQL(1, 0) = msCinemaID
            loDataSet = moData.GetDataSet("spGetCinemaForceUnpaidFlag", lsSQL, Outcome)

            If Not loDataSet Is Nothing Then
                ' Reads only the first row of the first table.
                ForceUnpaidbookingSetting = loDataSet.Tables(0).Rows(0).Item("Cinema_strAllBookingsUnpaid")
                If ForceUnpaidbookingSetting = "Y" Then
                    UnpaidBooking = True
                End If
            End If
            Return ForceUnpaidbookingSetting

        Catch loErr As Exception
            ErrorMgr(0, loErr.Message.ToString, "Order.CheckForceUnpaidSetting", msConfigUtilAppName)
            Return ForceUnpaidbookingSetting
        End Try
    End Function
#Region "Private Order Methods"

    ''' <summary>
    ''' Saves the payment-progress flags as Y/N either on the current order, keyed by user, or on a
    ''' history row, keyed by HistoryID with an error message; returns False on any connection or
    ''' execution failure.
    ''' </summary>
    Private Function SetPaymentStatus(ByVal PaymentStarting As Boolean, ByVal PaymentAuthorised As Boolean, ByVal PaymentConfirmed As Boolean, ByVal OrderMoved As Boolean, ByVal UpdateHistory As Boolean, ByVal HistoryID As Integer, ByVal ErrorMsg As String) As Boolean
        Dim lsSQL(,) As String
        Dim outcome As String

        ' Parameters sit in the second dimension because ReDim Preserve can only resize the last
        ' dimension, which is how the history case adds a sixth column later.
        ReDim lsSQL(1, 4)

        ' These fields are set before the database write, so LogPostChargeError reports the
        ' caller's values even if the write fails.
        PayStatus_Started = PaymentStarting
        PayStatus_Authorised = PaymentAuthorised
        PayStatus_OrderMoved = OrderMoved

        ' The first parameter slot decides which row the procedure updates: the user's order or a
        ' history entry.
        If Not UpdateHistory Then
            lsSQL(0, 0) = "@UserId"
            lsSQL(1, 0) = msUserID
        Else
            lsSQL(0, 0) = "@OrderH_intID"
            lsSQL(1, 0) = CStr(HistoryID)
        End If

        lsSQL(0, 1) = "@Order_strPaymentStarting"
        lsSQL(1, 1) = IIf(PaymentStarting, "Y", "N")
        lsSQL(0, 2) = "@Order_strPaymentAuthorised"
        lsSQL(1, 2) = IIf(PaymentAuthorised, "Y", "N")
        lsSQL(0, 3) = "@Order_strOrderMoved"
        lsSQL(1, 3) = IIf(OrderMoved, "Y", "N")
        lsSQL(0, 4) = "@Order_strPaymentConfirmed"
        lsSQL(1, 4) = IIf(PaymentConfirmed, "Y", "N")

        If UpdateHistory Then
            ReDim Preserve lsSQL(1, 5)
            lsSQL(0, 5) = "@OrderH_strError"
            lsSQL(1, 5) = ErrorMsg
        End If

        Try
            If Not EstablishDataConnection() Then Return False

            With moData
                If Not UpdateHistory Then
                    If .ExecuteCmd("spSetPaymentStatus", lsSQL, outcome) = -1 Then
                        ErrorMgr(0, "Error Executing Payment Status SP", "Order.SetPaymentStatus", msConfigUtilAppName)
                        Return False
                    End If
                Else
                    ' A history update with ID 0 is rejected and logged without running the
                    ' procedure.
                    If HistoryID = 0 Then
                        ErrorMgr(0, "Error: Update History Requested but zero ID passed", "Order.SetPaymentStatus", msConfigUtilAppName)
                        Return False
                    End If
                    If .ExecuteCmd("spSetPaymentStatusHistory", lsSQL, outcome) = -1 Then
                        ErrorMgr(0, "Error Executing Payment Status History SP", "Order.SetPaymentStatus", msConfigUtilAppName)
                        Return False
                    End If
                End If
            End With
            Return True
        Catch oErr As Exception
            ErrorMgr(0, oErr.Message.ToString, "Order.SetPaymentStatus", msConfigUtilAppName)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes a status string to a single payment row by its ID; ExecuteCmd returning -1 is treated
    ''' as failure.
    ''' </summary>
    Private Function SetPaymentStatusIndividual(ByVal intPaymentID As Integer, ByVal strStatus As String) As Boolean

        Dim strSQL(,) As String
        Dim outcome As String = ""

        ReDim strSQL(1, 1)

        strSQL(0, 0) = "@OrderP_intPaymentID"
        strSQL(1, 0) = CStr(intPaymentID)
        strSQL(0, 1) = "@OrderP_strStatus"
        strSQL(1, 1) = strStatus

        Try
            If Not EstablishDataConnection() Then Return False

            With moData
                If .ExecuteCmd("spUpdatePayment", strSQL, outcome) = -1 Then
                    ErrorMgr(0, "Error Executing Paument Status Update", "Order.SetPaymentStatusIndividual", msConfigUtilAppName)
                    Return False
                Else
                    Return True
                End If
            End With
        Catch oErr As Exception
            ErrorMgr(0, oErr.Message.ToString, "Order.SetPaymentStatusIndividual", msConfigUtilAppName)
            Return False
        Finally
            ' moData is disposed on every exit, so later database work has to call
            ' EstablishDataConnection again.
            If Not moData Is Nothing Then
                moData.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes a full description of an order that failed after payment to the post-charge log, and
    ''' to the central database log when that is enabled; returns False if building or writing the
    ''' log throws.
    ''' </summary>
    Private Function LogPostChargeError(ByVal ErrorStage As String, ByVal PaymentDetails As String) As Boolean
        Dim SummaryMessage As String
        Dim DetailMessage As String
        Dim RowCounter As Integer
        Dim ErrorLogLine As String
        Dim oSession As Session
        Dim oticket As Ticket
        Dim LogText As String
        Dim ConfigUtilvVersion As String
        Dim ErrorLines() As String

        ConfigUtilvVersion = Utility.GetExeVersion
        Try
            ReDim ErrorLines(7)

            ErrorLines(0) = "visWebClient v" & ConfigUtilvVersion
            ErrorLines(1) = "An error was encountered processing the following Order - after Payment was Sucessfully made by the Customer."
            ErrorLines(2) = "Processing Step: " + ErrorStage

            LogText = "UserID: " & UserId & "; "
            LogText = LogText & "CustomerID: " & CustomerID & "; "
            LogText = LogText & "BookingRef: " & BookingRef & "; "
            LogText = LogText & "BookingNumber: " & CalrevelBookingNumber & "; "
            LogText = LogText & "TransactionNumber: " & CalrevelTransNumber & "; "
            LogText = LogText & "TransIdTemp: " & TransIdTemp & "; "

            LogText = LogText & "PaymentStarted: " & IIf(PayStatus_Started, "Y", "N") & "; "
            LogText = LogText & "PaymentAuthorised: " & IIf(PayStatus_Authorised, "Y", "N") & "; "
            LogText = LogText & "OrderMoved: " & IIf(PayStatus_OrderMoved, "Y", "N") & "; "
            ErrorLines(3) = LogText
            ErrorLines(4) = "PaymentDetails: " + PaymentDetails

            LogText = "CinemaID: " & CinemaID & "; "
            LogText = LogText & "ClientID: " & ClientID & "; "
            LogText = LogText & "ClientClass: " & ClientClass & "; "
            LogText = LogText & "WorkstationName: " & WorkstationName & "; "
            ErrorLines(5) = LogText

            LogText = "TotalOrderValue(cents): " & OrderValueinCents & "; "
            LogText = LogText & "BookingFee(cents): " & BFeeValueinCents & "; "
            LogText = LogText & "TicketValue(cents): " & TicketValueinCents & "; "
            LogText = LogText & "ConcessionValue(cents): " & ConcessionValueinCents & "; "
            LogText = LogText & "FreightValue(cents): " & FreightValueinCents & "; "
            LogText = LogText & "TotalOrderElements: " & TotalOrderCount() & "; "
            ErrorLines(6) = LogText

            ErrorLines(7) = "Elements: "

            SummaryMessage = ErrorLines(1) & " " & ErrorLines(2) & " " & ErrorLines(3) & " " & ErrorLines(4) & " " & ErrorLines(5) & " " & ErrorLines(6)

            DetailMessage = ErrorLines(7)

            RowCounter = 7

            ' RowCounter starts at 7, so the first session line lands at index 8, and the array
            ' grows by one before each line is stored.
            For Each oSession In Me.Sessions
                RowCounter = RowCounter + 1
                ReDim Preserve ErrorLines(RowCounter)
                LogText = "   SessionID: " & CStr(oSession.SessionId) & "; "
                LogText = LogText & "   SessionTime: " & oSession.SessionTime & "; "
                LogText = LogText & "   FilmTitle: " + oSession.FilmTitle & "; "
                ErrorLines(RowCounter) = LogText

                ' The detail form drops every space and then puts one back after each semicolon,
                ' so "   SessionID: 12; " becomes "SessionID:12; " before it is appended after a
                ' "|" separator.
                LogText = LogText.Replace(" ", "")
                LogText = LogText.Replace(";", "; ")
                DetailMessage = DetailMessage + "|" + LogText

                For Each oticket In oSession.Tickets
                    RowCounter = RowCounter + 1
                    ReDim Preserve ErrorLines(RowCounter)
                    LogText = "       TicketType: " + oticket.TicketType & "; "
                    LogText = LogText & "       TicketDesc: " + oticket.Description & "; "
                    LogText = LogText & "       PackageTicket: " & IIf(oticket.IsTicketPackage, "Y", "N") & "; "
                    LogText = LogText & "       TotalPrice(cents): " & oticket.TicketPriceinCents & "; "
                    ErrorLines(RowCounter) = LogText

                    LogText = LogText.Replace(" ", "")
                    LogText = LogText.Replace(";", "; ")
                    DetailMessage = DetailMessage + "|" + LogText
                Next

            Next

            ' The central database copy is written only when the logging setting is exactly "Y";
            ' the file log below is written every time.
            If GetSetting("CentraliseErrorLogs", IniSections.LOGGING, "N") = "Y" Then
                WriteLogToDB(msConfigUtilAppName, Now, ConfigUtilvVersion, "", "Post Charge Error", SummaryMessage, DetailMessage)
            End If

            Calrevel.Common.Config.LogMessage("CalrevelWebClient_PostChargeOrders", "", ErrorLines)
            LogPostChargeError = True

        Catch oErr As Exception
            ErrorMgr(0, oErr.Message.ToString, "Order.LogPostChargeError", msConfigUtilAppName)
            LogPostChargeError = False
            Exit Function
        End Try
    End Function

#End Region

#Region " Supporting Methods "

    ''' <summary>
    ''' Creates a sales server proxy, cancels the order through it and disposes both the proxy and
    ''' moData whatever the result.
    ''' </summary>
    Public Function Cancel(ByRef Outcome As String) As Boolean
        Dim vssProxy As ISalesSrvrProxy = SalesSrvrProxy.CreateProxy(msConfigUtilAppName, msConnectionString, msUserID, _enableSalesServerDecompression)
        Try
            ' The proxy is initialised only when a temporary transaction exists; the called
            ' CancelOrder also skips the server call when the ID is empty.
            If msTransIdTemp <> "" Then
                vssProxy.Init(msCinemaID, msClientID, Me.IsOfflineTransaction, IsOfflineUpload, False, msClientClass)
            End If

            ' vssProxy is declared as ISalesSrvrProxy, so this call resolves to the CancelOrder
            ' overload that takes that interface.
            Cancel = CancelOrder(vssProxy, Outcome)
        Catch oErr As Exception
            ErrorMgr(0, oErr.Message.ToString, "Order.Cancel", msConfigUtilAppName)
            Return False
        Finally
            If Not vssProxy Is Nothing Then
                vssProxy.Dispose()
                vssProxy = Nothing
            End If
            moData.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the user's order row and passes its values to the procedure that moves the order for
    ''' cancelling; Outcome carries the reader's or the executor's error text.
    ''' </summary>
    Public Function MoveOrderForCancelling(ByRef Outcome As String) As Boolean
        Dim strCinemaID As String
        Dim strTransIdTemp As String
        Dim iStatus As Integer
        Dim iAuthorised As Integer
        Dim iOrderMoved As Integer
        Dim iTotalOrderValue As Integer
        Dim dtmLastUpdated As Date
        Dim iExternalSeatingState As Integer
        Dim strClientID As String
        Dim strSQL(,) As String
        Dim SQLBuffer() As String
        Dim RowCount As Integer
        Dim SQLstr As String
        Dim strUserID As String

        ' Outcome starts as "OK" because the success check after GetDataReader compares against
        ' that value.
        Outcome = "OK"

        Dim loRdr As SqlDataReader
        Try

            If Not EstablishDataConnection() Then Return False

            ReDim strSQL(1, 0)

            strSQL(0, 0) = "@UserId"
            strSQL(1, 0) = msUserID

            loRdr = moData.GetDataReader("spGetOrder", strSQL, Outcome)

            ' A non-OK outcome or a missing reader ends the method with False before any move is
            ' attempted.
            If Outcome <> "OK" Or loRdr Is Nothing Then
                Return False
            Else
                MoveOrderForCancelling = True 'GetOrder was OK
                Do While loRdr.Read()
                    With loRdr
                        strUserID = CStr(.Item("Order_strUserId"))
                        strCinemaID = CStr(.Item("Order_strCinemaId"))
                        ' A null temporary transaction ID becomes an empty string, and the Y/N
                        ' payment flags become 1/0 for the procedure arguments.
                        strTransIdTemp = IIf(.Item("Order_strTransIdTemp") Is DBNull.Value, "", .Item("Order_strTransIdTemp"))

                        If CStr(.Item("Order_strPaymentStarting")) = "Y" Then
                            iStatus = 1
                        Else
                            iStatus = 0
                        End If
                        If CStr(.Item("Order_strPaymentAuthorised")) = "Y" Then
                            iAuthorised = 1
                        Else
                            iAuthorised = 0
                        End If
                        If CStr(.Item("Order_strOrderMoved")) = "Y" Then
                            iOrderMoved = 1
                        Else
                            iOrderMoved = 0
                        End If

                        iTotalOrderValue = CInt(.Item("Order_intOrderValueinCents"))
                        dtmLastUpdated = CDate(.Item("Order_dtmLastUpdated"))
                        ' The external seating state is always sent as 0; if the reader returns
                        ' several rows, the values from the last row are used.
                        iExternalSeatingState = 0
                        strClientID = CStr(.Item("Order_strClientId"))

                    End With
                Loop
            End If
            loRdr.Close()
            loRdr = Nothing


            With moData
                RowCount = 0
                ReDim Preserve SQLBuffer(RowCount)

                ' The call is built as one SQL string with each value quoted by SQLStr; the third
                ' argument is a literal empty string.
                SQLstr = "EXECUTE spMoveOrderForCancelling " _
                         & moData.SQLStr(strCinemaID) & ", " _
                         & moData.SQLStr(strTransIdTemp) & ", " _
                         & "'', " _
                                    & moData.SQLStr(iStatus) & ", " _
                                        & moData.SQLStr(iAuthorised) & ", " _
                                        & moData.SQLStr(iOrderMoved) & ", " _
                                        & moData.SQLStr(iTotalOrderValue) & ", " _
                                        & moData.SQLStr(dtmLastUpdated) & ", " _
                                        & moData.SQLStr(iExternalSeatingState) & ", " _
                                        & moData.SQLStr(strClientID) & ", " _
                                        & moData.SQLStr(strUserID)

                SQLBuffer(RowCount) = SQLstr

                ' ExecuteBuffer runs the one-element buffer, and its Boolean result becomes this
                ' method's result.
                If Not .ExecuteBuffer(SQLBuffer) Then
                    Outcome = "Error Moving Order For Cancelling to VISTAIT DB"
                    ErrorMgr(0, "Error Executing SQL Buffer", "Order.MoveOrderForCancelling", msConfigUtilAppName)
                    Return False
                Else
                    Return True
                End If
            End With
        Catch ex As Exception

            Outcome = ex.Message.ToString
            ErrorMgr(0, Outcome, "Order.MoveOrderForCancelling", msConfigUtilAppName)
            Return False

        Finally

            If Not moData Is Nothing Then
                moData.Dispose()
            End If

        End Try
    End Function

    ''' <summary>
    ''' Cancels the temporary transaction through the concrete proxy's TransCancel and then cancels
    ''' locally; a non-zero return code is only logged.
    ''' </summary>
    Private Function CancelOrder(ByVal proxy As visVSSProxy.VSSProxy, ByRef outcome As String) As Boolean
        Try
            Dim response As visVSSProxy.ExtendedVSSResponse
            Using dl = (New WebClient.Loggers.DiagnosticLogger("TransCancel")).WithKeyValue("UserSessionId", Me.UserId).WithKeyValue("TransIdTemp", Me.TransIdTemp)
                response = proxy.TransCancel(Nothing)
            End Using

            ' A rejection by the sales server does not stop the local cleanup that follows.
            If response.ReturnCode <> 0 Then
                Dim sMsg As String = String.Format("Order Could Not be Cancelled by Sales Server for UserID: {0}. TransIdTemp: {1} Cinema: {2}", msUserID, msTransIdTemp, msCinemaID)
                ErrorMgr(0, sMsg, "Order.CancelOrder", msConfigUtilAppName)
            End If
            ' The result depends only on the local cancellation succeeding.
            Return CancelOrderLocal(outcome)

        Catch oerror As Exception
            outcome = "Error Encountered in CancelOrder: " & oerror.Message.ToString
            Dim sMsg As String = String.Format("Order Could Not be Cancelled for Customer: {0} Framework Error: {1}", msUserID, oerror.Message.ToString)
            ErrorMgr(0, sMsg, "Order.CancelOrder", msConfigUtilAppName)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends TransCancel through the interface proxy when a temporary transaction exists and the
    ''' proxy is not processing offline, then cancels the order locally.
    ''' </summary>
    Private Function CancelOrder(ByRef VSSProxy As ISalesSrvrProxy, ByRef Outcome As String) As Boolean
        Dim VSSParams As Utility.VSSParameters
        Dim ReturnCode As Integer = 0
        Dim Response As String = ""

        Try
            ' Offline or not-yet-started transactions have nothing to cancel on the server, so
            ' only the local cleanup runs.
            If msTransIdTemp <> "" And VSSProxy.ProcessOffline = False Then
                Utility.InitVSSParams(VSSParams)
                Using dl = (New WebClient.Loggers.DiagnosticLogger("TransCancel")).WithKeyValue("UserSessionId", Me.UserId).WithKeyValue("TransIdTemp", Me.TransIdTemp)
                    ReturnCode = VSSProxy.ExecVSSCmd(msTransIdTemp, "TransCancel", VSSParams, Response, Outcome)
                End Using

                ' A non-zero return code is logged, but execution still continues to the local
                ' cancellation.
                If ReturnCode <> 0 Then
                    Dim sMsg As String
                    sMsg = "Order Could Not be Cancelled by Sales Server for UserID: " & msUserID & ". TransIdTemp: " & msTransIdTemp & " Cinema: " & msCinemaID
                    ErrorMgr(0, sMsg, "Order.CancelOrder", msConfigUtilAppName)
                End If
            End If

            Return CancelOrderLocal(Outcome)

        Catch oerror As Exception
            Outcome = "Error Encountered in CancelOrder: " & oerror.Message.ToString
            ErrorMgr(0, "Order Could Not be Cancelled for Customer: " & msUserID & " Framework Error: " & oerror.Message.ToString, "Order.CancelOrder", msConfigUtilAppName)
            Return False
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Releases held seats for each session, deletes the stored order for the user and resets the
    ''' order's transaction state; after a successful connection it returns True, and the delete's
    ''' result reaches the caller only through outcome.
    ''' </summary>
    Private Function CancelOrderLocal(ByRef outcome As String) As Boolean

        If Not EstablishDataConnection() Then
            outcome = "Error Cancelling Order - Could Not Connect to DB "
            Return False
        End If

        Dim sSQL(,) As String
        ' Seats are released before the order row is deleted, and this is skipped when no sessions
        ' are loaded.
        If Not moSessions Is Nothing Then
            For Each oSession In moSessions
                ReleaseOrderSessionSeats(oSession.SessionId)
            Next
        End If

        ReDim sSQL(1, 0)

        ' The delete is keyed only by the user ID.
        sSQL(0, 0) = "UserId"
        sSQL(1, 0) = UserId

        moData.ExecuteCmd("spDeleteOrder", sSQL, outcome)

        ' Clearing the temporary and offline transaction numbers makes later Cancel calls skip the
        ' sales server call and proxy initialisation.
        msTransIdTemp = ""
        mnOfflineTransNo = 0
        If Not moSessions Is Nothing Then moSessions.AllCancelled()
        If Not moConcessions Is Nothing Then moConcessions.Clear()
        Return True
    End Function
#End Region

End Class
