' Keeps the tickets for one session of an order and builds each Ticket from ticket-type data read
' from the database. The many Add and AddTicket overloads only fill in defaults and funnel into
' two loops, the eight-argument Add and the full AddTicket, which call the Ticket-returning Add
' once per unit of Qty. That Add copies the arguments onto a new Ticket, expands a package ticket
' into sub-tickets and concessions, and appends it. Loyalty tickets first take balance type,
' recognition, points cost and price from the member's loyalty ticket types, and the points
' balance is checked after adding.
Imports System
Imports System.Web
Imports System.Data
Imports System.Text.RegularExpressions

''' <summary>
''' Collection class holding all Tickets linked to an order
''' </summary>
''' <remarks></remarks>
#Region " Tickets Collection Class "
''' <summary>
''' Derives from CollectionBase, so List is an untyped IList; every read casts items back with
''' DirectCast, which throws for anything that is not a Ticket.
''' </summary>
Public NotInheritable Class Tickets
    Inherits System.Collections.CollectionBase

#Region " Declarations "
    ''' <summary>
    ''' Set only through the CinemaId property, never by a constructor; while it is empty the
    ''' Ticket-building Add throws its initialisation exception, which its own Catch turns into a
    ''' Nothing result.
    ''' </summary>
    Private msCinemaId As String = ""
    ''' <summary>
    ''' Fixed by the constructor; 0 blocks adding in the same way as an empty cinema id. Also used
    ''' as the session key for ticket type and package lookups.
    ''' </summary>
    Private mnSessionId As Integer = 0
    ''' <summary>
    ''' Passed to every new Ticket and used as the Order_strUserId filter when the next package
    ''' group number is computed.
    ''' </summary>
    Private msUserId As String = ""
    Private mbIsPackageCollection As Boolean 'True if this is a collection of tickets for a package (child tickets)
    ''' <summary>
    ''' Last package group number handed out by this collection; 0 means none yet, so the first
    ''' package triggers a database lookup and later packages just add 1 in memory.
    ''' </summary>
    Private mnPackageGroupNo As Integer = 0
    ''' <summary>
    ''' Passed to each DataServices instance and to Utility.ErrorMgr as the application name.
    ''' </summary>
    Private msConfigUtilAppName As String
    Private moParent As Session 'The parent Session that instantiated this collection
    ''' <summary>
    ''' Passed with msConfigUtilAppName to every DataServices and Ticket this class creates.
    ''' </summary>
    Private msConnectionString As String = ""
    ''' <summary>
    ''' Prefixed to method names to form the source string given to Utility.ErrorMgr, e.g.
    ''' "Tickets.Add".
    ''' </summary>
    Private Const CLASSNAME As String = "Tickets."

#End Region

#Region " Enumerations "
    ''' <summary>
    ''' Codes returned as Integer by the Integer-returning Add and AddTicket overloads; OK and FAIL
    ''' are also produced directly as 0 and 1 by their Qty loops, and the Boolean overloads return
    ''' True only for OK.
    ''' </summary>
    Public Enum AddReturn
        OK = 0
        FAIL = 1
        EXCEEDEDPOINTS = 2
        NOMEMBER = 3
        INVALIDRECOGNITION = 4
    End Enum
#End Region

#Region " Structures "
    ''' <summary>
    ''' Cached ticket type row. A TicketTypeCode of Nothing is how callers recognise the default
    ''' value returned when the lookup failed.
    ''' </summary>
    Private Structure structTicketType
        Dim TicketTypeCode As String
        Dim TicketTypeHOPK As String
        Dim Description As String
        Dim AltDescription As String
        Dim IsTicketPackage As Boolean
        Dim IsChildTicket As Boolean
    End Structure

    ''' <summary>
    ''' Cached package definition: the package ticket type code and one entry per row of its package
    ''' detail; a ParentTicketTypeCode of Nothing marks a failed or empty lookup.
    ''' </summary>
    Private Structure structPackage
        Dim ParentTicketTypeCode As String
        Dim PackageItems() As structPackageItem
    End Structure

    ''' <summary>
    ''' One package row. Type "T" means Code is a ticket type code, "I" means an item id for a
    ''' concession; PriceInCents already includes the surcharge.
    ''' </summary>
    Private Structure structPackageItem
        Dim ParentTicketTypeCode As String
        Dim Type As String
        Dim Code As String
        Dim Qty As Integer
        Dim PriceInCents As Integer
        Dim Description As String
        Dim AltDescription As String
        Dim SalesTaxCode As String
    End Structure
#End Region

