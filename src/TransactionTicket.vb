''' <summary>
''' Represents one ticket line of a transaction, read once from its XML node and unchanged
''' afterwards. The status and historical refund codes decide whether the ticket is refunded, is a
''' prior-day refund, or stays refundable. Transaction uses these flags, along with the amount,
''' sequence and session time, for its remaining amount, refundable sequence and earliest session.
''' </summary>
Public Class TransactionTicket

    ''' <summary>
    ''' These codes are compared exactly and are case-sensitive, the same way TransactionConcession
    ''' does it.
    ''' </summary>
    Private Const Refunded As String = "R"
    Private Const PriorDayRefundUncollected As String = "NC"
    Private Const PriorDayRefundCollected As String = "C"

    Private ReadOnly _filmTitle As String
    Private ReadOnly _screenNumber As String
    Private ReadOnly _dateTime As Date
    Private ReadOnly _typeName As String
    Private ReadOnly _amountInCents As Integer
    Private ReadOnly _status As String
    Private ReadOnly _reportCode As String
    Private ReadOnly _sequence As Integer
    Private ReadOnly _historicalRefundType As String
    Private ReadOnly _sessionId As Integer
    Private ReadOnly _priceCode As String
    Private ReadOnly _seatRowId As String
    Private ReadOnly _seatNumber As String

    Public ReadOnly Property FilmTitle() As String
        Get
            Return _filmTitle
        End Get
    End Property

    Public ReadOnly Property ScreenNumber() As String
        Get
            Return _screenNumber
        End Get
    End Property

    Public ReadOnly Property DateTime() As Date
        Get
            Return _dateTime
        End Get
    End Property

    Public ReadOnly Property TypeName() As String
        Get
            Return _typeName
        End Get
    End Property

    Public ReadOnly Property AmountInCents() As Integer
        Get
            Return _amountInCents
        End Get
    End Property

    Friend ReadOnly Property IsRefundable() As Boolean
        Get
            ' A ticket is refundable only when it is neither refunded (status R) nor marked C or
            ' NC as a prior-day refund.
            Return Not IsRefunded AndAlso Not IsPriorDayRefund
        End Get
    End Property

    Public ReadOnly Property IsRefunded() As Boolean
        Get
            Return _status = Refunded
        End Get
    End Property

    Public ReadOnly Property IsPriorDayRefund() As Boolean
        Get
            ' Any other historical refund value, including an empty one, counts as not a prior-day
            ' refund.
            Return _historicalRefundType = PriorDayRefundCollected OrElse _historicalRefundType = PriorDayRefundUncollected
        End Get
    End Property

    Public ReadOnly Property ReportCode() As String
        Get
            Return _reportCode
        End Get
    End Property

    Public ReadOnly Property Sequence() As Integer
        Get
            Return _sequence
        End Get
    End Property

    Public ReadOnly Property SessionId() As Integer
        Get
            Return _sessionId
        End Get
    End Property

    Public ReadOnly Property PriceCode() As String
        Get
            Return _priceCode
        End Get
    End Property

    Public ReadOnly Property SeatRowId() As String
        Get
            Return _seatRowId
        End Get
    End Property

    Public ReadOnly Property SeatNumber() As String
        Get
            Return _seatNumber
        End Get
    End Property

    Friend Sub New(ByVal ticketElement As Xml.XmlNode)
        ' Both values are Integers, so the amount is an exact product with no rounding step, for
        ' example 1250 × 3 = 3750. A product too large for Integer throws OverflowException.
        Dim numberOfSeats, valueEach As Integer

        With ticketElement
            _filmTitle = .SelectSingleNode("Film_strTitle").InnerText
            _screenNumber = .SelectSingleNode("Screen_strNum").InnerText
            ' This session time is the value that Transaction.EarliestSession sorts on.
            _dateTime = Utility.CDateFromVSSDate(.SelectSingleNode("Session_dtmRealShow").InnerText)
            _typeName = .SelectSingleNode("TType_strDescription").InnerText
            valueEach = .SelectSingleNode("TransT_curValueEach").InnerText
            numberOfSeats = .SelectSingleNode("TransT_intNoOfSeats").InnerText
            _amountInCents = valueEach * numberOfSeats
            _status = .SelectSingleNode("TransT_strStatus").InnerText
            _reportCode = .SelectSingleNode("TransT_strReportCode").InnerText
            ' Transaction collects this number in RefundableSequence while the ticket is
            ' refundable.
            _sequence = .SelectSingleNode("TransT_intSequence").InnerText
            _historicalRefundType = .SelectSingleNode("TransT_strHistoricalRefundType").InnerText
            ' The session id text is implicitly converted to Integer, so text that is not numeric
            ' throws InvalidCastException. Every element read here is required.
            _sessionId = .SelectSingleNode("Session_lngSessionId").InnerText
            _priceCode = .SelectSingleNode("Price_strCode").InnerText
            _seatRowId = .SelectSingleNode("ScreenD_strPhyRowId").InnerText
            _seatNumber = .SelectSingleNode("ScreenD_strSeatId").InnerText
        End With
    End Sub

End Class
