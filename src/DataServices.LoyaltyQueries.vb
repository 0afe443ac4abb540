' Gathers loyalty, session, cinema and order data for the order layer. Most reads call stored
' procedures through GetDataSet with a two-row string array of names and values, and use only the
' first row of the first table. The loyalty lookups first load session and cinema codes, then hand
' them to the LoyaltyMember object; if that object fails, the error is logged and an empty list is
' returned. SaveOrderInventoryHistory sends one command on the shared connection moCnn, which
' EstablishConnection sets up first. GetOrderBookingType chooses the booking kind from the order
' total, two switches and a per-cinema flag.
Option Explicit On

Imports System.Data.SqlClient
Imports Calrevel.Loyalty.Interpreter


Partial Public NotInheritable Class DataServices
    Implements IDisposable


#Region " VSS Queries "

    ''' <summary>
    ''' Builds one command text holding an INSERT and an UPDATE, so the item row and the order's
    ''' concession total are sent together through ExecuteCmd. Numbers are written straight into the
    ''' text, while every string goes in as a parameter, with Nothing replaced by an empty string.
    ''' </summary>
    Public Sub SaveOrderInventoryHistory(ByVal orderHistoryId As Integer, ByVal userId As String, ByVal concession As Concession)
        Dim oCmd As SqlCommand
        Dim strSQL As String
        Dim oErr As Exception
        Const SQL_NAMESPACE_NAME As String = "sql"
        Dim sqlNamespace As XNamespace = XNamespace.Get(String.Empty)
        Dim sqlName As XName = sqlNamespace.GetName(SQL_NAMESPACE_NAME)

        ' The command below uses moCnn, so the connection must be established before the command
        ' is built.
        EstablishConnection(Nothing)


        ' The element only collects text: each Add appends a piece, numbers included, and Value
        ' later joins the pieces in the order they were added.
        Dim xmlSQL As New XElement(sqlName)
        xmlSQL.Add("
                                INSERT INTO tblOrderInventoryHistory (OrderH_intID,
                                                                      OrderH_strUserId,
                                                                      Item_strItemId,
                                                                      OrderIH_intPriceInCents,
                                                                      OrderIH_intSequence,
                                                                      OrderIH_intPackageGroupNo,
                                                                      OrderIH_strParentTTypeCode,
                                                                      OrderIH_strStatus,
                                                                      OrderIH_intQty,
                                                                      Item_strItemDescription,
                                                                      Item_strItemDescriptionAlt,
                                                                      STax_strCode)
                                values (")
        xmlSQL.Add(orderHistoryId)
        xmlSQL.Add(",
                                        @UserId,
                                        @ItemId,
                                        ")
        xmlSQL.Add(concession.OrderI_intPriceInCents)
        xmlSQL.Add(",
                                        ")
        xmlSQL.Add(concession.BookingSequenceNumber)
        xmlSQL.Add(",
                                        ")
        xmlSQL.Add(concession.OrderI_intPackageGroupNo)
        xmlSQL.Add(",
                                        @ParentTTypeCode,
                                        @Status,
                                        ")
        xmlSQL.Add(concession.OrderI_intQty)
        xmlSQL.Add(",
                                        @ItemDescription,
                                        @ItemDescriptionAlt,
                                        @STaxCode)

                                update tblOrderHistory
                                set OrderH_intConcValueinCents += ")
        ' Adds the line total to the order's concession value; for example, 250 cents at quantity
        ' 2 raises it by 500.
        xmlSQL.Add(concession.OrderI_intPriceInCents * concession.OrderI_intQty)
        xmlSQL.Add("
                                where OrderH_intID = ")
        xmlSQL.Add(orderHistoryId)

        strSQL = xmlSQL.Value.Trim()

        oCmd = New SqlCommand
        oCmd.Connection = moCnn
        oCmd.CommandText = strSQL
        ' These names must match the @ placeholders written into the text above, or the command
        ' fails when it runs.
        oCmd.Parameters.AddWithValue("@UserId", If(userId, String.Empty))
        oCmd.Parameters.AddWithValue("@ItemId", If(concession.Item_strItemId, String.Empty))
        oCmd.Parameters.AddWithValue("@ParentTTypeCode", If(concession.OrderI_strParentTTypeCode, String.Empty))
        oCmd.Parameters.AddWithValue("@Status", If(concession.OrderI_strStatus, String.Empty))
        oCmd.Parameters.AddWithValue("@ItemDescription", If(concession.Item_strItemDescription, String.Empty))
        oCmd.Parameters.AddWithValue("@ItemDescriptionAlt", If(concession.Item_strItemDescriptionAlt, String.Empty))
        oCmd.Parameters.AddWithValue("@STaxCode", If(concession.STax_strCode, String.Empty))

        ' Failures are logged and then rethrown, so the caller knows the row and total may not
        ' have been written.
        Dim sOutcome As String = Nothing
        Try
            ExecuteCmd(oCmd, sOutcome)
            ' Any outcome other than OUT_OK is turned into an exception, so it follows the same
            ' log-and-rethrow path as a raised error.
            If sOutcome <> OUT_OK Then Throw New System.Exception(sOutcome)
        Catch ex As Exception
            oErr = ex
            Utility.ErrorMgr(ErrHandler.Severity.remResolve, oErr.Message, "DataServices.SaveOrderInventoryHistory")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The empty string is passed as a temporary, so any outcome text from the lookups is
    ''' discarded.
    ''' </summary>
    Friend Function GetTicketTypeListForLoyaltyMember(ByVal loyaltyMember As LoyaltyMember, ByVal cinemaId As String, ByVal sessionId As Integer) As IEnumerable(Of Calrevel.Loyalty.Interpreter.TicketType)
        GetTicketTypeListForLoyaltyMember = Me.GetTicketTypeListForLoyaltyMember(loyaltyMember, cinemaId, sessionId, String.Empty)
    End Function

    ''' <summary>
    ''' Resolves the member's ticket types for one session. It reads the session's start, chain,
    ''' movie and format codes, adds the cinema's loyalty code, and asks the member object with
    ''' SortType.Descending. A null member returns an empty list without any database call.
    ''' </summary>
    Friend Function GetTicketTypeListForLoyaltyMember(ByVal loyaltyMember As LoyaltyMember, ByVal cinemaId As String, ByVal sessionId As Integer, ByRef outcome As String) As IEnumerable(Of Calrevel.Loyalty.Interpreter.TicketType)
        If loyaltyMember Is Nothing Then
            Return New List(Of Calrevel.Loyalty.Interpreter.TicketType)
        End If

        ' In the first dimension, index 0 holds parameter names and index 1 their values; the
        ' second dimension is the parameter position.
        Dim parameters(1, 1) As String
        parameters(0, 0) = "@Session_intID"
        parameters(1, 0) = CStr(sessionId)
        parameters(0, 1) = "@Cinema_strID"
        parameters(1, 1) = cinemaId
        Dim sessionStartLocal As Date
        Dim dsSessionDetail = Me.GetDataSet("spGetSessionDetail", parameters, outcome)

        Dim cinemaLoyaltyCode As String
        Dim chainCode As String
        Dim movieCode As String
        Dim formatCode As String

        ' When the session is not found, the codes stay Nothing and sessionStartLocal keeps the
        ' default Date value, and they are still passed to the member lookup.
        If dsSessionDetail IsNot Nothing AndAlso dsSessionDetail.Tables.Count > 0 AndAlso dsSessionDetail.Tables(0).Rows.Count > 0 Then
            sessionStartLocal = CDate(dsSessionDetail.Tables(0).Rows(0)("Session_dtmDate_Time"))
            chainCode = CStr(dsSessionDetail.Tables(0).Rows(0)("CinOperator_strCode"))
            movieCode = CStr(dsSessionDetail.Tables(0).Rows(0)("Movie_strID"))
            ' Nz turns a null format into an empty string; the other columns are converted
            ' directly, so a null there makes CStr throw, outside the Try below.
            formatCode = CStr(Utility.Nz(dsSessionDetail.Tables(0).Rows(0)("Format_strCode"), ""))
        End If
        cinemaLoyaltyCode = Me.GetCinemaLoyaltyCode(cinemaId, outcome)

        Dim ticketTypes As IEnumerable(Of Calrevel.Loyalty.Interpreter.TicketType)
        Try
            ' Only errors from the member lookup are caught; they are logged and replaced by an
            ' empty list.
            ticketTypes = loyaltyMember.GetTicketTypeListForMember(sessionStartLocal, Date.Now, cinemaLoyaltyCode, chainCode, movieCode, formatCode, LoyaltyMember.SortType.Descending).Cast(Of Calrevel.Loyalty.Interpreter.TicketType)()
        Catch ex As Exception
            Utility.ErrorMgr(ErrHandler.Severity.remResolve, ex.Message, "DataServices.GetTicketTypeListForLoyaltyMember")
            ticketTypes = New List(Of Calrevel.Loyalty.Interpreter.TicketType)
        End Try

        ' Distinct drops duplicates using TicketType's own equality and runs only when the result
        ' is enumerated.
        Return ticketTypes.Distinct()
    End Function

    ''' <summary>
    ''' Uses the same session and cinema lookup as the ticket type method, without the start time,
    ''' to feed GetAdvanceBookingListForMember. A null member or a failing lookup gives an empty
    ''' list.
    ''' </summary>
    Friend Function GetAdvanceBookingRecognitionsForLoyaltyMember(ByVal loyaltyMember As LoyaltyMember, ByVal cinemaId As String, ByVal sessionId As Integer, ByRef outcome As String) As IEnumerable(Of AdvanceBooking)
        If loyaltyMember Is Nothing Then Return New List(Of AdvanceBooking)

        Dim abms As IEnumerable(Of AdvanceBooking)
        Dim parameters(1, 1) As String
        parameters(0, 0) = "@Session_intID"
        parameters(1, 0) = CStr(sessionId)
        parameters(0, 1) = "@Cinema_strID"
        parameters(1, 1) = cinemaId
        Dim dsSessionDetail = Me.GetDataSet("spGetSessionDetail", parameters, outcome)

        Dim cinemaLoyaltyCode As String
        Dim chainCode As String
        Dim movieCode As String
        Dim formatCode As String

        If dsSessionDetail IsNot Nothing AndAlso dsSessionDetail.Tables.Count > 0 AndAlso dsSessionDetail.Tables(0).Rows.Count > 0 Then
            chainCode = CStr(dsSessionDetail.Tables(0).Rows(0)("CinOperator_strCode"))
            movieCode = CStr(dsSessionDetail.Tables(0).Rows(0)("Movie_strID"))
            formatCode = CStr(Utility.Nz(dsSessionDetail.Tables(0).Rows(0)("Format_strCode"), ""))
        End If
        cinemaLoyaltyCode = Me.GetCinemaLoyaltyCode(cinemaId, outcome)

        Try
            abms = loyaltyMember.GetAdvanceBookingListForMember(cinemaLoyaltyCode, chainCode, movieCode, formatCode)
        Catch ex As Exception
            Utility.ErrorMgr(ErrHandler.Severity.remResolve, ex.Message, "DataServices.GetAdvanceBookingRecognitionsForLoyaltyMember")
            abms = New List(Of AdvanceBooking)
        End Try

        Return abms
    End Function

    ''' <summary>
    ''' Maps a head office item code to the cinema's local item id; both codes are put into the
    ''' query text through SQLStr.
    ''' </summary>
    Public Function GetItemId(ByVal headOfficeItemCode As String, ByVal cinemaId As String, ByRef outcome As String) As String
        Me.EstablishConnection(outcome)
        Dim iString As String
        Dim s As String = "SELECT Item_strID FROM dbo.tblConcessonItems WHERE Item_strMasterItemCode = " & _
                          Me.SQLStr(headOfficeItemCode) & _
                          " AND Cinema_strID = " & Me.SQLStr(cinemaId)
        iString = CStr(Me.GetScalar(s, outcome))
        Return iString
    End Function

    Friend Function LoyaltyUsesHoCodes(ByRef outcome As String) As Boolean
        Me.EstablishConnection(outcome)
        Dim upDStr As String = CStr(Me.GetScalar("SELECT Configure_strValue FROM dbo.tblConfigure WHERE Configure_strName = 'LoyaltyUsesHOCodes'", outcome))
        ' Only the text Yes turns the setting on; any other value, or a missing row, gives False.
        Return upDStr = "Yes"
    End Function

    ''' <summary>
    ''' Reads the loyalty data stored with this user's order and rebuilds the member from it. An
    ''' empty user id, no row, or an empty stored string returns Nothing.
    ''' </summary>
    Private Function GetValidatedLoyaltyMember(ByVal userId As String, ByRef outcome As String) As LoyaltyMember
        If String.IsNullOrEmpty(userId) Then Return Nothing

        Dim parameters(1, 0) As String
        parameters(0, 0) = "@UserId"
        parameters(1, 0) = userId
        Dim lmStringLength As Integer
        Dim ds = Me.GetDataSet("spGetOrderExData", parameters, outcome)

        Dim lmString As String = ""
        lmStringLength = 0

        If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
            lmString = CStr(ds.Tables(0).Rows(0)("OrderEx_strMsg"))
        End If
        If (String.IsNullOrEmpty(lmString)) Then Return Nothing

        Return Order.LoyaltyMemberDataTranslation(lmString, lmStringLength)
    End Function

    ''' <summary>
    ''' Checks in a fixed order: a zero total wins first, then the paid-and-unpaid switch follows
    ''' IsPaidBooking, and otherwise the cinema's all-unpaid flag counts only when
    ''' blnHonourForceUnpaidFlag is set. For example, a 1200 cent order with the switch off, the
    ''' honour flag on and the cinema flag Y returns UnpaidBooking; with the honour flag off it
    ''' returns PaidBooking.
    ''' </summary>
    Public Function GetOrderBookingType(ByVal CinemaId As String, ByVal IsPaidBooking As Boolean, ByVal TotalOrderValueInCents As Long, ByVal blnHonourForceUnpaidFlag As Boolean, ByVal blnEnablePaidAndUnpaidBookings As Boolean) As Order.BookingType
        Dim cinemaUnpaidBookings As Boolean = False

        ' The cinema flag is read only for non-zero totals with the switch off, the only case
        ' where it affects the result. If no data set comes back, the flag stays False and the
        ' order comes out as paid.
        If Not TotalOrderValueInCents = 0 And Not blnEnablePaidAndUnpaidBookings Then
            'get the cinemaUnpaidBookings value
            Dim oDS As DataSet
            Dim paCol As Collections.Hashtable
            Dim sErr As String = String.Empty
            paCol = New Collections.Hashtable
            paCol.Add("@Cinema_strID", CinemaId)
            oDS = GetSQLDataSet("spGetCinemaForceUnpaidFlag", paCol, sErr)
            If (oDS IsNot Nothing) Then
                If oDS.Tables(0).Rows(0).Item("Cinema_strAllBookingsUnpaid") = "Y" Then
                    cinemaUnpaidBookings = True
                Else
                    cinemaUnpaidBookings = False
                End If
            End If
        End If

        If TotalOrderValueInCents = 0 Then
            Return Order.BookingType.ZeroValueBooking
        End If

        If blnEnablePaidAndUnpaidBookings And IsPaidBooking Then
            Return Order.BookingType.PaidBooking
        ElseIf blnEnablePaidAndUnpaidBookings And Not IsPaidBooking Then
            Return Order.BookingType.UnpaidBooking
        ElseIf (blnHonourForceUnpaidFlag And (Not blnEnablePaidAndUnpaidBookings) And (Not cinemaUnpaidBookings)) Or _
            (Not blnHonourForceUnpaidFlag And (Not blnEnablePaidAndUnpaidBookings)) Then
            Return Order.BookingType.PaidBooking
        ElseIf blnHonourForceUnpaidFlag And (Not blnEnablePaidAndUnpaidBookings) And cinemaUnpaidBookings Then
            Return Order.BookingType.UnpaidBooking
        Else
            Return Order.BookingType.Legacy
        End If

    End Function

    ''' <summary>
    ''' Returns Nothing when the cinema is not found and an empty string when its loyalty code
    ''' column is null.
    ''' </summary>
    Private Function GetCinemaLoyaltyCode(ByVal cinemaId As String, ByRef outcome As String) As String
        Dim parameters(1, 0) As String
        parameters(0, 0) = "@Cinema_strID"
        parameters(1, 0) = cinemaId

        Dim ds = Me.GetDataSet("spGetCinemaDetails", parameters, outcome)
        Dim cinLoyaltyCode As String = Nothing
        If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
            cinLoyaltyCode = CStr(Utility.Nz(ds.Tables(0).Rows(0)("Cinema_strLoyaltyCode"), ""))
        End If
        Return cinLoyaltyCode
    End Function

