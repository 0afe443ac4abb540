' Builds a transaction snapshot from an XML document. The constructor first reads header values
' from the Transaction child of the root, then ParseTickets, ParseConcessions and ParsePayments
' fill three lists from sibling sections of the same root. After construction only the payments
' list can grow, through AddPartialRefundTransaction, which merges payments from a separate
' prior-day refund transaction that references this one. The derived properties filter tickets and
' concessions through their IsRefundable flags to give remaining amounts and refundable sequence
' numbers, and to find the earliest session.
Imports System.Xml
Public Class Transaction

    Private ReadOnly _number As Integer
    Private ReadOnly _dateTime As Date
    Private ReadOnly _workstation As String
    Private ReadOnly _salesChannel As String
    Private ReadOnly _amountInCents As Integer
    ''' <summary>
    ''' The list references are ReadOnly but their contents are not: the parse methods fill all
    ''' three lists, and _payments can also be extended later by AddPartialRefundTransaction.
    ''' </summary>
    Private ReadOnly _tickets As New List(Of TransactionTicket)()
    Private ReadOnly _concessions As New List(Of TransactionConcession)()
    Private ReadOnly _payments As New List(Of TransactionPayment)()
    Private ReadOnly _refundedAmountInCents As Integer
    Private ReadOnly _reference As String
    Private ReadOnly _comments As String
    Private ReadOnly _pickupName As String

    Public ReadOnly Property Number() As Integer
        Get
            Return _number
        End Get
    End Property

    Public ReadOnly Property DateTime() As Date
        Get
            Return _dateTime
        End Get
    End Property

    Public ReadOnly Property Workstation() As String
        Get
            Return _workstation
        End Get
    End Property

    Public ReadOnly Property SalesChannel() As String
        Get
            Return _salesChannel
        End Get
    End Property

    Public ReadOnly Property AmountInCents() As Integer
        Get
            Return _amountInCents
        End Get
    End Property

    Public ReadOnly Property RefundedAmountInCents() As Integer
        Get
            Return _refundedAmountInCents
        End Get
    End Property

    Public ReadOnly Property RemainingAmountInCents() As Integer
        Get
            ' Counts only refundable tickets and concessions and ignores payments and
            ' RefundedAmountInCents. For example, tickets of 1200 and 800 where the 800 ticket has
            ' status R, plus a 500 concession, give 1700.
            Return RefundableTickets.Sum(Function(ticket As TransactionTicket) ticket.AmountInCents) + RefundableConcessions.Sum(Function(concession As TransactionConcession) CInt(concession.AmountInCents))
        End Get
    End Property

    Public ReadOnly Property Tickets() As IEnumerable(Of TransactionTicket)
        Get
            ' AsReadOnly stops callers from adding or removing items, but the wrapper reflects the
            ' live list, so later changes to a list still show through it.
            Return _tickets.AsReadOnly()
        End Get
    End Property

    Public ReadOnly Property RefundableTickets() As IEnumerable(Of TransactionTicket)
        Get
            ' Builds a new list on each call, so the result is a snapshot and does not follow
            ' later changes.
            Dim result As New List(Of TransactionTicket)()
            For Each ticket As TransactionTicket In _tickets
                If ticket.IsRefundable Then
                    result.Add(ticket)
                End If
            Next
            Return result.AsReadOnly()
        End Get
    End Property

    Public ReadOnly Property RefundableSequence() As IEnumerable(Of Integer)
        Get
            ' Ticket sequences come first, then concession sequences, each group in XML order.
            ' Duplicates are kept as they are.
            Dim result As New List(Of Integer)
            For Each ticket As TransactionTicket In RefundableTickets
                result.Add(ticket.Sequence)
            Next
            For Each concession As TransactionConcession In RefundableConcessions
                result.Add(concession.Sequence)
            Next
            Return result.AsReadOnly()
        End Get
    End Property

    Public ReadOnly Property EarliestSession() As DateTime
        Get
            ' With no tickets, Date.MinValue is returned as the result.
            If _tickets.Count = 0 Then
                Return Date.MinValue
            End If
            ' Sorts a copy so that _tickets keeps its XML order. For example, sessions at 19:00,
            ' 14:30 and 21:00 give 14:30.
            Dim sortedTickets As New List(Of TransactionTicket)(_tickets)
            sortedTickets.Sort(Function(ticketA As TransactionTicket, ticketB As TransactionTicket) ticketA.DateTime.CompareTo(ticketB.DateTime))
            Return sortedTickets(0).DateTime
        End Get
    End Property

    Public ReadOnly Property Concessions() As IEnumerable(Of TransactionConcession)
        Get
            Return _concessions.AsReadOnly()
        End Get
    End Property

    Public ReadOnly Property RefundableConcessions() As IEnumerable(Of TransactionConcession)
        Get
            Dim result As New List(Of TransactionConcession)()
            For Each concession As TransactionConcession In _concessions
                If concession.IsRefundable Then
                    result.Add(concession)
                End If
            Next
            Return result.AsReadOnly()
        End Get
    End Property
    Public ReadOnly Property Payments() As IEnumerable(Of TransactionPayment)
        Get
            Return _payments.AsReadOnly()
        End Get
    End Property

    Public ReadOnly Property ContainsPriorDayRefundItems As Boolean
        Get
            ' True when any item that is not yet refunded carries a historical refund type of C or
            ' NC.
            Return _tickets.Any(Function(ticket As TransactionTicket) ticket.IsPriorDayRefund AndAlso Not ticket.IsRefunded) OrElse _concessions.Any(Function(concession As TransactionConcession) concession.IsPriorDayRefund AndAlso Not concession.IsRefunded)
        End Get
    End Property

    Public ReadOnly Property BookingFeeInCents As Decimal?
        Get
            'Get transaction concession booking fee

            For Each concession As TransactionConcession In _concessions
                ' The first concession flagged as a booking fee wins, and its Integer amount is
                ' widened to Decimal. With no such concession the result is Nothing.
                If concession.IsBookingFee Then
                    Return concession.AmountInCents
                End If
            Next
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property IsPriorDayRefundTransaction As Boolean
        Get
            ' All three conditions must hold. For example, amount 0, reference "1234" and payments
            ' of 300 and -800 (net -500) give True; any nonzero amount gives False.
            Return AmountInCents = 0 AndAlso Not String.IsNullOrEmpty(_reference) AndAlso _payments.Sum(Function(payment As TransactionPayment) payment.AmountInCents) < 0
        End Get
    End Property

    Public ReadOnly Property Reference() As String
        Get
            Return _reference
        End Get
    End Property

    Public ReadOnly Property BookingComments() As String
        Get
            Return _comments
        End Get
    End Property

    Public ReadOnly Property PickupName() As String
        Get
            Return _pickupName
        End Get
    End Property

    Friend Sub New(ByVal transactionXml As String)
        Dim xmlDoc As New Xml.XmlDocument()
        xmlDoc.LoadXml(transactionXml)

        Dim rootNode As Xml.XmlElement = xmlDoc.DocumentElement

        ' The header lives in a Transaction child of the root. If that child or any required
        ' element under it is missing, SelectSingleNode returns Nothing and the next read throws
        ' NullReferenceException.
        Dim transactionNode As Xml.XmlNode = rootNode.SelectSingleNode("Transaction")

        With transactionNode
            ' The text is converted to Integer implicitly, so text that is not numeric throws
            ' InvalidCastException. The same applies to Amount and Refunded.
            _number = .SelectSingleNode("TransNo").InnerText
            _dateTime = Utility.CDateFromVSSDate(.SelectSingleNode("TransDate").InnerText)
            _workstation = .SelectSingleNode("Workstation").InnerText
            _salesChannel = .SelectSingleNode("SalesChannel").InnerText
            _amountInCents = .SelectSingleNode("Amount").InnerText
            ' Stores the negation of the XML value: text of -500 gives 500, and 500 gives -500.
            _refundedAmountInCents = -CInt(.SelectSingleNode("Refunded").InnerText)
            _reference = .SelectSingleNode("TransC_strRefNo").InnerText
            ' Comments and pickup name are optional and stay Nothing when their elements are
            ' absent.
            If Not IsNothing(.SelectSingleNode("BookingH_strComments")) Then
                _comments = .SelectSingleNode("BookingH_strComments").InnerText
            End If
            If Not IsNothing(.SelectSingleNode("BookingH_strPickup")) Then
                _pickupName = .SelectSingleNode("BookingH_strPickup").InnerText
            End If
        End With

        ' The three sections sit under the root, not under Transaction. Each section is required,
        ' because the parse methods call SelectNodes on it without a null check.
        ParseTickets(rootNode)
        ParseConcessions(rootNode)
        ParsePayments(rootNode)

    End Sub

    ''' <summary>
    ''' Returns False and changes nothing unless the other transaction qualifies as a prior-day
    ''' refund and its Reference text equals this Number. For example, Number 1234 matches "1234"
    ''' but not "01234". Only payments are copied; tickets, concessions and amounts stay the same,
    ''' and calling it twice with the same transaction adds its payments twice.
    ''' </summary>
    Public Function AddPartialRefundTransaction(ByVal transaction As Transaction) As Boolean

        If Not transaction.IsPriorDayRefundTransaction Then
            Return False
        End If
        If Me.Number.ToString <> transaction.Reference Then
            Return False
        End If
        _payments.AddRange(transaction.Payments)
        Return True
    End Function

    Private Sub ParseTickets(ByVal rootNode As XmlElement)
        Dim ticketParentNode As XmlNode = rootNode.SelectSingleNode("tblTrans_Ticket")
        For Each ticketNode As XmlNode In ticketParentNode.SelectNodes("Ticket")
            _tickets.Add(New TransactionTicket(ticketNode))
        Next
    End Sub

    Private Sub ParseConcessions(ByVal rootNode As XmlElement)
        Dim concessionParentNode As XmlNode = rootNode.SelectSingleNode("tblTrans_Inventory")
        Dim vouchersParentNode As XmlNode = rootNode.SelectSingleNode("Vouchers")
        For Each concessionNode As XmlNode In concessionParentNode.SelectNodes("Concession")
            Dim concession = New TransactionConcession(concessionNode)
            ' A voucher lookup happens only when a Vouchers section exists and the concession has
            ' a non-blank barcode and ValidateOnline set. The first Voucher whose ID text equals
            ' the barcode exactly (case-sensitive) is attached, and the search stops there.
            If vouchersParentNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(concession.Barcode) AndAlso concession.ValidateOnline Then
                For Each voucherNode As XmlNode In vouchersParentNode.SelectNodes("Voucher")
                    If voucherNode.SelectSingleNode("ID").InnerText = concession.Barcode Then
                        concession.AddVoucherInfo(voucherNode)
                        Exit For
                    End If
                Next
            End If
            _concessions.Add(concession)
        Next
    End Sub

    Private Sub ParsePayments(ByVal rootNode As XmlElement)
        Dim paymentParentNode As XmlNode = rootNode.SelectSingleNode("tblTrans_Cash")
        ' Payments are added in document order. Any Payment node missing a required child throws
        ' while its constructor runs.
        For Each paymentNode As XmlNode In paymentParentNode.SelectNodes("Payment")
            _payments.Add(New TransactionPayment(paymentNode))
        Next
    End Sub

End Class
