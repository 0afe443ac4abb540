''' <summary>
''' Request data for ordering one concession, with plain read-write properties. Unlike Concession
''' there is no status lock, and string properties start as Nothing rather than "".
''' </summary>
Public Class ConcessionData

    ''' <summary>
    ''' Stored exactly as given, with no trimming or format check, and Nothing until a caller sets
    ''' it.
    ''' </summary>
    Public Property ItemId() As String
        Get
            Return _ItemId
        End Get
        Set(ByVal Value As String)
            _ItemId = Value
        End Set
    End Property
    Private _ItemId As String

    ''' <summary>
    ''' Defaults to 0 and has no lower bound, so a request built without setting it, or set to a
    ''' negative value, passes through unchanged.
    ''' </summary>
    Public Property Qty() As Integer
        Get
            Return _Qty
        End Get
        Set(ByVal Value As Integer)
            _Qty = Value
        End Set
    End Property
    Private _Qty As Integer

    ''' <summary>
    ''' Held as an Integer here, while Concession.SessionID is a String.
    ''' </summary>
    Public Property SessionId() As Integer
        Get
            Return _SessionId
        End Get
        Set(ByVal Value As Integer)
            _SessionId = Value
        End Set
    End Property
    Private _SessionId As Integer

    Public Property DeliveryCode() As String
        Get
            Return _DeliveryCode
        End Get
        Set(ByVal Value As String)
            _DeliveryCode = Value
        End Set
    End Property
    Private _DeliveryCode As String

    Public Property BackOrder() As Boolean
        Get
            Return _BackOrder
        End Get
        Set(ByVal Value As Boolean)
            _BackOrder = Value
        End Set
    End Property
    Private _BackOrder As Boolean

    Public Property PromoCode() As String
        Get
            Return _PromoCode
        End Get
        Set(ByVal Value As String)
            _PromoCode = Value
        End Set
    End Property
    Private _PromoCode As String

    Public Property PromoReportCode() As String
        Get
            Return _PromoReportCode
        End Get
        Set(ByVal Value As String)
            _PromoReportCode = Value
        End Set
    End Property
    Private _PromoReportCode As String

    ''' <summary>
    ''' Whole cents in an Integer, so 1250 stands for 12.50. The largest price it can hold is
    ''' 2,147,483,647 cents.
    ''' </summary>
    Public Property PriceInCents() As Integer
        Get
            Return _PriceInCents
        End Get
        Set(ByVal Value As Integer)
            _PriceInCents = Value
        End Set
    End Property
    Private _PriceInCents As Integer

    ''' <summary>
    ''' Declared as Long, unlike the Integer PriceInCents. Nothing here converts between the two,
    ''' compares them or ties this value to ApplyDiscount.
    ''' </summary>
    Public Property DiscountPrice() As Long
        Get
            Return _DiscountPrice
        End Get
        Set(ByVal Value As Long)
            _DiscountPrice = Value
        End Set
    End Property
    Private _DiscountPrice As Long

    ''' <summary>
    ''' An independent flag that defaults to False. Filling in DiscountPrice, DiscountQty or the
    ''' other discount fields does not set it, and clearing it leaves those fields as they were.
    ''' </summary>
    Public Property ApplyDiscount() As Boolean
        Get
            Return _ApplyDiscount
        End Get
        Set(ByVal Value As Boolean)
            _ApplyDiscount = Value
        End Set
    End Property
    Private _ApplyDiscount As Boolean

    ''' <summary>
    ''' Not checked against Qty; any value is accepted.
    ''' </summary>
    Public Property DiscountQty() As Integer
        Get
            Return _DiscountQty
        End Get
        Set(ByVal Value As Integer)
            _DiscountQty = Value
        End Set
    End Property
    Private _DiscountQty As Integer

    Public Property DiscountReportCode() As String
        Get
            Return _DiscountReportCode
        End Get
        Set(ByVal Value As String)
            _DiscountReportCode = Value
        End Set
    End Property
    Private _DiscountReportCode As String

    ''' <summary>
    ''' Decimal, so fractional point costs are kept. It defaults to 0 and is not linked to the other
    ''' discount fields.
    ''' </summary>
    Public Property DiscountLtyPointsCost() As Decimal
        Get
            Return _DiscountLtyPointsCost
        End Get
        Set(ByVal Value As Decimal)
            _DiscountLtyPointsCost = Value
        End Set
    End Property
    Private _DiscountLtyPointsCost As Decimal

    Public Property RecognitionId() As String
        Get
            Return _RecognitionId
        End Get
        Set(ByVal Value As String)
            _RecognitionId = Value
        End Set
    End Property
    Private _RecognitionId As String

    ''' <summary>
    ''' Defaults to False. Neither this flag nor LoyaltyRecognitionSequence depends on RecognitionId
    ''' being set.
    ''' </summary>
    Public Property IsLoyaltyMembershipActivation() As Boolean
        Get
            Return _IsLoyaltyMembershipActivation
        End Get
        Set(ByVal Value As Boolean)
            _IsLoyaltyMembershipActivation = Value
        End Set
    End Property
    Private _IsLoyaltyMembershipActivation As Boolean

    Public Property LoyaltyRecognitionSequence() As Integer
        Get
            Return _LoyaltyRecognitionSequence
        End Get
        Set(ByVal Value As Integer)
            _LoyaltyRecognitionSequence = Value
        End Set
    End Property
    Private _LoyaltyRecognitionSequence As Integer

    Public Property HeadOfficeItemCode() As String
        Get
            Return _HeadOfficeItemCode
        End Get
        Set(ByVal Value As String)
            _HeadOfficeItemCode = Value
        End Set
    End Property
    Private _HeadOfficeItemCode As String

    ''' <summary>
    ''' A plain flag that defaults to False. Setting it has no effect on HeadOfficeItemCode or any
    ''' other property here.
    ''' </summary>
    Public Property GetBarcodeFromVGC() As Boolean
        Get
            Return _GetBarcodeFromVGC
        End Get
        Set(ByVal Value As Boolean)
            _GetBarcodeFromVGC = Value
        End Set
    End Property
    Private _GetBarcodeFromVGC As Boolean

    ''' <summary>
    ''' This and ParentHeadOfficeItemCode are separate strings. Neither is kept in step with the
    ''' other, nor with ItemId or HeadOfficeItemCode.
    ''' </summary>
    Public Property ParentItemId() As String
        Get
            Return _ParentItemId
        End Get
        Set(ByVal value As String)
            _ParentItemId = value
        End Set
    End Property
    Private _ParentItemId As String


    Public Property ParentHeadOfficeItemCode() As String
        Get
            Return _ParentHeadOfficeItemCode
        End Get
        Set(ByVal Value As String)
            _ParentHeadOfficeItemCode = Value
        End Set
    End Property
    Private _ParentHeadOfficeItemCode As String


    ''' <summary>
    ''' The setter keeps the list reference it is given, so later changes to that list show through
    ''' here. It is Nothing until set, so callers must check it before iterating.
    ''' </summary>
    Public Property PackageChildItems() As List(Of ConcessionPackageChildItem)
        Get
            Return _PackageChildItems
        End Get
        Set(ByVal value As List(Of ConcessionPackageChildItem))
            _PackageChildItems = value
        End Set
    End Property
    Private _PackageChildItems As List(Of ConcessionPackageChildItem)


    ''' <summary>
    ''' Stores the reference passed in and starts as Nothing. DeliveryCode is a separate string and
    ''' is not derived from this object.
    ''' </summary>
    Public Property ItemDeliveryInfo() As ItemDeliveryInfo
        Get
            Return _ItemDeliveryInfo
        End Get
        Set(ByVal Value As ItemDeliveryInfo)
            _ItemDeliveryInfo = Value
        End Set
    End Property
    Private _ItemDeliveryInfo As ItemDeliveryInfo

    Public Property IsGift As Boolean
        Get
            ' True only when PurchaseType is exactly "G"; PurchaseType starts as Nothing, so a new
            ' request is not a gift.
            Return PurchaseType = "G"
        End Get
        Set(value As Boolean)
            ' Setting False changes nothing, so a request already marked as a gift stays one; only
            ' internal code can reset PurchaseType.
            If value Then PurchaseType = "G"
        End Set
    End Property

    ''' <summary>
    ''' Friend, so callers outside this assembly can only mark a gift through IsGift.
    ''' </summary>
    Friend Property PurchaseType As String
        Get
            Return _PurchaseType
        End Get
        Set(ByVal Value As String)
            _PurchaseType = Value
        End Set
    End Property
    ''' <summary>
    ''' IsGift has no field of its own, so its whole state lives here. Any value other than "G",
    ''' Nothing included, reads as not a gift.
    ''' </summary>
    Private _PurchaseType As String
End Class
