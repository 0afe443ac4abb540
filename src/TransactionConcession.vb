''' <summary>
''' Represents one concession line of a transaction, read once from its XML node. The status and
''' historical refund codes decide whether the item counts as refunded, as a prior-day refund, or as
''' still refundable. The owning Transaction can attach a matching voucher afterwards through
''' AddVoucherInfo, and that voucher is the only state that changes after construction.
''' </summary>
Public Class TransactionConcession

    ''' <summary>
    ''' These codes are compared exactly and are case-sensitive against TransI_strStatus and
    ''' TransI_strHistoricalRefundType.
    ''' </summary>
    Private Const Refunded As String = "R"
    Private Const PriorDayRefundUncollected As String = "NC"
    Private Const PriorDayRefundCollected As String = "C"

    Private ReadOnly _itemName As String
    Private ReadOnly _quantity As Decimal
    Private ReadOnly _amountInCents As Integer
    Private ReadOnly _status As String
    Private ReadOnly _sequence As Integer
    Private ReadOnly _historicalRefundType As String
    Private ReadOnly _bookingFee As String
    Private ReadOnly _itemId As String
    Private ReadOnly _barcode As String
    Private ReadOnly _validateOnline As Boolean

    Private _voucher As TransactionConcessionVoucher


    Public ReadOnly Property ItemName() As String
        Get
            Return _itemName
        End Get
    End Property

    Public ReadOnly Property Quantity() As Decimal
        Get
            Return _quantity
        End Get
    End Property

    Public ReadOnly Property AmountInCents() As Integer
        Get
            Return _amountInCents
        End Get
    End Property

    Friend ReadOnly Property IsRefundable() As Boolean
        Get
            ' Transaction uses this flag to pick the items for RemainingAmountInCents and
            ' RefundableSequence.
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
            Return _historicalRefundType = PriorDayRefundCollected OrElse _historicalRefundType = PriorDayRefundUncollected
        End Get
    End Property

    Public ReadOnly Property Sequence() As Integer
        Get
            Return _sequence
        End Get
    End Property

    Public ReadOnly Property IsBookingFee() As Boolean
        Get
            ' Needs an exact uppercase "Y". ValidateOnline upper-cases its text first, so there
            ' "y" also counts.
            Return _bookingFee = "Y"
        End Get
    End Property

    Public ReadOnly Property ItemId() As String
        Get
            Return _itemId
        End Get
    End Property

    Public ReadOnly Property Barcode() As String
        Get
            Return _barcode
        End Get
    End Property

    Public ReadOnly Property ValidateOnline() As Boolean
        Get
            Return _validateOnline
        End Get
    End Property

    ''' <summary>
    ''' Stays Nothing unless Transaction found a voucher whose ID matches this barcode.
    ''' </summary>
    Public ReadOnly Property Voucher() As TransactionConcessionVoucher
        Get
            Return _voucher
        End Get
    End Property

    Friend Sub New(ByVal concessionElement As Xml.XmlNode)
        ' unitPrice is an Integer, so a fractional unit price is rounded when the text is
        ' converted. The product with the Decimal quantity is then rounded again by
        ' Convert.ToInt32 using banker's rounding: 5 × 0.5 = 2.5 gives 2, and 350 × 1.5 gives 525.
        Dim unitPrice As Integer
        With concessionElement
            _itemName = .SelectSingleNode("Item_strItemDescription").InnerText
            _quantity = .SelectSingleNode("TransI_decNoOfItems").InnerText
            unitPrice = .SelectSingleNode("TransI_curValueEach").InnerText
            _amountInCents = Convert.ToInt32(unitPrice * Quantity)
            _status = .SelectSingleNode("TransI_strStatus").InnerText
            _sequence = .SelectSingleNode("TransI_intSequence").InnerText
            _historicalRefundType = .SelectSingleNode("TransI_strHistoricalRefundType").InnerText
            _bookingFee = .SelectSingleNode("Item_strBookingFee").InnerText
            _itemId = .SelectSingleNode("Item_strItemId").InnerText
            _barcode = .SelectSingleNode("Item_strBarcode").InnerText
            _validateOnline = .SelectSingleNode("Item_strValidateOnline").InnerText.ToUpper() = "Y"
        End With
    End Sub

    Friend Sub AddVoucherInfo(ByVal voucherElement As Xml.XmlNode)
        ' Replaces any voucher that was attached before.
        _voucher = New TransactionConcessionVoucher(voucherElement)
    End Sub

    Public Class TransactionConcessionVoucher
        Private ReadOnly _voucherStatus As String
        Public ReadOnly Property VoucherStatus() As String
            Get
                Return _voucherStatus
            End Get
        End Property

        Friend Sub New(ByVal voucherElement As Xml.XmlNode)
            With voucherElement
                Dim voucherStatusNode = .SelectSingleNode("VOUCHERSTATUS")
                ' When VOUCHERSTATUS is missing, the status becomes an empty string rather than
                ' Nothing.
                _voucherStatus = If(voucherStatusNode IsNot Nothing, .SelectSingleNode("VOUCHERSTATUS").InnerText, "")
            End With
        End Sub
    End Class
End Class
