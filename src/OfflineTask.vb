' Runs one of two offline-sales maintenance jobs against the sales database and a sales-server
' proxy, chosen by the Cmd setting. Execute reads ini defaults through InitSettings and lets any
' non-empty task Properties override them. It then opens the shared DataServices connection,
' dispatches to SetOfflineState or ProcessOfflineSales, and disposes the connection afterwards.
' SetOfflineState probes each cinema flagged offline and marks reachable ones online again.
' ProcessOfflineSales walks pending order-history rows per cinema and either completes a moved
' transaction or replays an offline order, recording progress in each row's offline-processed
' flag. Progress goes through NotifyOp and errors through ErrorMgr.
Imports visProcessTask
Imports Calrevel.Common.Config
Imports Calrevel.SalesServer.Client.Seating
Imports Calrevel.SalesServer.Client.UI.SeatMapTypes
Imports Calrevel.SalesServer.Client.UI.Windows
Imports visVSSSoap
Imports visVSSProxy
Imports visCommon
Imports visOrderDetails
Imports visSeatingData

Public Class OfflineTask
    Inherits ProcessTask
    ' VSS SALES SERVER INTEGRATION CODE
    Private Const THIS_APP_NAME As String = "CalrevelWebClient.OfflineTask"


    ''' <summary>
    ''' Holds the message from the most recent ErrorMgr call and is exposed through LastExecMsg, so
    ''' callers can read why Execute returned False.
    ''' </summary>
    Private m_strLastExecMsg As String = ""

    Private m_strExecCmd As String = ""

    ''' <summary>
    ''' Starts True; only an Unattended property equal to "N" switches it off, which lets NotifyOp
    ''' raise the Notify event.
    ''' </summary>
    Private m_blnUnattended As Boolean = True
    Private m_strConfigUtilAppID As String = ""
    Private m_strWriteTrace As String = ""
    Private m_strCinId As String = ""
    Private m_strCmd As String = ""
    ''' <summary>
    ''' Fallback client id passed to the proxy's Init; InitSettings uses the same text as its ini
    ''' default.
    ''' </summary>
    Private m_strClientId As String = "111.111.111.111"
    Private m_dataSVC As DataServices = Nothing
    Private m_strAppID As String = ""
    ''' <summary>
    ''' SetOfflineState selects cinemas whose mode is anything but ON (so ONOFF or OFF rows qualify)
    ''' and whose state equals STATE_OFF.
    ''' </summary>
    Private Const MODE_ONOFF As String = "ONOFF"
    Private Const MODE_ON As String = "ON"
    Private Const MODE_OFF As String = "OFF"
    Private Const STATE_ON As String = ""
    Private Const STATE_OFF As String = "X"
    Public Event Notify(ByVal Msg As String)
    ''' <summary>
    ''' Unattended is resolved first so that NotifyOp calls made inside InitSettings already respect
    ''' it.
    ''' </summary>
    Public Overrides Function Execute() As Boolean
        Try
            Me.m_blnUnattended = True
            If Not IsNothing(Me.Properties("Unattended")) Then
                If Me.Properties("Unattended") = "N" Then
                    Me.m_blnUnattended = False
                End If
            End If


            ' InitSettings has to run before the property reads below, or the ini values would
            ' overwrite values passed as properties.
            If Not InitSettings() Then Return False
            If Not IsNothing(Me.Properties("CinemaId")) Then If Me.Properties("CinemaId") <> "" Then Me.m_strCinId = Me.Properties("CinemaId")
            ' Only the first character counts: "yes" becomes "Y", while "no" or "x" becomes "N".
            If Not IsNothing(Me.Properties("WriteTraceLog")) Then If Me.Properties("WriteTraceLog") <> "" Then Me.m_strWriteTrace = IIf(CType(Me.Properties("WriteTraceLog"), String).Substring(0, 1).ToUpper = "Y", "Y", "N")
            If Not IsNothing(Me.Properties("AppId")) Then If Me.Properties("AppId") <> "" Then Me.m_strAppID = Me.Properties("AppId")
            If Not IsNothing(Me.Properties("Cmd")) Then If Me.Properties("Cmd") <> "" Then Me.m_strCmd = Me.Properties("Cmd")
            If Not IsNothing(Me.Properties("ClientId")) Then If Me.Properties("ClientId") <> "" Then Me.m_strClientId = Me.Properties("ClientId")

            ' AppId is final at this point, which matters because InitDataSvc builds the
            ' DataServices object from it.
            If Not InitDataSvc() Then Return False

            ' Matching is case-insensitive, so "processofflinesales" selects ProcessOfflineSales;
            ' an empty Cmd falls to Case Else.
            Select Case Me.m_strCmd.ToUpper
                Case "SetOfflineState".ToUpper
                    Return Me.SetOfflineState

                Case "ProcessOfflineSales".ToUpper
                    Return Me.ProcessOfflineSales

                Case Else
                    Me.ErrorMgr("Invalid Cmd requested: '" & Me.m_strCmd & "'", True)
                    Return False
            End Select
        Catch ex As Exception
            ' Any exception becomes a False result, and its full text is left in LastExecMsg.
            Me.ErrorMgr("Unexpected Exception encountered in Offline Task Engine: " & ex.ToString, True)
            Return False
        Finally
            ' Clearing the field after disposal makes the next Execute call build a new connection
            ' in InitDataSvc.
            If Me.m_dataSVC IsNot Nothing Then
                Me.m_dataSVC.Dispose()
                Me.m_dataSVC = Nothing
            End If
        End Try

    End Function
    Public Overrides ReadOnly Property LastExecMsg() As String
        Get
            Return m_strLastExecMsg
        End Get
    End Property

    ''' <summary>
    ''' Returns True when no cinema is flagged offline or when every flagged cinema was reached and
    ''' reset, and False if the query returns no DataSet.
    ''' </summary>
    Private Function SetOfflineState() As Boolean

        Dim cmdSQL As String = ""
        Dim dsDB As DataSet = Nothing
        Dim blnFailConnect As Boolean
        Dim ErrMsg As String = ""
        Dim SQL As String
        Dim vssProxy As ISalesSrvrProxy = Nothing

        SQL = "SELECT Cinema_strID FROM tblCinemaOffline " & _
                 " WHERE Cinema_strOfflineMode <> " & DataServices.SQLStr(MODE_ON) & _
                 " AND Cinema_strOfflineState = " & DataServices.SQLStr(STATE_OFF)
        ' An empty CinemaId or "ALL" (case-insensitive) leaves the query covering every cinema.
        If Me.m_strCinId <> "" AndAlso Me.m_strCinId.ToUpper <> "ALL" Then
            SQL = SQL & " AND Cinema_strID= " & DataServices.SQLStr(Me.m_strCinId)
        End If

        Try

            dsDB = Me.m_dataSVC.GetDataSet(SQL, ErrMsg)

            If dsDB Is Nothing Then Return False

            ' Each cinema gets a fresh proxy, and the previous one is disposed first; a failed
            ' cinema only sets blnFailConnect, so later cinemas are still tried.
            For Each row As DataRow In dsDB.Tables(0).Rows
                Dim strCinemaId As String = row("Cinema_strID")
                Me.NotifyOp("Checking Connectivity to currently Offline Cinema '" & strCinemaId & "'")
                ErrMsg = ""
                If vssProxy IsNot Nothing Then vssProxy.Dispose()
                vssProxy = SalesSrvrProxy.CreateProxy(m_strAppID)
                If Not SetVSSConnectState(strCinemaId, vssProxy) Then blnFailConnect = True

            Next
            If blnFailConnect Then Return False


        Finally
            If dsDB IsNot Nothing Then
                dsDB.Dispose()
                dsDB = Nothing
            End If
            If vssProxy IsNot Nothing Then
                vssProxy.Dispose()
                vssProxy = Nothing
            End If
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Treats the cinema as reachable only when Init succeeds and GetVersion returns a non-empty
    ''' string; only then does it clear the database offline flag.
    ''' </summary>
    Private Function SetVSSConnectState(ByVal CinemaId As String, ByRef vssProxy As ISalesSrvrProxy) As Boolean

        Dim ErrMsg As String = ""
        Dim rc As Integer = -1
        Dim params(,) As String
        Dim blnIsOffline As Boolean


        If Not vssProxy.Init(CinemaId, Me.m_strClientId, False, True) Then
            Me.NotifyOp("VSS Proxy Init failed for '" & CinemaId & "'")
            Return False
        End If
        If vssProxy.GetVersion(ErrMsg) = "" Then
            Me.NotifyOp("GetVersion Connection call failed for '" & CinemaId & "' Details: " & ErrMsg)
            Return False
        End If

        ' Parameter arrays are laid out with row 0 holding names and row 1 holding values, one
        ' column per parameter.
        ReDim params(1, 1)
        params(0, 0) = "Cinema_strID"
        params(1, 0) = CinemaId
        params(0, 1) = "IsOffline"
        params(1, 1) = 0

        ' Any return code other than 0, including the initial -1 style failures, is reported and
        ' the cinema stays offline.
        rc = Me.m_dataSVC.ExecuteReturnCmd("spSetCinemaOfflineState", params, ErrMsg)
        If rc <> 0 Then
            Me.ErrorMgr("Failed to Set DB Offline State for Cinema '" & CinemaId & "' - Return Code: " & rc & " Details: " & ErrMsg, True)
            Return False
        End If

        Me.NotifyOp("Cinema '" & CinemaId & "' State Reset to Online.")
        Return True

    End Function
    ''' <summary>
    ''' Returns True only when every attempted order succeeded; orders of unreachable cinemas are
    ''' skipped without setting blnFail.
    ''' </summary>
    Private Function ProcessOfflineSales() As Boolean

        Dim ErrMsg As String = ""
        Dim dsDB As DataSet = Nothing
        Dim rc As Integer = -1
        Dim blnOffline As Boolean = False
        Dim blnOnline As Boolean
        Dim cmdSQL As String = ""
        Dim ret As Boolean
        Dim strCinemaId As String = ""
        Dim strTransIDTemp As String
        Dim vsss As ISalesSrvrProxy = Nothing
        Dim order As Order = Nothing
        Dim blnFail As Boolean
        Dim blnPopulated As Boolean
        Dim UserName As String = ""
        Dim strValue As String = ""
        Dim blnProcessed As Boolean
        Dim params As New Utility.VSSParameters
        Dim TransIdTemp As String = ""
        Dim TransNo As Integer = 0
        Dim intOrderHistoryID As Integer = 0
        Dim blnOK As Boolean = True
        Dim AuthoriseOK As Boolean = False

        Try

            NotifyOp("Loading Offline and Unprocessed Orders...")
            ' Picks orders not yet offline-processed that either carry an offline transaction
            ' number above 0, or are paid and authorised but not yet moved.
            cmdSQL = "SELECT OrderH_intID, OrderH_strUserId, OrderH_intNumPrintItems, " & _
                " OrderH_strPaymentAuthorised, OrderH_strOrderMoved, " & _
                " OrderH_intOfflineTransNo, OrderH_strClientId, " & _
                " OrderH_strCinemaId, OrderH_strTransIdTemp, OrderH_strPaid, " & _
                "OrderH_strOfflineProcessed " & _
                "FROM tblOrderHistory " & _
                "WHERE ((IsNull(OrderH_intOfflineTransNo, 0) > 0) OR " & _
                "(IsNull(OrderH_strOrderMoved, 'N') = 'N' " & _
                "AND IsNull(OrderH_strPaymentAuthorised, 'N') = 'Y' " & _
                "AND OrderH_strPaid = 'Y')) " & _
                "AND IsNull(OrderH_strOfflineProcessed, 'N') = 'N' "
            If Me.m_strCinId <> "" AndAlso Me.m_strCinId.ToUpper <> "ALL" Then
                cmdSQL = cmdSQL & " AND OrderH_strCinemaId = " & DataServices.SQLStr(Me.m_strCinId)
            End If

            ' Sorting by cinema lets the loop reconnect only when the cinema changes; within a
            ' cinema, orders are handled oldest update first.
            cmdSQL = cmdSQL & " ORDER BY OrderH_strCinemaId, OrderH_dtmLastUpdated"
            dsDB = Me.m_dataSVC.GetDataSet(cmdSQL, ErrMsg)

            If dsDB Is Nothing Then
                Me.ErrorMgr("Failed to Read Offline Order data. Details: " & ErrMsg)
                Return False
            End If

            ' An empty result is a success.
            If dsDB.Tables(0).Rows.Count = 0 Then
                Me.NotifyOp("No Offline or Un-moved orders found to process.")
                Return True
            Else
                Me.NotifyOp(dsDB.Tables(0).Rows.Count & " Offline or Un-moved orders found to process.")
            End If

            For Each row As DataRow In dsDB.Tables(0).Rows
                blnProcessed = False
                ' strCinemaId starts as "", so the first row always connects; for rows A, A, B the
                ' loop creates two proxies.
                If row("OrderH_strCinemaId") <> strCinemaId Then
                    strCinemaId = row("OrderH_strCinemaId")
                    ' If the connect fails, every row of this cinema is skipped and keeps its
                    ' offline-processed value, so a later run picks it up again.
                    blnOnline = False

                    If vsss IsNot Nothing Then vsss.Dispose()
                    vsss = SalesSrvrProxy.CreateProxy(m_strAppID)

                    If SetVSSConnectState(strCinemaId, vsss) Then
                        blnOnline = True
                    End If
                End If

                intOrderHistoryID = row("OrderH_intID")
                TransIdTemp = CNull(row("OrderH_strTransIdTemp"), "")

                If blnOnline Then
                    ' Marks the row "I" before any work; if that update fails, the whole run stops
                    ' and the outer Finally disposes the proxy and data.
                    If Not SetOrderHOfflineState("I", intOrderHistoryID) Then
                        blnFail = True
                        Return False
                    End If

                    Try

                        ' The move test is checked first, so a row that matches both the move and
                        ' upload conditions is moved rather than uploaded.
                        If CNull(row("OrderH_strOrderMoved"), "N") = "N" AndAlso _
                           CNull(row("OrderH_strPaymentAuthorised"), "N") = "Y" AndAlso _
                           CNull(row("OrderH_strPaid"), "N") = "Y" Then
                            blnProcessed = ProcessOrderMove(vsss, row, TransIdTemp, intOrderHistoryID)

                            If Not blnProcessed Then
                                Me.ErrorMgr("Failed to Move Order HistoryID: " & intOrderHistoryID, True)
                                blnFail = True
                            Else
                                Me.NotifyOp("Sucessfully Moved Order HistoryID: " & intOrderHistoryID)
                            End If
                        ElseIf CNull(row("OrderH_intOfflineTransNo"), 0) <> 0 AndAlso _
                                CNull(row("OrderH_strOfflineProcessed"), "N") = "N" Then
                            blnProcessed = ProcessOrderUpload(vsss, row, TransIdTemp, intOrderHistoryID)

                            If Not blnProcessed Then
                                Me.ErrorMgr("Failed to Upload Order HistoryID: " & intOrderHistoryID, True)
                                blnFail = True
                            Else
                                Me.NotifyOp("Sucessfully Uploaded Order HistoryID: " & intOrderHistoryID)

                            End If
                        Else
                            ' Reached when a row matches neither branch, for example an offline
                            ' transaction number above 0 whose move flags are not set and whose
                            ' processed flag is not N.
                            Me.ErrorMgr("Invalid Offline Order State Encountered for HistoryID: " & intOrderHistoryID, True)
                            blnFail = True
                            blnProcessed = False
                        End If
                    Catch ex As Exception
                        Me.ErrorMgr("Unexpected exception Processing Offline Sales: " & ex.Message, True)
                        blnFail = True
                    Finally
                        ' Sets the flag to Y after success, or back to N so the order is selected
                        ' again next run. An update failure throws, which leaves the loop and this
                        ' function and reaches Execute's Catch.
                        If blnProcessed Then
                            If Not SetOrderHOfflineState("Y", intOrderHistoryID) Then Throw New ApplicationException("Failed to update Offline Processing State to Y for OrderHistoryID: " & intOrderHistoryID)
                        Else
                            If Not SetOrderHOfflineState("N", intOrderHistoryID) Then Throw New ApplicationException("Failed to update Offline Processing State to N for OrderHistoryID: " & intOrderHistoryID)
                        End If
                    End Try

                End If
            Next


            ' blnFail is only set by per-order failures, so one bad order does not stop the
            ' remaining ones from being processed.
            If blnFail Then Return False
            Return True

        Finally
            If vsss IsNot Nothing Then
                vsss.Dispose()
                vsss = Nothing
            End If
            If dsDB IsNot Nothing Then
                dsDB.Dispose()
                dsDB = Nothing
            End If
        End Try

    End Function
    ''' <summary>
    ''' Rebuilds an offline order as a new order: it cancels any leftover temporary transaction,
    ''' loads payments, reloads the booking, reorders tickets, applies the booking fee, runs payment
    ''' start, confirm and finish, then releases offline seats. Any step failure cancels the new
    ''' order and returns False.
    ''' </summary>
    Private Function ProcessOrderUpload(ByRef vssProxy As ISalesSrvrProxy, ByRef rowOrder As DataRow, ByVal strTransIdTemp As String, ByVal intOrderHistoryID As Integer) As Boolean

        Dim ErrMsg As String = ""
        Dim OrderData As DataSet = Nothing
        Dim rc As Integer = -1
        Dim cmdSQL As String = ""
        Dim order As Order = Nothing
        Dim payments() As PaymentData = Nothing
        Dim paymentCount As Integer = 0
        Dim UserName As String = ""
        Dim IntValue As Integer = 0
        Dim LngValue As Long = 0
        Dim AMOUNTCENTS As Long = 0
        Dim WSCode As String = ""
        Dim AuthoriseOK As Boolean = False
        Dim params As Utility.VSSParameters = Nothing
        Dim CCNum As String = ""
        Dim strClient As String = "N/A"
        Dim strICode As String = ""
        Dim strValue As String = ""
        Dim blnOK As Boolean = True
        Dim arrParams(,) As String

        ' A failed TransCancel is swallowed so the upload still proceeds; clearing strTransIdTemp
        ' only affects this local copy because it is passed ByVal.
        If strTransIdTemp <> "" Then
            Try

                Utility.InitVSSParams(params)
                vssProxy.ExecVSSCmd(strTransIdTemp, "TransCancel", params, strValue, ErrMsg)

                strTransIdTemp = ""
            Catch

            End Try

        End If

        OrderData = Me.m_dataSVC.GetDataSet("SELECT * FROM tblOrderPaymentHistory " & _
            "WHERE OrderH_intId = " & intOrderHistoryID, ErrMsg)
        ' Without payment history the order cannot be replayed, so it counts as a failure.
        If OrderData Is Nothing OrElse OrderData.Tables(0).Rows.Count = 0 Then
            Me.ErrorMgr("Failed to load any Payment History records for Order: " & intOrderHistoryID & _
            ".  Offline Processing cannot be performed.", True)
            Return False
        End If

        ' The array is sized from the row count, and paymentCount walks the indexes from 0 to
        ' Count-1.
        ReDim payments(OrderData.Tables(0).Rows.Count - 1)

        Dim session As Session
        For Each row As DataRow In OrderData.Tables(0).Rows

            payments(paymentCount) = New PaymentData
            With payments(paymentCount)
                CCNum = CNull(row("OrderPH_strCard"), "")
                ' The card number comes from passing the stored value through
                ' DataServices.InvokeFunct with the function name and key shown.
                .CardNumber = DataServices.InvokeFunct("VISDECRYPT_NUM", _
                CCNum, "<CARD_DECRYPTION_KEY>")
                .CardType = CNull(row("OrderPH_strCardType"), "")
                .CardExpiryMonth = CNull(row("OrderPH_strExpiryMonth"), "")
                .CardExpiryYear = CNull(row("OrderPH_strExpiryYear"), "")
                .PaymentWSCode = CNull(row("OrderPH_strWSCode"), "")
                .PaymentValueinCents = CNull(row("OrderPH_intAmount"), 0)
                ' UserName and WSCode keep the first non-empty values found across the payment
                ' rows.
                If UserName = "" Then
                    UserName = CNull(row(("OrderPH_strNameOnCard")), "")
                End If
                If WSCode = "" Then
                    WSCode = .PaymentWSCode
                End If
            End With
            paymentCount += 1

        Next

        Try

            Dim g As Guid
            g = Guid.NewGuid
            ' The order is created under a new GUID formatted with "N", which gives 32 hex digits
            ' without hyphens.
            order = New Order(g.ToString("N"), Me.m_strAppID, ErrMsg, False)
            order.IsOfflineUpload = True
            If Not order.LoadExistingBooking(intOrderHistoryID, ErrMsg) Then
                NotifyOp("Order: " & intOrderHistoryID & " - Failed to Reload from History.")
                Return False
            End If

            With order
                ' Seats are marked unordered before OrderTickets is called for each session; a
                ' non-zero result from OrderTickets fails the upload.
                For Each session In .Sessions()
                    .MarkSeatsUnOrdered(session)
                    If .OrderTickets(session.SessionId, True, ErrMsg) <> 0 Then
                        order.Cancel(ErrMsg)
                        Return False
                    End If
                Next
                ' A result that converts to True is treated as failure here.
                If CBool(.OrderOfflineBookingFee(vssProxy)) Then
                    order.Cancel(ErrMsg)
                    Return False
                End If

                If .ActionCalrevelPayment("", False, payments, False, True, False, "", False, False, False, ErrMsg) <> 0 Then
                    order.Cancel(ErrMsg)
                    Me.ErrorMgr("Failed to Set Payment Starting Flags using Order.ActionCalrevelPayment.  Temporary Order cancelled.", True)
                    Return False
                End If
                ' Each payment is confirmed separately against the full payments array and the
                ' order total; the first non-zero result stops the loop.
                For Each payment As PaymentData In payments
                    If .PaymentConfirm(vssProxy, UserName, False, payments, payment, .OrderValueinCents, _
                        payment.CardNumber, payment.CardType, payment.CardExpiryMonth, _
                        payment.CardExpiryYear, Nothing, Nothing, Nothing, ErrMsg) <> 0 Then
                        order.Cancel(ErrMsg)
                        Me.ErrorMgr("Failed to Set Payment Complete Flags using Order.PaymentConfirm.  Temporary Order cancelled.", True)
                        Return False
                    End If
                Next

                ' The history id is passed to PaymentFinish, which ties the finalised order to the
                ' original history row.
                If .PaymentFinish(UserName, False, payments, False, "", False, False, "", intOrderHistoryID, False, False, True, ErrMsg, "", "") <> 0 Then
                    order.Cancel(ErrMsg)
                    Me.ErrorMgr("Failed to Finalise Order using Order.PaymentConfirm.  Temporary Order cancelled.", True)
                    Return False

                End If

                ReDim arrParams(1, 1)
                arrParams(0, 0) = "Cinema_strID"
                arrParams(1, 0) = rowOrder("OrderH_strCinemaId")
                arrParams(0, 1) = "Order_intOfflineTransNo"
                arrParams(1, 1) = rowOrder("OrderH_intOfflineTransNo")
                ' Seat release is keyed by the history row's cinema and offline transaction
                ' number, and runs only after the order has been finalised.
                Me.m_dataSVC.ExecuteCmd("spReleaseOfflineSessionSeats", arrParams, ErrMsg)

            End With

            Return True


        Catch ex1 As Exception
            ' order is still Nothing if the constructor itself threw, so Cancel is guarded.
            If order IsNot Nothing Then
                order.Cancel(ErrMsg)
            End If
            Me.NotifyOp("Order: " & intOrderHistoryID & " - Failed to Move into Calrevel System. Unexpected Exception: " & ex1.Message)

            Return False
        End Try

    End Function


    ''' <summary>
    ''' Completes the server-side temporary transaction with TransComplete and, on return code 0,
    ''' marks the history row as moved; the result is simply whether rc was 0.
    ''' </summary>
    Private Function ProcessOrderMove(ByRef vssProxy As ISalesSrvrProxy, ByRef rowOrder As DataRow, ByVal TransIdTemp As String, ByVal OrderHistoryID As Integer) As Boolean

        Dim ParamsVss As New Utility.VSSParameters
        Dim Param2 As String = ""
        Dim Params As String = ""
        Dim ErrMsg As String = ""
        Dim rc As Integer = 0
        Try

            Utility.InitVSSParams(ParamsVss)

            ' Param1 carries the print-item count, which becomes 0 when the column is null.
            ParamsVss.Param1 = CNull(rowOrder("OrderH_intNumPrintItems"), 0)
            rc = vssProxy.ExecVSSCmd(TransIdTemp, "TransComplete", ParamsVss, Param2, ErrMsg)

            If rc = 0 Then
                ' SetOrderHComplete reports its own errors, and its outcome does not change this
                ' function's result.
                Me.SetOrderHComplete(OrderHistoryID)
                Me.NotifyOp("Order: " & OrderHistoryID & " Moved into Calrevel System OK.")
            Else
                Me.NotifyOp("Order: " & OrderHistoryID & " - Failed to Move into Calrevel System. VSS Return Code: " & rc)
            End If

            Return rc = 0

        Catch ex3 As Exception
            Me.NotifyOp("Order: " & OrderHistoryID & " - Failed to Move into Calrevel System. Unexpected Exception: " & ex3.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Sets the starting, authorised and moved flags to Y in one call to spSetPaymentStatusHistory;
    ''' Params(1, 3) gives 2 rows by 4 columns.
    ''' </summary>
    Private Sub SetOrderHComplete(ByVal HistoryID As Integer)

        Dim Params(1, 3) As String
        Dim ErrMsg As String = ""
        Dim rc As Integer
        Dim Table As String = "TC"

        Params(0, 0) = "OrderH_intID"
        Params(1, 0) = HistoryID
        Params(0, 1) = "Order_strPaymentStarting"
        Params(1, 1) = "Y"
        Params(0, 2) = "Order_strPaymentAuthorised"
        Params(1, 2) = "Y"
        Params(0, 3) = "Order_strOrderMoved"
        Params(1, 3) = "Y"
        rc = Me.m_dataSVC.ExecuteCmd("spSetPaymentStatusHistory", Params, ErrMsg)
        ' Only a return code of -1 is reported here.
        If rc = -1 Then
            ErrorMgr("Error Executing Payment Status History SP", True)
        End If


    End Sub


    ''' <summary>
    ''' The values used by this class are "I" while an order is being processed, "Y" once done and
    ''' "N" when it should be retried; any non-zero return counts as failure.
    ''' </summary>
    Private Function SetOrderHOfflineState(ByVal State As String, ByVal HistoryID As Integer) As Boolean

        Dim Params(1, 1) As String
        Dim ErrMsg As String = ""
        Dim rc As Integer


        Params(0, 0) = "OrderH_intID"
        Params(1, 0) = HistoryID
        Params(0, 1) = "OrderH_strOfflineProcessed"
        Params(1, 1) = State

        rc = Me.m_dataSVC.ExecuteReturnCmd("spSetOrderHistoryOfflineState", Params, ErrMsg)

        If rc <> 0 Then
            Me.ErrorMgr("Error Executing spSetOrderHistoryOfflineState", True)
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Creates the DataServices object only when none exists, then always tries to open the
    ''' connection; a failure is recorded and notified.
    ''' </summary>
    Private Function InitDataSvc() As Boolean
        Dim ErrMsg As String = ""

        If Me.m_dataSVC Is Nothing Then
            Me.m_dataSVC = New DataServices(Me.m_strAppID)
        End If
        If Not Me.m_dataSVC.EstablishConnection(ErrMsg) Then
            Me.ErrorMgr(ErrMsg, True)
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Raises the Notify event only when attended, and writes the trace log only when the trace
    ''' setting is exactly "Y".
    ''' </summary>
    Private Sub NotifyOp(ByVal Msg As String)
        If Not Me.m_blnUnattended Then
            RaiseEvent Notify(Msg)
        End If
        If Me.m_strWriteTrace = "Y" Then
            LogMessage(THIS_APP_NAME, Msg)
        End If
    End Sub
    ''' <summary>
    ''' ErrorMgr overloads without a flag log the message and set LastExecMsg but do not notify.
    ''' </summary>
    Private Overloads Sub ErrorMgr(ByVal ex As Exception)
        Call ErrorMgr(ex.ToString, False)
    End Sub
    Private Overloads Sub ErrorMgr(ByVal ErrMsg As String)
        Call ErrorMgr(ErrMsg, False)
    End Sub
    ''' <summary>
    ''' Always logs and stores the message; when Notify is True and tracing is on, the message is
    ''' logged a second time through NotifyOp.
    ''' </summary>
    Private Overloads Sub ErrorMgr(ByVal ErrMsg As String, ByVal Notify As Boolean)
        Me.m_strLastExecMsg = ErrMsg
        LogMessage(THIS_APP_NAME, Me.m_strLastExecMsg)
        If Notify Then
            NotifyOp(ErrMsg)
        End If
    End Sub
    ''' <summary>
    ''' Maps both Nothing and DBNull to the fallback, so a DBNull OrderH_strOrderMoved reads as "N".
    ''' </summary>
    Private Shared Function CNull(ByVal Value As Object, ByVal ValueIfNull As Object) As Object
        If IsNothing(Value) Then
            Return ValueIfNull
        ElseIf IsDBNull(Value) Then
            Return ValueIfNull
        Else
            Return Value
        End If
    End Function
    ''' <summary>
    ''' Reads section DBLOADER under this app name, for example a missing CinemaID yields "ALL" and
    ''' a missing WriteTraceLog yields "N"; its opening NotifyOp uses the trace value set before the
    ''' ini is read.
    ''' </summary>
    Private Function InitSettings() As Boolean

        Try

            NotifyOp("Initialising Settings...")
            Me.m_strCinId = GetIniSetting(THIS_APP_NAME, "DBLOADER", "CinemaID", "ALL")
            Me.m_strAppID = GetIniSetting(THIS_APP_NAME, "DBLOADER", "AppID", "")
            Me.m_strWriteTrace = GetIniSetting(THIS_APP_NAME, "DBLOADER", "WriteTraceLog", "N")
            Me.m_strClientId = GetIniSetting(THIS_APP_NAME, "DBLOADER", "ClientId", "111.111.111.111")


            Return True

        Catch ex As Exception

            ' An exception here makes Execute return False before any property or Cmd is applied.
            Me.ErrorMgr("Failed to Initialise Calrevel Config Utility.  Please ensure this component is installed.")
            Return False

        End Try
    End Function

End Class
