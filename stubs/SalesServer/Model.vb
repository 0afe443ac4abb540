' Sales Server stand-in: the state it keeps in memory: seat plans per session (seats free, held
' by a transaction, sold to a booking), open transactions with their tickets, concessions,
' booking fees, deliveries and payments, completed bookings (with their transaction numbers),
' refund transactions, the payment host's ledger and gift cards, registered workstations.
Namespace Calrevel.Stubs.SalesServer

    Public Class SeatState
        Public RowIndex As Integer          ' 0-based, row A = 0
        Public ColumnIndex As Integer       ' 0-based
        Public RowName As String
        Public SeatNumber As String
        Public HeldBy As String = ""        ' TransIdTemp holding the seat
        Public SoldTo As Integer            ' booking number, 0 when not sold
        Public GroupHeldBy As String = ""   ' group booking id whose seats are reserved for the group
        Public Broken As Boolean
        Public House As Boolean

        Public ReadOnly Property GridRowId As Integer
            Get
                Return RowIndex + 1
            End Get
        End Property

        Public ReadOnly Property GridColumn As Integer
            Get
                Return ColumnIndex + 1
            End Get
        End Property

        Public ReadOnly Property IsFree As Boolean
            Get
                Return HeldBy = "" AndAlso SoldTo = 0 AndAlso Not Broken AndAlso Not House
            End Get
        End Property
    End Class

    Public Class SeatMap
        Public Session As SessionInfo
        Public Screen As ScreenInfo
        Public Seats As New List(Of SeatState)
        ''' <summary>Seats sold or held in a session without allocated seating.</summary>
        Public UnallocatedTaken As Integer

        Public Sub New(session As SessionInfo, screen As ScreenInfo, catalogue As Catalogue)
            Me.Session = session
            Me.Screen = screen
            For i As Integer = 0 To screen.SeatCount - 1
                Dim r As Integer = i \ Catalogue.SEATS_PER_ROW
                Dim c As Integer = i Mod Catalogue.SEATS_PER_ROW
                Seats.Add(New SeatState With {.RowIndex = r, .ColumnIndex = c, .RowName = catalogue.RowName(r), .SeatNumber = CStr(c + 1)})
            Next
        End Sub

        Public Function Find(rowIndex As Integer, columnIndex As Integer) As SeatState
            Return Seats.FirstOrDefault(Function(s) s.RowIndex = rowIndex AndAlso s.ColumnIndex = columnIndex)
        End Function

        Public ReadOnly Property Capacity As Integer
            Get
                Return Seats.Count
            End Get
        End Property

        Public ReadOnly Property SeatsAvailable As Integer
            Get
                If Session.AllocatedSeating Then Return Seats.Where(Function(s) s.IsFree AndAlso s.GroupHeldBy = "").Count()
                Return Math.Max(0, Capacity - UnallocatedTaken)
            End Get
        End Property
    End Class

    Public Class TxnTicket
        Public Sequence As Integer
        Public SessionId As Integer
        Public TicketTypeCode As String
        Public Description As String = ""
        Public DescriptionAlt As String = ""
        Public ParentTicketTypeCode As String = ""
        Public ParentDescription As String = ""
        Public PackageGroupNo As Integer
        Public PriceCents As Integer
        Public DiscountRptCode As String = ""
        Public DiscountValue As Integer
        Public VoucherBarcode As String = ""
        Public RecognitionId As String = ""
        Public PointsCost As Decimal
        Public BookingFeePointsRate As Decimal  ' points a currency unit of its booking fee costs
        Public MemberCard As String = ""
        Public Seat As SeatState
        ''' <summary>"" active, "R" refunded, "C" cancelled (removed from a booking).</summary>
        Public Status As String = ""
        ''' <summary>"" none, "NC"/"C" refunded in a prior-day refund (uncollected/collected).</summary>
        Public HistoricalRefundType As String = ""
        Public Collected As DateTime?
        Public TaxCode As String = ""
    End Class

    Public Class TxnItem
        Public Sequence As Integer
        Public ItemId As String
        Public Description As String = ""
        Public DescriptionAlt As String = ""
        Public Quantity As Integer
        Public PriceEach As Integer
        Public ParentTicketTypeCode As String = ""
        Public PackageGroupNo As Integer
        Public IsBookingFee As Boolean
        Public IsTicketFee As Boolean           ' the cinema's per-ticket booking fee
        Public PointsCost As Decimal            ' points paid for its discount
        Public DeliveryId As String = ""
        Public PromoCode As String = ""
        Public Status As String = ""
        Public HistoricalRefundType As String = ""
        Public Collected As DateTime?
        Public TaxCode As String = ""
        Public Barcode As String = ""

        Public ReadOnly Property Value As Integer
            Get
                Return Quantity * PriceEach
            End Get
        End Property
    End Class

    Public Class TxnPayment
        Public Sequence As Integer
        Public TypeCode As String = ""      ' pay type code or category (CREDIT, CASH, GIFTCARD...)
        Public Description As String = ""
        Public CardNumber As String = ""    ' as the client sent it
        Public CardToken As String = ""
        Public CardType As String = ""
        Public CardExpiry As String = ""    ' yyyyMM
        Public CardName As String = ""
        Public AmountCents As Integer       ' negative for refunds and voids
        Public AuthCode As String = ""
        Public Stamp As DateTime = DateTime.Now
        Public Workstation As String = ""
    End Class

    Public Class Txn
        Public TransIdTemp As String
        Public ClientId As String
        Public Workstation As String = ""
        Public SalesChannel As String = ""
        Public CreatedAt As DateTime = DateTime.Now
        Public LastTouched As DateTime = DateTime.Now
        ''' <summary>"O" open, "C" completed, "X" cancelled.</summary>
        Public State As String = "O"
        Public Tickets As New List(Of TxnTicket)
        Public Items As New List(Of TxnItem)
        Public Deliveries As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Payments As New List(Of TxnPayment)
        Public PaymentLog As New List(Of String)
        Public NextSequence As Integer = 1
        Public NextPackageGroup As Integer = 1
        Public MemberNo As String = ""
        Public MemberCard As String = ""
        Public MemberName As String = ""
        Public BizPartner As String = ""
        Public OfflineTransNo As String = ""
        ''' <summary>Booking and transaction numbers, given by GetTransactionRefEx (or TransComplete).</summary>
        Public BookingNumber As Integer
        Public BookingId As String = ""
        Public BookingRef As String = ""
        Public TransNumber As Integer
        ''' <summary>"N" paid, "Y" unpaid, "UC" confirmed unpaid (GetTransactionRefEx).</summary>
        Public BookingMode As String = "N"
        Public PaymentStartingValue As Integer = -1
        Public PaymentConfirmed As Boolean
        Public CustomerName As String = ""
        Public CustomerPhone As String = ""
        Public CustomerEmail As String = ""
        Public PickupName As String = ""
        Public Comments As String = ""
        ''' <summary>Booking this transaction edits (TransNew as an addition to a booking).</summary>
        Public EditBookingNumber As Integer
        Public PendingBookingRemovals As New List(Of Integer)
        Public GroupBookingId As String = ""
        Public LanguageTag As String = ""
        Public PrintItems As Integer

        Public Function NewSequence() As Integer
            NextSequence += 1
            Return NextSequence - 1
        End Function

        Public ReadOnly Property ActiveTickets As IEnumerable(Of TxnTicket)
            Get
                Return Tickets.Where(Function(t) t.Status = "")
            End Get
        End Property

        Public ReadOnly Property ActiveItems As IEnumerable(Of TxnItem)
            Get
                Return Items.Where(Function(i) i.Status = "")
            End Get
        End Property

        Public ReadOnly Property TicketTotal As Integer
            Get
                Return ActiveTickets.Sum(Function(t) t.PriceCents)
            End Get
        End Property

        Public ReadOnly Property ConcessionTotal As Integer
            Get
                Return ActiveItems.Where(Function(i) Not i.IsBookingFee).Sum(Function(i) i.Value)
            End Get
        End Property

        Public ReadOnly Property BookingFeeTotal As Integer
            Get
                Return ActiveItems.Where(Function(i) i.IsBookingFee).Sum(Function(i) i.Value)
            End Get
        End Property

        Public ReadOnly Property PaidTotal As Integer
            Get
                Return Payments.Sum(Function(p) p.AmountCents)
            End Get
        End Property
    End Class

    Public Class Booking
        Public BookingNumber As Integer
        Public BookingId As String
        Public TransNumber As Integer
        ''' <summary>"P" paid, "U" unpaid, "C" cancelled, "R" fully refunded.</summary>
        Public Status As String
        Public BookedAt As DateTime = DateTime.Now
        Public Txn As Txn
        Public CollectedAt As DateTime?
        Public ItemsPrinted As Integer
        ''' <summary>Group booking id when this (unpaid) booking holds seats for a group.</summary>
        Public GroupBookingId As String = ""

        Public ReadOnly Property ValueCents As Integer
            Get
                Return Txn.ActiveTickets.Sum(Function(t) t.PriceCents) + Txn.ActiveItems.Sum(Function(i) i.Value)
            End Get
        End Property
    End Class

    ''' <summary>A transaction of its own made by a prior-day refund (its reference is the original number).</summary>
    Public Class RefundTransaction
        Public TransNumber As Integer
        Public Reference As Integer
        Public Stamp As DateTime = DateTime.Now
        Public Workstation As String = ""
        Public SalesChannel As String = ""
        Public Tickets As New List(Of TxnTicket)
        Public Items As New List(Of TxnItem)
        Public Payments As New List(Of TxnPayment)
    End Class

    Public Class ClientInfo
        Public ClientId As String
        Public Workstation As String = ""
        Public Program As String = ""
        Public ClientClass As String = ""
        Public RegisteredAt As DateTime = DateTime.Now
    End Class

End Namespace
