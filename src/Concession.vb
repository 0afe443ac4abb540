' representation of a concession.

Public NotInheritable Class Concession

    Private mnOrderI_intInventoryId As Integer 'Units of Inventory Ordered.
    Private msItem_strItemId As String		    'ID for item.
    Private mnQty As Integer                    'Quantity of Items.
    Private msOrderI_strStatus As String        'Status of concession in Order
    Private mnOrderI_intPriceInCents As Integer 'Price in Cents of the item
    Private mnOrderI_intSequence As Integer     'Sequence No where conceesion was entered
    Private mnOrderI_intPackageGroupNo As Integer 'Package Group Number.
    Private msOrderI_strParentTTypeCode As String 'Parent TicketTypeCode
    Private msItem_strItemDescription As String   'Description
    Private msItem_strItemDescriptionAlt As String  'alternate item description
    Private msSTax_strCode As String                'Sales Tax Code
    Private mblnRequiresBackorder As Boolean    'Requires a backorder

    Private mstrShippingCode As String = ""
    Private mstrDeliveryCode As String = ""
    Private mstrSessionID As String = ""       ' used when the concession is being ordered from the theater or home..
    Private mstrVoucherBarcode As String = ""
    Private mstrPromotionCode As String = ""
    Private mstrPromotionReportCode As String = ""
    Private mnBookingNumber As Integer = 0  ' used to hold the booking number when ordering a concession with a tkt/bkg fee
    Private mnBookingSequenceNumber As Integer = 0  ' used to hold the booking sequence number when ordering a concession with a tkt/bkg fee

    Private msBookingRefundStatus As String = "" 'Used to hold the refund status of the tkt/bkg fee associated with the concession - set to R or C for refunded
    Private msBookingHistoricalRefundType As String = "" 'Used to hold the refund status of the tkt/bkg fee associated with the concession - set to C or NC
    Private mbBookingItemCollected As Boolean 'used to hold the collected status of the tkt/bkg fee
    Private mbIsBookingFee As Boolean

    Private msDiscountCodeToApply As String = ""
    Private mlDiscountPrice As Long = 0
    Private mdDiscountPointsCost As Decimal = 0
    Private mbApplyDiscount As Boolean = False
    Private mnDiscountQty As Integer = 0

    Private msBalanceTypeId As String = ""
    Private msRecognitionId As String = ""

    ''' <summary>
    ''' These fields have no initializer, and the constructor only assigns PurchaseType among them.
    ''' The string ones stay Nothing and the Boolean and Integer ones keep their defaults until
    ''' something assigns them.
    ''' </summary>
    Private _PickupRequired As Boolean
    Private _IsLoyaltyMembershipActivation As Boolean	'added for loyalty
    Private _PurchaseType As String
    Private _LoyaltyRecognitionSequence As Integer
    Private _HeadOfficeItemCode As String
    Private _ItemHOPK As String
    Private _GetBarcodeFromVGC As Boolean

    ''' <summary>
    ''' Most values here follow one pattern: a public ReadOnly property paired with a Friend
    ''' WriteOnly property whose name ends in I. Any caller can read the value, but only code in
    ''' this assembly can change it.
    ''' </summary>
    Public ReadOnly Property OrderI_intInventoryId() As Integer
        Get
            Return mnOrderI_intInventoryId
        End Get
    End Property

    Friend WriteOnly Property OrderI_intInventoryIdI() As Integer
        Set(ByVal Value As Integer)
            mnOrderI_intInventoryId = Value
        End Set
    End Property

    ReadOnly Property Item_strItemId() As String
        Get
            Return msItem_strItemId
        End Get
    End Property

    ''' <summary>
    ''' The item id starts as "" from the constructor, and only assembly code can replace it.
    ''' </summary>
    Friend WriteOnly Property Item_strItemIdI() As String
        Set(ByVal Value As String)
            msItem_strItemId = Value
        End Set
    End Property

    Property OrderI_intQty() As Integer     'Specifies Quantity
        Get
            ' Assigning to the property name sets the getter's return value in Visual Basic, so
            ' this returns mnQty.
            OrderI_intQty = mnQty
        End Get
        Set(ByVal strValue As Integer)
            ' Quantity can only change while the status is still "", which is its value after
            ' construction. Once assembly code sets any non-empty status through
            ' OrderI_strStatusI, every write here throws. For example, a new concession accepts a
            ' quantity of 3, but the same assignment after the status becomes non-empty raises an
            ' Exception and leaves mnQty unchanged.
            If msOrderI_strStatus = "" Then
                mnQty = strValue
            Else
                Dim exceptionToThrow As New Exception("CALREVEL: Cannot Modify Concession Quantities when items are ordered at cinema")
                Throw exceptionToThrow
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writes mnQty without the status check in OrderI_intQty, so assembly code can still set
    ''' quantities on concessions that already carry a status.
    ''' </summary>
    Friend WriteOnly Property OrderI_intQtyI() As Integer     'Specifies Quantity
        Set(ByVal strValue As Integer)
            mnQty = strValue
        End Set
    End Property

    ''' <summary>
    ''' This status controls editability: OrderI_intQty and DiscountQty refuse public writes
    ''' whenever it is non-empty.
    ''' </summary>
    ReadOnly Property OrderI_strStatus() As String
        Get
            Return msOrderI_strStatus
        End Get
    End Property

    ''' <summary>
    ''' Only assembly code can set the status, so public callers cannot unlock quantities by
    ''' clearing it.
    ''' </summary>
    Friend WriteOnly Property OrderI_strStatusI() As String  'Specifies Status
        Set(ByVal strValue As String)
            msOrderI_strStatus = strValue
        End Set
    End Property

    ReadOnly Property OrderI_intPriceInCents() As Integer
        Get
            Return mnOrderI_intPriceInCents
        End Get
    End Property

    Friend WriteOnly Property OrderI_intPriceInCentsI() As Integer
        Set(ByVal Value As Integer)
            mnOrderI_intPriceInCents = Value
        End Set
    End Property


    ''' <summary>
    ''' The sequence number and package group number start at zero, and only the Friend setters
    ''' below change them.
    ''' </summary>
    ReadOnly Property OrderI_intSequence() As Integer
        Get
            Return mnOrderI_intSequence
        End Get
    End Property

    Friend WriteOnly Property OrderI_intSequenceI() As Integer
        Set(ByVal Value As Integer)
            mnOrderI_intSequence = Value
        End Set
    End Property

    ReadOnly Property OrderI_intPackageGroupNo() As Integer
        Get
            Return mnOrderI_intPackageGroupNo
        End Get
    End Property

    Friend WriteOnly Property OrderI_intPackageGroupNoI() As Integer
        Set(ByVal Value As Integer)
            mnOrderI_intPackageGroupNo = Value
        End Set
    End Property

    ReadOnly Property OrderI_strParentTTypeCode() As String
        Get
            Return msOrderI_strParentTTypeCode
        End Get
    End Property
    Friend WriteOnly Property OrderI_strParentTTypeCodeI() As String
        Set(ByVal Value As String)
            msOrderI_strParentTTypeCode = Value
        End Set
    End Property

    ''' <summary>
    ''' The descriptions have a public setter and no status check, so they stay editable after a
    ''' status is set. The same holds for BackOrder, SessionID, the promotion codes and
    ''' ApplyDiscount.
    ''' </summary>
    Property Item_strItemDescription() As String
        Get
            Return msItem_strItemDescription
        End Get
        Set(ByVal Value As String)
            msItem_strItemDescription = Value
        End Set
    End Property

    Property Item_strItemDescriptionAlt() As String
        Get
            Return msItem_strItemDescriptionAlt
        End Get
        Set(ByVal Value As String)
            msItem_strItemDescriptionAlt = Value
        End Set
    End Property

    ''' <summary>
    ''' msSTax_strCode is not assigned by the constructor or its declaration, so this returns
    ''' Nothing until STax_strCodeI sets it.
    ''' </summary>
    ReadOnly Property STax_strCode() As String
        Get
            Return msSTax_strCode
        End Get
    End Property
    Friend WriteOnly Property STax_strCodeI() As String
        Set(ByVal Value As String)
            msSTax_strCode = Value
        End Set
    End Property

    Property BackOrder() As Boolean
        Get
            Return mblnRequiresBackorder
        End Get
        Set(ByVal Value As Boolean)
            mblnRequiresBackorder = Value
        End Set
    End Property

    ''' <summary>
    ''' Shipping and delivery codes start as "" and can only be replaced from inside the assembly.
    ''' </summary>
    ReadOnly Property ShippingCode() As String
        Get
            Return mstrShippingCode
        End Get
    End Property
    Friend WriteOnly Property ShippingCodeI() As String
        Set(ByVal Value As String)
            mstrShippingCode = Value
        End Set
    End Property

    ReadOnly Property DeliveryCode() As String
        Get
            Return mstrDeliveryCode
        End Get
    End Property
    Friend WriteOnly Property DeliveryCodeI() As String
        Set(ByVal Value As String)
            mstrDeliveryCode = Value
        End Set
    End Property

    Property SessionID() As String
        Get
            Return mstrSessionID
        End Get
        Set(ByVal Value As String)
            mstrSessionID = Value
        End Set
    End Property

    ReadOnly Property VoucherBarcode() As String
        Get
            Return mstrVoucherBarcode
        End Get
    End Property
    Friend WriteOnly Property VoucherBarcodeI() As String
        Set(ByVal Value As String)
            mstrVoucherBarcode = Value
        End Set
    End Property

    Property PromotionCode() As String
        Get
            Return mstrPromotionCode
        End Get
        Set(ByVal Value As String)
            mstrPromotionCode = Value
        End Set
    End Property

    Property PromotionReportCode() As String
        Get
            Return mstrPromotionReportCode
        End Get
        Set(ByVal Value As String)
            mstrPromotionReportCode = Value
        End Set
    End Property

    ''' <summary>
    ''' The booking number and booking sequence number start at zero. Only their Friend setters
    ''' change them.
    ''' </summary>
    ReadOnly Property BookingNumber() As Integer
        Get
            Return mnBookingNumber
        End Get
    End Property
    Friend WriteOnly Property BookingNumberI() As Integer
        Set(ByVal Value As Integer)
            mnBookingNumber = Value
        End Set
    End Property


    ReadOnly Property BookingSequenceNumber() As Integer
        Get
            Return mnBookingSequenceNumber
        End Get
    End Property
    Friend WriteOnly Property BookingSequenceNumberI() As Integer
        Set(ByVal Value As Integer)
            mnBookingSequenceNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' The refund status and historical refund type are raw codes. IsRefunded is where they are
    ''' turned into a yes-or-no answer.
    ''' </summary>
    ReadOnly Property BookingRefundStatus() As String
        Get
            Return msBookingRefundStatus
        End Get
    End Property
    Friend WriteOnly Property BookingRefundStatusI() As String
        Set(ByVal Value As String)
            msBookingRefundStatus = Value
        End Set
    End Property

    ReadOnly Property BookingHistoricalRefundType() As String
        Get
            Return msBookingHistoricalRefundType
        End Get
    End Property
    Friend WriteOnly Property BookingHistoricalRefundTypeI() As String
        Set(ByVal Value As String)
            msBookingHistoricalRefundType = Value
        End Set
    End Property


    ReadOnly Property BookingItemCollected() As Boolean
        Get
            Return mbBookingItemCollected
        End Get
    End Property
    Friend WriteOnly Property BookingItemCollectedI() As Boolean
        Set(ByVal Value As Boolean)
            mbBookingItemCollected = Value
        End Set
    End Property

    ''' <summary>
    ''' IsBookingFee and BookingItemCollected keep their Boolean default of False, because the
    ''' constructor does not touch them.
    ''' </summary>
    ReadOnly Property IsBookingFee() As Boolean
        Get
            Return mbIsBookingFee
        End Get
    End Property
    Friend WriteOnly Property IsBookingFeeI() As Boolean
        Set(ByVal Value As Boolean)
            mbIsBookingFee = Value
        End Set
    End Property
    ''' <summary>
    ''' The discount code, price and points cost can be read by anyone but set only through their
    ''' Friend setters. ApplyDiscount and DiscountQty are the publicly writable discount values.
    ''' </summary>
    ReadOnly Property DiscountCodeToApply() As String
        Get
            Return msDiscountCodeToApply
        End Get
    End Property
    Friend WriteOnly Property DiscountCodeToApplyI() As String
        Set(ByVal Value As String)
            msDiscountCodeToApply = Value
        End Set
    End Property

    ''' <summary>
    ''' DiscountPrice is a Long, while OrderI_intPriceInCents is an Integer; both start at zero.
    ''' </summary>
    ReadOnly Property DiscountPrice() As Long
        Get
            Return mlDiscountPrice
        End Get
    End Property
    Friend WriteOnly Property DiscountPriceI() As Long
        Set(ByVal Value As Long)
            mlDiscountPrice = Value
        End Set
    End Property

    ReadOnly Property DiscountPointsCost() As Decimal
        Get
            Return mdDiscountPointsCost
        End Get
    End Property
    Friend WriteOnly Property DiscountPointsCostI() As Decimal
        Set(ByVal Value As Decimal)
            mdDiscountPointsCost = Value
        End Set
    End Property

    Property ApplyDiscount() As Boolean
        Get
            Return mbApplyDiscount
        End Get
        Set(ByVal Value As Boolean)
            mbApplyDiscount = Value
        End Set
    End Property

    Property DiscountQty() As Integer
        Get
            Return mnDiscountQty
        End Get
        Set(ByVal Value As Integer)
            ' Follows the same rule as OrderI_intQty: the discount quantity is locked once a
            ' status is set, and DiscountQtyI is the assembly's path that skips the check.
            If msOrderI_strStatus = "" Then
                mnDiscountQty = Value
            Else
                Throw New Exception("CALREVEL: Cannot Modify Concession Discount Quantities when items are ordered at cinema")
            End If
        End Set
    End Property

    Friend WriteOnly Property DiscountQtyI() As Integer
        Set(ByVal Value As Integer)
            mnDiscountQty = Value
        End Set
    End Property

    ReadOnly Property IsRefunded() As Boolean
        Get
            ' Returns True when the refund status is "R", or the historical refund type is "C" or
            ' "NC". A refund status of "C" on its own does not count: with status "C" and
            ' historical type "", this returns False.
            Return BookingRefundStatus = "R" _
                        OrElse BookingHistoricalRefundType = "C" _
                        OrElse BookingHistoricalRefundType = "NC"
        End Get
    End Property


    ''' <summary>
    ''' The loyalty balance type and recognition ids start as "" and are freely settable, with no
    ''' status check.
    ''' </summary>
    Public Property LoyaltyBalanceTypeId() As String
        Get
            Return msBalanceTypeId
        End Get
        Set(ByVal value As String)
            msBalanceTypeId = value
        End Set
    End Property

    Public Property LoyaltyRecognitionId() As String
        Get
            Return msRecognitionId
        End Get
        Set(ByVal value As String)
            msRecognitionId = value
        End Set
    End Property


    Public Property PickupRequired() As Boolean
        Get
            Return _PickupRequired
        End Get
        Set(ByVal value As Boolean)
            _PickupRequired = value
        End Set
    End Property

    Public Property IsLoyaltyMembershipActivation() As Boolean
        Get
            Return _IsLoyaltyMembershipActivation
        End Get
        Set(ByVal value As Boolean)
            _IsLoyaltyMembershipActivation = value
        End Set
    End Property

    ''' <summary>
    ''' This property is Friend, so only assembly code chooses the purchase type. The constructor
    ''' sets "B", and IsGift looks only for "G".
    ''' </summary>
    Friend Property PurchaseType As String
        Get
            Return _PurchaseType
        End Get
        Set(ByVal Value As String)
            _PurchaseType = Value
        End Set
    End Property

    Public ReadOnly Property IsGift As Boolean
        Get
            ' Exact comparison with "G". A new concession holds "B", so this is False until
            ' assembly code sets "G".
            Return PurchaseType = "G"
        End Get
    End Property

    Public Property LoyaltyRecognitionSequence() As Integer
        Get
            Return _LoyaltyRecognitionSequence
        End Get
        Set(ByVal value As Integer)
            _LoyaltyRecognitionSequence = value
        End Set
    End Property

    Public Property HeadOfficeItemCode() As String
        Get
            Return _HeadOfficeItemCode
        End Get
        Set(ByVal value As String)
            _HeadOfficeItemCode = value
        End Set
    End Property

    Public Property ItemHOPK() As String
        Get
            Return _ItemHOPK
        End Get
        Set(ByVal value As String)
            _ItemHOPK = value
        End Set
    End Property

    Public Property GetBarcodeFromVGC() As Boolean
        Get
            Return _GetBarcodeFromVGC
        End Get
        Set(ByVal value As Boolean)
            _GetBarcodeFromVGC = value
        End Set
    End Property

    ''' <summary>
    ''' ItemSequence, ParentItemId, PackageChildItems and ItemDeliveryInfo have backing fields
    ''' declared just after their properties, with no initial values. ItemSequence starts at zero,
    ''' and the reference-typed ones are Nothing until a caller assigns them.
    ''' </summary>
    Public Property ItemSequence As Integer
        Get
            Return _ItemSequence
        End Get
        Set(ByVal value As Integer)
            _ItemSequence = value
        End Set
    End Property

    Private _ItemSequence As Integer

    Public Property ParentItemId As String
        Get
            Return _ParentItemId
        End Get
        Set(ByVal value As String)
            _ParentItemId = value
        End Set
    End Property

    Private _ParentItemId As String

    ''' <summary>
    ''' The constructor never creates this list. Callers must assign one, or check for Nothing,
    ''' before adding child items.
    ''' </summary>
    Public Property PackageChildItems As List(Of ConcessionPackageChildItem)
        Get
            Return _PackageChildItems
        End Get
        Set(ByVal value As List(Of ConcessionPackageChildItem))
            _PackageChildItems = value
        End Set
    End Property

    Private _PackageChildItems As List(Of ConcessionPackageChildItem)


    ''' <summary>
    ''' Starts as Nothing; read it only after something has assigned a value.
    ''' </summary>
    Public Property ItemDeliveryInfo As ItemDeliveryInfo
        Get
            Return _ItemDeliveryInfo
        End Get
        Set(ByVal value As ItemDeliveryInfo)
            _ItemDeliveryInfo = value
        End Set
    End Property

    Private _ItemDeliveryInfo As ItemDeliveryInfo

    ''' <summary>
    ''' Being Friend, the constructor lets only code in this assembly create concessions. Together
    ''' with NotInheritable, instances cannot be built or subclassed elsewhere.
    ''' </summary>
    Friend Sub New()

        ' Repeats the empty and zero values most declarations already give, including status "". A
        ' new concession therefore always starts with editable quantities and no discount.
        mnOrderI_intInventoryId = 0
        msItem_strItemId = ""
        mnQty = 0
        msOrderI_strStatus = ""
        mnOrderI_intPriceInCents = 0
        mnOrderI_intSequence = 0
        mnOrderI_intPackageGroupNo = 0
        msOrderI_strParentTTypeCode = ""
        msItem_strItemDescription = ""
        msItem_strItemDescriptionAlt = ""
        mblnRequiresBackorder = False   'equates to 0 and 1 on db.
        mstrShippingCode = ""
        mstrDeliveryCode = ""
        mstrSessionID = ""
        mstrVoucherBarcode = ""
        mstrPromotionCode = ""
        mstrPromotionReportCode = ""
        mnBookingNumber = 0
        mnBookingSequenceNumber = 0
        msBookingRefundStatus = ""
        msBookingHistoricalRefundType = ""
        msDiscountCodeToApply = ""
        mlDiscountPrice = 0
        mdDiscountPointsCost = 0
        mbApplyDiscount = False
        mnDiscountQty = 0
        msBalanceTypeId = ""
        msRecognitionId = ""
        ' Assigned through the property, not the field. The default "B" makes IsGift False for
        ' every newly created concession.
        PurchaseType = "B"

    End Sub

End Class
