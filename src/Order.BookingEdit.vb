' Handles booking cancellation, order history and booking edits for an Order. The shared
' CancelOrderDirect works from a user id alone. It cancels the temp transaction at the cinema,
' releases held seats per session and deletes the order. The instance methods share the connection
' that EstablishDataConnection sets up in moData, along with msUserID, msTransIdTemp and the
' offline flags. To reopen a past booking, the current order must be empty. LoadExistingBooking
' then checks BookingAvailable, runs RehydrateOrderFromHistory and calls LoadOrder.
' RequestBookingEdit opens a new cinema transaction and records it on the order row.
Imports System.Text
Imports System.Data.SqlClient
Imports Calrevel.Connect.WebClient.LoyaltyService
Imports System.Linq
Imports System.Web


Partial Public Class Order
    Implements IDisposable

    ''' <summary>
    ''' Needs no Order instance and opens its own DataServices and sales server proxy. It returns
    ''' True only when spDeleteOrder gives a non-negative result, and Outcome carries the message on
    ''' every False path.
    ''' </summary>
    Public Shared Function CancelOrderDirect(ByVal UserId As String, ByVal AppID As String, ByVal ConnectionString As String, ByRef Outcome As String) As Boolean


        Dim tblOrders As DataSet = Nothing
        Dim tblSessions As DataSet = Nothing
        Dim CinemaID As String = ""
        Dim TransIdTemp As String = ""
        Dim OfflineTransNo As Integer = 0
        Dim MemberID As String = ""
        Dim Params As String(,)
        Dim Reply As String = ""
        Dim Sql As New StringBuilder
        ' Created before the Try so the Finally can dispose it. False is passed where the instance
        ' methods pass _enableSalesServerDecompression.
        Dim oSalesSrvr As ISalesSrvrProxy = SalesSrvrProxy.CreateProxy(AppID, ConnectionString, UserId, False)
        Dim oData As New DataServices(AppID, ConnectionString)

        Try
            ' Any Outcome written by EstablishConnection is replaced by this fixed message.
            If Not oData.EstablishConnection(Outcome) Then
                Outcome = "Error Cancelling Order - Could Not Connect to DB "
                Return False
            End If

            ' Get Params So that Order can be Cancelled at Cinema if Necessary
            Sql.Append("SELECT Order_strCinemaId, Order_strTransIdTemp, Order_intOfflineTransNo, Order_strClientId ")
            Sql.Append("FROM tblOrder ")
            Sql.Append("WHERE Order_strUserId = " & DataServices.SQLStr(UserId))

            ' Only the first matching tblOrder row is read. A missing table and zero rows are both
            ' reported as already cancelled, and both return before the cinema or seats are
            ' touched.
            tblOrders = oData.GetDataSet(Sql.ToString, Outcome)
            If tblOrders Is Nothing Then
                Outcome = "Error getting order details from database."
                Return False
            Else
                If tblOrders.Tables.Count > 0 Then
                    If tblOrders.Tables(0).Rows.Count > 0 Then
                        ' A DBNull in the string columns makes CType throw, and the Catch below
                        ' turns that into a False result.
                        CinemaID = CType(tblOrders.Tables(0).Rows(0)("Order_strCinemaId"), String)
                        TransIdTemp = CType(tblOrders.Tables(0).Rows(0)("Order_strTransIdTemp"), String)
                        MemberID = CType(tblOrders.Tables(0).Rows(0)("Order_strClientId"), String)
                        OfflineTransNo = Utility.Nz(tblOrders.Tables(0).Rows(0)("Order_intOfflineTransNo"), 0)
                    Else
                        Outcome = "User ID was not found in order tables. Order has already been cancelled."
                        Return False
                    End If
                Else
                    Outcome = "User ID was not found in order tables. Order has already been cancelled."
                    Return False
                End If
            End If

            ' Cancel Order At Cinema
            If TransIdTemp <> "" And oSalesSrvr.ProcessOffline = False Then
                ' This block runs only when a temp transaction id exists and the proxy is not
                ' processing offline. The third Init argument follows the offline number, so
                ' OfflineTransNo = 3 gives True and 0 gives False.
                oSalesSrvr.Init(CinemaID, MemberID, (If(OfflineTransNo > 0, True, False)))
                Dim vssParams As New Utility.VSSParameters
                Dim retVal As Integer
                Utility.InitVSSParams(vssParams)
                Using (New Loggers.DiagnosticLogger("TransCancel")).WithKeyValue("UserSessionId", UserId).WithKeyValue("TransIdTemp", TransIdTemp)
                    ' The cancel runs inside a diagnostic logger scope tagged with the user and
                    ' temp transaction id. A nonzero retVal is only logged. The method carries on,
                    ' so seats are still released and the order is still deleted.
                    retVal = oSalesSrvr.ExecVSSCmd(TransIdTemp, "TransCancel", vssParams, Reply, Outcome)
                End Using
                If retVal Then
                    Utility.ErrorMgr(ErrSeverity.WARNING, "Order Could Not be Cancelled by Sales Server for UserID: " & UserId & ". TransIdTemp: " & TransIdTemp & " Cinema: " & CinemaID, "Order.CancelOrderDirect", AppID)
                End If
            End If

            '' Release Seats Regardless of cancellation success
            Sql.Length = 0
            Sql.Append("SELECT OrderT_intSessionId ")
            Sql.Append("FROM tblOrderTicket ")
            Sql.Append("WHERE Order_strUserId = " & DataServices.SQLStr(UserId) & " ")
            Sql.Append("GROUP BY OrderT_intSessionId")
            ' A Nothing dataset skips seat release entirely, but spDeleteOrder below still runs.
            tblSessions = oData.GetDataSet(Sql.ToString, Outcome)
            If tblSessions Is Nothing Then
            ElseIf tblSessions.Tables.Count > 0 AndAlso tblSessions.Tables(0).Rows.Count > 0 Then
                For Each Row As DataRow In tblSessions.Tables(0).Rows

                    ' Offline orders release seats by cinema, offline transaction number and
                    ' session. Online orders release them by user id and session. In each
                    ' parameter array, row 0 holds names and row 1 holds values, one column per
                    ' parameter, so New String(1, 2) gives three pairs.
                    If OfflineTransNo > 0 Then
                        Params = New String(1, 2) {}
                        Params(0, 0) = "Cinema_strID"
                        Params(1, 0) = CinemaID
                        Params(0, 1) = "Order_intOfflineTransNo"
                        Params(1, 1) = OfflineTransNo
                        Params(0, 2) = "Session_lngSessionId"
                        Params(1, 2) = CStr(Row("OrderT_intSessionId"))
                        ' A True result from ExecuteReturnCmd is treated as a failure here.
                        ' Failures for one session are only logged, and the loop moves on to the
                        ' next session.
                        If oData.ExecuteReturnCmd("spReleaseOfflineSessionSeats", Params, Outcome) Then
                            Utility.ErrorMgr(ErrSeverity.WARNING, "Error Executing spReleaseOfflineSessionSeats: " & Outcome, "Order.CancelOrderDirect", AppID)
                        End If
                    Else
                        Params = New String(1, 1) {}
                        Params(0, 0) = "@Order_strUserId"
                        Params(1, 0) = UserId
                        Params(0, 1) = "@Session_intID"
                        Params(1, 1) = CStr(Row("OrderT_intSessionId"))
                        ' A negative ExecuteCmd result counts as failure. It is logged and the
                        ' remaining sessions are still processed.
                        If oData.ExecuteCmd("spReleaseOrderSessionSeats", Params, Outcome) < 0 Then
                            Utility.ErrorMgr(ErrSeverity.WARNING, "Error Executing spReleaseOrderSessionSeats: " & Outcome, "Order.CancelOrderDirect", AppID)
                        End If
                    End If
                Next
            End If
            ' The order is deleted whatever happened with the cinema cancel and the seat releases.
            ' Only this step decides the return value.
            Params = New String(1, 0) {}
            Params(0, 0) = "UserId"
            Params(1, 0) = UserId
            If oData.ExecuteCmd("spDeleteOrder", Params, Outcome) < 0 Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Outcome = "Error Encountered in CancelOrderDirect: " & ex.Message.ToString
            Utility.ErrorMgr(ErrSeverity.WARNING, "Order Could Not be Cancelled for Customer: " & UserId & " Framework Error: " & ex.Message.ToString, "Order.CancelOrderDirect", AppID)
            Return False
        Finally
            ' Runs on every path, including the early returns, and disposes the proxy, both
            ' datasets and the connection.
            If oSalesSrvr IsNot Nothing Then
                oSalesSrvr.Dispose()
                oSalesSrvr = Nothing
            End If

            If tblSessions IsNot Nothing Then
                tblSessions.Dispose()
                tblSessions = Nothing
            End If

            If tblOrders IsNot Nothing Then
                tblOrders.Dispose()
                tblOrders = Nothing
            End If

            If oData IsNot Nothing Then
                oData.Dispose()
                oData = Nothing
            End If
        End Try
    End Function


    Private Function PersistSale(ByRef Outcome As String, ByRef HistoryID As Integer, ByVal CardNumber As String, ByVal PaidBooking As String) As Boolean

        'Purpose
        '   Creates entry in Order_History to record details of the transaction
        '   Leaves the re-worked order in the table ready for confirmation
        Dim Params As String(,)
        Dim oData As New DataServices(msConfigUtilAppName, msConnectionString, msUserID, msTransIdTemp)

        Dim i As Integer
        Dim TransNo As Integer
        Dim sqlCmd As New SqlCommand


        Try
            ' moData is only usable after EstablishDataConnection succeeds.
            If Not EstablishDataConnection() Then Return False

            If IsOfflineUpload Then
                Params = New String(1, 4) {}
                Params(0, 0) = "OrderH_intID"
                Params(1, 0) = HistoryID

                Params(0, 1) = "OrderH_intCalrevelTransNumber"
                Params(1, 1) = mnCalrevelTransNumber

                Params(0, 2) = "OrderH_intCalrevelBookingNumber"
                Params(1, 2) = mnCalrevelBookingNumber

                Params(0, 3) = "OrderH_strBookingRef"
                Params(1, 3) = msBookingRef

                Params(0, 4) = "UserId"
                Params(1, 4) = UserId

                ' A True result means failure. Outcome is logged and False is returned.
                If moData.ExecuteReturnCmd("spUpdateOrderHistoryUpload", Params, Outcome) Then
                    Utility.ErrorMgr(ErrSeverity.WARNING, Outcome, "Order.PersistSale", msConfigUtilAppName)
                    Return False
                Else
                    Return True
                End If
            Else
                sqlCmd.CommandType = CommandType.StoredProcedure
                sqlCmd.CommandText = "spSaveOrderHistory"

                With sqlCmd.Parameters
                    .Add("@UserId", SqlDbType.NVarChar)
                    .Item("@UserId").Value = UserId
                    .Add("@CardNumber", SqlDbType.NVarChar)
                    ' The card number is masked before it reaches the stored procedure.
                    .Item("@CardNumber").Value = Utility.MaskCreditCardData(CardNumber)
                    .Add("@PaidBooking", SqlDbType.NVarChar)
                    .Item("@PaidBooking").Value = PaidBooking
                    ' Declared InputOutput and seeded with 0 so the procedure can write the new id
                    ' back. If the procedure leaves it at 0, the check below fails.
                    .Add("@ReturnID", SqlDbType.Int)
                    .Item("@ReturnID").Value = 0
                    .Item("@ReturnID").Direction = ParameterDirection.InputOutput
                End With

                ' Only -1 is treated as a failure. Any other result goes on to read the returned
                ' id.
                i = moData.ExecuteCmd(sqlCmd, Outcome)
                If i = -1 Then
                    Outcome = "Error Save Transaction History: " & i & " " & Outcome
                    Utility.ErrorMgr(ErrSeverity.WARNING, Outcome, "Order.PersistSale", msConfigUtilAppName)

                    Return False
                End If

                ' retrieve the History ID
                For TransNo = 0 To sqlCmd.Parameters.Count - 1
                    ' Looks for @ReturnID by name, using TransNo as the loop index. It sets both
                    ' the ByRef HistoryID and the OrderHistoryId property.
                    If sqlCmd.Parameters(TransNo).ParameterName = "@ReturnID" Then
                        HistoryID = CType(sqlCmd.Parameters(TransNo).Value, Integer)
                        OrderHistoryId = HistoryID
                    End If
                Next TransNo

                ' A zero id fails the save even though the procedure itself ran without error.
                If HistoryID = 0 Then
                    Outcome = "Error Save Transaction History: History ID Generated is zero"
                    Utility.ErrorMgr(ErrSeverity.WARNING, Outcome, "Order.PersistSale", msConfigUtilAppName)
                    Return False
                End If

                Return True
            End If

        Catch ex As Exception

            ' Outcome is not updated on this path; the exception message is only logged.
            Utility.ErrorMgr(ErrSeverity.WARNING, ex.Message.ToString, "Order.PersistSale", msConfigUtilAppName)
            Return False

        Finally
            If sqlCmd IsNot Nothing Then
                sqlCmd = Nothing
            End If

        End Try

    End Function

    ''' <summary>
    ''' Walks Sessions in order and stops at the first nonzero result, so later sessions are not
    ''' written. It returns 0 when every session succeeds or when Sessions is empty.
    ''' </summary>
    Friend Function WriteReservedSeatData(ByRef oSalesSrvr As ISalesSrvrProxy, ByRef Outcome As String) As Integer
        For Each o As Session In Sessions
            Dim res As Integer = o.SetReservedSeatData(oSalesSrvr, Outcome)
            If res <> 0 Then
                Return res
            End If
        Next
        Return 0
    End Function


    Public Function WriteReservedSeatData(ByRef Outcome As String) As Integer


        Dim oSalesSrvr As ISalesSrvrProxy = SalesSrvrProxy.CreateProxy(msConfigUtilAppName, msConnectionString, msUserID, _enableSalesServerDecompression)
        Dim nPersist As Integer

        Try

            ' Returns -1 only when Init fails and the proxy is not processing offline. If Init
            ' fails while ProcessOffline is True, execution continues.
            If oSalesSrvr.Init(msCinemaID, msClientID, Me.IsOfflineTransaction, Me.IsOfflineUpload, False, msClientClass) = False AndAlso oSalesSrvr.ProcessOffline() = False Then
                Return -1
            End If

            ' Offline transactions skip the seat write, so nPersist stays 0.
            If Not IsOfflineTransaction Then

                nPersist = WriteReservedSeatData(oSalesSrvr, Outcome)
            End If

            ' PersistOrder runs even when the seat write returned nonzero. A PersistOrder failure
            ' gives -3. Otherwise the seat result is passed back, so a seat result of 5 with a
            ' successful persist returns 5.
            If Not PersistOrder(Outcome) Then
                Return -3
            End If

            Return nPersist

        Catch ex As Exception
            Outcome = "Exception: " & ex.Message.ToString
            ' An exception gives the same -3 as a PersistOrder failure, with its message in
            ' Outcome.
            Return -3
        Finally
            If oSalesSrvr IsNot Nothing Then
                oSalesSrvr.Dispose()
                oSalesSrvr = Nothing
            End If
        End Try

    End Function
    ''' <summary>
    ''' Rebuilds the working order rows for msUserID from a history row via spReloadOrder. Any
    ''' negative result is reported as a load error.
    ''' </summary>
    Private Function RehydrateOrderFromHistory(ByVal OrderHistoryID As Integer, ByRef Outcome As String) As Boolean

        Dim Params As String(,)
        Dim TransIdNew As String = ""

        '' Rehydrate Order Data from History - NB: Promotion Master and Details data is not written back to Order table.
        '' This functionality is now achieved where promotions are granted (since LossQty is being actively managed)

        Outcome = "OK"
        If Not EstablishDataConnection() Then Return False
        Params = New String(1, 2) {}
        Params(0, 0) = "@OrderHistoryID"
        Params(1, 0) = OrderHistoryID
        Params(0, 1) = "@UserID"
        Params(1, 1) = msUserID
        Params(0, 2) = "@IsOfflineUpload"
        ' The offline upload flag is sent as 1 or 0.
        Params(1, 2) = If(IsOfflineUpload, 1, 0)

        If moData.ExecuteCmd("spReloadOrder", Params, Outcome) < 0 Then
            Outcome = "An DB Error Occured Loading Booking Tickets"
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Fills the current order from a stored booking. The empty-order check sits outside the Try,
    ''' so callers get that exception thrown rather than a False result.
    ''' </summary>
    Public Function LoadExistingBooking(ByVal OrderHistoryID As Integer, ByRef Outcome As String) As Boolean

        If TotalOrderCount() > 0 Then
            Throw New Exception("CALREVEL: Cannot Load an Exisiting Order While Items exist in the current order")
        End If


        Try
            ' Offline uploads skip the availability check. The exception thrown here is caught
            ' below, and its text comes back in Outcome with False.
            If Not IsOfflineUpload AndAlso BookingAvailable(OrderHistoryID, Outcome) = False Then
                Throw New Exception("CALREVEL: Booking is being viewed or modified by another User")
            End If


            If Not RehydrateOrderFromHistory(OrderHistoryID, Outcome) Then
                Return False
            End If

            If Not LoadOrder(Outcome) Then
                Return False
            End If

            ' Clears the temp transaction after loading, so no cinema transaction is linked to the
            ' reloaded order until one is opened again.
            msTransIdTemp = ""

            ' Only online loads zero the offline number. This lets the later persist write tickets
            ' and UDFs fresh.
            If Not IsOfflineUpload Then
                'Reset Offline Transaction so clean write to tickets/UDFs takes place at Persist - special case...
                mnOfflineTransNo = 0
            End If

            Return True
        Catch ex As Exception

            Outcome = ex.Message.ToString
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Return codes are -2 for a database problem, -8 for an unsupported mode, -1 when the cinema
    ''' cannot be reached, 25/26/27 for the listed booking states and -3 for an exception. Otherwise
    ''' the TransNew result is returned.
    ''' </summary>
    Public Function RequestBookingEdit(ByVal BookingMode As String, ByRef Outcome As String) As Integer

        Dim TransIdNew As String

        Dim Sql As String
        If Not EstablishDataConnection() Then Return -2

        ' The database connection is checked first, so a connection failure returns -2 even for an
        ' unsupported mode.
        If BookingMode <> "Calrevel64CallCentre" Then
            Outcome = "Function Not Supported"
            Return -8
        End If

        ' Created after the mode check, so the early returns above never create a proxy.
        Dim oSalesSrvr As ISalesSrvrProxy = SalesSrvrProxy.CreateProxy(msConfigUtilAppName, msConnectionString, msUserID, _enableSalesServerDecompression)

        Try
            If Not oSalesSrvr.Init(msCinemaID, msClientID, Me.IsOfflineTransaction, Me.IsOfflineUpload, False, msClientClass) Then

                Outcome = "Could Not Connect to Cinema"
                Return -1
            End If
            Dim i As Integer

            i = oSalesSrvr.TransNew(TransIdNew, True, mnCalrevelTransNumber, mnCalrevelBookingNumber, Outcome)

            ' Codes other than 0, 25, 26 and 27 fall through with the Outcome that TransNew set.
            ' They still update tblOrder and are returned, so i = 5 updates the row and returns 5.
            Select Case i
                Case 0
                    Outcome = "OK"
                Case 25
                    Outcome = "Selected Booking Has been Collected - Cannot Modify"
                    Return i
                Case 26
                    Outcome = "Selected Booking Has been Cancelled - Cannot Modify"
                    Return i
                Case 27
                    Outcome = "Selected Booking Is Being Edited by another Operator - Cannot Modify"
                    Return i
            End Select

            ' Flags the order row as a booking edit and stores the new temp transaction id. If no
            ' row is affected, the method returns -2 and leaves the instance state unchanged.
            Sql = "UPDATE tblOrder SET Order_strBookingEdit = 'Y', Order_strTransIdTemp= " & DataServices.SQLStr(TransIdNew) & _
                  " WHERE Order_strUserId = " & DataServices.SQLStr(Me.UserId)

            If moData.ExecuteSQL(Sql, Outcome) < 1 Then
                Return -2
            End If

            ' Instance state changes only after the database update succeeds.
            mbBookingEdit = True
            msTransIdTemp = TransIdNew
            TransIdNew = ""

            Return i

        Catch ex As Exception

            Outcome = "Error Encountered: " & ex.Message.ToString
            Utility.ErrorMgr(ErrSeverity.WARNING, Outcome, "Order.RequestBookingEdit", msConfigUtilAppName)
            Return -3

        Finally
            If oSalesSrvr IsNot Nothing Then
                oSalesSrvr.Dispose()
                oSalesSrvr = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns True when no database connection can be made. Otherwise it reads the booking number
    ''' and cinema from the history row, then counts tblOrder rows held by other users for that
    ''' booking.
    ''' </summary>
    Public Function BookingAvailable(ByVal OrderHistoryID As Integer, ByRef Outcome As String) As Boolean

        ' Returns true if Booking is available for modification
        If Not EstablishDataConnection() Then Return True

        Dim tblOrder As SqlDataReader = Nothing
        Try
            Dim CalrevelBookingNo As Integer
            Dim CinemaID As String


            Dim No As Object
            Dim SQL As String

            With moData
                SQL = "SELECT OrderH_intCalrevelBookingNumber, OrderH_strCinemaId " & _
                            "FROM tblOrderHistory " & _
                            "WHERE OrderH_intID = " & OrderHistoryID

                tblOrder = .GetDataReader(SQL, Outcome)
                ' A failed read and a missing history row both return False, each with its own
                ' message.
                If tblOrder Is Nothing Then
                    Outcome = "Could Not Access Order History Data"
                    Return False
                End If

                If tblOrder.Read Then
                    CinemaID = CType(tblOrder("OrderH_strCinemaId"), String)
                    CalrevelBookingNo = CType(tblOrder("OrderH_intCalrevelBookingNumber"), Integer)
                Else
                    Outcome = "Booking Not Found"
                    Return False
                End If

                ' Close reader so can be reused/cached for next read...
                tblOrder.Close()

                ' Rows for msUserID are excluded, so the current user reselecting their own
                ' booking does not block it.
                SQL = "SELECT Count(*) As RecCount " & _
                     "FROM tblOrder " & _
                     "WHERE Order_intCalrevelBookingNumber = " & CalrevelBookingNo & _
                       " AND Order_strCinemaId = " & DataServices.SQLStr(CinemaID) & _
                       " AND Order_strUserId <> " & DataServices.SQLStr(msUserID)

                ' A Nothing scalar is treated as a server error and returns False.
                No = .GetScalar(SQL, Outcome)
                If No Is Nothing Then
                    Outcome = "Error "
                    Return False ' otherwise server error - Perhaps an error message
                Else
                    ' Any positive count returns False, yet Outcome is still "OK", so callers must
                    ' go by the return value. For example, another user holding booking 1234 at
                    ' the same cinema gives a count of 1 and a False result.
                    If CInt(No) > 0 Then
                        ' Our Order is already in tblOrder - shared by another user or by us (eg reselection) do not duplicate tickets. Just return details
                        Outcome = "OK"
                        Return False
                    Else
                        Outcome = "OK"
                        Return True
                    End If
                End If
            End With

        Catch ex As Exception

            Outcome = ex.Message.ToString
            Return False

        Finally
            ' Covers the early returns that happen before the explicit Close above.
            If tblOrder IsNot Nothing AndAlso Not tblOrder.IsClosed Then
                tblOrder.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Passes an empty string as the middle argument to the three-argument overload. Any exception
    ''' is logged and returns -3.
    ''' </summary>
    Public Function LoadBookingFromCinema(ByVal OrderHistoryID As Integer, ByRef Outcome As String) As Integer


        Try
            Return LoadBookingFromCinema(OrderHistoryID, "", Outcome)

        Catch ex As Exception

            Outcome = ex.Message.ToString
            Utility.ErrorMgr(ErrSeverity.WARNING, Outcome, "Order.LoadBookingFromCinema", msConfigUtilAppName)
            Return -3

        End Try

    End Function

End Class
