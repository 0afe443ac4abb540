' Holds one ticket line's data: type code, price, seat, package contents, loyalty, booking, refund
' and discount values. A ticket becomes a package when IsTicketPackageI is set True, which creates
' child Tickets and Concessions collections from the user, session, app, cinema and connection
' values held at that moment, so the constructor values and SessionIdI should be in place first.
' Package-aware members (GetTotalSeats, TicketPriceinCents, SeatData, SeatDataWithSplit, StatusI)
' walk those child collections and recurse into sub-tickets, while a single ticket answers from
' its own fields. Friend setters whose names end in "I" are the write path inside the assembly,
' and the matching public members only read. FinalPrice chooses between the discount price and the
' computed ticket price according to ApplyDiscount.
Option Strict On

Imports Calrevel.Connect.WebClient.Enums
Imports System.Diagnostics

''' <summary>
''' Class to contain all the business logic for Ticket
''' </summary>
<Serializable()> _
<DebuggerDisplay("TT{TicketType} PTT{ParentTTypeCode} PG{PackageGroupNo} - S({SeatRowId}/{SeatNum})")> _
Public NotInheritable Class Ticket
    ' metadata
    Friend Sub New()
    End Sub
    ''' <summary>
    ''' Instantiate a the Ticket object
    ''' </summary>
    ''' <param name="TicketTypeCode">Ticket Type Code</param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal TicketTypeCode As String, ByVal CinemaId As String, ByVal UserId As String, _
                    ByVal AppId As String, ByVal ConnectionString As String)
        ' These values are kept so the child collections created later by IsTicketPackageI,
        ' AddSubTicket and AddSubConcession get the same user, app, cinema and connection
        ' settings; the parameterless constructor leaves msUserId and msConfigUtilAppName as
        ' Nothing and the rest at their field defaults.
        msTicketType = TicketTypeCode
        msCinemaId = CinemaId
        msUserId = UserId
        msConfigUtilAppName = AppId
        msConnectionString = ConnectionString
    End Sub
#Region ".Net Properties"
    Private msTicketType As String = ""
    ''' <summary>
    ''' A non-package ticket returns this value unchanged from TicketPriceinCents and FinalPrice
    ''' until TicketPriceinCentsI sets a price.
    ''' </summary>
    Private mlPrice As Integer = -99999
    Private msDesc As String = ""
    Private mbPackage As Boolean = False
    Private msDesc2 As String = ""
    Private mbChild As Boolean = False
    Private msCinemaId As String = ""
    Private mnSessionId As Integer = 0
    Private msSeatData As String
    Private msStatus As String = ""
#End Region
#Region "Ticket Properties"
    Private Const CLASSNAME = "Ticket."
    Private moPackageTickets As Tickets
    Private moPackageConcessions As Concessions
    Private msSeatRowId As String = ""
    Private msSeatNum As String = ""
    Private mnGridRowId As Integer = 0
    Private mnGridSeatNum As Integer = 0
    Private mnPackageGroupNo As Integer = 0
    Private msParentTTypeCode As String = ""
    Private mnSequenceNo As Integer = 0
    Private mnTicketID As Integer = 0
    Private msUserId As String
    Private msSalesTaxCode As String
    Private msConfigUtilAppName As String
    Private msBalanceTypeId As String = ""
    Private msRecognitionId As String = ""
    Private mdPointsCost As Decimal = CDec(0)

    ''' <summary>
    ''' Use BookingFeeOverride instead.  BookingFeeOverride handles
    ''' the 0 case that isn't handled by this.
    ''' </summary>
    ''' <remarks></remarks>
    Private msBookingFeePointsConversionRate As String = ""
    Private msBookingFeeRecognitionId As String = ""
    Private mnAreaCatSequenceNo As Integer = 0
    Private msBarcode As String = ""
    Private msConnectionString As String = ""

    'Sets if seat allocation is on/off
    Private mbIsSeatAllocationOn As Boolean = False

    Private mbIsLoyalty As Boolean = False
    Private mbIsLoyaltyReward As Boolean = False
    Private mnBookingNumber As Integer = 0
    Private mnBookingSequenceNumber As Integer = 0
    Private msBookingRefundStatus As String = ""
    Private msBookingHistoricalRefundType As String = ""
    Private mbBookingTicketCollected As Boolean = False

    Private mbIsAvailableForMemberCard As Boolean = False

    Private msDiscountCodeToApply As String = ""
    Private mlDiscountPrice As Long = 0
    Private mdDiscountPointsCost As Decimal = CDec(0)
    Private mbApplyDiscount As Boolean = False
    Private msVoucherPIN As String = ""

    ' Multi-Movie Cinema
    Private msMMCProviderName As String

    ''' <summary>
    ''' Being nullable, Nothing here means no override was given, which is kept apart from an
    ''' explicit override of 0.
    ''' </summary>
    Public Property BookingFeeOverride As Integer?
    Public Property MemberCard As String
    Public Property MemberBirthDate As Date?

    ''' <summary>
    ''' Public property to expose the ticket refund status
    ''' </summary>
    ''' <value>Boolean value.</value>
    ''' <remarks></remarks>
    Public ReadOnly Property IsRefunded() As Boolean
        Get
            ' Any one of the three codes is enough: a refund status of "R", or a historical refund
            ' type of "C" or "NC", gives True; with the empty defaults, e.g. status "" and type
            ' "", the result is False.
            If BookingRefundStatus = "R" OrElse BookingHistoricalRefundType = "C" OrElse BookingHistoricalRefundType = "NC" Then
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Public property to expose the ticket automatically cancelled status
    ''' </summary>
    ''' <value>Boolean value.</value>
    ''' <remarks></remarks>
    Public ReadOnly Property IsAutomaticallyCancelled() As Boolean
        Get
            ' BookingStatus has no initializer, but VB string comparison treats Nothing like an
            ' empty string, so an unset status gives False rather than an error.
            Return (BookingStatus = "A")
        End Get
    End Property

    ''' <summary>
    ''' Public property to expose the booking status
    ''' </summary>
    ''' <value>String.</value>
    ''' <remarks></remarks>
    Public Property BookingStatus As String

    ''' <summary>
    ''' Public property to expose if the ticket is a voucher redemption or not.
    ''' </summary>
    ''' <value>Boolean.</value>
    ''' <remarks></remarks>
    Public Property IsVoucherRedemption As Boolean

    ''' <summary>
    ''' Public property to expose if the ticket is a VOUCHER that cam be validated online against its voucher PIN or not.
    ''' </summary>
    ''' <value>Boolean.</value>
    Public Property IsOnlineValidatedVoucher As Boolean

    ''' <summary>
    ''' The nullable properties below use Nothing to mean no value was supplied, which keeps them
    ''' apart from a real 0.
    ''' </summary>
    Public Property LoyaltyRecognitionSequence As Integer

    Public Property PromotionTicketTypeId As Integer?
    Public Property PromotionInstanceGroupNumber As Integer?
    Public Property VoucherRedemptionsRemaining As Integer?
    Public Property TicketTypeHOPK As String
    Public Property PriceCardPriceInCents As Long?
    Public Property PriceSchemeId As Integer?
    '!!!! WARNING !!!! There is another Booking Fee property in the Objects Ticket object.
    Public Property TotalTicketFeeInCents As Integer?
