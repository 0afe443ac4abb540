''' <summary>
''' A mutable data holder for one ticket line of an order, carrying its type codes, quantity, price
''' in cents, loyalty points, voucher, discount, member card and seat details, with no behaviour
''' beyond default values. Most string properties start as empty strings, and the two loyalty ID
''' properties turn an assigned Nothing into an empty string. The Friend properties can only be set
''' or read from within the same assembly.
''' </summary>
Public Class TicketData

    Public Property TicketType As String = ""
    ''' <summary>
    ''' Unlike TicketType, this has no initializer, so it stays Nothing until assigned.
    ''' </summary>
    Public Property TicketTypeHOPK As String
    <Obsolete("This property is no longer necessary. A loyalty recognition ticket can be identified with the TicketType and LoyaltyRecognitionId properties.")>
    Public Property LoyaltyTicketTypeCode As String = ""
    Public Property Qty As Integer
    Public Property AreaCategorySequenceNumber As Integer
    Public Property VoucherBarcode As String = ""
    Public Property IsSeatAllocationOn As Boolean = True
    ''' <summary>
    ''' Money is held as whole cents in a Long, while points costs are Decimal and so may be
    ''' fractional.
    ''' </summary>
    Public Property TicketPriceCents As Long
    Public Property LoyaltyPointsCost As Decimal
    ''' <summary>
    ''' Nullable, so "not set" (Nothing) stays distinct from an ID of 0.
    ''' </summary>
    Public Property PromotionTicketTypeId As Integer?
    Public Property PromotionInstanceGroupNumber As Integer?
    Private _loyaltyBalanceTypeId As String = ""
    Public Property LoyaltyBalanceTypeId() As String
        Get
            Return _loyaltyBalanceTypeId
        End Get
        Set(ByVal value As String)
            ' Coalescing here means the getter never returns Nothing. An explicit empty string is
            ' stored unchanged.
            _loyaltyBalanceTypeId = If(value Is Nothing, "", value)
        End Set
    End Property
    Private _loyaltyRecognitionId As String = ""
    Public Property LoyaltyRecognitionId() As String
        Get
            Return _loyaltyRecognitionId
        End Get
        Set(ByVal value As String)
            ' Same Nothing-to-empty rule as LoyaltyBalanceTypeId.
            _loyaltyRecognitionId = If(value Is Nothing, "", value)
        End Set
    End Property
    Public Property IsLoyaltyTicket As Boolean
    Public Property IsLoyaltyReward As Boolean
    Public Property TicketDescription As String = ""
    Public Property TicketDescriptionAlt As String = ""
    Public Property IsAvailableToMemberCard As Boolean
    Public Property VoucherPIN As String = ""
    Public Property DiscountPrice As Long
    Public Property DiscountCodeToApply As String
    Public Property ApplyDiscount As Boolean
    Public Property DiscountPointsCost As Decimal
    Public Property MMCProviderName As String
    ''' <summary>
    ''' Nullable Integer, unlike the Long cent fields, so Nothing stays distinct from an override of
    ''' 0.
    ''' </summary>
    Public Property BookingFeeOverride As Integer?
    Public Property MemberTicketCardNumber As String
    Public Property MemberTicketCardNumberHash As String
    Public Property MemberTicketBirthday As Date?
    Public Property IsVoucherRedemption As Boolean
    Public Property IsOnlineValidatedVoucher As Boolean
    Public Property LoyaltyRecognitionSequence As Integer
    Public Property IsDynamicallyPriced As Boolean
    ''' <summary>
    ''' Seat and row labels default to "", while the grid positions below default to 0.
    ''' </summary>
    Public Property SeatNum As String = ""
    Public Property SeatRowId As String = ""
    Public Property GridSeatRowId As Integer
    Public Property GridSeatNum As Integer
    Public Property Status As String = ""
    Public Property SequenceNo As Integer
    Public Property IsLoyaltyAdjustedPrice As Boolean
    Public Property VoucherRedemptionsRemaining As Integer?
    Public Property PriceCardPriceInCents As Long?
    Public Property PriceSchemeId As Integer?
    Public Property TotalTicketFeeInCents As Integer?

    ''' <summary>
    ''' Used by the VX connector to determine if the request for 
    ''' pricing/extending is from an internal or external channel.
    ''' </summary>
    Friend Property IsInternal As Boolean

    ''' <summary>
    ''' Used to select the PriceCard minimum group price
    ''' </summary>
    Friend Property PackageGroupNo As Integer

    ''' <summary>
    ''' Used with the package group number to find the minimum group price
    ''' </summary>
    Friend Property ParentTTypeCode As String = ""

    ''' <summary>
    ''' Used in order to better identify the TicketData instance internally
    ''' </summary>
    Friend Property TicketId As Integer

    ''' <summary>
    ''' Stored as a String rather than a number, defaulting to "".
    ''' </summary>
    Friend Property BookingFeePointsConversionRate As String = ""
    Friend Property BookingFeeRecognitionId As String = ""

End Class
