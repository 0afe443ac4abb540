' Sales Server stand-in: the cinema's catalogue (screens and their seat plans, sessions, ticket
' types and prices, ticket packages, concession items, delivery methods, voucher barcodes,
' booking fee). Loaded at start from the project's MariaDB database (db/90_data.sql), so the
' stand-in always agrees with the data the web client reads; reloaded when a command names a
' session it doesn't know (at most every 10 seconds). When the database can't be reached, a
' built-in copy of the ids listed at the top of db/90_data.sql is used.
'
' Seat plan of a screen: one area (category "0000000001", area number 1, "Stalls"), rows of
' 10 seats lettered A, B, ... from the front (grid row 1 = row A), seat numbers 1-10 (grid
' column = seat number); the row count is the screen's seat count / 10, rounded up.
Imports MySqlConnector

Namespace Calrevel.Stubs.SalesServer

    Public Class ScreenInfo
        Public Number As Integer
        Public Name As String
        Public SeatCount As Integer
        Public ReadOnly Property Rows As Integer
            Get
                Return Math.Max(1, CInt(Math.Ceiling(SeatCount / Catalogue.SEATS_PER_ROW)))
            End Get
        End Property
    End Class

    Public Class SessionInfo
        Public Id As Integer
        Public MovieId As String
        Public FilmTitle As String
        Public FilmTitleAlt As String
        Public Rating As String
        Public HOFilmCode As String
        Public FilmHOPK As String
        Public ScreenNumber As Integer
        Public StartTime As DateTime
        Public AllocatedSeating As Boolean
        Public PriceGroup As String
    End Class

    Public Class TicketTypeInfo
        Public Code As String
        Public Description As String
        Public DescriptionAlt As String
        Public IsPackage As Boolean
        Public IsRedemption As Boolean
        Public TaxCode As String
    End Class

    Public Class PackagePart
        ''' <summary>"T" a ticket, "I" a concession item.</summary>
        Public Kind As String
        Public Code As String
        Public Quantity As Integer
        Public PriceEach As Integer
    End Class

    Public Class ItemInfo
        Public Id As String
        Public Description As String
        Public DescriptionAlt As String
        Public PriceCents As Integer
        Public TaxCode As String
        Public Barcode As String
    End Class

    Public Class VoucherInfo
        Public Barcode As String
        Public TicketTypeCode As String
        Public Active As Boolean
    End Class

    Public Class Catalogue

        Public Const SEATS_PER_ROW As Integer = 10
        Public Const AREA_CATEGORY As String = "0000000001"
        Public Const AREA_NUMBER As Integer = 1
        Public Const AREA_DESCRIPTION As String = "Stalls"
        Public Const BOOKING_FEE_ITEM As String = "BKFEE"

        Public CinemaId As String = "0001"
        Public CinemaName As String = "Calrevel Central"
        Public Source As String = "built-in"
        Public ReadOnly Screens As New Dictionary(Of Integer, ScreenInfo)
        Public ReadOnly Sessions As New Dictionary(Of Integer, SessionInfo)
        Public ReadOnly TicketTypes As New Dictionary(Of String, TicketTypeInfo)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Key: price group & "|" & ticket type code.</summary>
        Public ReadOnly Prices As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Packages As New Dictionary(Of String, List(Of PackagePart))(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Items As New Dictionary(Of String, ItemInfo)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly DeliveryFreight As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Vouchers As New Dictionary(Of String, VoucherInfo)(StringComparer.OrdinalIgnoreCase)
        Public BookingFeePerTicket As Integer

        Public LoadedAt As DateTime

        Public Function FindPrice(session As SessionInfo, ticketTypeCode As String, ByRef cents As Integer) As Boolean
            If session IsNot Nothing AndAlso Prices.TryGetValue(session.PriceGroup & "|" & ticketTypeCode, cents) Then Return True
            ' A ticket type priced in another group only.
            Dim key As String = Prices.Keys.FirstOrDefault(Function(k) k.EndsWith("|" & ticketTypeCode, StringComparison.OrdinalIgnoreCase))
            If key Is Nothing Then Return False
            cents = Prices(key)
            Return True
        End Function

        Public Function RowName(rowIndex As Integer) As String
            ' A..Z, then AA, AB, ...
            If rowIndex < 26 Then Return ChrW(AscW("A"c) + rowIndex).ToString()
            Return RowName(rowIndex \ 26 - 1) & RowName(rowIndex Mod 26)
        End Function

        ' ------------------------------------------------------------------------------------

        Public Shared Function Load(connectionString As String, log As Action(Of String)) As Catalogue
            Dim c As New Catalogue()
            Try
                c.LoadFromDatabase(connectionString)
                c.Source = "database"
            Catch ex As Exception
                log("Catalogue: database not readable (" & ex.Message & "); using the built-in copy of db/90_data.sql")
                c = New Catalogue()
                c.LoadBuiltIn()
            End Try
            c.LoadedAt = DateTime.Now
            log(String.Format("Catalogue ({0}): cinema {1}, {2} screens, {3} sessions, {4} ticket types, {5} items",
                              c.Source, c.CinemaId, c.Screens.Count, c.Sessions.Count, c.TicketTypes.Count, c.Items.Count))
            Return c
        End Function

        Private Sub LoadFromDatabase(connectionString As String)
            Using cn As New MySqlConnection(connectionString)
                cn.Open()
                Dim cinema = Rows(cn, "SELECT Cinema_strID, Cinema_strName FROM tblCinema ORDER BY Cinema_intSequence, Cinema_strID")
                If cinema.Count > 0 Then
                    CinemaId = Str(cinema(0)("Cinema_strID"))
                    CinemaName = Str(cinema(0)("Cinema_strName"))
                End If
                For Each r In Rows(cn, "SELECT Screen_bytNum, Screen_strName, Screen_intSeats FROM tblScreen WHERE Cinema_strID = @c", CinemaId)
                    Dim s As New ScreenInfo With {.Number = Int(r("Screen_bytNum")), .Name = Str(r("Screen_strName")), .SeatCount = Int(r("Screen_intSeats"))}
                    Screens(s.Number) = s
                Next
                Dim films As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Try
                    For Each r In Rows(cn, "SELECT Film_strCode, HOPK FROM tblFilm")
                        films(Str(r("Film_strCode"))) = Str(r("HOPK"))
                    Next
                Catch
                End Try
                Dim movies As New Dictionary(Of String, Dictionary(Of String, Object))(StringComparer.OrdinalIgnoreCase)
                For Each r In Rows(cn, "SELECT Movie_strID, Movie_strName, Movie_strName_2, Movie_strRating, Movie_HOFilmCode FROM tblMovie WHERE Cinema_strID = @c", CinemaId)
                    movies(Str(r("Movie_strID"))) = r
                Next
                For Each r In Rows(cn, "SELECT Session_intID, Movie_strID, Screen_bytNum, Session_dtmDate_Time, Session_strSeatAllocation_On, Price_strGroup_Code FROM tblSessions WHERE Cinema_strID = @c", CinemaId)
                    Dim s As New SessionInfo With {
                        .Id = Int(r("Session_intID")), .MovieId = Str(r("Movie_strID")), .ScreenNumber = Int(r("Screen_bytNum")),
                        .StartTime = CDate(r("Session_dtmDate_Time")), .AllocatedSeating = Str(r("Session_strSeatAllocation_On")).ToUpperInvariant() = "Y",
                        .PriceGroup = Str(r("Price_strGroup_Code"))}
                    Dim m As Dictionary(Of String, Object) = Nothing
                    If movies.TryGetValue(s.MovieId, m) Then
                        s.FilmTitle = Str(m("Movie_strName")) : s.FilmTitleAlt = Str(m("Movie_strName_2"))
                        s.Rating = Str(m("Movie_strRating")) : s.HOFilmCode = Str(m("Movie_HOFilmCode"))
                    Else
                        s.FilmTitle = s.MovieId : s.FilmTitleAlt = s.MovieId : s.Rating = "" : s.HOFilmCode = s.MovieId
                    End If
                    Dim hopk As String = Nothing
                    s.FilmHOPK = If(films.TryGetValue(s.HOFilmCode, hopk), hopk, "")
                    If Not Screens.ContainsKey(s.ScreenNumber) Then Screens(s.ScreenNumber) = New ScreenInfo With {.Number = s.ScreenNumber, .Name = "Screen " & s.ScreenNumber, .SeatCount = 50}
                    Sessions(s.Id) = s
                Next
                For Each r In Rows(cn, "SELECT TType_strCode, TType_strDescription, TType_strDescription_2, TType_strPackage, TType_strRedemption, STax_strCode FROM tblTicketType WHERE Cinema_strID = @c", CinemaId)
                    Dim t As New TicketTypeInfo With {
                        .Code = Str(r("TType_strCode")), .Description = Str(r("TType_strDescription")), .DescriptionAlt = Str(r("TType_strDescription_2")),
                        .IsPackage = Str(r("TType_strPackage")).ToUpperInvariant() = "Y", .IsRedemption = Str(r("TType_strRedemption")).ToUpperInvariant() = "Y",
                        .TaxCode = Str(r("STax_strCode"))}
                    TicketTypes(t.Code) = t
                Next
                For Each r In Rows(cn, "SELECT Price_strGroup_Code, Price_strTicket_Type_Code, Price_intTicket_Price, Price_strTicket_Type_Description FROM tblPrice WHERE Cinema_strID = @c", CinemaId)
                    Dim code As String = Str(r("Price_strTicket_Type_Code"))
                    Prices(Str(r("Price_strGroup_Code")) & "|" & code) = Int(r("Price_intTicket_Price"))
                    If Not TicketTypes.ContainsKey(code) Then
                        TicketTypes(code) = New TicketTypeInfo With {.Code = code, .Description = Str(r("Price_strTicket_Type_Description")),
                                                                   .DescriptionAlt = Str(r("Price_strTicket_Type_Description")), .TaxCode = ""}
                    End If
                Next
                Try
                    For Each r In Rows(cn, "SELECT Price_strTicket_Type_Code, PPack_strType, PPack_strCode, PPack_intQuantity, PPack_intPriceEach FROM tblPricePackage WHERE Cinema_strID = @c ORDER BY Price_strTicket_Type_Code, PPack_intSequence", CinemaId)
                        Dim code As String = Str(r("Price_strTicket_Type_Code"))
                        If Not Packages.ContainsKey(code) Then Packages(code) = New List(Of PackagePart)
                        Packages(code).Add(New PackagePart With {.Kind = Str(r("PPack_strType")).ToUpperInvariant(), .Code = Str(r("PPack_strCode")),
                                                                 .Quantity = Math.Max(1, Int(r("PPack_intQuantity"))), .PriceEach = Int(r("PPack_intPriceEach"))})
                    Next
                Catch
                End Try
                For Each r In Rows(cn, "SELECT Item_strID, Item_strDescription, Item_strItemDescriptionAlt, Item_intPrice, STax_strCode, Item_strBarcode FROM tblConcessonItems WHERE Cinema_strID = @c", CinemaId)
                    Dim i As New ItemInfo With {.Id = Str(r("Item_strID")), .Description = Str(r("Item_strDescription")), .DescriptionAlt = Str(r("Item_strItemDescriptionAlt")),
                                                .PriceCents = Int(r("Item_intPrice")), .TaxCode = Str(r("STax_strCode")), .Barcode = Str(r("Item_strBarcode"))}
                    Items(i.Id) = i
                Next
                Try
                    For Each r In Rows(cn, "SELECT DelMethod_strCode, DelMethod_intFreightInCents FROM tblDeliveryMethod WHERE Cinema_strID = @c", CinemaId)
                        DeliveryFreight(Str(r("DelMethod_strCode"))) = Int(r("DelMethod_intFreightInCents"))
                    Next
                Catch
                End Try
                Try
                    For Each r In Rows(cn, "SELECT TType_strCode, TType_strBarcode, TTBarcode_strStatus FROM tblTicketTypeBarcode WHERE Cinema_strID = @c", CinemaId)
                        Dim v As New VoucherInfo With {.Barcode = Str(r("TType_strBarcode")), .TicketTypeCode = Str(r("TType_strCode")), .Active = Str(r("TTBarcode_strStatus")).ToUpperInvariant() <> "I"}
                        Vouchers(v.Barcode) = v
                    Next
                Catch
                End Try
                Try
                    For Each r In Rows(cn, "SELECT Configure_strValue FROM tblConfigure WHERE Configure_strName = 'BookingFeePerTicketInCents'")
                        Integer.TryParse(Str(r("Configure_strValue")), BookingFeePerTicket)
                    Next
                Catch
                End Try
            End Using
            If Sessions.Count = 0 Then Throw New InvalidOperationException("no sessions in tblSessions")
        End Sub

        Private Shared Function Rows(cn As MySqlConnection, sql As String, Optional cinemaId As String = Nothing) As List(Of Dictionary(Of String, Object))
            Dim result As New List(Of Dictionary(Of String, Object))
            Using cmd As New MySqlCommand(sql, cn)
                If cinemaId IsNot Nothing Then cmd.Parameters.AddWithValue("@c", cinemaId)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                        For i As Integer = 0 To rd.FieldCount - 1
                            row(rd.GetName(i)) = If(rd.IsDBNull(i), Nothing, rd.GetValue(i))
                        Next
                        result.Add(row)
                    End While
                End Using
            End Using
            Return result
        End Function

        Private Shared Function Str(v As Object) As String
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return ""
            Return Convert.ToString(v).Trim()
        End Function

        Private Shared Function Int(v As Object) As Integer
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return 0
            Return CInt(Convert.ToDecimal(v))
        End Function

        ''' <summary>The ids at the top of db/90_data.sql, for when the database can't be read.</summary>
        Private Sub LoadBuiltIn()
            CinemaId = "0001" : CinemaName = "Calrevel Central"
            Screens(1) = New ScreenInfo With {.Number = 1, .Name = "Cinema 1", .SeatCount = 50}
            Screens(2) = New ScreenInfo With {.Number = 2, .Name = "Cinema 2", .SeatCount = 40}
            Dim today As DateTime = DateTime.Today
            Dim add = Sub(id As Integer, screen As Integer, film As String, title As String, rating As String, hopk As String, days As Integer, hour As Integer)
                          Sessions(id) = New SessionInfo With {.Id = id, .MovieId = film, .FilmTitle = title, .FilmTitleAlt = title, .Rating = rating,
                                                               .HOFilmCode = film, .FilmHOPK = hopk, .ScreenNumber = screen,
                                                               .StartTime = today.AddDays(days).AddHours(hour), .AllocatedSeating = True, .PriceGroup = "STD"}
                      End Sub
            add(101, 1, "HO00000001", "The Long Voyage", "M", "HOPK0001", 1, 14)
            add(102, 1, "HO00000001", "The Long Voyage", "M", "HOPK0001", 1, 19)
            add(103, 1, "HO00000001", "The Long Voyage", "M", "HOPK0001", 2, 19)
            add(201, 2, "HO00000002", "Paper Lanterns", "PG", "HOPK0002", 1, 15)
            add(202, 2, "HO00000002", "Paper Lanterns", "PG", "HOPK0002", 1, 20)
            add(203, 2, "HO00000002", "Paper Lanterns", "PG", "HOPK0002", 2, 20)
            Dim tt = Sub(code As String, desc As String, cents As Integer, package As Boolean, redemption As Boolean)
                         TicketTypes(code) = New TicketTypeInfo With {.Code = code, .Description = desc, .DescriptionAlt = desc, .IsPackage = package, .IsRedemption = redemption, .TaxCode = "GST"}
                         Prices("STD|" & code) = cents
                     End Sub
            tt("A001", "Adult", 1500, False, False)
            tt("C001", "Child", 1000, False, False)
            tt("S001", "Senior", 1200, False, False)
            tt("P001", "Movie + Popcorn", 2100, True, False)
            tt("V001", "Voucher", 0, False, True)
            Packages("P001") = New List(Of PackagePart) From {
                New PackagePart With {.Kind = "T", .Code = "A001", .Quantity = 1, .PriceEach = 1500},
                New PackagePart With {.Kind = "I", .Code = "0001", .Quantity = 1, .PriceEach = 600}}
            Dim it = Sub(id As String, desc As String, cents As Integer)
                         Items(id) = New ItemInfo With {.Id = id, .Description = desc, .DescriptionAlt = desc, .PriceCents = cents, .TaxCode = "GST", .Barcode = ""}
                     End Sub
            it("0001", "Popcorn Large", 650)
            it("0002", "Soft Drink", 450)
            it("0003", "Choc Top", 500)
            DeliveryFreight("COLL") = 0
            DeliveryFreight("POST") = 500
            Vouchers("VCH0001") = New VoucherInfo With {.Barcode = "VCH0001", .TicketTypeCode = "V001", .Active = True}
        End Sub

    End Class

End Namespace