#End Region
#Region "General Function - Ticket"

    Public ReadOnly Property Status() As String
        Get
            Return msStatus
        End Get
    End Property

    ''' <summary>
    ''' This function just counts the total subticket count
    ''' </summary>
    ''' <returns>Interger count of total seats</returns>
    ''' <remarks>
    ''' Ticket Package counts at lease as 1
    ''' </remarks>
    Public Function GetTotalSeats() As Integer
        ' A package counts only its direct sub-tickets, so a package with three sub-tickets gives
        ' 3, and a package whose PackageTickets is Nothing or empty gives 0; any non-package
        ' ticket gives exactly 1, and sub-tickets of nested packages are not added in.
        Dim Ticket As Ticket
        Dim lnCount As Integer = 0
        If IsTicketPackage Then

            If PackageTickets IsNot Nothing Then
                For Each Ticket In PackageTickets
                    lnCount = lnCount + 1
                Next
            End If
        Else
            lnCount = 1
        End If
        Return lnCount
    End Function

    Friend WriteOnly Property StatusI() As String
        Set(ByVal value As String)
            Dim oConcession As Concession
            Dim oTicket As Ticket

            ' The status is stored on this ticket and, for a package, pushed down to every
            ' sub-ticket (each of which repeats this for its own contents) and every packaged
            ' concession, so a package and everything in it end with the same status; the null
            ' checks let a package without one of the collections still be updated.
            msStatus = value
            If IsTicketPackage Then
                If PackageTickets IsNot Nothing Then
                    For Each oTicket In PackageTickets
                        oTicket.StatusI = value
                    Next
                End If
                If PackageConcessions IsNot Nothing Then
                    For Each oConcession In PackageConcessions
                        oConcession.OrderI_strStatusI = value
                    Next
                End If
            End If
        End Set
    End Property

#End Region '############################################################################

#Region "Ticket Properties"
    Public Property Description() As String
        Get

            Description = msDesc
        End Get
        Set(ByVal value As String)
            msDesc = value
        End Set
    End Property
    Public Property AltDescription() As String
        Get
            AltDescription = msDesc2
        End Get
        Set(ByVal value As String)
            msDesc2 = value
        End Set
    End Property

    ''' <summary>
    ''' A package's price is built fresh on every read from its contents rather than from mlPrice,
    ''' so changes to sub-tickets or concessions show up at once.
    ''' </summary>
    Public ReadOnly Property TicketPriceinCents() As Integer
        Get
            If IsTicketPackage Then
                'work out package price
                Dim oTicket As Ticket
                ' Inside a VB property getter the bare property name is the return variable, so it
                ' serves as the running total here, while oTicket.TicketPriceinCents reads each
                ' sub-ticket's own price, recursing into nested packages.
                TicketPriceinCents = 0
                'add the sub tickets
                For Each oTicket In moPackageTickets
                    TicketPriceinCents += oTicket.TicketPriceinCents
                Next
                'add the packaged concessions
                Dim oConcession As Concession
                For Each oConcession In moPackageConcessions
                    ' Each concession adds quantity times unit price; for example sub-tickets of
                    ' 1200 and 800 plus a concession of quantity 2 at 350 give 1200 + 800 + 700 =
                    ' 2700.
                    TicketPriceinCents += oConcession.OrderI_intQty * oConcession.OrderI_intPriceInCents
                Next
            Else
                TicketPriceinCents = mlPrice
            End If
        End Get
    End Property

    Friend WriteOnly Property TicketPriceinCentsI() As Integer
        Set(ByVal value As Integer)
            mlPrice = value
        End Set
    End Property

    Public ReadOnly Property IsTicketPackage() As Boolean
        Get
            IsTicketPackage = mbPackage
        End Get
    End Property

    ''' <summary>
    ''' Setting True creates each child collection only if it is still Nothing, so existing
    ''' sub-tickets survive repeated calls; setting False keeps the collections, so PackageTickets
    ''' still returns them while package-aware members treat the ticket as single.
    ''' </summary>
    Friend WriteOnly Property IsTicketPackageI() As Boolean
        Set(ByVal value As Boolean)
            mbPackage = value
            If mbPackage Then
                If moPackageTickets Is Nothing Then
                    ' mnSessionId is an Integer copied at this moment, so a later SessionIdI call
                    ' does not reach a collection already created here.
                    moPackageTickets = New Tickets(msUserId, mnSessionId, msConfigUtilAppName, msConnectionString)
                    ' Marking both collections as child collections tells them they belong to this
                    ' package ticket rather than standing alone.
                    moPackageTickets.IsChildCollection = True
                End If
                If moPackageConcessions Is Nothing Then
                    moPackageConcessions = New Concessions(msCinemaId)
                    moPackageConcessions.IsChildCollection = True
                End If
            End If
        End Set
    End Property

    Friend WriteOnly Property SessionIdI() As Integer
        Set(ByVal value As Integer)
            mnSessionId = value
        End Set
    End Property
    Public ReadOnly Property SessionId() As Integer
        Get
            SessionId = mnSessionId
        End Get
    End Property
    Public ReadOnly Property TicketType() As String
        Get
            Return msTicketType
        End Get
    End Property
    Friend WriteOnly Property TicketTypeI() As String

        Set(ByVal value As String)
            msTicketType = value
        End Set
    End Property
    Public ReadOnly Property IsChildTicket() As Boolean
        Get
            Return mbChild
        End Get
    End Property

    Friend WriteOnly Property IsChildTicketI() As Boolean
        Set(ByVal value As Boolean)
            mbChild = value
        End Set
    End Property

    ''' <summary>
    ''' Public property to expose if seat alocation is turned on or not
    ''' </summary>
    ''' <value>Boolean value.</value>
    ''' <remarks></remarks>
    Public ReadOnly Property IsSeatAllocationOn() As Boolean
        Get
            Return mbIsSeatAllocationOn
        End Get
    End Property

    Friend WriteOnly Property IsSeatAllocationOnI() As Boolean
        Set(value As Boolean)
            mbIsSeatAllocationOn = value
        End Set
    End Property

    ''' <summary>
    ''' Public property to expose the ticket ID
    ''' </summary>
    ''' <value>Integer value.</value>
    ''' <remarks></remarks>
    Public ReadOnly Property TicketID() As Integer
        Get
            Return mnTicketID
        End Get
    End Property

    Friend WriteOnly Property TicketIDI() As Integer
        Set(value As Integer)
            mnTicketID = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike most fields, SequenceNo can be both read and written inside the assembly through one
    ''' Friend property.
    ''' </summary>
    Friend Property SequenceNo() As Integer
        Get
            Return mnSequenceNo
        End Get
        Set(ByVal value As Integer)
            mnSequenceNo = value
        End Set
    End Property

    Public ReadOnly Property PackageGroupNo() As Integer
        Get
            PackageGroupNo = mnPackageGroupNo
        End Get
    End Property

    Friend WriteOnly Property PackageGroupNoI() As Integer
        Set(ByVal value As Integer)
            mnPackageGroupNo = value
        End Set
    End Property

    Public ReadOnly Property ParentTTypeCode() As String
        Get
            ParentTTypeCode = msParentTTypeCode
        End Get
    End Property

    Friend WriteOnly Property ParentTTypeCodeI() As String
        Set(ByVal value As String)
            msParentTTypeCode = value
        End Set
    End Property

    Public Property SeatRowId() As String
        Get
            Return msSeatRowId
        End Get
        Set(ByVal value As String)
            msSeatRowId = value
        End Set
    End Property

    Public Property SeatNum() As String
        Get
            Return msSeatNum
        End Get
        Set(ByVal value As String)
            msSeatNum = value
        End Set
    End Property

    Public ReadOnly Property SeatData() As String
        Get
            Dim oTicket As Ticket
            Dim sSeatData As String = ""
            ' For a package the seat text is built only from sub-tickets that have both a row and
            ' a number; sub-tickets missing either part are skipped, and if none qualify the
            ' result is "".
            If IsTicketPackage Then
                For Each oTicket In moPackageTickets
                    If oTicket.SeatRowId.Length > 0 And oTicket.SeatNum.Length > 0 Then
                        ' Row and number are joined with no separator and each seat is followed by
                        ' ", ", so seats A5 and A6 become "A5, A6, " before the trim below.
                        sSeatData = sSeatData & oTicket.SeatRowId & oTicket.SeatNum & ", "
                    End If
                Next
                ' Left and Len drop the last two characters, removing the trailing ", ", and the
                ' length check avoids trimming an empty string.
                If sSeatData.Length > 0 Then sSeatData = Left(sSeatData, Len(sSeatData) - 2)
            Else
                ' A single ticket simply joins its own row and number, giving "" when neither is
                ' set.
                sSeatData = msSeatRowId & msSeatNum
            End If
            Return sSeatData
        End Get
    End Property

    <Obsolete("This method has a hardcoded seat separator ("" - ""). This is now configurable based on a system setting. Seat formatting should be done in Calrevel.Connect.Service.FormatttingService instead.")> _
    Public ReadOnly Property SeatDataWithSplit() As String
        Get
            Dim oTicket As Ticket
            Dim sSeatData As String = ""
            ' Same walk as SeatData but with "-" between row and number, so seats A5 and A6 give
            ' "A-5, A-6".
            If IsTicketPackage Then
                For Each oTicket In moPackageTickets
                    If oTicket.SeatRowId.Length > 0 And oTicket.SeatNum.Length > 0 Then
                        sSeatData = sSeatData & oTicket.SeatRowId & "-" & oTicket.SeatNum & ", "
                    End If
                Next
                If sSeatData.Length > 0 Then sSeatData = Left(sSeatData, Len(sSeatData) - 2)
            Else
                ' For a single ticket the "-" is always added, so a ticket with no row and no
                ' number gives "-" rather than "".
                sSeatData = msSeatRowId & "-" & msSeatNum
            End If
            Return sSeatData
        End Get
    End Property

    ''' <summary>
    ''' GridSeatRowId and GridSeatNum are integer values kept beside the text SeatRowId and SeatNum,
    ''' readable and writable only inside the assembly.
    ''' </summary>
    Friend Property GridSeatRowId() As Integer
        Get
            GridSeatRowId = mnGridRowId
        End Get
        Set(ByVal Value As Integer)
            mnGridRowId = Value
        End Set
    End Property
    Friend Property GridSeatNum() As Integer
        Get
            GridSeatNum = mnGridSeatNum
        End Get
        Set(ByVal Value As Integer)
            mnGridSeatNum = Value
        End Set
    End Property

    ''' <summary>
    ''' The collection is created lazily in the same way as in IsTicketPackageI, but mbPackage is
    ''' left untouched, so sub-tickets added here count in price, seat and status only once
    ''' IsTicketPackageI has been set True.
    ''' </summary>
    Friend Function AddSubTicket(ByVal oTicket As Ticket) As Boolean
        If moPackageTickets Is Nothing Then
            moPackageTickets = New Tickets(msUserId, mnSessionId, msConfigUtilAppName, msConnectionString)
            moPackageTickets.IsChildCollection = True
        End If
        ' The result is False when the collection's Add yields Nothing and True otherwise, so
        ' callers learn whether the sub-ticket was taken.
        If moPackageTickets.Add(oTicket) Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Works like AddSubTicket for packaged concessions, creating a child Concessions collection
    ''' for msCinemaId on first use and reporting False when Add yields Nothing.
    ''' </summary>
    Friend Function AddSubConcession(ByVal oConcession As Concession) As Boolean
        If moPackageConcessions Is Nothing Then
            moPackageConcessions = New Concessions(msCinemaId)
            moPackageConcessions.IsChildCollection = True
        End If
        If moPackageConcessions.Add(oConcession) Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function
    Public ReadOnly Property SalesTaxCode() As String
        Get
            Return msSalesTaxCode
        End Get
    End Property
    Friend WriteOnly Property SalesTaxCodeI() As String
        Set(ByVal value As String)
            msSalesTaxCode = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the collection held by this ticket, which stays Nothing until IsTicketPackageI is
    ''' set True or AddSubTicket is called.
    ''' </summary>
    Public ReadOnly Property PackageTickets() As Tickets
        Get
            PackageTickets = moPackageTickets
        End Get
    End Property

    Public ReadOnly Property PackageConcessions() As Concessions
        Get
            PackageConcessions = moPackageConcessions
        End Get
    End Property

    Public Property LoyaltyBalanceTypeId() As String
        Get
            Return msBalanceTypeId
        End Get
        Set(ByVal Value As String)
            msBalanceTypeId = Value
        End Set
    End Property
    Public Property LoyaltyRecognitionId() As String
        Get
            Return msRecognitionId
        End Get
        Set(ByVal Value As String)
            msRecognitionId = Value
        End Set
    End Property
    Public Property LoyaltyPointsCost() As Decimal
        Get
            Return mdPointsCost
        End Get
        Set(ByVal Value As Decimal)
            mdPointsCost = Value
        End Set
    End Property

    Public Property BookingFeePointsConversionRate() As String
        Get
            Return msBookingFeePointsConversionRate
        End Get
        Set(ByVal Value As String)
            msBookingFeePointsConversionRate = Value
        End Set
    End Property
    Public Property BookingFeeRecognitionId() As String
        Get
            Return msBookingFeeRecognitionId
        End Get
        Set(ByVal Value As String)
            msBookingFeeRecognitionId = Value
        End Set
    End Property
    Public Property AreaCatSequenceNo() As Integer
        Get
            Return mnAreaCatSequenceNo
        End Get
        Set(ByVal Value As Integer)
            mnAreaCatSequenceNo = Value
        End Set
    End Property
    Public Property CurrentBarcode() As String
        Get
            Return msBarcode
        End Get
        Set(ByVal Value As String)
            msBarcode = Value
        End Set
    End Property
    ''' <summary>
    ''' IsLoyaltyTicket and IsLoyaltyRewardTicket are separate flags, each set only through its own
    ''' Friend setter, and nothing here links one to the other.
    ''' </summary>
    Public ReadOnly Property IsLoyaltyTicket() As Boolean
        Get
            Return mbIsLoyalty
        End Get
    End Property
    Friend WriteOnly Property IsLoyaltyTicketI() As Boolean
        Set(ByVal Value As Boolean)
            mbIsLoyalty = Value
        End Set
    End Property

    Public ReadOnly Property IsLoyaltyRewardTicket() As Boolean
        Get
            Return mbIsLoyaltyReward
        End Get
    End Property
    Friend WriteOnly Property IsLoyaltyRewardTicketI() As Boolean
        Set(ByVal Value As Boolean)
            mbIsLoyaltyReward = Value
        End Set
    End Property

    ''' <summary>
    ''' Public property to expose the booking number
    ''' </summary>
    ''' <value>Integer</value>
    ''' <remarks></remarks>
    Public ReadOnly Property BookingNumber() As Integer
        Get
            Return mnBookingNumber
        End Get
    End Property
    Friend WriteOnly Property BookingNumberI() As Integer
        Set(ByVal value As Integer)
            mnBookingNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Public property to expose the booking sequence number
    ''' </summary>
    ''' <value>Integer</value>
    ''' <remarks></remarks>
    Public ReadOnly Property BookingSequenceNumber() As Integer
        Get
            Return mnBookingSequenceNumber
        End Get
    End Property
    Friend WriteOnly Property BookingSequenceNumberI() As Integer
        Set(ByVal value As Integer)
            mnBookingSequenceNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Public property to expose the BookingRefundStatus 
    ''' </summary>
    ''' <value>String.</value>
    ''' <remarks></remarks>
    Public ReadOnly Property BookingRefundStatus() As String
        Get
            Return msBookingRefundStatus
        End Get
    End Property
    Friend WriteOnly Property BookingRefundStatusI() As String
        Set(ByVal value As String)
            msBookingRefundStatus = value
        End Set
    End Property

    ''' <summary>
    ''' Public property to expose the BookingHistoricalRefundType
    ''' </summary>
    ''' <value>String.</value>
    ''' <remarks></remarks>
    Public ReadOnly Property BookingHistoricalRefundType() As String
        Get
            Return msBookingHistoricalRefundType
        End Get
    End Property
    Friend WriteOnly Property BookingHistoricalRefundTypeI() As String
        Set(ByVal value As String)
            msBookingHistoricalRefundType = value
        End Set
    End Property

    ''' <summary>
    ''' Public property to expose the BookingTicketCollected
    ''' </summary>
    ''' <value>Boolean.</value>
    ''' <remarks></remarks>
    Public ReadOnly Property BookingTicketCollected() As Boolean
        Get
            Return mbBookingTicketCollected
        End Get
    End Property

    Friend WriteOnly Property BookingTicketCollectedI() As Boolean
        Set(ByVal value As Boolean)
            mbBookingTicketCollected = value
        End Set
    End Property

    ''' <summary>
    ''' Will contain if ticket is available for usage against a member card
    ''' </summary>
    Public Property IsAvailableForMemberCard() As Boolean
        Get
            Return mbIsAvailableForMemberCard
        End Get
        Set(ByVal value As Boolean)
            mbIsAvailableForMemberCard = value
        End Set
    End Property

    ''' <summary>
    ''' DiscountCodeToApply can be written both publicly and through DiscountCodeToApplyI, and both
    ''' paths store into the same field.
    ''' </summary>
    Public Property DiscountCodeToApply() As String
        Get
            Return msDiscountCodeToApply
        End Get
        Set(ByVal value As String)
            msDiscountCodeToApply = value
        End Set
    End Property
    Friend WriteOnly Property DiscountCodeToApplyI() As String
        Set(ByVal value As String)
            msDiscountCodeToApply = value
        End Set
    End Property

    Public Property DiscountPrice() As Long
        Get
            Return mlDiscountPrice
        End Get
        Set(ByVal value As Long)
            mlDiscountPrice = value
        End Set
    End Property
    ''' <summary>
    ''' When ApplyDiscount is True the discount price is returned as is, even when it is 0 or higher
    ''' than the ticket price; otherwise the Integer TicketPriceinCents is widened to Long, so a
    ''' package is re-summed on each call. For example, a price of 1500 with DiscountPrice 1000
    ''' gives 1000 only while ApplyDiscount is True.
    ''' </summary>
    Public ReadOnly Property FinalPrice() As Long
        Get
            If ApplyDiscount Then
                Return DiscountPrice
            Else
                Return TicketPriceinCents
            End If
        End Get
    End Property
    ''' <summary>
    ''' DiscountPriceI and DiscountPointsCostI write the same fields as the public DiscountPrice and
    ''' DiscountPointsCost setters, giving assembly code its usual "I" write path.
    ''' </summary>
    Friend WriteOnly Property DiscountPriceI() As Long
        Set(ByVal value As Long)
            mlDiscountPrice = value
        End Set
    End Property

    Public Property DiscountPointsCost() As Decimal
        Get
            Return mdDiscountPointsCost
        End Get
        Set(ByVal value As Decimal)
            mdDiscountPointsCost = value
        End Set
    End Property

    Friend WriteOnly Property DiscountPointsCostI() As Decimal
        Set(ByVal value As Decimal)
            mdDiscountPointsCost = value
        End Set
    End Property

    ''' <summary>
    ''' ApplyDiscount defaults to False, so FinalPrice ignores DiscountPrice until this is set.
    ''' </summary>
    Public Property ApplyDiscount() As Boolean
        Get
            Return mbApplyDiscount
        End Get
        Set(ByVal value As Boolean)
            mbApplyDiscount = value
        End Set
    End Property

    Public Property VoucherPIN() As String
        Get
            Return msVoucherPIN
        End Get
        Set(ByVal value As String)
            msVoucherPIN = value
        End Set
    End Property

    ''' <summary>
    ''' msMMCProviderName has no initializer, so this returns Nothing until a value is assigned.
    ''' </summary>
    Public Property MMCProviderName() As String
        Get
            Return msMMCProviderName
        End Get
        Set(ByVal value As String)
            msMMCProviderName = value
        End Set
    End Property
#End Region '####################################################################
    Public Property MemberCardHash As String
End Class
