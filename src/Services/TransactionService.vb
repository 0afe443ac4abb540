Imports System.Data.SqlClient
Imports visCommon.API
Imports Calrevel.Connect.WebClient.Services.Requests


Namespace Services
    ''' <summary>
    ''' Wraps sales-server lookups and refunds for one client, cinema and app. The three ids are
    ''' fixed at construction and passed to every downstream call.
    ''' </summary>
    Public Class TransactionService

        Private ReadOnly _data As DataServices
        Private ReadOnly _clientId As String
        Private ReadOnly _cinemaId As String
        Private ReadOnly _appId As String

        Public Sub New(ByVal clientId As String, ByVal appId As String,
                       ByVal cinemaId As String)
            _clientId = clientId
            _cinemaId = cinemaId
            _appId = appId
            _data = New DataServices(_appId)
        End Sub

        ''' <summary>
        ''' Returns the first transaction the server lists for this number, without merging, or
        ''' Nothing when the server lists none.
        ''' </summary>
        Public Function GetByNumber(transactionNumber As String, Optional checkVoucherStatus As Boolean = False) As Transaction
            Return GetByNumberImpl(transactionNumber, False, checkVoucherStatus)
        End Function

        ''' <summary>
        ''' Same lookup, but prior-day refund transactions are folded into their base transaction
        ''' before the first entry is returned.
        ''' </summary>
        Public Function GetByNumberMerged(transactionNumber As String, Optional checkVoucherStatus As Boolean = False) As Transaction
            Return GetByNumberImpl(transactionNumber, True, checkVoucherStatus)
        End Function

        Private Function GetByNumberImpl(transactionNumber As String, Optional ByVal mergeTransactions As Boolean = False, Optional checkVoucherStatus As Boolean = False) As Transaction
            Dim cinemaSettings As DataRow

            '//Data service call to get cinema server settings
            cinemaSettings = _data.GetCinemaServerSettings(_cinemaId)

            '// List of cinema Transactions
            Dim response As visVSSProxy.GetTransactionRefundStatusResponse

            ' A new proxy is built from the cinema's server settings on every lookup.
            Dim lobjVssProxy As visVSSProxy.VSSProxy = Utility.GetSalesServerProxy(cinemaSettings, _clientId, String.Empty, False)
            response = lobjVssProxy.GetTransactionRefundStatus(transactionNumber, checkVoucherStatus)

            ' An empty result gives Nothing rather than an exception, so callers must check for
            ' it.
            If response.Transactions.Count = 0 Then
                Return Nothing
            End If

            ' Server order is kept, so the entry returned below is the first one the server sent
            ' that survives merging.
            Dim transactions = (From t In response.Transactions
                               Select New Transaction(t)).ToList()

            If (mergeTransactions) Then
                ' Merging removes every prior-day refund transaction from the list, so the entry
                ' returned is never one of them, and a list of nothing else gives Nothing.
                RemoveAndTryMergePriorDayTransactions(transactions)
            End If

            Return transactions.FirstOrDefault()

        End Function

        ''' <summary>
        ''' Finds the old set of transactions
        ''' </summary>
        Public Function Find(criteria As TransactionSearchCriteria) As IEnumerable(Of Transaction)
            Dim cinemaSettings As DataRow

            '//Data service call to get cinema server settings
            cinemaSettings = _data.GetCinemaServerSettings(_cinemaId)

            '// List of cinema Transactions
            Dim response As visVSSProxy.GetTransactionRefundStatusResponse

            Dim lobjVssProxy As visVSSProxy.VSSProxy = Utility.GetSalesServerProxy(cinemaSettings, _clientId, String.Empty, False)

            ' A transaction number takes precedence. The card digits and date range are used only
            ' when no number is given.
            If (Not String.IsNullOrWhiteSpace(criteria.TransactionNumber)) Then
                '// Based on the area of input character initialisation of the transaction
                '// number is different. Different logic is used for different in put
                response = lobjVssProxy.GetTransactionRefundStatus(criteria.TransactionNumber, False)
            Else
                ' This changes the caller's criteria object, so passing the same object again
                ' moves the end date another day. Example: an end date of day 10 goes to the
                ' server as day 11.
                criteria.EndDate = criteria.EndDate.AddDays(1)
                response = lobjVssProxy.GetTransactionRefundStatus(criteria.FirstSixDigits, criteria.LastFourDigits, criteria.StartDate, criteria.EndDate, criteria.GetVoucherStatus)
            End If

            Dim transacts = New List(Of Transaction)()

            ' A missing response or list yields an empty collection, never Nothing.
            If response IsNot Nothing AndAlso response.Transactions IsNot Nothing Then
                For Each trans As String In response.Transactions
                    Dim transaction As New Transaction(trans)
                    transacts.Add(transaction)
                Next
            End If

            Return transacts

        End Function

        ''' <summary>
        ''' Always asks about refunding the booking fee as well.
        ''' </summary>
        <Obsolete>
        Public Function QueryRefund(transaction As Transaction, priorDayRefund As Boolean, ByRef outcome As String, Optional refundableSequenceStringList() As String = Nothing, Optional ByRef cinemaRefundValue As Long = 0) As Integer
            Return QueryRefund(refundableSequenceStringList, transaction, True, cinemaRefundValue, priorDayRefund, outcome)
        End Function

        ''' <summary>
        ''' Nothing means every refundable sequence of the transaction. A given array, even an empty
        ''' one, is sent as it is. cinemaRefundValue and outcome are handed by reference to
        ''' Order.QueryBookingRefund.
        ''' </summary>
        Public Function QueryRefund(refundableSequenceStringList() As String, transaction As Transaction, refundBookingFee As Boolean, ByRef cinemaRefundValue As Long, priorDayRefund As Boolean, ByRef outcome As String) As Integer
            ' check if providing a list of tickets to refund
            Dim refundSequences() As String
            If (refundableSequenceStringList Is Nothing) Then
                refundSequences = GetRefundableSequenceStringList(transaction)
            Else
                refundSequences = refundableSequenceStringList
            End If

            Return Order.QueryBookingRefund(transaction.Number, refundBookingFee, True, cinemaRefundValue, refundSequences, priorDayRefund, _cinemaId, _clientId, _appId, outcome, "")

        End Function

        ''' <summary>
        ''' Refunds with an empty reason, including the booking fee and every refundable sequence.
        ''' </summary>
        <Obsolete>
        Public Function Refund(transaction As Transaction, paydata As PaymentData, priorDayRefund As Boolean, offlinePayment As Boolean, ByRef outcome As String) As Integer
            Return Refund(transaction, paydata, priorDayRefund, offlinePayment, "", outcome, Nothing)
        End Function

        ''' <summary>
        ''' Always refunds the booking fee as well.
        ''' </summary>
        <Obsolete>
        Public Function Refund(transaction As Transaction, paydata As PaymentData, priorDayRefund As Boolean, offlinePayment As Boolean, reason As String, ByRef outcome As String, Optional refundableSequenceStringList() As String = Nothing) As Integer
            Return Refund(refundableSequenceStringList, transaction, True, paydata, priorDayRefund, reason, offlinePayment, outcome)
        End Function

        ''' <summary>
        ''' paydata must not be Nothing, because its NameOnCard is read. A Nothing sequence list
        ''' means every refundable sequence.
        ''' </summary>
        Public Function Refund(refundableSequenceStringList() As String, transaction As Transaction, refundBookingFee As Boolean, paydata As PaymentData, priorDayRefund As Boolean, reason As String, offlinePayment As Boolean, ByRef outcome As String) As Integer
            Dim refundSequences() As String
            ' check if providing a list of tickets to refund
            If (refundableSequenceStringList Is Nothing) Then
                refundSequences = GetRefundableSequenceStringList(transaction)
            Else
                refundSequences = refundableSequenceStringList
            End If

            Return Order.RefundBooking(transaction.Number, refundBookingFee, True, True,
                                       paydata.NameOnCard, _cinemaId, refundSequences,
                                       priorDayRefund, reason, _clientId, offlinePayment, paydata, _appId, outcome,
                                       "", False, Nothing)
        End Function


        ''' <summary>
        ''' Calls to stored procedures to save and store ticket and concession refund
        ''' histories in the database
        ''' </summary>
        Public Sub RecordRefund(transaction As Transaction, paydata As PaymentData, userId As String, priorDayRefund As Boolean, reason As String, comment As String)

            ' Without a connection the method returns silently and nothing is recorded.
            If Not _data.EstablishConnection(Nothing) Then
                Return
            End If

            ' Header, ticket and concession rows share one SQL transaction, so any failed step
            ' leaves no partial history behind.
            Using sqlTransaction As SqlTransaction = _data.GetSQLTransaction()

                'Store refund history
                Dim params As String(,) = GetSaveRefundHistoryParams(transaction, paydata, userId, reason, comment)
                ' -1 marks a failed save. Any other value is the new history id that every ticket
                ' and concession row links to.
                Dim refundHistoryId As Integer = _data.ExecuteReturnCmd("spSaveRefundHistory", params, sqlTransaction, Nothing)

                ' quickly check if this failed, if so stop immediately by rolling back
                If refundHistoryId = -1 Then
                    ' roll it all back
                    sqlTransaction.Rollback()
                    Return
                End If

                ' save tickets and concessions to refund
                For Each ticket In transaction.RefundableTickets
                    ' Every ticket gets the same prior-day flag as the whole refund.
                    params = GetSaveRefundTicketHistoryParams(ticket, refundHistoryId, userId, priorDayRefund)
                    Dim result As Integer = _data.ExecuteReturnCmd("spSaveRefundTicketHistory", params, sqlTransaction, Nothing)
                    If result = -1 Then
                        ' rollback and cancel
                        sqlTransaction.Rollback()
                        Return
                    End If
                Next

                For Each concession In transaction.RefundableConcessions
                    ' Booking-fee lines get no inventory row. The fee amount is stored on the
                    ' header row instead.
                    If concession.IsBookingFee Then
                        Continue For
                    End If

                    params = GetSaveRefundInventoryHistoryParams(concession, refundHistoryId, userId, priorDayRefund)
                    Dim result As Integer = _data.ExecuteReturnCmd("spSaveRefundInventoryHistory", params, sqlTransaction, Nothing)
                    If result = -1 Then
                        ' rollback and cancel
                        sqlTransaction.Rollback()
                        Return
                    End If
                Next

                Try
                    ' A failed commit is rolled back and not rethrown, so the method returns
                    ' normally whether or not the history was saved.
                    sqlTransaction.Commit()
                Catch ex As Exception
                    ' rollback transaction
                    sqlTransaction.Rollback()
                End Try

            End Using

        End Sub

        ''' <summary>
        ''' When transactions span across two days the get multiple transaction
        ''' numbers based on the SQL side.  If these transaction numbers demonstrate
        ''' a merge strategy should be used merge.  Currently the strategy is to
        ''' merge prior day refund transactions with current group/date
        ''' </summary>
        Public Sub RemoveAndTryMergePriorDayTransactions(transactions As IList(Of Transaction))
            ' ToList takes a snapshot of the groups first, so removing items from transactions
            ' inside the loop does not disturb the enumeration.
            For Each grouping In transactions.Where(Function(t) t.IsPriorDayRefundTransaction).GroupBy(Function(t) t.Reference).ToList()
                ' Reference holds the base transaction number. If it is not numeric, or matches no
                ' transaction in the list, the group's transactions are dropped without being
                ' merged.
                Dim baseTransactionNumber As Integer
                Dim baseTransaction As Transaction = Nothing
                ' parse the reference to get to parent transaction number
                If Integer.TryParse(grouping.Key, baseTransactionNumber) Then
                    baseTransaction = transactions.FirstOrDefault(Function(t) t.Number = baseTransactionNumber)
                End If
                For Each t In grouping
                    If baseTransaction IsNot Nothing Then
                        baseTransaction.AddPartialRefundTransaction(t)
                    End If
                    ' always remove
                    transactions.Remove(t)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Retrieves the data parameters to store a refund history
        ''' </summary>
        ''' <param name="transaction">Refunded transaction</param>
        ''' <param name="paydata">Payment details</param>
        ''' <param name="userId">Order taker </param>
        ''' <returns>A collection of string parameters to store a refund history</returns>
        Private Function GetSaveRefundHistoryParams(transaction As Transaction, paydata As PaymentData, userId As String, reason As String, comment As String) As String(,)

            ' Row 0 holds parameter names and row 1 their values. Bounds are inclusive, so this is
            ' 2 by 13, indexes 0 to 12.
            Dim params(1, 12) As String
            params(0, 0) = "@UserId"
            params(1, 0) = userId
            params(0, 1) = "@RefundH_intCalrevelBookingNumber"
            params(1, 1) = "0"
            params(0, 2) = "@RefundH_strCalrevelBookingId"
            params(1, 2) = ""
            params(0, 3) = "@RefundH_intCalrevelTransNumber"
            params(1, 3) = transaction.Number.ToString()
            params(0, 4) = "@RefundH_strCinemaId"
            params(1, 4) = _cinemaId
            params(0, 5) = "@RefundH_intRefundValueinCents"
            ' The amount still left on the transaction is recorded, not its original total.
            params(1, 5) = transaction.RemainingAmountInCents.ToString()
            params(0, 6) = "@RefundH_BFeeRefunded"
            params(1, 6) = "Y"
            params(0, 7) = "@RefundH_intBFeeValueinCents"
            ' A transaction without a booking fee records 0.
            params(1, 7) = If(transaction.BookingFeeInCents.HasValue, transaction.BookingFeeInCents.Value.ToString(), "0")
            params(0, 8) = "@RefundH_strCardNumberOverride"
            params(1, 8) = "Y"
            params(0, 9) = "@RefundH_strRefundReason"
            params(1, 9) = reason
            params(0, 10) = "@RefundH_strRefundReasonComment"
            params(1, 10) = comment
            params(0, 11) = "@RefundH_strRefundCard"
            ' Only the masked card number is passed to the database.
            params(1, 11) = Utility.MaskCreditCardData(paydata.CardNumber)
            params(0, 12) = "@RefundH_strOriginalSalesChannel"
            params(1, 12) = transaction.SalesChannel

            Return params
        End Function

        ''' <summary>
        ''' Retrieves the data parameters to store a refund ticket history
        ''' </summary>
        ''' <param name="ticket">Ticket to be refunded</param>
        ''' <param name="historyId">Parent transaction history ID</param>
        ''' <param name="userId">Order taker</param>
        ''' <returns>A collection of string parameters to store a refund ticket history</returns>
        Private Function GetSaveRefundTicketHistoryParams(ticket As TransactionTicket, historyId As Integer, userId As String, priorDayRefund As Boolean) As String(,)
            ' Same layout as the header: 2 by 13, names in row 0, values in row 1.
            Dim params(1, 12) As String
            params(0, 0) = "RefundH_intID"
            params(1, 0) = historyId.ToString()
            params(0, 1) = "@UserId"
            params(1, 1) = userId
            params(0, 2) = "@RefundTH_intSessionId"
            params(1, 2) = ticket.SessionId.ToString()
            params(0, 3) = "@RefundTH_dtmSessionDateTime"
            params(1, 3) = Utility.FormatDateStringSQL(ticket.DateTime, True)
            params(0, 4) = "@RefundTH_strMovieName"
            params(1, 4) = ticket.FilmTitle
            params(0, 5) = "@RefundTH_intPackageGroupNo"
            params(1, 5) = "0"
            params(0, 6) = "@RefundTH_intTicketPriceinCents"
            params(1, 6) = ticket.AmountInCents.ToString()
            params(0, 7) = "@Price_strCode"
            params(1, 7) = ticket.PriceCode
            params(0, 8) = "@Price_strDescription"
            params(1, 8) = ticket.TypeName
            params(0, 9) = "@Price_strParentDescription"
            params(1, 9) = ""
            params(0, 10) = "@RefundTH_strIsPriorDayRefund"
            params(1, 10) = If(priorDayRefund, "Y", "N")
            params(0, 11) = "@RefundTH_strIsTicketCollected"
            params(1, 11) = ""
            params(0, 12) = "@RefundTH_strDistribName"
            params(1, 12) = ""

            Return params
        End Function

        ''' <summary>
        ''' Retrieves the data parameters to store a refund concession history
        ''' </summary>
        ''' <param name="concession">Concession to be refunded</param>
        ''' <param name="historyId">Parent transaction history ID</param>
        ''' <param name="userId">Order taker</param>
        ''' <returns>A collection of string parameters to store a refund concession history</returns>
        Private Function GetSaveRefundInventoryHistoryParams(concession As TransactionConcession, historyId As Integer, userId As String, priorDayRefund As Boolean) As String(,)
            ' 2 by 8: names in row 0, values in row 1.
            Dim params(1, 7) As String
            params(0, 0) = "@RefundH_intID"
            params(1, 0) = historyId.ToString()
            params(0, 1) = "@UserId"
            params(1, 1) = userId
            params(0, 2) = "@Item_strItemId"
            params(1, 2) = concession.ItemId
            params(0, 3) = "@RefundIH_intPackageGroupNo"
            params(1, 3) = "0"
            params(0, 4) = "@RefundIH_intPriceinCents"
            params(1, 4) = concession.AmountInCents.ToString()
            params(0, 5) = "@RefundIH_intQty"
            ' If Quantity holds a fractional number, Convert.ToInt32 rounds it to the nearest
            ' whole number, halves to even: 2.5 becomes 2, 3.5 becomes 4.
            params(1, 5) = Convert.ToInt32(concession.Quantity).ToString()
            params(0, 6) = "@Item_strItemDescription"
            params(1, 6) = concession.ItemName
            params(0, 7) = "@RefundIH_strIsPriorDayRefund"
            params(1, 7) = If(priorDayRefund, "Y", "N")

            Return params
        End Function

        ''' <summary>
        ''' Retrieves all refundable sequences
        ''' </summary>
        Private Function GetRefundableSequenceStringList(transaction As Transaction) As String()
            ' Sequence numbers are sent as strings, in the transaction's own order.
            Return (From sequence In transaction.RefundableSequence
                   Select Value = sequence.ToString()).ToArray()
        End Function


    End Class

End Namespace