#Region " Class Level Structure Caches to optimise DB reads "
    ''' <summary>
    ''' Per-instance caches searched linearly by code. Each starts as Nothing and grows by one slot
    ''' per cache miss; nothing in this class clears them, so entries live as long as the
    ''' collection.
    ''' </summary>
    Dim mstructTicketTypes() As structTicketType
    Dim mstructPackages() As structPackage
#End Region

#Region " Public/Friend Properties "
    ''' <summary>
    ''' Session that owns this collection; the loyalty code reaches the member data and points check
    ''' through moParent.Parent.Parent, and reads CinemaId and SessionId from this Session.
    ''' </summary>
    Friend Property Parent() As Session
        Get
            Parent = moParent
        End Get
        Set(value As Session)
            moParent = value
        End Set
    End Property


    Friend Property CinemaId() As String
        Get
            CinemaId = msCinemaId
        End Get
        Set(value As String)
            msCinemaId = value
        End Set
    End Property


    ''' <summary>
    ''' Exposes the Integer session id widened to Long.
    ''' </summary>
    Public ReadOnly Property SessionId() As Long
        Get
            SessionId = mnSessionId
        End Get
    End Property


    ''' <summary>
    ''' When True, the eight-argument Add and the full AddTicket, which every client overload
    ''' reaches, throw before adding anything; the Ticket-taking Add does not check it.
    ''' </summary>
    Friend Property IsChildCollection() As Boolean
        Get
            IsChildCollection = mbIsPackageCollection
        End Get
        Set(value As Boolean)
            mbIsPackageCollection = value
        End Set
    End Property
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Appends the given Ticket as it is, without ticket type lookup, package expansion or the
    ''' child-collection check, and hands back the stored item, which is the same object reference.
    ''' </summary>
    Friend Function Add(oTicket As Ticket) As Ticket
        Dim nIdx As Integer

        nIdx = List.Add(oTicket)
        Return DirectCast(List(nIdx), Ticket)
    End Function

    ''' <summary>
    ''' Returns True only when the Integer result is AddReturn.OK (0); every failure code, including
    ''' EXCEEDEDPOINTS, becomes False.
    ''' </summary>
    Public Function Add(sTicketType As String, Qty As Integer, TicketPriceCents As Int64) As Boolean
        Return Add(sTicketType, Qty, TicketPriceCents, False) = 0
    End Function

    Public Function Add(sTicketType As String, Qty As Integer, TicketPriceCents As Int64, ConsiderLoyalty As Boolean) As Integer
        Return Add(sTicketType, Qty, TicketPriceCents, 0, "", ConsiderLoyalty)
    End Function

    ''' <summary>
    ''' Boolean form of the six-argument Add; any non-zero code gives False.
    ''' </summary>
    Public Function Add(sTicketType As String, Qty As Integer, TicketPriceCents As Int64, AreaCategorySequenceNumber As Integer, VoucherBarcode As String) As Boolean
        Return Add(sTicketType, Qty, TicketPriceCents, AreaCategorySequenceNumber, VoucherBarcode, False) = 0
    End Function

    Public Function Add(sTicketType As String, Qty As Integer, TicketPriceCents As Int64, AreaCategorySequenceNumber As Integer, VoucherBarcode As String, ConsiderLoyalty As Boolean) As Integer
        Return Add(sTicketType, Qty, TicketPriceCents, AreaCategorySequenceNumber, VoucherBarcode, ConsiderLoyalty, False)
    End Function

    ''' <summary>
    ''' Uses only the type, quantity, price, area sequence, voucher barcode and seat-allocation
    ''' fields of TicketData; the rest of the record is not read here, unlike AddTicket.
    ''' </summary>
    Public Function Add(tData As TicketData) As Boolean
        Return Add(tData.TicketType, tData.Qty, tData.TicketPriceCents, tData.AreaCategorySequenceNumber, tData.VoucherBarcode, False, tData.IsSeatAllocationOn) = 0
    End Function

    Public Function Add(sTicketType As String, Qty As Integer, TicketPriceCents As Int64, AreaCategorySequenceNumber As Integer, VoucherBarcode As String, ConsiderLoyalty As Boolean, IsSeatAllocationOn As Boolean) As Integer
        Return Add(sTicketType, Qty, TicketPriceCents, AreaCategorySequenceNumber, VoucherBarcode, False, IsSeatAllocationOn, False)
    End Function

    ''' <summary>
    ''' Adds Qty tickets of one type from the simple client path. A type code starting with "LTY|"
    ''' is treated as a loyalty type: the prefix is dropped, loyalty values are looked up once and
    ''' shared by every ticket, and the points balance is checked after all have been added.
    ''' </summary>
    Public Function Add(sTicketType As String, Qty As Integer, TicketPriceCents As Int64, AreaCategorySequenceNumber As Integer, VoucherBarcode As String, ConsiderLoyalty As Boolean, IsSeatAllocationOn As Boolean, IsLoyaltyAdjustedPrice As Boolean) As Integer
        Dim nIdx As Integer
        Dim nFail As Integer
        Dim nRecognitionSequence As Integer
        Dim nLoyaltyPointsTotalCost As Decimal = 0
        Dim sLoyaltyBalanceTypeId As String = ""
        Dim sLoyaltyRecognitionId As String = ""
        Dim sBookingFeeConversionRate As String = ""
        Dim sBookingFeeRecognitionId As String = ""
        Dim bIsLoyaltyTicketType As Boolean = (Strings.Left(sTicketType, 4) = "LTY|")

        ' Thrown outside any Try, so the caller receives the exception instead of a return code.
        If mbIsPackageCollection Then
            Throw New System.Exception("CALREVEL: Clients Cannot Add Tickets to a Package Ticket Collection")
        End If

        If bIsLoyaltyTicketType Then
            ' Drops the four-character prefix: "LTY|ABC" (length 7) becomes Mid from position 5
            ' for 3 characters, "ABC". The ByRef call below may then overwrite TicketPriceCents
            ' and fills the loyalty locals passed to every ticket in the loop.
            sTicketType = Strings.Mid(sTicketType, 5, sTicketType.Length - 4)
            LoyaltyCheckBalanceTypeID(sTicketType, TicketPriceCents, sLoyaltyBalanceTypeId, sLoyaltyRecognitionId, nLoyaltyPointsTotalCost, sBookingFeeConversionRate, sBookingFeeRecognitionId, nRecognitionSequence, IsLoyaltyAdjustedPrice)
        End If

        ' One Ticket per unit of Qty; a Qty of 0 or less skips the loop and returns 0 (OK). The
        ' loop stops at the first Nothing result and reports 1, but tickets already added in
        ' earlier passes stay in the list.
        For nIdx = 1 To Qty
            ' Positional call to the 31-argument Add: empty status, seat, row and parent type,
            ' zero ids, not internal, both loyalty flags False, and the ticket price also passed
            ' as the discount price with ApplyDiscount False. The empty status keeps the ticket
            ' removable through Remove and RemoveById.
            If Add(sTicketType, TicketPriceCents, "", "", "", 0, 0, 0, 0, "", 0, False, AreaCategorySequenceNumber, VoucherBarcode, sLoyaltyBalanceTypeId, sLoyaltyRecognitionId, nLoyaltyPointsTotalCost, sBookingFeeConversionRate, sBookingFeeRecognitionId, IsSeatAllocationOn, False, False, "", "", False, "", TicketPriceCents, "", False, 0, nRecognitionSequence) Is Nothing Then
                nFail = 1
                Exit For
            Else
                nFail = 0
            End If
        Next

        If bIsLoyaltyTicketType Then
            ' Runs after the tickets are in the list, so on EXCEEDEDPOINTS they remain added; this
            ' result also replaces FAIL, since the check is reached even after a failed pass.
            If Not moParent.Parent.Parent.LoyaltyCheckPointsBalance(sLoyaltyBalanceTypeId) Then
                Return AddReturn.EXCEEDEDPOINTS
            End If
        End If

        Return nFail
    End Function

    ''' <summary>
    ''' Public entry for a TicketData record; marks the ticket as neither internal nor loaded from
    ''' an existing order, so package tickets are expanded and loyalty rewards are validated.
    ''' </summary>
    Public Function AddTicket(tData As TicketData) As Integer
        Return AddTicket(tData, False, False)
    End Function

    ''' <summary>
    ''' Unpacks every TicketData field, in order, into the full AddTicket; IsInternal and
    ''' IsLoadOrder come from the caller rather than the record.
    ''' </summary>
    Friend Function AddTicket(tData As TicketData, IsInternal As Boolean, IsLoadOrder As Boolean) As Integer
        Return AddTicket(tData.TicketType, tData.Qty, tData.TicketPriceCents, tData.TicketId, tData.SeatNum, tData.SeatRowId, tData.GridSeatRowId, tData.GridSeatNum, tData.SequenceNo, tData.PackageGroupNo, tData.ParentTTypeCode, tData.Status,
                         tData.AreaCategorySequenceNumber, tData.VoucherBarcode, tData.IsSeatAllocationOn, tData.IsLoyaltyTicket, tData.IsLoyaltyReward, tData.TicketDescription, tData.TicketDescriptionAlt, tData.IsAvailableToMemberCard,
                         tData.VoucherPIN, tData.DiscountPrice, tData.DiscountCodeToApply, tData.ApplyDiscount, tData.DiscountPointsCost, tData.LoyaltyRecognitionId, tData.LoyaltyBalanceTypeId, tData.LoyaltyPointsCost,
                         tData.MMCProviderName, tData.BookingFeeOverride, IsInternal, IsLoadOrder, tData.MemberTicketCardNumber, tData.MemberTicketBirthday, tData.IsVoucherRedemption, tData.IsOnlineValidatedVoucher, tData.LoyaltyRecognitionSequence,
                         tData.IsLoyaltyAdjustedPrice, tData.PromotionTicketTypeId, tData.PromotionInstanceGroupNumber, tData.VoucherRedemptionsRemaining, tData.PriceCardPriceInCents, tData.MemberTicketCardNumberHash, tData.PriceSchemeId, tData.TotalTicketFeeInCents)
    End Function

    ''' <summary>
    ''' Supplies an empty MMC provider name and no booking fee override.
    ''' </summary>
    Friend Function AddTicket(TicketType As String, Qty As Integer, TicketPriceCents As Int64, TicketId As Integer, SeatNum As String, SeatRowId As String, GridSeatRowId As Integer, GridSeatNumber As Integer, SequenceNumber As Integer, PackageGroupNo As Integer,
                       ParentTTypeCode As String, TicketStatus As String, AreaCategorySequenceNumber As Integer, VoucherBarcode As String, IsSeatAllocationOn As Boolean, IsLoyaltyTicket As Boolean, IsLoyaltyReward As Boolean,
                       TicketDescription As String, TicketDescriptionAlt As String, AvailableToMemberCard As Boolean, VoucherPIN As String, DiscountPrice As Int64, DiscountCode As String,
                       ApplyDiscount As Boolean, DiscountPointsCost As Decimal, LoyaltyRecognitionId As String, LoyaltyBalanceTypeId As String,
                       LoyaltyPointsCost As Decimal, IsInternal As Boolean, IsLoadOrder As Boolean) As Integer

        Return AddTicket(TicketType, Qty, TicketPriceCents, TicketId, SeatNum, SeatRowId, GridSeatRowId, GridSeatNumber, SequenceNumber, PackageGroupNo, ParentTTypeCode, TicketStatus, AreaCategorySequenceNumber, VoucherBarcode, IsSeatAllocationOn, IsLoyaltyTicket, IsLoyaltyReward,
                         TicketDescription, TicketDescriptionAlt, AvailableToMemberCard, VoucherPIN, DiscountPrice, DiscountCode, ApplyDiscount, DiscountPointsCost, LoyaltyRecognitionId, LoyaltyBalanceTypeId, LoyaltyPointsCost, String.Empty, Nothing, IsInternal, IsLoadOrder)
    End Function

    ''' <summary>
    ''' Supplies an empty member card, no birth date, both voucher flags False, recognition sequence
    ''' 0, adjusted price False and Nothing for every promotion, redemption, price card, hash, price
    ''' scheme and ticket fee value.
    ''' </summary>
    Friend Function AddTicket(TicketType As String, Qty As Integer, TicketPriceCents As Int64, TicketId As Integer, SeatNum As String, SeatRowId As String, GridSeatRowId As Integer, GridSeatNumber As Integer, SequenceNumber As Integer, PackageGroupNo As Integer,
                       ParentTTypeCode As String, TicketStatus As String, AreaCategorySequenceNumber As Integer, VoucherBarcode As String, IsSeatAllocationOn As Boolean, IsLoyaltyTicket As Boolean, IsLoyaltyReward As Boolean,
                       TicketDescription As String, TicketDescriptionAlt As String, AvailableToMemberCard As Boolean, VoucherPIN As String, DiscountPrice As Int64, DiscountCode As String,
                       ApplyDiscount As Boolean, DiscountPointsCost As Decimal, LoyaltyRecognitionId As String, LoyaltyBalanceTypeId As String,
                       LoyaltyPointsCost As Decimal, MMCProviderName As String, BookingFeeOverride As Integer?, IsInternal As Boolean, IsLoadOrder As Boolean) As Integer

        Return AddTicket(TicketType, Qty, TicketPriceCents, TicketId, SeatNum, SeatRowId, GridSeatRowId, GridSeatNumber, SequenceNumber, PackageGroupNo, ParentTTypeCode, TicketStatus, AreaCategorySequenceNumber, VoucherBarcode, IsSeatAllocationOn, IsLoyaltyTicket, IsLoyaltyReward,
                         TicketDescription, TicketDescriptionAlt, AvailableToMemberCard, VoucherPIN, DiscountPrice, DiscountCode, ApplyDiscount, DiscountPointsCost, LoyaltyRecognitionId, LoyaltyBalanceTypeId, LoyaltyPointsCost, MMCProviderName, BookingFeeOverride, IsInternal, IsLoadOrder, String.Empty, Nothing, False, False, 0, False,
                         Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Full add used by the TicketData path. For a loyalty reward that is not being loaded from an
    ''' existing order, the member must be present and the recognition id (plus sequence, unless 0)
    ''' must match one of the member's loyalty ticket types; that match supplies the descriptions
    ''' and the Calrevel id used for the price and points lookup. Each unit of Qty then goes through
    ''' the Ticket-building Add.
    ''' </summary>
    Friend Function AddTicket(TicketType As String, Qty As Integer, TicketPriceCents As Int64, TicketId As Integer, SeatNum As String, SeatRowId As String, GridSeatRowId As Integer, GridSeatNumber As Integer, SequenceNumber As Integer, PackageGroupNo As Integer,
                       ParentTTypeCode As String, TicketStatus As String, AreaCategorySequenceNumber As Integer, VoucherBarcode As String, IsSeatAllocationOn As Boolean, IsLoyaltyTicket As Boolean, IsLoyaltyReward As Boolean,
                       TicketDescription As String, TicketDescriptionAlt As String, AvailableToMemberCard As Boolean, VoucherPIN As String, DiscountPrice As Int64, DiscountCode As String,
                       ApplyDiscount As Boolean, DiscountPointsCost As Decimal, LoyaltyRecognitionId As String, LoyaltyBalanceTypeId As String,
                       LoyaltyPointsCost As Decimal, MMCProviderName As String, BookingFeeOverride As Integer?, IsInternal As Boolean, IsLoadOrder As Boolean,
                       MemberCard As String, MemberBirthDate As Date?, IsVoucherRedemption As Boolean, IsOnlineValidatedVoucher As Boolean, LoyaltyRecognitionSequence As Integer, IsLoyaltyAdjustedPrice As Boolean, PromotionTicketTypeId As Integer?,
                       PromotionInstanceGroupNumber As Integer?, VoucherRedemptionsRemaining As Integer?, Optional PriceCardPriceInCents As Int64? = Nothing, Optional MemberCardNumberHash As String = Nothing, Optional PriceSchemeId As Integer? = Nothing, Optional TotalTicketFeeInCents As Integer? = Nothing) As Integer
        Dim Idx As Integer
        Dim Fail As Integer
        ' Working copies, because LoyaltyCheckBalanceTypeID rewrites them ByRef; when the reward
        ' path is skipped they pass the caller's values through unchanged.
        Dim tempLoyaltyBalanceTypeId As String = LoyaltyBalanceTypeId
        Dim tempLoyaltyRecognitionId As String = LoyaltyRecognitionId
        Dim tempLoyaltyRecognitionSequence As Integer = LoyaltyRecognitionSequence
        Dim tempLoyaltyPointsCost As Decimal = LoyaltyPointsCost
        Dim sBookingFeeConversionRate As String = ""
        Dim sBookingFeeRecognitionId As String = ""

        If mbIsPackageCollection Then
            Throw New System.Exception("CALREVEL: Clients Cannot Add Tickets to a Package Ticket Collection")
        End If


        Dim sLoyaltyCalrevelId As String = Nothing

        ' When IsLoadOrder is True the member check, the recognition lookup and the later points
        ' check are all skipped, and the loyalty values given by the caller are stored as they
        ' are.
        If IsLoyaltyReward And Not IsLoadOrder Then
            If moParent.Parent.Parent.LoyaltyMemberData Is Nothing Then
                Utility.ErrorMgr(AppId.WEB_CLIENT, "No Loyalty member data -- most likely not logged in or validated as a Loyalty member", CLASSNAME & "AddTicket")
                ' Returned before any ticket is added.
                Return AddReturn.NOMEMBER
            End If
            '  We have a ticket Id ( which is the loyalty calrevel id )  and it must match against the list of loyalty ticket types
            Dim FoundRecognition As Boolean = False
            ' A fresh DataServices is created and disposed around the single list fetch;
            ' LoyaltyCheckBalanceTypeID fetches the list again with its own instance.
            Dim ds As New DataServices(msConfigUtilAppName, msConnectionString)
            Dim loyaltyTicketTypes = ds.GetTicketTypeListForLoyaltyMember(moParent.Parent.Parent.LoyaltyMemberData, Parent.CinemaId, Parent.SessionId)
            ds.Dispose()
            For Each loyaltyTicketType In loyaltyTicketTypes
                If loyaltyTicketType.RecognitionID = tempLoyaltyRecognitionId Then
                    ' A sequence of 0 accepts the first entry with the matching recognition id;
                    ' otherwise both recognition id and sequence number must match. Example:
                    ' recognition "R1" with sequence 0 takes the first "R1" entry in list order.
                    If loyaltyTicketType.SequenceNumber = tempLoyaltyRecognitionSequence OrElse tempLoyaltyRecognitionSequence = 0 Then
                        TicketDescription = loyaltyTicketType.Name 'Force Ticket Description to be the description of the Loyalty Ticket. 
                        TicketDescriptionAlt = loyaltyTicketType.NameAlt
                        sLoyaltyCalrevelId = loyaltyTicketType.CalrevelID
                        FoundRecognition = True
                        Exit For
                    End If
                End If
            Next
            If Not FoundRecognition Then
                Utility.ErrorMgr(AppId.WEB_CLIENT, "Ticket & Recognition pair does not exist -- please ensure that the recognition id given is valid for the ticket type", CLASSNAME & "AddTicket")
                ' Also returned before any ticket is added, so nothing is left in the list.
                Return AddReturn.INVALIDRECOGNITION
            End If
            ' The matched Calrevel id is used here, not TicketType. This may rewrite
            ' TicketPriceCents and the loyalty values that are used for every ticket added
            ' below.
            LoyaltyCheckBalanceTypeID(sLoyaltyCalrevelId, TicketPriceCents, tempLoyaltyBalanceTypeId, tempLoyaltyRecognitionId, tempLoyaltyPointsCost, sBookingFeeConversionRate, sBookingFeeRecognitionId, tempLoyaltyRecognitionSequence, IsLoyaltyAdjustedPrice)
        End If
        ' Same loop rule as the simple Add: stops at the first Nothing, reports 1, and keeps
        ' tickets from earlier passes.
        For Idx = 1 To Qty
            If Add(TicketType, TicketPriceCents, TicketStatus, SeatNum, SeatRowId, GridSeatRowId, GridSeatNumber, SequenceNumber, PackageGroupNo, ParentTTypeCode, TicketId, IsInternal, AreaCategorySequenceNumber,
                VoucherBarcode, tempLoyaltyBalanceTypeId, tempLoyaltyRecognitionId, tempLoyaltyPointsCost, sBookingFeeConversionRate, sBookingFeeRecognitionId, IsSeatAllocationOn, IsLoyaltyTicket, IsLoyaltyReward, TicketDescription, TicketDescriptionAlt,
                AvailableToMemberCard, VoucherPIN, DiscountPrice, DiscountCode, ApplyDiscount, DiscountPointsCost, MMCProviderName, BookingFeeOverride, MemberCard, MemberBirthDate, IsVoucherRedemption, IsOnlineValidatedVoucher, tempLoyaltyRecognitionSequence, PromotionTicketTypeId, PromotionInstanceGroupNumber, VoucherRedemptionsRemaining, PriceCardPriceInCents, MemberCardNumberHash, PriceSchemeId, TotalTicketFeeInCents) Is Nothing Then
                Fail = 1
                Exit For
            Else
                Fail = 0
            End If
        Next
        If IsLoyaltyReward And Not IsLoadOrder Then
            ' Uses the balance type id filled in by the lookup above; runs after all tickets are
            ' in the list, and its EXCEEDEDPOINTS result overrides a FAIL.
            If Not moParent.Parent.Parent.LoyaltyCheckPointsBalance(tempLoyaltyBalanceTypeId) Then
                Return AddReturn.EXCEEDEDPOINTS
            End If
        End If
        Return Fail
    End Function


    ''' <summary>
    ''' Adds an empty MMC provider name and no booking fee override, then forwards to the next
    ''' overload.
    ''' </summary>
    Friend Function Add(sTicketType As String, TicketPriceCents As Int64, Status As String, SeatNum As String, SeatRowId As String, GridSeatRowId As Integer, GridSeatNum As Integer, SequenceNo As Integer, PackageGroupNo As Integer, ParentTTypeCode As String,
                        TicketId As Integer, IsInternal As Boolean, AreaCategorySequence As Integer, VoucherBarcode As String, LoyaltyBalanceTypeId As String, LoyaltyRecognitionId As String,
                        LoyaltyPointsCost As Decimal, BookingFeePointsConversionRate As String, BookingFeeRecognitionId As String, IsSeatAllocationOn As Boolean,
                        IsLoyaltyTicket As Boolean, IsLoyaltyReward As Boolean, TicketDescription As String, TicketDescriptionAlt As String, AvailableToMemberCard As Boolean, VoucherPIN As String, DiscountPrice As Int64, DiscountCode As String,
                        ApplyDiscount As Boolean, DiscountPointsCost As Decimal, LoyaltyRecognitionSequence As Integer) As Ticket
        Return Add(sTicketType, TicketPriceCents, Status, SeatNum, SeatRowId, GridSeatRowId, GridSeatNum, SequenceNo, PackageGroupNo, ParentTTypeCode, TicketId, IsInternal, AreaCategorySequence, VoucherBarcode, LoyaltyBalanceTypeId, LoyaltyRecognitionId, LoyaltyPointsCost, BookingFeePointsConversionRate, BookingFeeRecognitionId, IsSeatAllocationOn,
                        IsLoyaltyTicket, IsLoyaltyReward, TicketDescription, TicketDescriptionAlt, AvailableToMemberCard, VoucherPIN, DiscountPrice, DiscountCode, ApplyDiscount, DiscountPointsCost, String.Empty, Nothing, LoyaltyRecognitionSequence)

    End Function

    ''' <summary>
    ''' Supplies an empty member card, no birth date, both voucher flags False and Nothing for the
    ''' promotion, redemption, price card, hash, price scheme and ticket fee values.
    ''' </summary>
    Friend Function Add(sTicketType As String, TicketPriceCents As Int64, Status As String, SeatNum As String, SeatRowId As String, GridSeatRowId As Integer, GridSeatNum As Integer, SequenceNo As Integer, PackageGroupNo As Integer, ParentTTypeCode As String,
                        TicketId As Integer, IsInternal As Boolean, AreaCategorySequence As Integer, VoucherBarcode As String, LoyaltyBalanceTypeId As String, LoyaltyRecognitionId As String,
                        LoyaltyPointsCost As Decimal, BookingFeePointsConversionRate As String, BookingFeeRecognitionId As String, IsSeatAllocationOn As Boolean,
                        IsLoyaltyTicket As Boolean, IsLoyaltyReward As Boolean, TicketDescription As String, TicketDescriptionAlt As String, AvailableToMemberCard As Boolean,
                        VoucherPIN As String, DiscountPrice As Int64, DiscountCode As String, ApplyDiscount As Boolean, DiscountPointsCost As Decimal, MMCProviderName As String, BookingFeeOverride As Integer?, LoyaltyRecognitionSequence As Integer) As Ticket

        Return Add(sTicketType, TicketPriceCents, Status, SeatNum, SeatRowId, GridSeatRowId, GridSeatNum, SequenceNo, PackageGroupNo, ParentTTypeCode, TicketId, IsInternal, AreaCategorySequence, VoucherBarcode, LoyaltyBalanceTypeId, LoyaltyRecognitionId, LoyaltyPointsCost, BookingFeePointsConversionRate, BookingFeeRecognitionId, IsSeatAllocationOn,
                        IsLoyaltyTicket, IsLoyaltyReward, TicketDescription, TicketDescriptionAlt, AvailableToMemberCard, VoucherPIN, DiscountPrice, DiscountCode, ApplyDiscount, DiscountPointsCost, MMCProviderName, BookingFeeOverride, String.Empty, Nothing, False, False, LoyaltyRecognitionSequence, Nothing, Nothing, Nothing,
                        Nothing, Nothing, Nothing, Nothing)

    End Function

    ''' <summary>
    ''' Builds one Ticket and appends it, returning Nothing on any failure. Ticket type data comes
    ''' from the cache or database, and caller descriptions win over stored ones. A package ticket
    ''' added from outside (IsInternal False) gets a package group number, a sub-ticket per unit of
    ''' each "T" row and one sub-concession per "I" row. The ticket is appended only after all of
    ''' that succeeds.
    ''' </summary>
    Friend Function Add(sTicketType As String, TicketPriceCents As Int64, Status As String, SeatNum As String, SeatRowId As String, GridSeatRowId As Integer, GridSeatNum As Integer, SequenceNo As Integer, PackageGroupNo As Integer, ParentTTypeCode As String,
                        TicketId As Integer, IsInternal As Boolean, AreaCategorySequence As Integer, VoucherBarcode As String, LoyaltyBalanceTypeId As String, LoyaltyRecognitionId As String,
                        LoyaltyPointsCost As Decimal, BookingFeePointsConversionRate As String, BookingFeeRecognitionId As String, IsSeatAllocationOn As Boolean,
                        IsLoyaltyTicket As Boolean, IsLoyaltyReward As Boolean, TicketDescription As String, TicketDescriptionAlt As String, AvailableToMemberCard As Boolean,
                        VoucherPIN As String, DiscountPrice As Int64, DiscountCode As String, ApplyDiscount As Boolean, DiscountPointsCost As Decimal, MMCProviderName As String, BookingFeeOverride As Integer?,
                        MemberCard As String, MemberBirthDate As Date?, IsVoucherRedemption As Boolean, IsOnlineValidatedVoucher As Boolean, LoyaltyRecognitionSequence As Integer, PromotionTicketTypeId As Integer?,
                        PromotionInstanceGroupNumber As Integer?, VoucherRedemptionsRemaining As Integer?, Optional PriceCardPriceInCents As Int64? = Nothing, Optional MemberCardHash As String = Nothing, Optional PriceSchemeId As Integer? = Nothing, Optional TotalTicketFeeInCents As Integer? = Nothing) As Ticket
        Dim oTicketType As structTicketType
        Dim nPackageProcessing As Integer
        Dim nItemProcessing As Integer
        Dim oPackage As structPackage
        Dim oPackageItem As structPackageItem
        Dim oTicket As Ticket
        Dim oConcession As Concession
        Dim oResult As Ticket
        Dim oDN As New DataServices(msConfigUtilAppName, msConnectionString)
        Dim sError As String = ""
        Dim currentPackageItemBookingFeeOverrideTotal As Integer = 0

        Try
            With oDN
                nPackageProcessing = 0
                nItemProcessing = 0

                ' Throwing here lands in this method's own Catch, so the caller only sees a
                ' Nothing result and a logged message. Both the cinema id and the session id must
                ' be set beforehand.
                If msCinemaId = "" Or mnSessionId = 0 Or sTicketType = "" Then
                    Throw New System.Exception("CALREVEL: Tickets collection must be initialised with a CinemaID, SessionID and Ticket Type Code")
                End If

                ' On a failed lookup this returns the default structure; the check below then
                ' leaves the descriptions, child and package flags and HOPK at the Ticket's own
                ' values, and the ticket is still added.
                oTicketType = GetTicketTypeData(sTicketType)

                oTicket = New Ticket(sTicketType, msCinemaId, msUserId, msConfigUtilAppName, msConnectionString)
                With oTicket
                    .SessionIdI = mnSessionId
                    .TicketPriceinCentsI = TicketPriceCents
                    .PriceCardPriceInCents = PriceCardPriceInCents
                    .AreaCatSequenceNo = AreaCategorySequence
                    If Not oTicketType.TicketTypeCode Is Nothing Then
                        .Description = oTicketType.Description
                        .AltDescription = oTicketType.AltDescription
                        .IsChildTicketI = oTicketType.IsChildTicket
                        .IsTicketPackageI = oTicketType.IsTicketPackage
                        .TicketTypeHOPK = oTicketType.TicketTypeHOPK
                    End If
                    .TicketIDI = TicketId
                    .StatusI = Status
                    .SeatNum = SeatNum
                    .SeatRowId = SeatRowId
                    .GridSeatRowId = GridSeatRowId
                    .GridSeatNum = GridSeatNum
                    .SequenceNo = SequenceNo
                    .PackageGroupNoI = PackageGroupNo
                    .ParentTTypeCodeI = ParentTTypeCode
                    ' A directly added ticket starts with an empty sales tax code; package
                    ' sub-items take theirs from the package row instead.
                    .SalesTaxCodeI = ""
                    .CurrentBarcode = VoucherBarcode
                    .VoucherPIN = VoucherPIN
                    .LoyaltyBalanceTypeId = LoyaltyBalanceTypeId
                    .LoyaltyPointsCost = LoyaltyPointsCost
                    .LoyaltyRecognitionId = LoyaltyRecognitionId
                    .BookingFeePointsConversionRate = BookingFeePointsConversionRate
                    .BookingFeeRecognitionId = BookingFeeRecognitionId
                    .LoyaltyRecognitionSequence = LoyaltyRecognitionSequence
                    .IsSeatAllocationOnI = IsSeatAllocationOn
                    .IsLoyaltyTicketI = IsLoyaltyTicket
                    .IsLoyaltyRewardTicketI = IsLoyaltyReward
                    ' A non-empty caller description replaces the one from the ticket type; the
                    ' reward path in AddTicket uses this to force the loyalty ticket name.
                    If TicketDescription <> "" Then .Description = TicketDescription
                    If TicketDescriptionAlt <> "" Then .AltDescription = TicketDescriptionAlt
                    .IsAvailableForMemberCard = AvailableToMemberCard
                    .DiscountPriceI = DiscountPrice
                    .DiscountCodeToApplyI = DiscountCode
                    .DiscountPointsCostI = DiscountPointsCost
                    .ApplyDiscount = ApplyDiscount
                    .MMCProviderName = MMCProviderName
                    .MemberCard = MemberCard
                    .MemberCardHash = MemberCardHash
                    .MemberBirthDate = MemberBirthDate
                    ' Assigned only when a value is present, so a Nothing override leaves whatever
                    ' the Ticket already holds.
                    If BookingFeeOverride.HasValue Then .BookingFeeOverride = BookingFeeOverride
                    .IsVoucherRedemption = IsVoucherRedemption
                    .IsOnlineValidatedVoucher = IsOnlineValidatedVoucher
                    .PromotionTicketTypeId = PromotionTicketTypeId
                    .PromotionInstanceGroupNumber = PromotionInstanceGroupNumber
                    .VoucherRedemptionsRemaining = VoucherRedemptionsRemaining
                    .PriceSchemeId = PriceSchemeId
                    .TotalTicketFeeInCents = TotalTicketFeeInCents
                End With
                ' Expansion happens only for tickets added from outside; tickets added with
                ' IsInternal True keep the PackageGroupNo passed in and get no sub-items here.
                If oTicket.IsTicketPackage AndAlso Not IsInternal Then  ' if a ticket package and added via front end
                    ' The first package in this collection asks GetNextPackageGroupNo; later
                    ' packages take the previous number plus 1 without reading the database.
                    ' Example: a database maximum of 4 and no package tickets in the list give 5,
                    ' and the next package gets 6.
                    If mnPackageGroupNo = 0 Then
                        mnPackageGroupNo = GetNextPackageGroupNo()
                    Else
                        mnPackageGroupNo += 1
                    End If
                    ' 0 is the failure value of GetNextPackageGroupNo.
                    If mnPackageGroupNo = 0 Then
                        Utility.ErrorMgr(AppId.WEB_CLIENT, "Next Package Group Number Invalid", CLASSNAME & "Add", msConfigUtilAppName)
                        Return Nothing
                    End If
                    oTicket.PackageGroupNoI = mnPackageGroupNo

                    '   Retrieve the list of items for the Ticket Package ( tickets & Concessions )
                    oPackage = GetTicketPackageData(sTicketType)
                    ' A missing or empty package definition comes back with ParentTicketTypeCode
                    ' Nothing, and the ticket is not added.
                    If oPackage.ParentTicketTypeCode Is Nothing Then
                        Return Nothing
                    End If

                    'Work Through Each Item for the Ticket Package and Add a Ticket for Each Ticket in the Ticket Package
                    ', if any Concessions are in the Ticket Package, add these individually to the tblOrderConcession
                    For Each oPackageItem In oPackage.PackageItems
                        ' The running total is reset for each package row, so each "T" row splits
                        ' the parent's whole booking fee override across its own Qty.
                        currentPackageItemBookingFeeOverrideTotal = 0
                        'ALL TICKETS
                        Select Case oPackageItem.Type
                            Case "T"
                                ' One sub-ticket per unit of the row's quantity, each carrying the
                                ' parent's type code and group number and the row's price.
                                For nPackageProcessing = 1 To oPackageItem.Qty
                                    'ADD THE TICKET TO THE TicketPackage ITEMS COLLECTION
                                    oResult = New Ticket(oPackageItem.Code, CinemaId, msUserId, msConfigUtilAppName, msConnectionString)
                                    With oResult
                                        .SessionIdI = mnSessionId
                                        .Description = oPackageItem.Description
                                        .AltDescription = oPackageItem.AltDescription
                                        .IsTicketPackageI = False
                                        .ParentTTypeCodeI = oTicket.TicketType
                                        .PackageGroupNoI = mnPackageGroupNo
                                        .TicketPriceinCentsI = oPackageItem.PriceInCents
                                        .StatusI = Status
                                        .SalesTaxCodeI = Utility.Nz(oPackageItem.SalesTaxCode, "")
                                        .IsSeatAllocationOnI = IsSeatAllocationOn
                                        .TotalTicketFeeInCents = TotalTicketFeeInCents 'Only up to 1 item in a package can have tickets fee
                                        ' Share of the parent override for this unit; the index
                                        ' and the running total let the last unit take the
                                        ' remainder.
                                        .BookingFeeOverride = GetPackageTicketBookingFeeOverride(oTicket, oPackageItem.Qty, nPackageProcessing, currentPackageItemBookingFeeOverrideTotal)
                                        If .BookingFeeOverride IsNot Nothing Then currentPackageItemBookingFeeOverrideTotal += .BookingFeeOverride    'Keep a running total so that division remainders are accounted for
                                        'Make a call to get and populate Ticket Type HOPK
                                        Dim Ttyp As structTicketType
                                        ' Looked up through the same cache as the parent type, so
                                        ' each distinct code is read from the database once while
                                        ' the lookup succeeds.
                                        Ttyp = GetTicketTypeData(oPackageItem.Code)
                                        If Ttyp.TicketTypeCode IsNot Nothing Then
                                            .TicketTypeHOPK = Ttyp.TicketTypeHOPK
                                        End If
                                    End With
                                    'Add the ticket to the package
                                    If Not oTicket.AddSubTicket(oResult) Then
                                        Utility.ErrorMgr(AppId.WEB_CLIENT, "Could Not Add Package Ticket Item to Pacakge Ticket Group", CLASSNAME & "Add", msConfigUtilAppName)
                                        Return Nothing
                                    End If
                                Next

                                'ALL CONCESSIONS "I"
                            Case "I"
                                ' Unlike ticket rows, a concession row becomes a single Concession
                                ' carrying the whole quantity rather than one object per unit.
                                oConcession = New Concession
                                With oConcession
                                    .Item_strItemIdI = oPackageItem.Code
                                    .Item_strItemDescription = oPackageItem.Description
                                    .Item_strItemDescriptionAlt = oPackageItem.AltDescription
                                    .OrderI_intInventoryIdI = 0
                                    .OrderI_intPackageGroupNoI = mnPackageGroupNo
                                    .OrderI_strParentTTypeCodeI = oTicket.TicketType
                                    .OrderI_intPriceInCentsI = oPackageItem.PriceInCents
                                    .OrderI_intSequenceI = 0 'This value is assigned in my class of course...
                                    .OrderI_strStatusI = Status
                                    .OrderI_intQtyI = oPackageItem.Qty
                                    .STax_strCodeI = Utility.Nz(oPackageItem.SalesTaxCode, "")
                                End With
                                'add the Concessions to the package
                                If Not oTicket.AddSubConcession(oConcession) Then
                                    Utility.ErrorMgr(AppId.WEB_CLIENT, "Could Not Add Package Concession Item to Pacakge Concessions Group", CLASSNAME & "Add", msConfigUtilAppName)
                                    Return Nothing
                                End If
                        End Select
                    Next
                End If

                ' Reached only when every sub-item was added, so a failure anywhere above leaves
                ' the list unchanged.
                List.Add(oTicket)
                Return oTicket

            End With
        Catch ex As Exception
            ' Any exception raised in the Try, including the initialisation check above, is logged
            ' and turned into a Nothing result.
            Utility.ErrorMgr(AppId.WEB_CLIENT, ex.Message.ToString(), CLASSNAME + "Add", msConfigUtilAppName)
            Return Nothing
        Finally
            ' The DataServices created at the top is disposed on every exit path, including the
            ' early Return Nothing statements inside the Try.
            If oDN IsNot Nothing Then
                With oDN
                    .Dispose()
                End With
            End If
        End Try
    End Function

    ''' <summary>
    ''' Splits the parent's booking fee override over qty child tickets: every unit gets the floor
    ''' of override / qty, except that when the division leaves a remainder the last unit gets the
    ''' override minus the running total of the earlier units. Example: 100 over 3 gives 33, 33,
    ''' then 100 − 66 = 34. A parent with no override gives Nothing.
    ''' </summary>
    Private Shared Function GetPackageTicketBookingFeeOverride(parentPackageTicket As Ticket, qty As Integer, childPackageTicketIndex As Integer, currentBookingFeeOverrideChildTicketTotal As Integer) As Integer?
        Dim bookingFeeOverride As Integer?

        'Set the booking fee override for the ticket in the package, making sure that the override is set for the LAST ticket item in the ticket package, any divisor remainders are available to the individual tickets
        ' may MOD evenly over the ticket package, so give the last ticket in the ticket package just enough of an override so that the total booking fee override split is satisfied

        If parentPackageTicket.BookingFeeOverride IsNot Nothing Then
            ' Example with an even split: 90 over 3 leaves no remainder, so the last unit takes
            ' the plain 30 like the others.
            If childPackageTicketIndex = qty AndAlso parentPackageTicket.BookingFeeOverride.Value Mod qty <> 0 Then
                bookingFeeOverride = parentPackageTicket.BookingFeeOverride.Value - currentBookingFeeOverrideChildTicketTotal
            Else
                bookingFeeOverride = Math.Floor(parentPackageTicket.BookingFeeOverride.Value / qty)
            End If
        End If

        Return bookingFeeOverride
    End Function

    ''' <summary>
    ''' True when every ticket has a non-empty Status, and also for an empty collection; the first
    ''' ticket with an empty Status gives False.
    ''' </summary>
    Friend ReadOnly Property SeatsOrdered() As Boolean
        Get
            Dim i As Integer
            Dim oTicket As Ticket
            For i = 0 To List.Count - 1
                oTicket = DirectCast(List(i), Ticket)
                Select Case oTicket.Status
                    Case ""
                        Return False
                End Select
            Next
            Return True
        End Get
    End Property

    ''' <summary>
    ''' An index past the end is ignored without error; a negative index passes the check and the
    ''' List access then throws. Only tickets whose Status is still empty can be removed.
    ''' </summary>
    Friend Sub Remove(Index As Integer)
        Dim oTicket As Ticket

        If Index <= List.Count - 1 Then
            oTicket = DirectCast(List(Index), Ticket)

            'Block the removal of a ticket if it has already been processed
            If oTicket.Status = "" Then
                List.RemoveAt(Index)
            Else
                Throw New System.Exception("CALREVEL: Cannot Remove a Ticket when booked at the Cinema")
            End If
        End If
    End Sub


    ''' <summary>
    ''' Removes regardless of Status, so it can drop tickets that Remove would refuse; it throws
    ''' only when the slot holds Nothing, and an index past the end is ignored.
    ''' </summary>
    Friend Sub RemoveExcludingStatusCheck(Index As Integer)
        Dim oTicket As Ticket

        If Index <= List.Count - 1 Then
            oTicket = DirectCast(List(Index), Ticket)
            If oTicket IsNot Nothing Then List.RemoveAt(Index) Else Throw New System.Exception("CALREVEL: Error removing ticket, the specified ticket does not exist.")
        End If
    End Sub

    ''' <summary>
    ''' Acts on the first ticket with the given id only: it is removed if its Status is empty,
    ''' otherwise an exception is thrown; later tickets with the same id are never reached, and no
    ''' match does nothing. Exit For ends the loop before the shifted indexes are read.
    ''' </summary>
    Friend Sub RemoveById(TicketId As Integer)
        Dim Idx As Integer
        Dim oTicket As Ticket

        For Idx = 0 To List.Count - 1
            oTicket = DirectCast(List(Idx), Ticket)
            If oTicket.TicketID = TicketId Then

                'Block the removal of a ticket if it has already been processed
                If oTicket.Status = "" Then
                    List.RemoveAt(Idx)
                    Exit For
                Else
                    Throw New System.Exception("CALREVEL: Cannot Remove a Ticket when booked at the Cinema")
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing rather than throwing for an index past the end; a negative index still
    ''' throws from the List access.
    ''' </summary>
    Default Public ReadOnly Property Item(Index As Integer) As Ticket
        Get
            If Index <= List.Count - 1 Then
                Return DirectCast(List(Index), Ticket)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Linear scan returning the first ticket with the id, or Nothing when none matches.
    ''' </summary>
    Public ReadOnly Property ItemById(TicketID As Integer) As Ticket
        Get
            Dim Idx As Integer
            For Idx = 0 To List.Count - 1
                If DirectCast(List(Idx), Ticket).TicketID = TicketID Then
                    Return DirectCast(List(Idx), Ticket)
                End If
            Next
            Return Nothing
        End Get
    End Property

#End Region

#Region " Friend Methods "
    ''' <summary>
    ''' Creates a collection with no parent Session; LoyaltyCheckBalanceTypeID then does nothing,
    ''' and CinemaId still has to be assigned before adds succeed.
    ''' </summary>
    Friend Sub New(UserId As String, SessionId As Integer, AppId As String, ConnectionString As String)
        Me.New(UserId, SessionId, AppId, Nothing, ConnectionString)
    End Sub

    ''' <summary>
    ''' A Nothing parent leaves moParent unset. Nothing is read from the database here; the caches
    ''' fill on the first add.
    ''' </summary>
    Friend Sub New(UserId As String, SessionId As Integer, AppId As String, Parent As Session, ConnectionString As String)
        If Parent IsNot Nothing Then
            moParent = Parent
        End If

        mnSessionId = SessionId
        msUserId = UserId
        msConfigUtilAppName = AppId          ' used locally for errormgr
        msConnectionString = ConnectionString
    End Sub
#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Returns the ticket type row for a code, reading the database only on a cache miss. The first
    ''' call sizes the cache to one slot and skips the search; later misses finish the search with
    ''' nIdx one past the last index, so ReDim Preserve adds exactly one slot for the new entry.
    ''' Example: slots 0–2 filled, a miss leaves nIdx at 3 and the cache grows to four slots. Any
    ''' failure returns the default structure.
    ''' </summary>
    Private Function GetTicketTypeData(TicketTypeCode As String) As structTicketType
        Dim oDN As New DataServices(msConfigUtilAppName, msConnectionString)
        Dim oDataSet As DataSet
        Dim oDataRow As DataRow
        Dim sError As String = ""
        Dim nIdx As Integer = 0
        Dim nSearchLimit As Integer = 0
        Dim bIsOK As Boolean = False

        Try
            With oDN
                'This Function conists of a number of project paths:
                '   1/ Check if structure cache of TicketType is established and use the cache if necessary
                '   2/ IF NOT: Connect to DB and read data into structure

                '1/ 
                'If first time in DB for Ticket Type
                bIsOK = True
                If mstructTicketTypes Is Nothing Then
                    ReDim mstructTicketTypes(0)
                    nIdx = 0
                    bIsOK = False
                End If

                'If More than 1 time in calling routine, try the cache first
                If bIsOK Then
                    nSearchLimit = mstructTicketTypes.GetUpperBound(0)
                    For nIdx = 0 To nSearchLimit
                        If mstructTicketTypes(nIdx).TicketTypeCode = TicketTypeCode Then
                            Return CType(mstructTicketTypes(nIdx), structTicketType)
                        End If
                    Next
                End If
                ' Must run before the slot at nIdx is written below.
                ReDim Preserve mstructTicketTypes(nIdx)

                '2/ 
                'IF we failed to find the data in the cache then connect to DB and fetch it
                If Not .EstablishConnection(sError) Then
                    Utility.ErrorMgr(AppId.WEB_CLIENT, "Failed to Connect to DB" + sError, CLASSNAME + "GetTicketTypeData", msConfigUtilAppName)
                    Return Nothing
                End If

                ' The query is keyed by cinema and session from the fields, while the cache is
                ' keyed by code alone.
                oDataSet = .GetTicketTypeDetail(msCinemaId, mnSessionId, TicketTypeCode, sError)
                If oDataSet Is Nothing Then
                    Return Nothing
                Else
                    If oDataSet.Tables(0).Rows.Count < 1 Then
                        Return Nothing
                    Else
                        oDataRow = oDataSet.Tables(0).Rows(0)
                        If oDataRow Is Nothing Then
                            Return Nothing
                        Else
                            'Fill Data Into Cache
                            mstructTicketTypes(nIdx).TicketTypeCode = TicketTypeCode
                            mstructTicketTypes(nIdx).TicketTypeHOPK = CType(oDataRow("HOPK"), String)
                            mstructTicketTypes(nIdx).Description = CType(oDataRow("Price_strTicket_Type_Description"), String)
                            mstructTicketTypes(nIdx).AltDescription = CType(oDataRow("Price_strTicket_Type_Description_2"), String)
                            ' Only the exact value "Y" counts as True; anything else, including
                            ' "N", gives False.
                            mstructTicketTypes(nIdx).IsChildTicket = CType(IIf(oDataRow("Price_strChild_Ticket") = "Y", True, False), Boolean)
                            mstructTicketTypes(nIdx).IsTicketPackage = CType(IIf(oDataRow("Price_strPackage") = "Y", True, False), Boolean)
                            Return mstructTicketTypes(nIdx)
                        End If
                    End If
                End If
            End With

        Catch ex As Exception
            Utility.ErrorMgr(AppId.WEB_CLIENT, ex.Message.ToString(), CLASSNAME + "GetTicketTypeData", msConfigUtilAppName)
            Return Nothing
        Finally
            If oDN IsNot Nothing Then
                With oDN
                    .Dispose()
                    oDN = Nothing
                End With
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns a package definition from the cache or, on a miss, from the package detail rows,
    ''' growing the cache the same way as GetTicketTypeData. Each row becomes one PackageItems
    ''' entry, resized one row at a time. With no rows nothing is written to the new slot, so the
    ''' returned value has ParentTicketTypeCode Nothing and Add rejects the package.
    ''' </summary>
    Private Function GetTicketPackageData(TicketTypeCode As String) As structPackage
        Dim nCounter As Integer
        Dim oDN As New DataServices(msConfigUtilAppName, msConnectionString)
        Dim oDataSet As DataSet
        Dim oDataRow As DataRow
        Dim sError As String
        Dim nIdx As Integer = 0
        Dim nSearchLimit As Integer = 0
        Dim oPackageItem As structPackageItem
        Dim bIsOK As Boolean = False

        Try
            With oDN
                'If First time in DB for Ticket Package
                bIsOK = True
                If mstructPackages Is Nothing Then
                    ReDim mstructPackages(0)
                    nIdx = 0
                    bIsOK = False
                End If

                'If More than 1 time in calling routine, try the cache first
                If bIsOK Then
                    nSearchLimit = mstructPackages.GetUpperBound(0)
                    For nIdx = 0 To nSearchLimit
                        If mstructPackages(nIdx).ParentTicketTypeCode = TicketTypeCode Then
                            Return CType(mstructPackages(nIdx), structPackage)
                        End If
                    Next
                End If
                ReDim Preserve mstructPackages(nIdx)

                'IF we failed to find the data in the cache then connect to DB and fetch it
                If Not .EstablishConnection(sError) Then
                    Utility.ErrorMgr(AppId.WEB_CLIENT, "Failed to Connect to DB" + sError, CLASSNAME + "GetTicketPackageData", msConfigUtilAppName)
                    Return Nothing
                End If

                oDataSet = .GetTicketPackageDetail(msCinemaId, mnSessionId, TicketTypeCode, sError)
                If oDataSet Is Nothing Then
                    Utility.ErrorMgr(AppId.WEB_CLIENT, "Could Not Find Ticket Package", CLASSNAME + "GetTicketPackageData", msConfigUtilAppName)
                    Return Nothing
                End If


                ' -1 means no rows yet; each row increments it first, so the first row lands at
                ' index 0 and the final value is the last item's index.
                nCounter = -1 'no packages returned- New logic to ensure that the LAST ticket in package gets the fractional divisor of ticket fees
                For Each oDataRow In oDataSet.Tables(0).Rows
                    nCounter += 1 'No. of items in package
                    ReDim Preserve mstructPackages(nIdx).PackageItems(nCounter)

                    'Load the PackageItem Into the Cache
                    oPackageItem = New structPackageItem
                    oPackageItem.ParentTicketTypeCode = TicketTypeCode
                    oPackageItem.Type = oDataRow("PPack_strType")
                    ' Price per unit is price-each plus surcharge, e.g. 1200 + 150 = 1350 cents.
                    oPackageItem.PriceInCents = Utility.Nz(oDataRow("PPack_intPriceEach"), 0) + Utility.Nz(oDataRow("PPack_intSurcharge"), 0)
                    oPackageItem.Qty = oDataRow("PPack_intQuantity")
                    oPackageItem.SalesTaxCode = oDataRow("STax_strCode")
                    ' Rows of any other type keep Code and descriptions as Nothing; the Select
                    ' Case in Add then skips them.
                    Select Case oPackageItem.Type
                        Case "T"
                            oPackageItem.Code = oDataRow("TType_strCode")
                            oPackageItem.Description = oDataRow("Price_strDescription")
                            oPackageItem.AltDescription = oDataRow("Price_strDescriptionAlt")
                        Case "I"
                            oPackageItem.Code = oDataRow("Item_strItemId")
                            oPackageItem.Description = oDataRow("Item_strItemDescription")
                            oPackageItem.AltDescription = oDataRow("Item_strItemDescriptionAlt")
                    End Select

                    mstructPackages(nIdx).ParentTicketTypeCode = TicketTypeCode
                    mstructPackages(nIdx).PackageItems(nCounter) = oPackageItem
                Next
                Return mstructPackages(nIdx)

            End With

        Catch ex As Exception
            Utility.ErrorMgr(AppId.WEB_CLIENT, ex.Message.ToString(), CLASSNAME + "GetTicketPackageData", msConfigUtilAppName)
            Return Nothing
        Finally
            If Not oDN Is Nothing Then
                With oDN
                    .Dispose()
                    oDN = Nothing
                End With
            End If
        End Try

    End Function

    ''' <summary>
    ''' Next package group number for this user: the larger of the highest group number in
    ''' tblOrderTicket and in tblOrderInventory, raised to any higher number on a package ticket
    ''' already in the list, plus 1. Example: 3, 5 and an in-list package group 6 give 7. Any
    ''' failure returns 0, which Add treats as invalid.
    ''' </summary>
    Private Function GetNextPackageGroupNo() As Integer
        Dim nPackageGroupNo As Integer = 0
        Dim oDS As New DataServices(msConfigUtilAppName, msConnectionString)
        Dim sSQL As String
        Dim oValue As Object
        Dim oTicket As Ticket
        Dim nItemProcessing As Integer
        Dim sError As String = ""

        Try
            With oDS
                'Connect to the DB
                If Not .EstablishConnection(sError) Then
                    Utility.ErrorMgr(AppId.WEB_CLIENT, "Failed to Connect to DB" + sError, CLASSNAME + "GetNextPackageGroupNo", msConfigUtilAppName)
                    Return 0
                End If

                'Fetch Last Used PackageGroupNo for this UserId
                sSQL = "SELECT MAX(OrderT_intPackageGroupNo) FROM tblOrderTicket WHERE Order_strUserId=" & DataServices.SQLStr(msUserId)
                oValue = .GetScalar(sSQL, sError)
                ' A Nothing scalar is treated as a failure, not as an empty table.
                If oValue Is Nothing Then
                    Utility.ErrorMgr(AppId.WEB_CLIENT, "Could Not Generate Next PackageGroupNo", CLASSNAME + "GetNextPackageGroupNo", msConfigUtilAppName)
                    Return 0
                Else
                    nPackageGroupNo = CType(Utility.Nz(oValue, 0), Integer)
                End If
                sSQL = "SELECT MAX(OrderI_intPackageGroupNo) FROM tblOrderInventory WHERE Order_strUserId=" & DataServices.SQLStr(msUserId)
                oValue = .GetScalar(sSQL, sError)
                If oValue Is Nothing Then
                    Utility.ErrorMgr(AppId.WEB_CLIENT, "Could Not Generate Next PackageGroupNo", CLASSNAME + "GetNextPackageGroupNo", msConfigUtilAppName)
                    Return 0
                Else
                    If CType(Utility.Nz(oValue, 0), Integer) > nPackageGroupNo Then
                        nPackageGroupNo = CType(Utility.Nz(oValue, 0), Integer)
                    End If
                End If

                ' Includes package tickets already held in this list, so their numbers are not
                ' handed out again.
                For nItemProcessing = 0 To List.Count - 1
                    oTicket = DirectCast(List(nItemProcessing), Ticket)
                    If oTicket.IsTicketPackage Then
                        If oTicket.PackageGroupNo > nPackageGroupNo Then
                            nPackageGroupNo = oTicket.PackageGroupNo
                        End If
                    End If
                Next

                'Increment Current PackageGroupNo and return it's value as the Next Number
                GetNextPackageGroupNo = nPackageGroupNo + 1
            End With

        Catch ex As Exception
            Utility.ErrorMgr(AppId.WEB_CLIENT, ex.Message.ToString(), CLASSNAME + "GetNextPackageGroupNo", msConfigUtilAppName)
            Return 0
        Finally
            If Not oDS Is Nothing Then
                oDS.Dispose()
                oDS = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Finds the first loyalty ticket type whose Calrevel id matches and fills in the balance
    ''' type, recognition, points cost and booking-fee conversion values. An empty
    ''' LoyaltyRecognitionID, or a LoyaltyRecognitionSequence of 0, matches any value. When
    ''' there is no parent, or no entry matches, every ByRef argument keeps the value it had on
    ''' entry.
    ''' </summary>
    Private Sub LoyaltyCheckBalanceTypeID(LoyaltyCalrevelId As String, ByRef TickPriceCents As Integer, ByRef LoyaltyBalanceTypeID As String,
                            ByRef LoyaltyRecognitionID As String, ByRef LoyaltyPointsCost As Decimal, ByRef BookingFeePointsConversionRate As String, ByRef BookingFeeRecognitionId As String, ByRef LoyaltyRecognitionSequence As Integer, IsLoyaltyAdjustedPrice As Boolean)

        Dim PriceInCurrency As Decimal = 0
        Dim loyaltyTicketType As Calrevel.Loyalty.Interpreter.TicketType
        Dim LoyaltySessionId As String = ""

        '  We have a ticket Id ( which is the loyalty calrevel id )  and it must match against the list of loyalty ticket types
        If moParent IsNot Nothing Then
            ' The list is read fresh on each call rather than from a cache; the member data comes
            ' from the object reached through moParent.Parent.Parent.
            Dim listOfLoyaltyTicketTypes As IEnumerable(Of Calrevel.Loyalty.Interpreter.TicketType)
            Dim ds = New DataServices(msConfigUtilAppName, msConnectionString)
            listOfLoyaltyTicketTypes = ds.GetTicketTypeListForLoyaltyMember(moParent.Parent.Parent.LoyaltyMemberData, Parent.CinemaId, Parent.SessionId)
            ds.Dispose()

            For Each loyaltyTicketType In listOfLoyaltyTicketTypes
                If loyaltyTicketType.CalrevelID = LoyaltyCalrevelId And (String.IsNullOrEmpty(LoyaltyRecognitionID) Or loyaltyTicketType.RecognitionID = LoyaltyRecognitionID) And (loyaltyTicketType.SequenceNumber = LoyaltyRecognitionSequence Or LoyaltyRecognitionSequence = 0) Then
                    ' Converts cents to currency units only for a positive price; 1250 becomes
                    ' 12.5, while 0 or a negative price leaves 0 for the points and display price
                    ' calculations.
                    If TickPriceCents > 0 Then
                        PriceInCurrency = TickPriceCents / 100
                    End If
                    LoyaltyBalanceTypeID = loyaltyTicketType.BalanceTypeID
                    LoyaltyRecognitionID = loyaltyTicketType.RecognitionID
                    LoyaltyRecognitionSequence = loyaltyTicketType.SequenceNumber

                    ' Booking fee conversion values are cleared when the type does not convert, so
                    ' values the caller passed in do not survive a match.
                    If loyaltyTicketType.ConvertBookingFeeToPoints Then
                        BookingFeePointsConversionRate = CStr(loyaltyTicketType.BookingFeePointsConversionRate)
                        BookingFeeRecognitionId = loyaltyTicketType.BookingFeeRecognitionId
                    Else
                        BookingFeePointsConversionRate = ""
                        BookingFeeRecognitionId = ""
                    End If


                    ' Points cost is computed from the currency price before the price itself may
                    ' be replaced below.
                    LoyaltyPointsCost = loyaltyTicketType.CalcPointsCost(PriceInCurrency)
                    ' With IsLoyaltyAdjustedPrice True the caller's price stays; otherwise the
                    ' display price is converted back to cents, e.g. 10.5 becomes 1050.
                    If Not IsLoyaltyAdjustedPrice Then TickPriceCents = loyaltyTicketType.CalcDisplayPrice(PriceInCurrency) * 100
                    ' The first matching entry wins.
                    Exit For
                End If
            Next
        End If
    End Sub

#End Region

End Class
#End Region
