' Stand-in for the maker's seat-layout library (namespace Calrevel.SalesServer.Client.Seating):
' SalesServerSeatLayoutParser, SalesServerSeatLayoutParserSettings and the Theatre model that
' Session.GetSeatingModel returns (Session.vb:1241-1267). It parses the seat data and area
' summary that the Sales Server stand-in (stubs/SalesServer) returns for GetLayoutData,
' GetSessionSeatData (typed and ExecVSSCmd).
'
' Seat data (all fields separated by "|", the whole ending with "|"):
'   areaCount |
'   for each area:  areaCategoryCode | areaNumber | description | rowCount | columnCount |
'     for each row: gridRowId | physicalRowName | seatCount |
'       for each seat: gridColumn | [seatNumber |] status | [priority |]
' seatNumber is present when the request asked for seat numbers, priority when it asked for
' priorities. Status: 0 free, 1 sold, 2 held by another transaction, 3 broken, 4 house/special,
' 5 held by this transaction.
' Area summary: areaCount | then per area: areaCategoryCode | areaNumber | description |
'   seatsTotal | seatsAvailable |
Namespace Calrevel.SalesServer.Client.Seating

    Public Enum TheatreSeatStatus
        Empty = 0
        Sold = 1
        Reserved = 2
        Broken = 3
        House = 4
        Selected = 5
    End Enum

    Public Class TheatreSeat
        Public Property AreaCategoryCode As String
        Public Property AreaNumber As Integer
        ''' <summary>Zero-based grid row of the area (the Sales Server's row id minus one).</summary>
        Public Property RowIndex As Integer
        ''' <summary>Zero-based grid column of the area.</summary>
        Public Property ColumnIndex As Integer
        Public Property RowName As String
        ''' <summary>The seat's printed number ("" when the request asked for no seat numbers).</summary>
        Public Property SeatNumber As String = ""
        Public Property Status As TheatreSeatStatus
        Public Property Priority As Integer

        Public ReadOnly Property IsAvailable As Boolean
            Get
                Return Status = TheatreSeatStatus.Empty
            End Get
        End Property

        ''' <summary>The seat as SetSelectedSeatsEx sends it: "|category|area|row|column" (one-based).</summary>
        Public Function ToExSeatString() As String
            Return String.Format("|{0}|{1}|{2}|{3}", AreaCategoryCode, AreaNumber, RowIndex + 1, ColumnIndex + 1)
        End Function
    End Class

    Public Class TheatreRow
        Public Property GridRowId As Integer
        Public Property PhysicalName As String
        Public Property Seats As List(Of TheatreSeat) = New List(Of TheatreSeat)
    End Class

    Public Class TheatreArea
        Public Property AreaCategoryCode As String
        Public Property Number As Integer
        Public Property Description As String
        Public Property RowCount As Integer
        Public Property ColumnCount As Integer
        Public Property SeatsTotal As Integer
        Public Property SeatsAvailable As Integer
        Public Property Rows As List(Of TheatreRow) = New List(Of TheatreRow)

        Public ReadOnly Property Seats As IEnumerable(Of TheatreSeat)
            Get
                Return Rows.SelectMany(Function(r) r.Seats)
            End Get
        End Property
    End Class

    Public Class Theatre
        Public Property Areas As List(Of TheatreArea) = New List(Of TheatreArea)
        ''' <summary>True when the layout came from GetLayoutData (the differential form).</summary>
        Public Property IsDifferential As Boolean

        Public ReadOnly Property Seats As IEnumerable(Of TheatreSeat)
            Get
                Return Areas.SelectMany(Function(a) a.Seats)
            End Get
        End Property

        Public ReadOnly Property SeatsAvailable As Integer
            Get
                Return Seats.Count(Function(s) s.IsAvailable)
            End Get
        End Property
    End Class

    Public Class SalesServerSeatLayoutParserSettings
        Public Sub New(seatData As String, areaSummary As String, includeSeatNumbers As Boolean, includePriority As Boolean, isDifferential As Boolean)
            Me.SeatData = seatData
            Me.AreaSummary = areaSummary
            Me.IncludeSeatNumbers = includeSeatNumbers
            Me.IncludePriority = includePriority
            Me.IsDifferential = isDifferential
        End Sub

        Public Property SeatData As String
        Public Property AreaSummary As String
        Public Property IncludeSeatNumbers As Boolean
        Public Property IncludePriority As Boolean
        Public Property IsDifferential As Boolean
    End Class

    Public Class SalesServerSeatLayoutParser
        Private ReadOnly _settings As SalesServerSeatLayoutParserSettings

        Public Sub New(settings As SalesServerSeatLayoutParserSettings)
            If settings Is Nothing Then Throw New ArgumentNullException("settings")
            _settings = settings
        End Sub

        ''' <summary>The layout, or Nothing when the seat data can't be read.</summary>
        Public Function LoadSeatingLayout() As Theatre
            Try
                Return Parse()
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is IndexOutOfRangeException OrElse TypeOf ex Is OverflowException
                Return Nothing
            End Try
        End Function

        Private Function Parse() As Theatre
            If String.IsNullOrWhiteSpace(_settings.SeatData) Then Return Nothing
            Dim f As String() = _settings.SeatData.Split("|"c)
            Dim i As Integer = 0
            Dim theatre As New Theatre With {.IsDifferential = _settings.IsDifferential}
            Dim areaCount As Integer = Integer.Parse(f(i)) : i += 1
            For a As Integer = 1 To areaCount
                Dim area As New TheatreArea With {
                    .AreaCategoryCode = f(i), .Number = Integer.Parse(f(i + 1)), .Description = f(i + 2),
                    .RowCount = Integer.Parse(f(i + 3)), .ColumnCount = Integer.Parse(f(i + 4))}
                i += 5
                For r As Integer = 1 To area.RowCount
                    Dim row As New TheatreRow With {.GridRowId = Integer.Parse(f(i)), .PhysicalName = f(i + 1)}
                    Dim seatCount As Integer = Integer.Parse(f(i + 2))
                    i += 3
                    For s As Integer = 1 To seatCount
                        Dim seat As New TheatreSeat With {.AreaCategoryCode = area.AreaCategoryCode, .AreaNumber = area.Number,
                                                   .RowIndex = row.GridRowId - 1, .RowName = row.PhysicalName}
                        seat.ColumnIndex = Integer.Parse(f(i)) - 1 : i += 1
                        If _settings.IncludeSeatNumbers Then seat.SeatNumber = f(i) : i += 1
                        seat.Status = CType(Integer.Parse(f(i)), TheatreSeatStatus) : i += 1
                        If _settings.IncludePriority Then seat.Priority = Integer.Parse(f(i)) : i += 1
                        row.Seats.Add(seat)
                    Next
                    area.Rows.Add(row)
                Next
                area.SeatsTotal = area.Seats.Count()
                area.SeatsAvailable = area.Seats.Count(Function(x) x.IsAvailable)
                theatre.Areas.Add(area)
            Next
            ApplyAreaSummary(theatre)
            Return theatre
        End Function

        ''' <summary>Takes the descriptions and counts of the area summary where it names an area.</summary>
        Private Sub ApplyAreaSummary(theatre As Theatre)
            If String.IsNullOrWhiteSpace(_settings.AreaSummary) Then Return
            Dim f As String() = _settings.AreaSummary.Split("|"c)
            Dim count As Integer
            If Not Integer.TryParse(f(0), count) Then Return
            For k As Integer = 0 To count - 1
                Dim b As Integer = 1 + k * 5
                If b + 4 >= f.Length Then Exit For
                Dim number As Integer
                If Not Integer.TryParse(f(b + 1), number) Then Continue For
                Dim area As TheatreArea = theatre.Areas.FirstOrDefault(Function(x) x.Number = number AndAlso x.AreaCategoryCode = f(b))
                If area Is Nothing Then Continue For
                If f(b + 2) <> "" Then area.Description = f(b + 2)
                Integer.TryParse(f(b + 3), area.SeatsTotal)
                Integer.TryParse(f(b + 4), area.SeatsAvailable)
            Next
        End Sub
    End Class

End Namespace
