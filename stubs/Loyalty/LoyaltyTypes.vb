' Stand-in for the maker's loyalty interpreter library (namespace Calrevel.Loyalty.Interpreter):
' the member and its recognitions (ticket types, concessions, discounts, advance booking),
' balances, messages, transactions, search details, reference data and the list filters.
' Written from src/'s callers (Order's loyalty, booking and wallet pieces, Order_Methods,
' DataServices.TicketTypes/ShowtimesAndConcessions/LoyaltyQueries, Tickets, Session).
' Members that src only reads are plain properties; the Get*ForMember queries filter for real.
' The XML form of these objects is in LoyaltyXml.vb (shared with the Sales Server's loyalty desk).
Imports System.Globalization

Namespace Calrevel.Loyalty.Interpreter

    ''' <summary>A loyalty member as the loyalty system returns it.</summary>
    Public Class LoyaltyMember

        ''' <summary>Sort orders of the Get*ForMember lists: Sequence and Ascending by SequenceNumber,
        ''' Descending by SequenceNumber from the highest.</summary>
        Public Enum SortType
            Sequence = 0
            Ascending = 1
            Descending = 2
        End Enum

        Public Property MemberID As String = ""
        Public Property CardNumber As String = ""
        Public Property ClubID As String = ""
        Public Property ClubName As String = ""
        Public Property UserName As String = ""
        ''' <summary>Set by the caller for a login or a join; the loyalty system never sends it back.</summary>
        Public Property Password As String = ""
        Public Property Email As String = ""
        Public Property Title As String = ""
        Public Property FirstName As String = ""
        Public Property LastName As String = ""
        Public Property Gender As String = ""
        Public Property DateOfBirth As Date = Date.MinValue
        Public Property HomePhone As String = ""
        Public Property MobilePhone As String = ""
        Public Property Address1 As String = ""
        Public Property Address2 As String = ""
        Public Property City As String = ""
        Public Property State As String = ""
        Public Property ZipCode As String = ""
        Public Property PreferredCinemaId As String = ""
        Public Property ContactByEmail As Boolean
        Public Property IsActivated As Boolean = True
        Public Property IsBannedFromMakingUnpaidBookings As Boolean
        Public Property ExpiryDate As Date = Date.MinValue
        Public Property MemberLevel As String = ""
        ''' <summary>The welcome page of the member (an HTML document with a body).</summary>
        Public Property DisplayHTML As String = ""

        Private _fullName As String = ""
        ''' <summary>The name as given, else first and last name.</summary>
        Public Property FullName As String
            Get
                If Not String.IsNullOrEmpty(_fullName) Then Return _fullName
                Return (FirstName & " " & LastName).Trim()
            End Get
            Set(value As String)
                ' A name equal to first and last name is not kept, so that it follows them.
                _fullName = If(value = (FirstName & " " & LastName).Trim(), "", If(value, ""))
            End Set
        End Property

        Public Property BalanceList As New List(Of BalanceType)
        Public Property MessageList As New List(Of Message)
        Public Property TicketTypeList As New List(Of TicketType)
        Public Property ConcessionList As New List(Of Concession)
        Public Property DiscountList As New List(Of Discount)
        Public Property AdvanceBookingList As New List(Of AdvanceBooking)

        ''' <summary>Discounts offered at the given sale time.</summary>
        Public Function GetDiscountListForSaleTime(saleTime As Date) As List(Of Discount)
            Return DiscountList.Where(Function(d) d.IsOnSaleAt(saleTime)).OrderBy(Function(d) d.SequenceNumber).ToList()
        End Function

        ''' <summary>Ticket types the member may buy for a session starting at sessionStart, sold at
        ''' saleTime, at the given cinema site, chain (cinema operator), movie and format.</summary>
        Public Function GetTicketTypeListForMember(sessionStart As Date, saleTime As Date, cinemaSite As String, chainCode As String,
                                                   movieCode As String, formatCode As String, sort As SortType) As List(Of TicketType)
            Dim hits = TicketTypeList.Where(Function(t) t.IsOnSaleAt(saleTime) AndAlso t.IsForSessionAt(sessionStart) AndAlso t.QtyAvailable > 0 AndAlso
                                                t.AppliesTo(cinemaSite, chainCode, movieCode, formatCode))
            Return Sorted(hits, sort)
        End Function

        ''' <summary>Advance booking rights that apply at the given cinema site, chain, movie and format.</summary>
        Public Function GetAdvanceBookingListForMember(cinemaSite As String, chainCode As String, movieCode As String, formatCode As String) As List(Of AdvanceBooking)
            Return AdvanceBookingList.Where(Function(a) a.IsOnSaleAt(Date.Now) AndAlso a.AppliesTo(cinemaSite, chainCode, movieCode, formatCode)).ToList()
        End Function

        ''' <summary>Concession rewards on offer for the filters (an ArrayList of Concession).</summary>
        Public Function GetConcessionListForMember(filters As GetConcessionListFilters) As ArrayList
            If filters Is Nothing Then filters = New GetConcessionListFilters()
            Dim hits = ConcessionList.Where(Function(c) c.IsOnSaleAt(filters.SaleDateTime) AndAlso c.QtyAvailable > 0 AndAlso
                                                c.AppliesTo(filters.CinemaSite, filters.CinemaOperator, filters.MovieCode, filters.FormatCode))
            Return New ArrayList(Sorted(hits, filters.Sort))
        End Function

        ''' <summary>The largest extra seating time of the member's advance booking rights, else 0.</summary>
        Public Function GetMaxAdvanceSeatingTimeInMins() As Integer
            Dim live = AdvanceBookingList.Where(Function(a) a.IsOnSaleAt(Date.Now)).ToList()
            If live.Count = 0 Then Return 0
            Return live.Max(Function(a) a.AdvanceSeatingTimeInMinutes)
        End Function

        ''' <summary>The balance of the given type, or Nothing.</summary>
        Public Function GetBalance(balanceTypeId As String) As BalanceType
            Return BalanceList.FirstOrDefault(Function(b) String.Equals(b.BalanceTypeID, balanceTypeId, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Shared Function Sorted(Of T As RecognitionItem)(items As IEnumerable(Of T), sort As SortType) As List(Of T)
            If sort = SortType.Descending Then Return items.OrderByDescending(Function(i) i.SequenceNumber).ToList()
            Return items.OrderBy(Function(i) i.SequenceNumber).ToList()
        End Function
    End Class

    ''' <summary>A points balance of the member. PointsUsedRecognition is what the current order
    ''' would spend; PointsRemaining what is left after it.</summary>
    Public Class BalanceType
        Public Property BalanceTypeID As String = ""
        Public Property Name As String = ""
        Public Property PointsBalance As Decimal
        Public Property PointsUsedRecognition As Decimal
        Public ReadOnly Property PointsRemaining As Decimal
            Get
                Return PointsBalance - PointsUsedRecognition
            End Get
        End Property
    End Class

    ''' <summary>A message for the member (welcome text, offers).</summary>
    Public Class Message
        Public Property MessageID As String = ""
        Public Property RecognitionID As String = ""
        Public Property MessageText As String = ""
    End Class

    ''' <summary>What every recognition (a right the member holds) has: where and when it applies,
    ''' how it prices an item and what it costs in points.</summary>
    Public MustInherit Class RecognitionItem
        Public Property RecognitionID As String = ""
        ''' <summary>The Calrevel code of the item it applies to (ticket type, concession item, discount code).</summary>
        Public Property CalrevelID As String = ""
        Public Property Name As String = ""
        Public Property NameAlt As String = ""
        Public Property Description As String = ""
        Public Property DescriptionAlt As String = ""
        Public Property MessageText As String = ""
        Public Property QtyAvailable As Decimal = 1
        Public Property SequenceNumber As Integer
        Public Property BalanceTypeID As String = ""
        ''' <summary>"fixed price" (Price is the price), "discount amount" (Price off), "discount percent"
        ''' (Price percent off), "discount convert points" or "" (full price).</summary>
        Public Property PriceType As String = ""
        Public Property Price As Decimal
        ''' <summary>Points cost = PointsCost + PointsPerCurrencyUnit * price.</summary>
        Public Property PointsCost As Decimal
        Public Property PointsPerCurrencyUnit As Decimal
        ''' <summary>Sale window (Date.MinValue: open).</summary>
        Public Property AvailableFrom As Date = Date.MinValue
        Public Property AvailableTo As Date = Date.MinValue
        ''' <summary>Session start window (Date.MinValue: open).</summary>
        Public Property SessionFrom As Date = Date.MinValue
        Public Property SessionTo As Date = Date.MinValue
        ''' <summary>Comma lists; empty means every site, chain, movie or format.</summary>
        Public Property CinemaSites As String = ""
        Public Property CinemaOperators As String = ""
        Public Property MovieCodes As String = ""
        Public Property FormatCodes As String = ""

        Public Function CalcDisplayPrice(price As Decimal) As Decimal
            Select Case If(PriceType, "").Trim().ToLowerInvariant()
                Case "fixed price" : Return Me.Price
                Case "discount amount" : Return Math.Max(0D, price - Me.Price)
                Case "discount percent" : Return Math.Round(price * (1D - Me.Price / 100D), 2)
                Case Else : Return price
            End Select
        End Function

        Public Function CalcPointsCost(price As Decimal) As Decimal
            Return Math.Round(PointsCost + PointsPerCurrencyUnit * price, 2)
        End Function

        Public Function IsOnSaleAt(saleTime As Date) As Boolean
            Return InWindow(saleTime, AvailableFrom, AvailableTo)
        End Function

        Public Function IsForSessionAt(sessionStart As Date) As Boolean
            Return InWindow(sessionStart, SessionFrom, SessionTo)
        End Function

        Public Function AppliesTo(site As String, chain As String, movie As String, format As String) As Boolean
            Return InList(CinemaSites, site) AndAlso InList(CinemaOperators, chain) AndAlso InList(MovieCodes, movie) AndAlso InList(FormatCodes, format)
        End Function

        Private Shared Function InWindow(t As Date, fromDate As Date, toDate As Date) As Boolean
            Return (fromDate = Date.MinValue OrElse t >= fromDate) AndAlso (toDate = Date.MinValue OrElse t <= toDate)
        End Function

        Private Shared Function InList(list As String, value As String) As Boolean
            If String.IsNullOrWhiteSpace(list) Then Return True
            Return list.Split(","c).Any(Function(s) String.Equals(s.Trim(), If(value, "").Trim(), StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    ''' <summary>A ticket type the member may buy (a ticket recognition).</summary>
    Public Class TicketType
        Inherits RecognitionItem
        Public Property ConvertBookingFeeToPoints As Boolean
        Public Property BookingFeePointsConversionRate As Decimal
        Public Property BookingFeeRecognitionId As String = ""

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim o = TryCast(obj, TicketType)
            Return o IsNot Nothing AndAlso o.RecognitionID = RecognitionID AndAlso o.CalrevelID = CalrevelID AndAlso o.SequenceNumber = SequenceNumber
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return (If(RecognitionID, "") & "|" & If(CalrevelID, "") & "|" & SequenceNumber.ToString(CultureInfo.InvariantCulture)).GetHashCode()
        End Function
    End Class

    ''' <summary>A concession reward of the member (also the reward items it can redeem).</summary>
    Public Class Concession
        Inherits RecognitionItem
        ''' <summary>The last date the reward can be had (Date.MaxValue when open-ended).</summary>
        Public Function GetLatestDateAvail() As Date
            Return If(AvailableTo = Date.MinValue, Date.MaxValue, AvailableTo)
        End Function
    End Class

    ''' <summary>A discount the member may use (e.g. paying with points).</summary>
    Public Class Discount
        Inherits RecognitionItem
        Public Function GetPriceType() As String
            Return If(PriceType, "")
        End Function
    End Class

    ''' <summary>A right to book (and to be seated) earlier than the public.</summary>
    Public Class AdvanceBooking
        Inherits RecognitionItem
        Public Property AdvanceBookingTimeInMinutes As Integer
        Public Property AdvanceSeatingTimeInMinutes As Integer
    End Class

    ''' <summary>One entry of the member's points history.</summary>
    Public Class MemberTransaction
        Public Property TransactionID As String = ""
        Public Property TransactionDate As Date
        ''' <summary>EARN, REDEEM or ADJUST.</summary>
        Public Property TransactionType As String = ""
        Public Property Description As String = ""
        Public Property CinemaId As String = ""
        Public Property BalanceTypeID As String = ""
        ''' <summary>Points added (positive) or spent (negative).</summary>
        Public Property Points As Decimal
        Public Property BalanceAfter As Decimal
        Public Property RecognitionID As String = ""
        Public Property Quantity As Decimal
    End Class

    ''' <summary>What to search members by; empty fields are not used.</summary>
    Public Class MemberSearchDetails
        Public Property FirstName As String = ""
        Public Property LastName As String = ""
        Public Property HomePhone As String = ""
        Public Property Email As String = ""
        Public Property UserName As String = ""
        Public Property CardNumber As String = ""
        Public Property ReturnFormat As String = ""
        Public Property CustomerLanguageTag As String = ""
    End Class

    ''' <summary>The members a search found.</summary>
    Public Class MemberDetailsList
        Inherits List(Of LoyaltyMember)
    End Class

    ''' <summary>Filters of LoyaltyMember.GetConcessionListForMember.</summary>
    Public Class GetConcessionListFilters
        Public Property SaleDateTime As Date = Date.Now
        Public Property CinemaSite As String = ""
        Public Property CinemaOperator As String = ""
        Public Property MovieCode As String = ""
        Public Property FormatCode As String = ""
        Public Property Sort As LoyaltyMember.SortType = LoyaltyMember.SortType.Sequence
    End Class

    ''' <summary>A code and its name in a reference list.</summary>
    Public Class ReferenceItem
        Public Property Code As String = ""
        Public Property Name As String = ""
    End Class

    ''' <summary>The loyalty system's base data: clubs, balance types, titles, genders, genres, cinemas.</summary>
    Public Class LoyaltyReferenceData
        ''' <summary>Set by the caller: the POS type the data was loaded for.</summary>
        Public Property PosType As String
        Public Property Clubs As New List(Of ReferenceItem)
        Public Property BalanceTypes As New List(Of ReferenceItem)
        Public Property Titles As New List(Of ReferenceItem)
        Public Property Genders As New List(Of ReferenceItem)
        Public Property Genres As New List(Of ReferenceItem)
        Public Property CinemaSites As New List(Of ReferenceItem)
    End Class

End Namespace