#End Region


#Region " Order of Sessions "

    ''' <summary>
    ''' Returns Nothing when no order row exists for the user and an empty string when the session
    ''' column is null.
    ''' </summary>
    Private Function GetCurrentSessionIdForInProgressOrder(ByVal userSessionId As String, ByRef outcome As String) As String
        Dim parameters(1, 0) As String
        parameters(0, 0) = "@UserId"
        parameters(1, 0) = userSessionId

        Dim sessionId As String
        Dim ds = Me.GetDataSet("spGetOrder", parameters, outcome)
        sessionId = Nothing

        If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
            sessionId = CStr(Utility.Nz(ds.Tables(0).Rows(0)("Order_intCurrentSessionId"), ""))
        End If
        Return sessionId
    End Function

#End Region

    ''' <summary>
    ''' Looks up the advance booking date for a session and sales channel; the result stays Nothing
    ''' when no row comes back or the column is null.
    ''' </summary>
    Friend Function GetAdvanceBookingDateUtc(ByVal cinemaId As String, ByVal sessionId As String, ByVal salesChannel As String, ByRef outcome As String) As Date?
        Const partName As String = "spGetAdvanceBookingDate"
        Dim parameters(1, 2) As String
        parameters(0, 0) = "@Cinema_strID"
        parameters(1, 0) = cinemaId
        parameters(0, 1) = "@Session_strID"
        parameters(1, 1) = sessionId
        parameters(0, 2) = "@SalesChl_strShortCode"
        parameters(1, 2) = salesChannel
        Dim ds = Me.GetDataSet(partName, parameters, outcome)

        Dim AdvanceBookingDateUtc As Date? = Nothing
        If HasRows(ds) Then AdvanceBookingDateUtc = CType(Utility.Nz(ds.Tables(0).Rows(0)("AdvanceBookingDateUtc"), Nothing), Date?)

        Return AdvanceBookingDateUtc
    End Function

    ''' <summary>
    ''' SUCCESS and ALREADY_EXISTS take 0 and 1, while FAIL is fixed at 9.
    ''' </summary>
    Public Enum CreateMbr
        SUCCESS
        ALREADY_EXISTS
        FAIL = 9
    End Enum

    Public Enum OrderHistorySeat
        ALL
        PACKAGE_ONLY
        NON_PACKAGE_ONLY
    End Enum


End Class
