' Holds one screening that tickets are being bought for, and talks to the cinema's sales server
' about it. Populate loads film, screen and seating details from the database. The seat methods
' fetch layouts and bind server seats to local tickets, and OrderTickets sends the ticket order.
' The ticket collection built in the constructor is the shared state most methods read, through
' SeatsOrdered and each ticket's Status. Sales server calls need CinemaId, ClientId and
' TransIdTemp set beforehand and return integer codes, with 0 as success. GetLayoutData,
' GetSessionSeatData and OrderTicketsEx are tried first; when the server answers 1, a per-cinema
' cache entry set to False routes later calls straight to a plainer fallback command.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports visVSSDataContract
Imports visSeatingData
Imports visVSSProxy
Imports Calrevel.Loyalty.Interpreter
Imports Calrevel.Connect.WebClient.Interfaces
Imports Calrevel.Connect.WebClient.Services.Requests
Imports Calrevel.SalesServer.Client.Seating

Public Class Session

#Region " Private Members "

    ''' <summary>
    ''' Screening number on the cinema, sent as the first parameter of every sales server command
    ''' issued from this class.
    ''' </summary>
    Private mnSessionId As Integer = 0
    Private mdSessionTime As Date
    Private moTickets As Tickets = Nothing
    Private msFilmTitle As String = ""
    Private msAltFilmTitle As String = ""
    Private msFilmClassification As String = ""
    Private msAltFilmClassification As String = ""
    Private msDistributorName As String = ""
    Private msScreenNum As String = ""
    Private msScreenName As String = ""
    Private mbAllocatedSeating As Boolean = False
    Private msFilmCode As String = ""
    Private msHOFilmCode As String = ""
    Private msSeatsSelected As String = ""
    ''' <summary>
    ''' Required with msCinemaId to initialise the sales server proxy; an empty value makes the seat
    ''' and layout methods return -8 before any server call.
    ''' </summary>
    Private msClientId As String = ""
    ''' <summary>
    ''' Passed as the transaction id to every ExecVSSCmd call and to GetVssProxy; an empty value
    ''' makes GetSeatData, SetReservedSeatData and SetBookedSeatData return -8.
    ''' </summary>
    Private msTransIdTemp As String = ""
    ''' <summary>
    ''' Written only by SetSelectedSeats: True after return code 0, False after code 3, and left as
    ''' it was for any other code.
    ''' </summary>
    Private mbSeatsChanged As Boolean
    Private msUserId As String = ""
    Private msConfigUtilAppName As String = ""
    Private moParent As Sessions = Nothing
    ''' <summary>
    ''' A positive value blocks online seat calls: GetSeatData and SetBookedSeatData return -8, and
    ''' SetReservedSeatData does too unless the grandparent reports an offline upload.
    ''' </summary>
    Private mnOfflineTransNo As Integer = 0
    ''' <summary>
    ''' Both this and mnMaxSeatsPerRow start at -1 and change only through the Friend setters of
    ''' their properties, so -1 tells a value never assigned apart from a real zero.
    ''' </summary>
    Private mnAvailableSeats As Integer = -1
    Private mnMaxSeatsPerRow As Integer = -1
    Private msConnectionString As String = ""
    ''' <summary>
    ''' Filled by Populate from the cinema's server offset lookup and exposed as ServerOffsetInMins;
    ''' stays 0 until Populate gets that far.
    ''' </summary>
    Private miServerOffset As Integer = 0

    ''' <summary>
    ''' Field separator of the strings exchanged with the sales server; the parameter strings built
    ''' here both start and end with it, e.g. |1|TT|1|1000|.
    ''' </summary>
    Private Const VSS_DELIMITER = "|"
    ''' <summary>
    ''' Joins a loyalty recognition id and its sequence inside one field, e.g. R1^~^3, so adding the
    ''' sequence does not shift the field count; OrderTicketsInternal strips these suffixes with a
    ''' regex when it retries.
    ''' </summary>
    Private Const VSS_ESCAPED_DELIMITER As String = "^~^"
    Private Const CLASSNAME As String = "Session."

    ''' <summary>
    ''' Set through CinemaId; used for database lookups, proxy initialisation and the per-cinema
    ''' cache keys that choose between primary and fallback commands.
    ''' </summary>
    Private msCinemaId As String

    ''' <summary>
    ''' Passed to every sales server proxy this class creates, except the one in the public
    ''' SetReservedSeatData overload, which passes False.
    ''' </summary>
    Private _enableSalesServerDecompression As Boolean = False

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Creates a session without a ticket collection; members that read moTickets, such as
    ''' SeatsOrdered, depend on the Friend constructor having run.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Wires the session into its parent collection and builds its Tickets collection from the same
    ''' user, session, application and connection values, passing itself as the tickets' owner.
    ''' CinemaId is not set here; assigning it later also pushes the value into the ticket
    ''' collection.
    ''' </summary>
    Friend Sub New(
                  ByVal UserId As String,
                  ByVal SessionId As Integer,
                  ByVal AppId As String,
                  ByVal Parent As Sessions,
                  ByVal ConnectionString As String,
                  Optional EnableSalesServerDecompression As Boolean = False
                  )

        moParent = Parent
        mnSessionId = SessionId
        msUserId = UserId
        msConfigUtilAppName = AppId
        Me.msConnectionString = ConnectionString
        moTickets = New Tickets(UserId, SessionId, msConfigUtilAppName, Me, ConnectionString)
        _enableSalesServerDecompression = EnableSalesServerDecompression

    End Sub

#End Region

#Region "Public Properties"

    Friend Property Parent As Sessions
        Get
            Return moParent
        End Get
        Set(ByVal Value As Sessions)
            moParent = Value
        End Set
    End Property

    Public ReadOnly Property Tickets() As Tickets
        Get
            Return moTickets
        End Get
    End Property

    ''' <summary>
    ''' Delegates to the ticket collection; ordering methods skip their work when it is True, while
    ''' seat methods return -10 when it is False.
    ''' </summary>
    ReadOnly Property SeatsOrdered As Boolean
        Get
            Return moTickets.SeatsOrdered
        End Get
    End Property

    ''' <summary>
    ''' Case-sensitive: only exactly Y counts, so y or Yes read as False. SetSelectedSeats writes Y
    ''' through SeatSelectionDone after a successful call.
    ''' </summary>
    Overridable ReadOnly Property SeatsSelected As Boolean
        Get
            Return If(msSeatsSelected = "Y", True, False)
        End Get
    End Property

    Public ReadOnly Property SeatsChanged() As Boolean
        Get
            Return mbSeatsChanged
        End Get
    End Property

    Property SeatSelectionDone As String
        Get
            Return msSeatsSelected
        End Get
        Set(value As String)
            msSeatsSelected = value
        End Set
    End Property

    Public ReadOnly Property SessionId() As Integer
        Get
            Return mnSessionId
        End Get
    End Property

    ''' <summary>
    ''' Setting this also updates the ticket collection so both refer to the same cinema; the
    ''' fallback cache keys are built from this value.
    ''' </summary>
    Friend Property CinemaId() As String
        Get
            Return msCinemaId
        End Get
        Set(ByVal value As String)
            msCinemaId = value
            moTickets.CinemaId = value
        End Set
    End Property


    Friend Property ClientId() As String
        Get
            Return msClientId
        End Get
        Set(ByVal Value As String)
            msClientId = Value
        End Set
    End Property

    '   A temporary trans id generated at the class level to avoid saving trans ids to the database before a seat or series of seats is locked in 
    Friend Property TransIdTemp() As String
        Get
            Return msTransIdTemp
        End Get
        Set(ByVal Value As String)
            msTransIdTemp = Value
        End Set
    End Property

    ''' <summary>
    ''' Exposed as String but stored in an Integer, so assigned text is converted to a number on set
    ''' and the getter returns the number's text form.
    ''' </summary>
    Friend Property OfflineTransNo() As String
        Get
            Return mnOfflineTransNo
        End Get
        Set(ByVal Value As String)
            mnOfflineTransNo = Value
        End Set
    End Property

    ReadOnly Property SessionTime As Date
        Get
            Return mdSessionTime
        End Get
    End Property

    ReadOnly Property FilmTitle As String
        Get
            Return msFilmTitle
        End Get
    End Property

    ReadOnly Property AltFilmTitle As String
        Get
            Return msAltFilmTitle
        End Get
    End Property

    ReadOnly Property FilmClassification As String
        Get
            Return msFilmClassification
        End Get
    End Property

    ReadOnly Property AltFilmClassification As String
        Get
            Return msAltFilmClassification
        End Get
    End Property

    ReadOnly Property DistributorName As String
        Get
            Return msDistributorName
        End Get
    End Property

    ''' <summary>
    ''' Lets other classes in the assembly overwrite the distributor name that Populate loaded.
    ''' </summary>
    Friend WriteOnly Property DistributorNameI As String
        Set(ByVal Value As String)
            msDistributorName = Value
        End Set
    End Property

    ReadOnly Property AllocatedSeating As Boolean
        Get
            Return mbAllocatedSeating
        End Get
    End Property

    ReadOnly Property ScreenNum As String
        Get
            Return msScreenNum
        End Get
    End Property

    ReadOnly Property ScreenName As String
        Get
            Return msScreenName
        End Get
    End Property

    ReadOnly Property FilmCode As String
        Get
            Return msFilmCode
        End Get
    End Property

    ReadOnly Property HOFilmCode As String
        Get
            Return msHOFilmCode
        End Get
    End Property
    Private _filmHopk As String
    ReadOnly Property FilmHopk As String
        Get
            Return _filmHopk
        End Get
    End Property

    ''' <summary>
    ''' Reached through two parent levels, so it needs Parent set and that parent's own Parent
    ''' holding the loyalty data; GetExtraSeatingTimeInMins treats Nothing here as no extra minutes.
    ''' </summary>
    ReadOnly Property LoyaltyMember As LoyaltyMember
        Get
            Return Me.Parent.Parent.LoyaltyMemberData
        End Get
    End Property

    Property AvailableSeats As Integer
        Get
            Return mnAvailableSeats
        End Get
        Friend Set(ByVal value As Integer)
            mnAvailableSeats = value
        End Set
    End Property

    Property MaxSeatsPerRow As Integer
        Get
            Return mnMaxSeatsPerRow
        End Get
        Friend Set(ByVal value As Integer)
            mnMaxSeatsPerRow = value
        End Set
    End Property

    ReadOnly Property ServerOffsetInMins As Integer
        Get
            Return miServerOffset
        End Get
    End Property

    ''' <summary>
    ''' Auto-implemented; filled by both Populate overloads from the operator code column.
    ''' </summary>
    Property CinemaOperatorCode As String

#End Region

#Region " Internal Functions "

    ''' <summary>
    ''' Loads screening details for msCinemaId and mnSessionId, so CinemaId must be set first. Each
    ''' column is assigned directly except the distributor name, so a DBNull in any other column
    ''' raises a cast exception that is logged and turns into False; the second overload tolerates
    ''' nulls in more columns. With several rows the last row's values remain, and with no rows the
    ''' fields keep their earlier values while True is still returned.
    ''' </summary>
    Friend Function Populate() As Boolean

        Dim lsResponse As String
        Dim loRow As DataRow
        Dim loDatSrvr As DataServices = New DataServices(msConfigUtilAppName, msConnectionString)
        Dim loDataSet As DataSet

        Try

            ' The connection's response text is logged with the error; the Return still passes
            ' through Finally, so the DataServices object is disposed.
            If Not loDatSrvr.EstablishConnection(lsResponse) Then
                Utility.ErrorMgr(0, "Pop Session Failed connecting to DB: " & lsResponse, "Session.Populate", msConfigUtilAppName)
                Return False
            End If

            loDataSet = loDatSrvr.GetSessionDetail(msCinemaId, mnSessionId, lsResponse)

            For Each loRow In loDataSet.Tables(0).Rows
                mdSessionTime = loRow("Session_dtmDate_Time")
                msFilmTitle = loRow("Movie_strName")
                msAltFilmTitle = loRow("Movie_strName_2")
                msFilmClassification = loRow("Movie_strRating")
                msAltFilmClassification = loRow("Movie_strRating_2")
                msDistributorName = Utility.Nz(loRow("Distrib_strName"), "")
                ' Only the exact value Y turns allocated seating on; this flag gates GetSeatData,
                ' SetSelectedSeats and the non seat-first paths of the layout methods.
                mbAllocatedSeating = (loRow("Session_strSeatAllocation_On") = "Y")
                msScreenNum = loRow("Screen_bytNum")
                msScreenName = loRow("Screen_strName")
                msFilmCode = loRow("Movie_strID")
                msHOFilmCode = loRow("Movie_HOFilmCode")
                _filmHopk = loRow("HOPK")
                Me.CinemaOperatorCode = loRow("CinOperator_strCode")
            Next

            ' Read after the detail rows; if this call throws, the details above are already
            ' stored but the method returns False.
            miServerOffset = loDatSrvr.GetCinemaServerOffset(msCinemaId, lsResponse)

            Return True

        Catch ex As Exception
            Utility.ErrorMgr(0, ex.Message.ToString, "Session.Populate", msConfigUtilAppName)
            Return False
        Finally
            If Not loDatSrvr Is Nothing Then
                loDatSrvr.Dispose()
                loDatSrvr = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Variant for callers that already know the film title and session time. Those two values come
    ''' from the arguments and are set before the connection attempt, so they are kept even if the
    ''' database step fails. Most string columns pass through Utility.Nz here, but the film code,
    ''' head-office film code, HOPK and operator code are still assigned directly.
    ''' </summary>
    Friend Function Populate(ByVal strFilmName As String, ByVal dtmSessionDateTime As Date) As Boolean

        Dim lsResponse As String
        Dim loRow As DataRow
        Dim loDatSrvr As DataServices = New DataServices(msConfigUtilAppName, msConnectionString)
        Dim loDataSet As DataSet


        Try

            ' First populate these fields with member values
            msFilmTitle = strFilmName
            mdSessionTime = dtmSessionDateTime

            If Not loDatSrvr.EstablishConnection(lsResponse) Then
                Utility.ErrorMgr(0, "Pop Session Failed connecting to DB: " & lsResponse, "Session.Populate", msConfigUtilAppName)
                Return False
            End If

            loDataSet = loDatSrvr.GetSessionDetail(msCinemaId, mnSessionId, lsResponse)

            For Each loRow In loDataSet.Tables(0).Rows

                msAltFilmTitle = Utility.Nz(loRow("Movie_strName_2"), "")
                msFilmClassification = Utility.Nz(loRow("Movie_strRating"), "")
                msAltFilmClassification = Utility.Nz(loRow("Movie_strRating_2"), "")
                msDistributorName = Utility.Nz(loRow("Distrib_strName"), "")
                mbAllocatedSeating = (loRow("Session_strSeatAllocation_On") = "Y")
                msScreenNum = Utility.Nz(loRow("Screen_bytNum"), "")
                msScreenName = Utility.Nz(loRow("Screen_strName"), "")
                msFilmCode = loRow("Movie_strID")
                msHOFilmCode = loRow("Movie_HOFilmCode")
                _filmHopk = loRow("HOPK")
                Me.CinemaOperatorCode = loRow("CinOperator_strCode")
            Next

            miServerOffset = loDatSrvr.GetCinemaServerOffset(msCinemaId, lsResponse)

            Return True

        Catch ex As Exception
            Utility.ErrorMgr(0, ex.Message.ToString, "Session.Populate", msConfigUtilAppName)
            Return False
        Finally
            If Not loDatSrvr Is Nothing Then
                loDatSrvr.Dispose()
                loDatSrvr = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Shortcut for orders without member-ticket fields: passes MemberTicket False and an empty
    ''' card number.
    ''' </summary>
    Friend Function GetVSSTicketString(ByVal TicketList As List(Of Ticket), ByVal LoyaltyFormat As Boolean, ByVal VoucherFormat As Boolean, ByVal LoyaltyDiscount As Boolean) As String
        Return GetVSSTicketString(TicketList, LoyaltyFormat, VoucherFormat, LoyaltyDiscount, False, String.Empty)
    End Function

    ''' <summary>
    ''' Builds the pipe-delimited ticket parameter of the OrderTickets command from tickets with
    ''' empty Status. Each ticket adds type, quantity 1 and price; loyalty, voucher, discount or
    ''' member flags add more fields, and every ticket in one call gets the same field count (3, 8,
    ''' 15 or 17) because skipped values still emit empty delimiters. The result is prefixed with
    ''' the ticket count and closed with a delimiter: one plain ticket of type TT at 1000 cents
    ''' gives |1|TT|1|1000|. Returns an empty string when seats are already ordered or no ticket
    ''' qualifies.
    ''' </summary>
    Friend Function GetVSSTicketString(ByVal TicketList As List(Of Ticket), ByVal LoyaltyFormat As Boolean, ByVal VoucherFormat As Boolean, ByVal LoyaltyDiscount As Boolean, ByVal MemberTicket As Boolean, ByVal MemberCardNumber As String) As String
        Dim loTicketString As StringBuilder
        Dim loTicket As Ticket = Nothing
        Dim lnValidTickets As Integer = 0

        loTicketString = New StringBuilder

        Try
            If SeatsOrdered Then Return ""

            For Each loTicket In TicketList
                With loTicket
                    ' Only append valid unallocated tickets
                    If .Status = "" Then
                        lnValidTickets = lnValidTickets + 1
                        loTicketString.Append((VSS_DELIMITER & .TicketType))
                        loTicketString.Append((VSS_DELIMITER & 1))
                        ' Uses the discounted price only when both the call-level discount flag
                        ' and this ticket's ApplyDiscount are set.
                        If LoyaltyDiscount And .ApplyDiscount Then
                            loTicketString.Append((VSS_DELIMITER & .DiscountPrice))
                        Else
                            loTicketString.Append((VSS_DELIMITER & .TicketPriceinCents))
                        End If

                        ' With no special format requested, each ticket stops at these three
                        ' fields.
                        If (Not LoyaltyFormat) AndAlso Not VoucherFormat AndAlso Not LoyaltyDiscount AndAlso Not MemberTicket Then
                            Continue For
                        End If

                        ' Recognition data is written for discounted tickets and for reward
                        ' tickets in loyalty format; other tickets get two empty fields so the
                        ' later fields keep their positions.
                        If (LoyaltyDiscount And .ApplyDiscount) Or (LoyaltyFormat And .IsLoyaltyRewardTicket) Then
                            loTicketString.Append((VSS_DELIMITER & .LoyaltyRecognitionId))
                            ' A non-zero sequence is joined to the id with the escaped delimiter,
                            ' e.g. id R1 and sequence 3 give R1^~^3, staying inside one field.
                            If .LoyaltyRecognitionSequence <> 0 Then
                                loTicketString.Append(VSS_ESCAPED_DELIMITER & .LoyaltyRecognitionSequence)
                            End If
                            loTicketString.Append((VSS_DELIMITER & .LoyaltyBalanceTypeId))
                        Else
                            loTicketString.Append(VSS_DELIMITER)
                            loTicketString.Append(VSS_DELIMITER)
                        End If

                        If LoyaltyDiscount And .ApplyDiscount Then
                            ' Discounted tickets send the expression LoyaltyPointsCost +
                            ' DiscountPointsCost, others only LoyaltyPointsCost; each value goes
                            ' through SalesServerSafeDecimal so a comma decimal separator becomes
                            ' a dot.
                            loTicketString.Append((VSS_DELIMITER & SalesServerSafeDecimal(.LoyaltyPointsCost + .DiscountPointsCost)))
                        Else
                            loTicketString.Append((VSS_DELIMITER & SalesServerSafeDecimal(.LoyaltyPointsCost)))
                        End If

                        loTicketString.Append((VSS_DELIMITER & SalesServerSafeDecimal(.BookingFeePointsConversionRate)))
                        loTicketString.Append((VSS_DELIMITER & .BookingFeeRecognitionId))

                        ' Loyalty format alone ends the ticket here after eight fields; voucher,
                        ' discount or member formats continue with the extended fields.
                        If Not VoucherFormat AndAlso Not LoyaltyDiscount AndAlso Not MemberTicket Then
                            Continue For
                        End If

                        ' Two positional fields that every extended record sends empty.
                        loTicketString.Append(VSS_DELIMITER)
                        loTicketString.Append(VSS_DELIMITER)

                        ' External Membership Name & Card Number & Member Date of Birth
                        If Not String.IsNullOrEmpty(.MMCProviderName) Then
                            Dim provider, card, dateOfBirth As String

                            If {MemberCardNumber, .MemberCard}.Any(Function(c) Not String.IsNullOrEmpty(c)) Then
                                card = If(Not String.IsNullOrEmpty(.MemberCard), .MemberCard, MemberCardNumber)
                                dateOfBirth = String.Format("{0:yyyyMMdd}", If(.MemberBirthDate, Date.MinValue))
                                loTicketString.AppendFormat("{0}{1}", VSS_DELIMITER, .MMCProviderName)
                                loTicketString.AppendFormat("{0}{1}", VSS_DELIMITER, card)
                                loTicketString.AppendFormat("{0}{1}", VSS_DELIMITER, dateOfBirth)
                            Else
                                loTicketString.Append(VSS_DELIMITER)
                                loTicketString.Append(VSS_DELIMITER)
                                loTicketString.Append(VSS_DELIMITER)
                            End If
                        Else
                            loTicketString.Append(VSS_DELIMITER)
                            loTicketString.Append(VSS_DELIMITER)
                            loTicketString.Append(VSS_DELIMITER)

                        End If

                        ' One more empty field between the member data and the voucher field.
                        loTicketString.Append(VSS_DELIMITER)


                        ' Voucher format sends barcode and PIN in a single field joined by a
                        ' semicolon, e.g. |BARCODE;PIN.
                        If VoucherFormat Then
                            loTicketString.Append((VSS_DELIMITER & .CurrentBarcode & ";" & .VoucherPIN))
                        Else
                            loTicketString.Append(VSS_DELIMITER)
                        End If

                        ' The last two fields appear only when loyalty discounts are on: discount
                        ' report code and discount value, list price minus discounted price, e.g.
                        ' 1200 - 900 gives 300. Non-discounted tickets get two empty fields so the
                        ' count stays 17.
                        If LoyaltyDiscount And .ApplyDiscount Then
                            loTicketString.Append((VSS_DELIMITER & SalesServerSafeDecimal(.DiscountCodeToApply)))
                            loTicketString.Append(((VSS_DELIMITER & SalesServerSafeDecimal((.TicketPriceinCents - .DiscountPrice)))))
                        ElseIf LoyaltyDiscount Then
                            loTicketString.Append((VSS_DELIMITER))
                            loTicketString.Append((VSS_DELIMITER))
                        End If
                    End If
                End With
            Next

            ' The count prefix covers only tickets appended above; two qualifying tickets give |2
            ' followed by their fields and a closing delimiter. An empty builder stays empty, so
            ' the caller sends an empty string.
            If loTicketString.Length > 0 Then
                loTicketString.Insert(0, VSS_DELIMITER & lnValidTickets)
                loTicketString.Append(VSS_DELIMITER)
            End If

            Return loTicketString.ToString

        Finally
            If Not loTicketString Is Nothing Then
                loTicketString = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Groups the session's tickets by ticket type code, counting one per ticket whatever its
    ''' Status; price and descriptions come from the first ticket seen of each type. E.g. three
    ''' tickets of type A give one entry with Qty 3.
    ''' </summary>
    Friend Function GetTicketTypeSummary() As Dictionary(Of String, TicketType)

        Dim loTickets As New Dictionary(Of String, TicketType)
        Dim loTicket As Ticket
        Dim loTicketType As TicketType

        For Each loTicket In moTickets

            If loTickets.ContainsKey(loTicket.TicketType) Then
                loTicketType = loTickets(loTicket.TicketType)
                loTicketType.Qty += 1
            Else
                loTicketType = New TicketType
                With loTicketType
                    .Qty = 1
                    .cs = loTicket.TicketType
                    .TicketPriceinCents = loTicket.TicketPriceinCents
                    .Description = loTicket.Description
                    .AltDescription = loTicket.AltDescription
                End With
                loTickets.Add(loTicket.TicketType, loTicketType)
            End If
        Next

        Return loTickets
    End Function

    ''' <summary>
    ''' Replaces the current culture's currency decimal separator with a dot, so 12,50 becomes 12.50
    ''' under a culture using a comma. Numeric arguments reach this String parameter through VB's
    ''' culture-aware conversion, which is why the swap is needed. Grouping separators are left
    ''' alone, and on an exception the input is returned unchanged after logging.
    ''' </summary>
    Friend Function SalesServerSafeDecimal(ByVal DecimalString As String) As String

        Dim CurrentDecimalSeparator As String = NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator.ToString()

        Try

            ' Convert to SalesSrvrSafeDecimal
            Dim loSalesSrvrStr As String = DecimalString
            loSalesSrvrStr = loSalesSrvrStr.Replace(CurrentDecimalSeparator, ".")
            Return loSalesSrvrStr

        Catch ex As Exception

            Dim lmErrorString As String = ex.Message.ToString
            Utility.ErrorMgr(0, lmErrorString, "Session.SalesServerSafeDecimal", msConfigUtilAppName)
            Return DecimalString

        End Try

    End Function

    Friend Function GetVSSPackageTicketString(ByVal TicketList As List(Of Ticket), ByVal LoyaltyDiscount As Boolean) As String

        Dim lasPackageTickets(,) As String
        Dim lnCol As Integer
        Dim lnRow As Integer
        Dim loTicket As Ticket = Nothing
        Dim loMainTicket As Ticket = Nothing
        Dim lnRows As Integer = 0
        Dim loConcession As Concession = Nothing

        Dim lasPrevTickets() As String = Nothing
        Dim lnVisited As Integer = 0
        Dim lsRecognitionId As String
        Dim lbFound As Boolean = False
        Dim lbMatch As Boolean = False
        Dim lnRowsMax As Integer

        If SeatsOrdered Then Return ""

        ' Both counters start at -1 so the first ReDim creates a zero-width row dimension and the
        ' first added row or visited type lands at index 0.
        lnRows = -1
        lnVisited = -1

        For Each loMainTicket In TicketList

            ' Only append valid unallocated tickets
            If loMainTicket.Status = "" And loMainTicket.IsTicketPackage Then

                If lasPackageTickets Is Nothing Then
                    ' Field indices run 0 to 10 with loyalty discounts and 0 to 5 otherwise; this
                    ' bound is also the per-row field count used when writing the output.
                    If LoyaltyDiscount Then
                        lnRowsMax = 10
                    Else
                        lnRowsMax = 5
                    End If
                    ReDim lasPackageTickets(lnRowsMax, lnRows)
                End If

                ' The visited list starts with one empty slot at index 0, which the first new
                ' package type overwrites when lnVisited becomes 0.
                If lasPrevTickets Is Nothing Then
                    ReDim lasPrevTickets(0)
                End If

                ' Have we processed this package ticket?
                lbFound = False
                For lnRow = 0 To lasPrevTickets.GetUpperBound(0)
                    If lasPrevTickets(lnRow) = loMainTicket.TicketType Then
                        lbFound = True
                        Exit For
                    End If
                Next

                ' Each package type is expanded once per call, so its contents are written for the
                ' first ticket of that type only, however many tickets of the type are in the
                ' list.
                If Not lbFound Then
                    lnVisited = lnVisited + 1
                    ReDim Preserve lasPrevTickets(lnVisited)
                    lasPrevTickets(lnVisited) = loMainTicket.TicketType

                    ' Process package tickets, append into array
                    For Each loTicket In loMainTicket.PackageTickets

                        lbMatch = False
                        ' Identical sub-ticket types inside a package merge into one row by
                        ' raising its quantity, e.g. a package with two A sub-tickets yields one T
                        ' row for A with quantity 2. With no rows yet, GetUpperBound(1) is -1 and
                        ' this loop does not run.
                        For lnRow = 0 To lasPackageTickets.GetUpperBound(1)
                            If lasPackageTickets(0, lnRow) = loMainTicket.TicketType And lasPackageTickets(1, lnRow) = "T" And lasPackageTickets(2, lnRow) = loTicket.TicketType Then
                                lasPackageTickets(3, lnRow) += 1
                                lbMatch = True
                                Exit For
                            End If
                        Next

                        If Not lbMatch Then
                            lnRows = lnRows + 1
                            ReDim Preserve lasPackageTickets(lnRowsMax, lnRows)

                            lasPackageTickets(0, lnRows) = loMainTicket.TicketType
                            lasPackageTickets(1, lnRows) = "T"
                            lasPackageTickets(2, lnRows) = loTicket.TicketType
                            lasPackageTickets(3, lnRows) = 1

                            'price in cents
                            If loMainTicket.ApplyDiscount And loMainTicket.DiscountCodeToApply <> "" Then
                                lasPackageTickets(4, lnRows) = loTicket.DiscountPrice
                            Else
                                lasPackageTickets(4, lnRows) = loTicket.TicketPriceinCents
                            End If

                            ' Sales Tax Code
                            lasPackageTickets(5, lnRows) = loTicket.SalesTaxCode


                            ' Fields 6 to 10 exist only in the wider array; without
                            ' LoyaltyDiscount the row ends at the tax code.
                            If LoyaltyDiscount Then

                                If loMainTicket.ApplyDiscount And (loMainTicket.DiscountCodeToApply <> "") Then

                                    ' Discount Report Code
                                    lasPackageTickets(6, lnRows) = loTicket.DiscountCodeToApply

                                    ' Discount Value
                                    lasPackageTickets(7, lnRows) = (loTicket.TicketPriceinCents - loTicket.DiscountPrice)

                                    ' Recognition ID
                                    lsRecognitionId = loTicket.LoyaltyRecognitionId
                                    If loTicket.LoyaltyRecognitionSequence <> 0 Then
                                        lsRecognitionId &= VSS_ESCAPED_DELIMITER & loTicket.LoyaltyRecognitionSequence
                                    End If
                                    lasPackageTickets(8, lnRows) = lsRecognitionId

                                    ' PointsCost
                                    lasPackageTickets(9, lnRows) = loTicket.DiscountPointsCost

                                    ' Balance Type ID
                                    lasPackageTickets(10, lnRows) = loTicket.LoyaltyBalanceTypeId

                                End If
                            End If

                        End If

                    Next

                    ' Process package concessions, append into array
                    For Each loConcession In loMainTicket.PackageConcessions

                        lnRows = lnRows + 1
                        ReDim Preserve lasPackageTickets(lnRowsMax, lnRows)

                        lasPackageTickets(0, lnRows) = loMainTicket.TicketType
                        lasPackageTickets(1, lnRows) = "I"
                        lasPackageTickets(2, lnRows) = loConcession.Item_strItemId
                        lasPackageTickets(3, lnRows) = loConcession.OrderI_intQty

                        'price in cents
                        If loMainTicket.ApplyDiscount And loMainTicket.DiscountCodeToApply <> "" Then
                            lasPackageTickets(4, lnRows) = loConcession.DiscountPrice
                        Else
                            lasPackageTickets(4, lnRows) = loConcession.OrderI_intPriceInCents
                        End If

                        'sales tax code
                        lasPackageTickets(5, lnRows) = loConcession.STax_strCode


                        If LoyaltyDiscount Then

                            If loMainTicket.ApplyDiscount And (loMainTicket.DiscountCodeToApply <> "") Then

                                ' Discount Report Code
                                lasPackageTickets(6, lnRows) = loConcession.DiscountCodeToApply

                                ' Discount Value
                                lasPackageTickets(7, lnRows) = (loConcession.OrderI_intPriceInCents - loConcession.DiscountPrice)

                                ' Recognition ID
                                lsRecognitionId = loConcession.LoyaltyRecognitionId
                                If loConcession.LoyaltyRecognitionSequence <> 0 Then
                                    lsRecognitionId &= VSS_ESCAPED_DELIMITER & loConcession.LoyaltyRecognitionSequence
                                End If
                                lasPackageTickets(8, lnRows) = lsRecognitionId

                                ' PointsCost
                                lasPackageTickets(9, lnRows) = loConcession.DiscountPointsCost

                                ' Balance Type ID
                                lasPackageTickets(10, lnRows) = loConcession.LoyaltyBalanceTypeId

                            End If
                        End If

                    Next

                End If
            End If


        Next

        ' The result is built in the function name; rows are written field by field, with lnRow
        ' running over field indices and lnCol over rows.
        GetVSSPackageTicketString = ""

        If Not lasPackageTickets Is Nothing Then
            For lnCol = 0 To lasPackageTickets.GetUpperBound(1)
                For lnRow = 0 To lnRowsMax
                    GetVSSPackageTicketString = GetVSSPackageTicketString & VSS_DELIMITER & lasPackageTickets(lnRow, lnCol)
                Next
            Next
        End If

        If GetVSSPackageTicketString.Length > 0 Then
            ' Prefix is the row count, upper bound plus one. E.g. package P with one merged A row
            ' and one concession X gives |2|P|T|A|2|800|TX|P|I|X|1|300|TX| without discounts.
            GetVSSPackageTicketString = VSS_DELIMITER & lasPackageTickets.GetUpperBound(1) + 1 & GetVSSPackageTicketString & VSS_DELIMITER
        End If

        Return GetVSSPackageTicketString

    End Function

    ''' <summary>
    ''' Each shorter GetSeatData overload fills the missing flags with False and forwards to the
    ''' full overload.
    ''' </summary>
    Public Function GetSeatData(ByRef SeatData As String, ByRef AreaSummary As String, ByRef SeatDataLen As Integer, ByRef Outcome As String) As Integer
        Return GetSeatData(SeatData, AreaSummary, SeatDataLen, False, False, Outcome)
    End Function

    Public Function GetSeatData(ByRef SeatData As String, ByRef AreaSummary As String, ByRef SeatDataLen As Integer, ByVal IncludeBrokenSeats As Boolean, ByVal IncludeHouseSpecial As Boolean, ByRef Outcome As String) As Integer

        Return GetSeatData(SeatData, AreaSummary, SeatDataLen, IncludeBrokenSeats, IncludeHouseSpecial, False, False, Outcome)

    End Function

    Public Function GetSeatData(ByRef SeatData As String,
                                ByRef AreaSummary As String,
                                ByRef SeatDataLen As Integer,
                                ByVal IncludeBrokenSeats As Boolean,
                                ByVal IncludeHouseSpecial As Boolean,
                                ByVal IncludeGreyAndSofaSeats As Boolean,
                                ByVal ExcludeAreasWithoutTickets As Boolean,
                                ByRef Outcome As String) As Integer

        Return GetSeatData(SeatData, AreaSummary, SeatDataLen, IncludeBrokenSeats, IncludeHouseSpecial,
                           IncludeGreyAndSofaSeats, ExcludeAreasWithoutTickets, False, Outcome)

    End Function

    ''' <summary>
    ''' Fetches the seat plan with the GetSessionSeatData sales server command and splits the reply
    ''' into seat data and area summary. Checks run in order: temporary transaction id with no
    ''' offline number, cinema id, client id (each -8), seats ordered (-10), then allocated seating,
    ''' whose absence throws before the Try and so reaches the caller. Each Y flag goes in its own
    ''' slot, Param2 to Param6. Returns 0 on success, -1 when the proxy cannot initialise, the
    ''' server's code when non-zero, and -3 on an exception.
    ''' </summary>
    Public Function GetSeatData(ByRef SeatData As String,
                                ByRef AreaSummary As String,
                                ByRef SeatDataLen As Integer,
                                ByVal IncludeBrokenSeats As Boolean,
                                ByVal IncludeHouseSpecial As Boolean,
                                ByVal IncludeGreyAndSofaSeats As Boolean,
                                ByVal ExcludeAreasWithoutTickets As Boolean,
                                ByVal IncludeSeatNumbers As Boolean,
                                ByRef Outcome As String) As Integer

        Dim lsData As String = ""                     '  Returned data from sales server
        Dim loParams As Utility.VSSParameters = New Utility.VSSParameters
        Dim lmErrorString As String
        Dim lnStrPos As Long
        Dim lnRecLen As Long
        Dim lnLoop As Integer                          '  Generic loop counter
        Dim lnReturn As Integer = 0     ' Return Code from function
        Dim lnVSSReturn As Long
        Dim oSalesSrvr As ISalesSrvrProxy = Nothing

        Outcome = "OK"

        If msTransIdTemp = "" Or mnOfflineTransNo > 0 Then
            Return -8
        End If

        If msCinemaId = "" Then
            Return -8
        End If

        If msClientId = "" Then
            Return -8
        End If

        If Not SeatsOrdered Then
            Return -10
        End If

        If Not AllocatedSeating Then
            Dim ex As New Exception("CALREVEL: Allocated Seating is not Enabled for this Session")
            Throw ex
        End If


        Try

            ' The proxy is disposed in Finally on every exit from the Try, including the early
            ' Return -1.
            oSalesSrvr = SalesSrvrProxy.CreateProxy(msConfigUtilAppName, Me.msConnectionString, msUserId, _enableSalesServerDecompression)

            If Not oSalesSrvr.Init(msCinemaId, msClientId, False) Then
                Return -1
            End If

            Utility.InitVSSParams(loParams)

            With loParams
                .Param1 = SessionId

                If IncludeBrokenSeats Then
                    .Param2 = "Y"
                End If

                If IncludeHouseSpecial Then
                    .Param3 = "Y"
                End If

                If IncludeGreyAndSofaSeats Then
                    .Param4 = "Y"
                End If

                If ExcludeAreasWithoutTickets Then
                    .Param5 = "Y"
                End If

                If IncludeSeatNumbers Then
                    .Param6 = "Y"
                End If

            End With

            lnVSSReturn = oSalesSrvr.ExecVSSCmd(msTransIdTemp, "GetSessionSeatData", loParams, lsData, Outcome)


            ' A non-zero server code is returned as is, and the ByRef seat outputs are left
            ' untouched.
            If lnVSSReturn <> 0 Then
                Return lnVSSReturn
            End If

            ' Removes the text up to and including the first delimiter six times over, discarding
            ' the leading fields of the reply.
            For lnLoop = 1 To 6

                lnStrPos = InStr(1, lsData, VSS_DELIMITER, CompareMethod.Binary)
                lsData = Right(lsData, (Len(lsData) - lnStrPos))

            Next

            ' The next field holds the seat data length. E.g. remaining text 5|ABCDE|XYZ| gives
            ' length 5, SeatData ABCDE from position 3, and AreaSummary from position 5+2+2 = 9
            ' with length 12-2-5-2 = 3, i.e. XYZ without the trailing delimiter.
            lnStrPos = InStr(1, lsData, VSS_DELIMITER, CompareMethod.Binary)
            lnRecLen = CLng(Left(lsData, (lnStrPos - 1)))
            SeatData = Mid(lsData, (lnStrPos + 1), (lnRecLen))
            AreaSummary = Mid(lsData, ((lnRecLen + lnStrPos) + 2), ((Len(lsData) - 2) - lnRecLen - lnStrPos))
            SeatDataLen = Len(SeatData)

        Catch ex As Exception
            lmErrorString = ex.Message.ToString
            Utility.ErrorMgr(0, lmErrorString, "Session.GetSeatData", msConfigUtilAppName)
            lnReturn = -3
        Finally

            If Not oSalesSrvr Is Nothing Then
                oSalesSrvr.Dispose()
                oSalesSrvr = Nothing
            End If

        End Try

        Return lnReturn

    End Function

    ''' <summary>
    ''' Middle step of the seat-layout fallback chain: asks the proxy's GetSessionSeatData call and
    ''' drops to GetSeatData when this cinema is cached as not supporting it or the reply code is 1,
    ''' storing that flag first. Seat-first orders skip the transaction, ordered-seats and
    ''' allocated-seating checks. The includePriority and soldCategoriesOnly values go to
    ''' GetSeatData in the positions of its grey-and-sofa and exclude-areas flags. Returns 0 with
    ''' outcome OK, the server's other non-zero codes, or -3 if the proxy call throws.
    ''' </summary>
    Private Function GetSessionSeatData(ByRef seatData As String,
                                        ByRef areaSummary As String,
                                        ByRef seatDataLen As Integer,
                                        ByVal includeBrokenSeats As Boolean,
                                        ByVal includeHouseSpecial As Boolean,
                                        ByVal includePriority As Boolean,
                                        ByVal soldCategoriesOnly As Boolean,
                                        ByVal includeSeatNumbers As Boolean,
                                        ByVal isSeatFirstOrder As Boolean,
                                        ByRef outcome As String) As Integer

        If msCinemaId = "" Then
            Return -8
        End If

        If msClientId = "" Then
            Return -8
        End If

        If Not isSeatFirstOrder Then

            If msTransIdTemp = "" Or mnOfflineTransNo > 0 Then
                Return -8
            End If

            If Not SeatsOrdered Then
                Return -10
            End If

            If Not AllocatedSeating Then
                Dim ex As New Exception("CALREVEL: Allocated Seating is not Enabled for this Session")
                Throw ex
            End If

        End If

        ' The key is per cinema, so one code-1 reply switches every later session of that cinema
        ' to GetSeatData while the entry exists.
        Dim cinemaSessionKey As String = "GetLayoutData_" & msCinemaId
        If visVSSProxy.Cache.Exists(cinemaSessionKey) AndAlso visVSSProxy.Cache.Get(cinemaSessionKey) = False Then
            Return GetSeatData(seatData, areaSummary, seatDataLen, includeBrokenSeats, includeHouseSpecial, includePriority, soldCategoriesOnly, includeSeatNumbers, outcome)
        End If

        Dim response As GetSessionSeatDataResponse

        Try

            response = GetSessionSeatDataVss(includeBrokenSeats, includeHouseSpecial,
                                             includePriority, soldCategoriesOnly,
                                             includeSeatNumbers, SeatsOrdered, AllocatedSeating,
                                             SessionId)

        Catch ex As Exception
            Utility.ErrorMgr(0, ex.Message.ToString, "Session.GetSessionSeatData", msConfigUtilAppName)
            Return -3
        Finally

        End Try

        areaSummary = response.AreaSummary
        seatData = response.SeatData
        seatDataLen = response.SeatDataLen

        ' The returned fields are already copied to the ByRef outputs before this check; the
        ' fallback call overwrites them.
        If response.ReturnCode = 1 Then
            ' need to call this new command
            visVSSProxy.Cache.Add(cinemaSessionKey, False)
            Return GetSeatData(seatData, areaSummary, seatDataLen, includeBrokenSeats, includeHouseSpecial, includePriority, soldCategoriesOnly, includeSeatNumbers, outcome)
        ElseIf response.ReturnCode <> 0 Then
            Return response.ReturnCode
        End If

        outcome = "OK"
        Return 0

    End Function

#Region " Revised GetLayoutData for SMM/TSQ "

    ''' <summary>
    ''' Top of the seat-layout fallback chain. It checks cinema and client ids, and for non
    ''' seat-first orders the transaction, ordered-seats and allocated-seating rules, then calls the
    ''' proxy's GetLayoutData with the loyalty member's extra advance-seating minutes. A cached
    ''' False or a reply of 1 drops to GetSessionSeatData, which may drop again to GetSeatData;
    ''' those paths report isDifferential False. Code 159 throws SessionSoldOutException, other
    ''' non-zero codes are returned, and success sets isDifferential True and outcome OK.
    ''' </summary>
    Public Function GetLayoutData(ByVal getLayoutDataRequest As GetLayoutDataRequest,
                                  ByRef seatData As String,
                                  ByRef areaSummary As String,
                                  ByRef seatDataLen As Integer,
                                  ByRef isDifferential As Boolean,
                                  ByRef outcome As String) As Integer

        If msCinemaId = "" Then
            Return -8
        End If

        If msClientId = "" Then
            Return -8
        End If

        If Not getLayoutDataRequest.IsSeatFirstOrder Then

            If msTransIdTemp = "" Or mnOfflineTransNo > 0 Then
                Return -8
            End If

            If Not SeatsOrdered Then
                Return -10
            End If

            If Not AllocatedSeating Then
                Throw New Exception("CALREVEL: Allocated Seating is not Enabled for this Session")
            End If

        End If

        ' A separate key from the one in GetSessionSeatData, so support for each command is
        ' remembered independently per cinema.
        Const ALLOCATED_SEATING_KEY_PREFIX As String = "GetAllocatedSeats_"
        Dim allocatedKey As String = ALLOCATED_SEATING_KEY_PREFIX & msCinemaId
        If Cache.Exists(allocatedKey) AndAlso Cache.Get(allocatedKey) = False Then
            isDifferential = False
            Return GetSessionSeatData(seatData, areaSummary, seatDataLen, getLayoutDataRequest.IncludeBrokenSeats,
                                      getLayoutDataRequest.IncludeHouseSpecial, getLayoutDataRequest.IncludePriority,
                                      getLayoutDataRequest.SoldCategoriesOnly, getLayoutDataRequest.IncludeSeatNumbers,
                                      getLayoutDataRequest.IsSeatFirstOrder, outcome)
        End If

        ' Computed before the call; 0 when no loyalty member is attached.
        Dim advanceSeatingExtraMins As Integer = GetExtraSeatingTimeInMins()
        Dim response As GetLayoutDataResponse

        Try
            response = GetLayoutDataVss(getLayoutDataRequest.IncludeBrokenSeats,
                                        getLayoutDataRequest.IncludeHouseSpecial,
                                        getLayoutDataRequest.IncludePriority,
                                        getLayoutDataRequest.SoldCategoriesOnly,
                                        getLayoutDataRequest.IncludeSeatNumbers,
                                        getLayoutDataRequest.IncludeCompanionSeats,
                                        advanceSeatingExtraMins,
                                        SessionId)
        Catch ex As Exception
            Utility.ErrorMgr(0, ex.Message.ToString, "Session.GetLayoutData", msConfigUtilAppName)
            Return -3

        End Try

        areaSummary = response.AreaSummary
        seatData = response.SeatData
        seatDataLen = response.SeatDataLen

        ' Cases are tried top down, so 1 and 159 are handled before the catch-all non-zero case.
        Select Case response.ReturnCode
            Case 1

                ' need to call this new command
                Cache.Add(allocatedKey, False)
                isDifferential = False
                Return GetSessionSeatData(seatData, areaSummary, seatDataLen, getLayoutDataRequest.IncludeBrokenSeats,
                                          getLayoutDataRequest.IncludeHouseSpecial, getLayoutDataRequest.IncludePriority,
                                          getLayoutDataRequest.SoldCategoriesOnly, getLayoutDataRequest.IncludeSeatNumbers,
                                          getLayoutDataRequest.IsSeatFirstOrder, outcome)

            Case 159
                Throw New SessionSoldOutException(SessionId)

            Case Is <> 0
                Return response.ReturnCode

        End Select

        isDifferential = True
        outcome = "OK"
        Return 0

    End Function

#End Region

    ''' <summary>
    ''' Formats the option string for the proxy's GetLayoutData call, each Boolean converted by
    ''' Utilities.YOrN. Placeholder {5} appears twice, so the companion flag drives both
    ''' IncludeCompanionSeats and IncludeCompanionSeatGrouping, and the extra minutes go out as a
    ''' plain integer, e.g. AdvanceSeatingExtraMinutes=30. The seat plan is requested through the
    ''' fixed second argument, and a new proxy is built per call from the session's ids.
    ''' </summary>
    Private Function GetLayoutDataVss(ByVal includeBrokenSeats As Boolean,
                                      ByVal includeHouseSpecial As Boolean,
                                      ByVal includePriority As Boolean,
                                      ByVal soldCategoriesOnly As Boolean,
                                      ByVal includeSeatNumbers As Boolean,
                                      ByVal includeCompanionSeatStatus As Boolean,
                                      ByVal advanceSeatingExtraMins As Integer,
                                      ByVal sessionId As String) _
                                      As visVSSProxy.GetLayoutDataResponse

        Dim messageFormat As String = "|IncludeBrokenSeats={0}|IncludeHouseSpecial={1}|IncludePriority={2}|" &
                                      "SoldCatOnly={3}|IncludeSeatNumbers={4}|IncludeCompanionSeats={5}" &
                                      "|IncludeCompanionSeatGrouping={5}|AdvanceSeatingExtraMinutes={6}"

        Dim message As String = String.Format(messageFormat,
                                              Utilities.YOrN(includeBrokenSeats),
                                              Utilities.YOrN(includeHouseSpecial),
                                              Utilities.YOrN(includePriority),
                                              Utilities.YOrN(soldCategoriesOnly),
                                              Utilities.YOrN(includeSeatNumbers),
                                              Utilities.YOrN(includeCompanionSeatStatus),
                                              advanceSeatingExtraMins)

        Dim proxy As VSSProxy = Utility.GetVssProxy(msConfigUtilAppName, msConnectionString, msUserId, msTransIdTemp, msCinemaId, msClientId, _enableSalesServerDecompression)
        Return proxy.GetLayoutData(sessionId, "|IncludeSeatPlan=Y|", message)

    End Function

    ''' <summary>
    ''' Builds a proxy from the session's ids and forwards the five option flags, converted by
    ''' Utilities.YOrN, together with the session id.
    ''' </summary>
    Private Function GetSessionSeatDataVss(ByVal includeBrokenSeats As Boolean,
                                           ByVal includeHouseSpecial As Boolean,
                                           ByVal includePriority As Boolean,
                                           ByVal soldCategoriesOnly As Boolean,
                                           ByVal includeSeatNumbers As Boolean,
                                           ByVal seatsOrdered As Boolean,
                                           ByVal allocatedSeating As Boolean,
                                           ByVal sessionId As String) _
                                           As visVSSProxy.GetSessionSeatDataResponse

        Dim proxy As VSSProxy = Utility.GetVssProxy(msConfigUtilAppName, msConnectionString, msUserId, msTransIdTemp, msCinemaId, msClientId, _enableSalesServerDecompression)
        Return proxy.GetSessionSeatData(Utilities.YOrN(includeBrokenSeats),
                                        Utilities.YOrN(includeHouseSpecial),
                                        Utilities.YOrN(includePriority),
                                        Utilities.YOrN(soldCategoriesOnly),
                                        Utilities.YOrN(includeSeatNumbers),
                                        sessionId)
    End Function

    ''' <summary>
    ''' Turns layout data into a Theatre object: runs GetLayoutData, then feeds seat data, area
    ''' summary, the seat-number and priority flags and the differential flag to
    ''' SalesServerSeatLayoutParser. Any non-zero code, blank seat data or a Nothing result from the
    ''' parser raises an exception instead of returning a code, and SessionSoldOutException from
    ''' GetLayoutData passes through unchanged.
    ''' </summary>
    Public Function GetSeatingModel(ByVal request As GetLayoutDataRequest) As Theatre

        Dim returnCode As Integer
        Dim isDifferential As Boolean
        Dim outcome As String = String.Empty
        Dim areaSummary As String = String.Empty
        Dim seatDataLen As Integer
        Dim seatData As String = String.Empty

        returnCode = GetLayoutData(request, seatData, areaSummary, seatDataLen, isDifferential, outcome)
        If returnCode <> 0 Then
            Throw New Exception("Failed to load seat data")
        End If

        If String.IsNullOrWhiteSpace(seatData) Then
            Throw New Exception(String.Format("Unable to load seating model: Seat data was empty for session {0}", SessionId))
        End If

        Dim seatLayoutParser As New SalesServerSeatLayoutParser(
            New SalesServerSeatLayoutParserSettings(
                seatData,
                areaSummary,
                request.IncludeSeatNumbers,
                request.IncludePriority,
                isDifferential))

        Dim result As Theatre = seatLayoutParser.LoadSeatingLayout()
        If result Is Nothing Then
            Throw New Exception("Failed to load seat data")
        End If

        Return result

    End Function

#End Region

#Region " Seat Allocation "

    ''' <summary>
    ''' Opens its own proxy with decompression off and delegates to the Friend overload. Returns -1
    ''' when the proxy cannot initialise and -3 with an Exception outcome if anything throws; the
    ''' proxy is disposed in Finally.
    ''' </summary>
    Public Function SetReservedSeatData(ByRef Outcome As String) As Integer
        Dim ReturnCode As Integer
        Dim oSalesSrvr As ISalesSrvrProxy = SalesSrvrProxy.CreateProxy(msConfigUtilAppName, Me.msConnectionString, msUserId, False)
        Try

            ' The offline flag comes from the grandparent, so this overload needs Parent and its
            ' Parent set.
            If Not oSalesSrvr.Init(msCinemaId, msClientId, Parent.Parent.IsOfflineTransaction) Then
                Return -1
            End If

            ReturnCode = SetReservedSeatData(oSalesSrvr, Outcome)
            Return ReturnCode

        Catch ex As Exception
            Outcome = "Exception: " & ex.Message.ToString

            Return -3

        Finally

            If Not oSalesSrvr Is Nothing Then
                oSalesSrvr.Dispose()
                oSalesSrvr = Nothing

            End If

        End Try

    End Function

    ''' <summary>
    ''' Downloads the seats the sales server holds for this transaction and binds each to a local
    ''' ticket. Returns -8 for missing ids or an offline transaction outside an offline upload, -10
    ''' when seats are not ordered, and 0 without any call when the proxy works offline outside an
    ''' upload. After matching, every server seat must be claimed by a local ticket; an unmatched
    ''' ticket or seat logs all data and returns -16.
    ''' </summary>
    Friend Function SetReservedSeatData(ByRef oSalesSrvr As ISalesSrvrProxy, ByRef Outcome As String) As Integer

        Dim lcData As Collection
        Dim loParams As Utility.VSSParameters = New Utility.VSSParameters
        Dim llVSSReturnCode As Long
        Dim lmErrorString As String
        Dim liLoop As Integer
        Dim loSeat As CinemaSeat
        Dim lsSalesServerData As String = ""
        Dim lbIsOfflineUpload As Boolean = False
        Dim loCompSeatList As System.Collections.Generic.IList(Of CinemaSeat) = New System.Collections.Generic.List(Of CinemaSeat)

        Outcome = "OK"

        lbIsOfflineUpload = Parent.Parent.IsOfflineUpload

        If msTransIdTemp = "" Then
            Return -8
        End If

        If msCinemaId = "" Then
            Return -8
        End If

        If msClientId = "" Then
            Return -8
        End If

        ' During an offline upload a positive offline number does not block the call.
        If mnOfflineTransNo > 0 And lbIsOfflineUpload = False Then
            Return -8    'Can't allocate seating for an offline transaction
        End If

        If Not SeatsOrdered Then
            Return -10
        End If

        ' Offline proxies skip the download entirely outside an upload; during an upload the
        ' download runs and an error from it is turned into success below.
        If oSalesSrvr.ProcessOffline And lbIsOfflineUpload = False Then
            Return 0    ' ** HACK ** We really want to avoid all this other stuff if running in offline mode
        End If

        Try
            Utility.InitVSSParams(loParams)

            loParams.Param1 = SessionId

            llVSSReturnCode = oSalesSrvr.ExecVSSCmd(msTransIdTemp, "GetReservedSeatDataEx", loParams, lsSalesServerData, Outcome)

            If llVSSReturnCode <> 0 Then
                If oSalesSrvr.ProcessOffline Then

                    ' As this command always returns an error in Offline mode suppress the outcome.
                    ' Bubble up a clean exit from this function no matter what.

                    Outcome = ""
                    Return 0
                Else
                    Outcome = "Error Requesting Reserved Seat Information.  VSS Return " & llVSSReturnCode
                    Return llVSSReturnCode
                End If
            End If

            ' ParseVSSReturn fills a 1-based Collection that the loop below reads in blocks of
            ' twelve values.
            If Not oSalesSrvr.ParseVSSReturn(lsSalesServerData, lcData, Outcome) Then
                Outcome = "Error Parsing Sales Srvr Return Data: " & Outcome
                Return -3
            End If


            ' Twelve values per seat: ticket id, sequence, package group, parent type, area
            ' category, area number, ticket type, grid row, grid seat, row, seat, area
            ' description. E.g. 24 values give passes at 1 and 13, two seats; numeric fields pass
            ' through Utility.Nz with 0 as default.
            For liLoop = 1 To lcData.Count Step 12

                loSeat = New CinemaSeat

                With loSeat
                    .TicketID = Utility.Nz(lcData(liLoop), 0)
                    .SequenceNum = Utility.Nz(lcData(liLoop + 1), 0)
                    .PackageGroupNum = Utility.Nz(lcData(liLoop + 2), 0)
                    .ParentTicketTypeCode = lcData(liLoop + 3)
                    .AreaCatCode = lcData(liLoop + 4)
                    .AreaNum = Utility.Nz(lcData(liLoop + 5), 0)
                    .TicketTypeCode = lcData(liLoop + 6)
                    .GridSeatRowId = Utility.Nz(lcData(liLoop + 7), 0)
                    .GridSeatNum = Utility.Nz(lcData(liLoop + 8), 0)
                    .Row = lcData(liLoop + 9)
                    .Seat = lcData(liLoop + 10)
                    .AreaDesc = lcData(liLoop + 11)
                End With

                loCompSeatList.Add(loSeat)

            Next


            ' Server seats and local tickets are sorted by the same three keys, ticket type,
            ' parent type and package group, so the first-unclaimed-match search in
            ' MatchTicketData pairs them in corresponding order when tickets have no sequence
            ' number.
            loCompSeatList = loCompSeatList.OrderBy(Function(s) s.TicketTypeCode).
                     ThenBy(Function(s) s.ParentTicketTypeCode).
                     ThenBy(Function(s) s.PackageGroupNum).
                     ToList()


            ' Sorting works on a copied list, leaving the ticket collection's own order unchanged.
            For Each loTicket As Ticket In Me.Tickets.Cast(Of Ticket)().
                                                      OrderBy(Function(t) t.TicketType).
                                                      ThenBy(Function(t) t.ParentTTypeCode).
                                                      ThenBy(Function(t) t.PackageGroupNo).
                                                      ToList()


                ' Tickets with empty Status or S are passed on, but MatchTicketData acts only on S
                ' tickets and returns True for the rest; package tickets are matched through their
                ' sub-tickets.
                If loTicket.Status = "" Or loTicket.Status = "S" Then

                    If loTicket.IsTicketPackage Then
                        For Each loSubTicket As Ticket In loTicket.PackageTickets
                            If Not MatchTicketData(loSubTicket, loCompSeatList) Then
                                LogTicketData(loCompSeatList)
                                Return -16
                            End If
                        Next
                    Else
                        If Not MatchTicketData(loTicket, loCompSeatList) Then
                            LogTicketData(loCompSeatList)
                            Return -16
                        End If
                    End If

                End If
            Next

            ' The reverse check: a server seat that no local ticket claimed also fails the whole
            ' call with -16.
            For Each loSeat In loCompSeatList
                If Not loSeat.AccountedFor Then
                    Utility.ErrorMgr(0, "Could Not Locate Matching Ticket Type Data From Local Order For VSS Ticket: " & loSeat.TicketID, "Session.GetReservedSeatData", msConfigUtilAppName)
                    LogTicketData(loCompSeatList)
                    Return -16
                End If
            Next

            Return 0


        Catch ex As Exception
            lmErrorString = ex.Message.ToString
            Utility.ErrorMgr(0, lmErrorString, "Session.GetReservedSeatData", msConfigUtilAppName)
            Return -3
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Counterpart of SetReservedSeatData for booked tickets, status B or BD, using the
    ''' GetBookingSeatData command. Seats are parsed in the same twelve-value blocks, but TicketID
    ''' is forced to 0 and the area description left empty, and each seat is stored in a Hashtable
    ''' under its sequence number. A repeated sequence number makes Hashtable.Add throw, which is
    ''' caught and returned as -3. Unmatched booked tickets or unclaimed seats log all data and
    ''' return -16.
    ''' </summary>
    Friend Function SetBookedSeatData(ByRef oSalesSrvr As ISalesSrvrProxy, ByRef Outcome As String) As Integer

        Dim lcData As Collection
        Dim loParams As Utility.VSSParameters = New Utility.VSSParameters
        Dim llVSSReturnCode As Long
        Dim lmErrorString As String
        Dim liLoop As Integer
        Dim loSeat As CinemaSeat
        Dim lsSalesServerData As String = ""
        Dim loEnum As System.Collections.IDictionaryEnumerator
        Dim loHashSeatList As New System.Collections.Hashtable
        Dim loTicket As Ticket
        Dim lsKey As String

        Outcome = "OK"

        If msTransIdTemp = "" Or mnOfflineTransNo > 0 Then
            Return -8
        End If

        If msCinemaId = "" Then
            Return -8
        End If

        If msClientId = "" Then
            Return -8
        End If

        Try
            Utility.InitVSSParams(loParams)

            loParams.Param1 = SessionId

            llVSSReturnCode = oSalesSrvr.ExecVSSCmd(msTransIdTemp, "GetBookingSeatData", loParams, lsSalesServerData, Outcome)

            If llVSSReturnCode <> 0 Then
                Outcome = "Error Requesting Booked Seat Information.  VSS Return " & llVSSReturnCode
                Return llVSSReturnCode
            End If

            If Not oSalesSrvr.ParseVSSReturn(lsSalesServerData, lcData, Outcome) Then
                Outcome = "Error Parsing Sales Srvr Return Data: " & Outcome
                Return -3
            End If

            For liLoop = 1 To lcData.Count Step 12

                loSeat = New CinemaSeat

                With loSeat
                    .TicketID = 0
                    .SequenceNum = Utility.Nz(lcData(liLoop + 1), 0)
                    .PackageGroupNum = Utility.Nz(lcData(liLoop + 2), 0)
                    .ParentTicketTypeCode = lcData(liLoop + 3)
                    .AreaCatCode = lcData(liLoop + 4)
                    .AreaNum = Utility.Nz(lcData(liLoop + 5), 0)
                    .TicketTypeCode = lcData(liLoop + 6)
                    .GridSeatRowId = Utility.Nz(lcData(liLoop + 7), 0)
                    .GridSeatNum = Utility.Nz(lcData(liLoop + 8), 0)
                    .Row = lcData(liLoop + 9)
                    .Seat = lcData(liLoop + 10)
                    .AreaDesc = ""
                End With


                lsKey = (loSeat.SequenceNum)
                loHashSeatList.Add(lsKey, loSeat)
            Next


            ' Only B and BD tickets are bound here; package tickets bind through their
            ' sub-tickets.
            For Each loTicket In Me.Tickets
                If loTicket.Status = "B" Or loTicket.Status = "BD" Then
                    If loTicket.IsTicketPackage Then
                        For Each loSubTicket As Ticket In loTicket.PackageTickets
                            If Not MatchBookedTicketData(loSubTicket, loHashSeatList) Then
                                LogTicketData(loHashSeatList.Values)
                                Return -16
                            End If
                        Next
                    Else
                        If Not MatchBookedTicketData(loTicket, loHashSeatList) Then
                            LogTicketData(loHashSeatList.Values)
                            Return -16
                        End If
                    End If
                End If
            Next


            ' Every seat in the table must have been claimed by a booked ticket, otherwise the
            ' call fails with -16.
            loEnum = loHashSeatList.GetEnumerator

            loEnum.Reset()

            While loEnum.MoveNext()
                loSeat = loEnum.Value
                If Not loSeat.AccountedFor Then
                    Utility.ErrorMgr(0, "Could Not Locate Matching Ticket Type Data From Local Order For VSS Ticket: " & loSeat.TicketID, "Session.SetBookedSeatData", msConfigUtilAppName)
                    LogTicketData(loHashSeatList.Values)
                    Return -16
                End If
            End While


            Return 0

        Catch ex As Exception
            lmErrorString = ex.Message.ToString
            Utility.ErrorMgr(0, lmErrorString, "Session.SetBookedSeatData", msConfigUtilAppName)
            Return -3
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Binds one ticket of status S to a server seat and returns False when none fits; other
    ''' statuses return True untouched. With a sequence number, the seat whose TicketID equals it is
    ''' taken, and a type or parent-type mismatch there fails at once instead of trying another
    ''' seat. Without one, the first unclaimed seat with equal ticket and parent type is taken, so
    ''' the sort order set by SetReservedSeatData decides among equal seats. A match copies the seat
    ''' position into the ticket and marks the seat AccountedFor so no later ticket can claim it.
    ''' </summary>
    Friend Function MatchTicketData(ByRef oTicket As Ticket, ByVal seatList As IList(Of CinemaSeat)) As Boolean

        Dim lbFoundIt As Boolean = False

        If oTicket.Status = "S" Then
            If oTicket.SequenceNo <> 0 Then

                ' Use the Sequence Number from the Ticket to locate the seat data from Cinema
                For Each loCinSeat In seatList
                    If Not loCinSeat.AccountedFor Then
                        If oTicket.SequenceNo = loCinSeat.TicketID Then
                            If Not ValidateVSSTicket(oTicket, loCinSeat) Then

                                Utility.ErrorMgr(0, "Synchronicity between local Ticket data and Cinema Data has been broken", "Session.MatchTicketData", msConfigUtilAppName)

                                Return False
                            Else

                                ' Prevent future potential matching of this data against other tickets
                                ' and ensure this seat data can be validated as being correctly referenced.

                                oTicket.SequenceNo = loCinSeat.TicketID
                                oTicket.GridSeatNum = loCinSeat.GridSeatNum
                                oTicket.GridSeatRowId = loCinSeat.GridSeatRowId
                                oTicket.SeatNum = loCinSeat.Seat
                                oTicket.SeatRowId = loCinSeat.Row
                                oTicket.AreaCatSequenceNo = loCinSeat.AreaNum
                                loCinSeat.AccountedFor = True
                                lbFoundIt = True

                            End If

                            Exit For
                        End If
                    End If
                Next

                If Not lbFoundIt Then
                    Utility.ErrorMgr(0, "Could Not Locate Matching Ticket Data From Cinema For Ticket: " & oTicket.TicketID, "Session.MatchTicketData", msConfigUtilAppName)
                    Return False
                End If

            Else
                ' No Sequence Number was found for this ticket locate using seat key data provided by cinema
                ' This is still error prone and needs to be implemented with care
                ' Currently used by Possible First Order clients

                For Each _seat In seatList

                    If Not _seat.AccountedFor Then

                        If ValidateVSSTicket(oTicket, _seat) Then

                            ' Prevent future potential matching of this data against other tickets
                            ' and ensure this seat data can be validated as being correctly referenced.

                            oTicket.SequenceNo = _seat.TicketID
                            oTicket.GridSeatNum = _seat.GridSeatNum
                            oTicket.GridSeatRowId = _seat.GridSeatRowId
                            oTicket.SeatNum = _seat.Seat
                            oTicket.SeatRowId = _seat.Row
                            oTicket.AreaCatSequenceNo = _seat.AreaNum
                            ' Only this path also copies the package group number onto the ticket.
                            oTicket.PackageGroupNoI = _seat.PackageGroupNum
                            _seat.AccountedFor = True
                            lbFoundIt = True

                            Exit For

                        End If

                    End If

                Next


                If Not lbFoundIt Then
                    Utility.ErrorMgr(0, "Could Not Locate Matching Ticket Type Data From Cinema For Ticket: " & oTicket.TicketID, "Session.MatchTicketData", msConfigUtilAppName)
                    Return False
                End If

            End If

        End If

        Return True

    End Function

    ''' <summary>
    ''' Binds a booked ticket, status B or BD, to the seat with the same sequence number, copying
    ''' grid and seat position; unlike MatchTicketData it does not compare ticket types. A booked
    ''' ticket without a sequence number fails, and other statuses return True. Keys are unique
    ''' sequence numbers, so the full scan finds at most one seat whatever the Hashtable's
    ''' enumeration order.
    ''' </summary>
    Friend Function MatchBookedTicketData(ByRef oTicket As Ticket, ByRef hashSeatList As System.Collections.Hashtable) As Boolean

        Dim loSeat As CinemaSeat
        Dim loEnum As System.Collections.IDictionaryEnumerator
        Dim lbFoundIt As Boolean = False

        If oTicket.Status = "B" Or oTicket.Status = "BD" Then

            If oTicket.SequenceNo <> 0 Then

                loEnum = hashSeatList.GetEnumerator

                loEnum.Reset()

                While loEnum.MoveNext()
                    loSeat = loEnum.Value
                    If Not loSeat.AccountedFor Then
                        If oTicket.SequenceNo = loSeat.SequenceNum Then
                            oTicket.GridSeatNum = loSeat.GridSeatNum
                            oTicket.GridSeatRowId = loSeat.GridSeatRowId
                            oTicket.SeatNum = loSeat.Seat
                            oTicket.SeatRowId = loSeat.Row
                            loSeat.AccountedFor = True
                            lbFoundIt = True
                            Exit While
                        End If
                    End If
                End While

                If Not lbFoundIt Then
                    Utility.ErrorMgr(0, "Could Not Locate Matching Booked Ticket For Sequence No: " & oTicket.SequenceNo, "Session.MatchBookedTicketData", msConfigUtilAppName)
                    Return False
                End If

            Else

                ' Sequence number MUST be available in 'B' or 'BD' tickets
                Utility.ErrorMgr(0, "Booked Ticket Has No Sequence Number", "Session.MatchBookedTicketData", msConfigUtilAppName)
                Return False

            End If

        End If

        Return True

    End Function

    ''' <summary>
    ''' Passes the requested seats to the cinema and allocates tickets to seats
    ''' </summary>
    ''' <param name="oSalesSrvr">Interface to cinema</param>
    ''' <param name="SeatData">Pipe-delimited seat data</param>
    ''' <param name="Outcome">String returned by SalesServer describing the result of the allocation</param>
    ''' <returns>Numeric return data from SalesServer, zero (0) indicates success and any non-zero is a failure</returns>
    Friend Function SetSelectedSeats(ByRef oSalesSrvr As ISalesSrvrProxy, ByRef SeatData As String, ByRef Outcome As String) As Integer
        Return SetSelectedSeats(oSalesSrvr, SeatData, "SetSelectedSeats", Outcome)
    End Function

    ''' <summary>
    ''' Same as SetSelectedSeats but sends the SetSelectedSeatsEx command; return codes are
    ''' interpreted identically.
    ''' </summary>
    Friend Function SetSelectedSeatsEx(ByRef oSalesSrvr As ISalesSrvrProxy, ByRef SeatData As String, ByRef Outcome As String) As Integer
        Return SetSelectedSeats(oSalesSrvr, SeatData, "SetSelectedSeatsEx", Outcome)
    End Function

    ''' <summary>
    ''' Sends the seat choice with the session id as Param1 and the caller's seat data as Param2.
    ''' Returns -10 before any call when seats are not ordered and throws when allocated seating is
    ''' off. Otherwise returns the server code: 0 marks seats changed and selection done, 3 marks
    ''' seats unchanged without logging, 1, 2 and 4 log a fixed message, and other codes log the
    ''' code. Exceptions from the call return -3, and log texts name SetSelectedSeats even for the
    ''' Ex command.
    ''' </summary>
    Private Function SetSelectedSeats(ByRef oSalesSrvr As ISalesSrvrProxy, ByRef SeatData As String, salesServerCommand As String, ByRef Outcome As String) As Integer

        Dim loParams As Utility.VSSParameters = New Utility.VSSParameters
        Dim llVSSReturnCode As Long
        Dim lmErrorString As String
        Dim lsSalesServerData As String = ""

        Outcome = "OK"

        If Not Me.SeatsOrdered Then
            Return -10
        End If

        If Not AllocatedSeating Then
            Dim ex As New Exception("CALREVEL: Allocated Seating is not Enabled for this Session")
            Throw ex
        End If


        Try
            Utility.InitVSSParams(loParams)

            loParams.Param1 = SessionId
            loParams.Param2 = SeatData


            llVSSReturnCode = oSalesSrvr.ExecVSSCmd(msTransIdTemp, salesServerCommand, loParams, lsSalesServerData, Outcome)

            Select Case llVSSReturnCode
                Case 0
                    mbSeatsChanged = True
                    SeatSelectionDone = "Y"
                    Return llVSSReturnCode

                Case 1
                    Outcome = "Error Calling SetSelectedSeats - Check Sales Srvr Log for more detail"
                    Utility.ErrorMgr(0, Outcome, "Session.SetSelectedSeats", msConfigUtilAppName)
                    Return llVSSReturnCode

                Case 2
                    Outcome = "Error Calling SetSelectedSeats - Invalid Seat Data Passed"
                    Utility.ErrorMgr(0, Outcome, "Session.SetSelectedSeats", msConfigUtilAppName)
                    Return llVSSReturnCode

                Case 3
                    mbSeatsChanged = False
                    Return llVSSReturnCode

                Case 4
                    Utility.ErrorMgr(0, "Error Calling SetSelectedSeats - Invalid Seat Data Passed", "Session.SetSelectedSeats", msConfigUtilAppName)
                    Return llVSSReturnCode

                Case Else
                    Utility.ErrorMgr(0, "Error Calling SetSelectedSeats - Check Sales Srvr Log for more detail, ReturnCode: " & llVSSReturnCode, "Session.SetSelectedSeats", msConfigUtilAppName)
                    Return llVSSReturnCode
            End Select

        Catch ex As Exception

            lmErrorString = ex.Message.ToString
            Utility.ErrorMgr(0, lmErrorString, "Session.SetSelectedSeats", msConfigUtilAppName)
            Return -3
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Each shorter OrderTickets overload forwards with defaults: no skip of auto-allocation, no
    ''' offline seats, no replacement, no ticket override, empty member card and no reserved seats.
    ''' </summary>
    Friend Function OrderTickets(ByVal UserSelectedSeating As String,
                                 ByRef ReturnData As String,
                                 ByRef oSalesSrvr As ISalesSrvrProxy,
                                 ByRef oParent As Order,
                                 ByRef Outcome As String) As Integer
        Return OrderTickets(UserSelectedSeating, False, ReturnData, oSalesSrvr, oParent, Outcome)
    End Function

    Friend Function OrderTickets(ByVal UserSelectedSeating As String,
                                 ByVal SkipAutoAllocateSeating As Boolean,
                                 ByRef ReturnData As String,
                                 ByRef oSalesSrvr As ISalesSrvrProxy,
                                 ByRef oParent As Order,
                                 ByRef Outcome As String) As Integer

        Return OrderTickets(UserSelectedSeating, SkipAutoAllocateSeating, ReturnData, oSalesSrvr, oParent, 0, Outcome)
    End Function

    Friend Function OrderTickets(ByVal UserSelectedSeating As String,
                                 ByVal SkipAutoAllocateSeating As Boolean,
                                 ByRef ReturnData As String,
                                 ByRef oSalesSrvr As ISalesSrvrProxy,
                                 ByRef oParent As Order,
                                 ByVal OfflineSeatsSold As Integer,
                                 ByRef Outcome As String) As Integer

        Return OrderTickets(UserSelectedSeating, SkipAutoAllocateSeating, ReturnData, oSalesSrvr, oParent, OfflineSeatsSold, False, Nothing, Outcome)
    End Function

    Friend Function OrderTickets(ByVal UserSelectedSeating As String,
                                 ByVal SkipAutoAllocateSeating As Boolean,
                                 ByRef ReturnData As String,
                                 ByRef oSalesSrvr As ISalesSrvrProxy,
                                 ByRef oParent As Order,
                                 ByVal OfflineSeatsSold As Integer,
                                 ByVal ReplaceOrderedTickets As Boolean,
                                 ByVal TicketListOverride As List(Of Ticket),
                                 ByRef Outcome As String) As Integer

        Return OrderTickets(UserSelectedSeating, SkipAutoAllocateSeating, ReturnData, oSalesSrvr, oParent, OfflineSeatsSold, ReplaceOrderedTickets, TicketListOverride, String.Empty, False, Outcome)

    End Function

    ''' <summary>
    ''' Prepares the session-id and seating-mode parameters and the ticket list, then tries
    ''' OrderTicketsEx, falling back to the pipe-delimited OrderTickets command when the cinema is
    ''' cached as not supporting it or the Ex call returns 1. The fallback stores False per cinema
    ''' first, so later orders for that cinema skip the Ex attempt. ReturnData and Outcome hold the
    ''' result of whichever command ran last.
    ''' </summary>
    Friend Function OrderTickets(ByVal UserSelectedSeating As String,
                                 ByVal SkipAutoAllocateSeating As Boolean,
                                 ByRef ReturnData As String,
                                 ByRef oSalesSrvr As ISalesSrvrProxy,
                                 ByRef oParent As Order,
                                 ByVal OfflineSeatsSold As Integer,
                                 ByVal ReplaceOrderedTickets As Boolean,
                                 ByVal TicketListOverride As List(Of Ticket),
                                 ByVal MemberCardNumber As String,
                                 ByVal OrderHasReservedSeats As Boolean,
                                 ByRef Outcome As String) As Integer


        Dim ListOfTicketsToOrder As List(Of Ticket)

        Dim SalesServerSessionIdParameter As String
        ' Offline sales are appended to the session id in one parameter, e.g. session 123 with 4
        ' offline seats gives 123|4.
        If OfflineSeatsSold > 0 Then
            SalesServerSessionIdParameter = SessionId & VSS_DELIMITER & OfflineSeatsSold
        Else
            SalesServerSessionIdParameter = SessionId.ToString
        End If

        Dim SalesServerSelectedSeatingParameter As String
        ' Seating mode: Y or N from the caller's choice when auto-allocation runs normally, A when
        ' reserved seats are present, S when auto-allocation is skipped, and R for a replacement,
        ' which takes precedence over the others.
        If Not ReplaceOrderedTickets Then
            ' Determine the allocated seating parameter for the sales server order command
            If Not SkipAutoAllocateSeating AndAlso Not OrderHasReservedSeats Then
                ' Not bypassing auto-allocation, use the value provided through the connect API parameter here (user select seat yes or no?)
                SalesServerSelectedSeatingParameter = CType(IIf(UserSelectedSeating, "Y", "N"), String)

            Else
                ' There are reserved seats which need to be allocated correctly at this stage to avoid losing track of reserve v prebooked seats
                ' This functionality was corrected for Clients such as viSxp which conditionally combine two or more commands into a single
                ' connect API call.
                If OrderHasReservedSeats Then
                    SalesServerSelectedSeatingParameter = "A"
                Else
                    ' Auto-allocation has been explicitely requested via the interface, use the 'S' command
                    SalesServerSelectedSeatingParameter = "S"
                End If

            End If

        Else
            ' Replace (Amend) command being used in conjunction with the OrderTickets 
            ' which is invariably bypassing auto seat allocation, use the 'R' command
            SalesServerSelectedSeatingParameter = "R"

        End If

        If Not TicketListOverride Is Nothing AndAlso TicketListOverride.Count > 0 Then

            ' Some clients (viSxp) alter the configuration of the tickets to be ordered
            ' by calling into the tickets collection via session.Tickets
            ListOfTicketsToOrder = TicketListOverride
        Else

            ' The interim fix to the viSxp client usage of VisionLink proxy means that
            ' home country calls to order with the ticket and concessions are not applying
            ' temporary modifications then calling in and reverting back to the originals.
            ' To resolve this bug and make the server api more robust this fix implements a detached
            ' collection of tickets on which changed can be applied by the VisionLink client above. (BugID 48579)

            ListOfTicketsToOrder = New List(Of Ticket)
            For Each _ticket As Object In moTickets
                ListOfTicketsToOrder.Add(CType(_ticket, Ticket))
            Next

        End If

        ' Per-cinema key, separate from the seat-layout keys.
        Dim cacheKey As String = "OrderTicketsEx_" & msCinemaId
        If Cache.Exists(cacheKey) AndAlso Cache.Get(cacheKey) = False Then
            Return OrderTicketsInternal(ReturnData, oSalesSrvr, SalesServerSessionIdParameter, SalesServerSelectedSeatingParameter, ListOfTicketsToOrder, MemberCardNumber, Outcome)
        End If

        Dim retVal As Integer = OrderTicketsExInternal(ReturnData, oSalesSrvr, SalesServerSessionIdParameter, SalesServerSelectedSeatingParameter, ListOfTicketsToOrder, MemberCardNumber, oParent, Outcome)
        ' Only code 1 triggers the fallback; any other result, errors included, is returned as is.
        If retVal = 1 Then
            Cache.Add(cacheKey, False)
            Return OrderTicketsInternal(ReturnData, oSalesSrvr, SalesServerSessionIdParameter, SalesServerSelectedSeatingParameter, ListOfTicketsToOrder, MemberCardNumber, Outcome)
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Sends the pipe-delimited OrderTickets command. Format flags come from the tickets: discount
    ''' when a loyalty ticket has a code and ApplyDiscount, loyalty reward otherwise, voucher when
    ''' an unordered ticket has a barcode, and member when any ticket has a provider name. Param6
    ''' names the format with precedence VM, VD, V, LB, plus _RS when any ticket or package
    ''' sub-ticket carries a recognition sequence. On a reply of 5 with reserved seats, sequences
    ''' are stripped and the command is retried once. With seats already ordered nothing is sent and
    ''' the initial -99 is returned.
    ''' </summary>
    Private Function OrderTicketsInternal(ByRef returnData As String,
                                          ByRef oSalesSrvr As ISalesSrvrProxy,
                                          salesServerSessionIdParameter As String,
                                          salesServerSelectedSeatingParameter As String,
                                          listOfTicketsToOrder As List(Of Ticket),
                                          ByVal memberCardNumber As String,
                                          ByRef outcome As String) As Integer

        Dim loParams As Utility.VSSParameters = New Utility.VSSParameters
        Dim llVSSReturnCode As Long = -99
        Dim lbLoyalty As Boolean = False
        Dim lbMulti As Boolean = False
        Dim lbDiscount As Boolean = False
        Dim lbVoucher As Boolean = False

        outcome = "OK"

        Try
            If Not SeatsOrdered Then

                'pre client fix for seat first
                returnData = ""

                outcome = "OK"
                If oSalesSrvr.CinemaAllowsLoyalty Then

                    ' Enumerate Tickets to determine if Loyalty Recognition should be used
                    For Each _ticket As Ticket In listOfTicketsToOrder
                        If (_ticket.LoyaltyBalanceTypeId <> "") And (_ticket.Status = "") Then
                            If (_ticket.DiscountCodeToApply <> "") And _ticket.ApplyDiscount Then
                                lbDiscount = True
                            ElseIf _ticket.IsLoyaltyRewardTicket Then
                                lbLoyalty = True
                            End If
                        End If
                    Next

                End If

                If oSalesSrvr.CinemaAllowsVoucherRedemption Then
                    Dim loTicket As Ticket

                    ' Enumerate Tickets to determine if Voucher Recognition should be used
                    For Each loTicket In listOfTicketsToOrder
                        If (loTicket.CurrentBarcode <> "") And (loTicket.Status = "") Then
                            lbVoucher = True
                        End If
                    Next

                End If

                ' Determine state of whether member ticket present (required by some cinemas (VR))
                lbMulti = Not listOfTicketsToOrder.Where(Function(t) Not String.IsNullOrEmpty(t.MMCProviderName)).Count = 0

                llVSSReturnCode = 0

                Utility.InitVSSParams(loParams)
                loParams.Param1 = salesServerSessionIdParameter
                ' Format yyyyMMddHHmmss gives a 14-digit timestamp on a 24-hour clock.
                loParams.Param2 = Format(SessionTime, "yyyyMMddHHmmss")

                ' The ticket string is empty when no ticket has empty Status, and the package
                ' string when no package qualifies; both are sent regardless.
                loParams.Param3 = GetVSSTicketString(listOfTicketsToOrder, lbLoyalty, lbVoucher, lbDiscount, lbMulti, memberCardNumber)

                loParams.Param4 = salesServerSelectedSeatingParameter
                loParams.Param5 = GetVSSPackageTicketString(listOfTicketsToOrder, lbDiscount)

                ' Configure the connect API parameter for loyalty information if required by inspection of the ticket collection.
                If lbMulti = True Then
                    loParams.Param6 = "VM"
                ElseIf lbDiscount = True Then
                    loParams.Param6 = "VD"
                ElseIf lbVoucher = True Then
                    loParams.Param6 = "V"
                ElseIf lbLoyalty = True Then
                    loParams.Param6 = "LB"
                End If

                ' A non-zero recognition sequence counts as a reserved seat; package sub-tickets
                ' are checked too, skipping tickets whose PackageTickets is Nothing.
                Dim isReservedSeat As Func(Of Ticket, Boolean) = Function(t) t.LoyaltyRecognitionSequence <> 0
                Dim hasReservedSeats = listOfTicketsToOrder.Any(isReservedSeat) OrElse listOfTicketsToOrder.
                    Where(Function(ticket) ticket.PackageTickets IsNot Nothing).
                    SelectMany(Function(ticket) ticket.PackageTickets.Cast(Of Ticket), Function(ticket, subTicket) subTicket).
                    Any(isReservedSeat)

                If hasReservedSeats Then
                    loParams.Param6 = loParams.Param6 & "_RS"
                End If

                'VSS Specific Setting for Concessions / Products - not done here, but in CALREVEL.Order

                llVSSReturnCode = oSalesSrvr.ExecVSSCmd(msTransIdTemp, "OrderTickets", loParams, returnData, outcome)

                If llVSSReturnCode = 5 Then ' VSS_RETURN_NOTVALID

                    If hasReservedSeats Then ' Can happen when booking a reserved seat updates the loyalty member data
                        ' Remove the sequence numbers
                        Dim rx = New Regex(Regex.Escape(VSS_ESCAPED_DELIMITER) & "\d*" & Regex.Escape(VSS_DELIMITER))
                        loParams.Param3 = rx.Replace(loParams.Param3, VSS_DELIMITER)
                        loParams.Param5 = rx.Replace(loParams.Param5, VSS_DELIMITER)
                        loParams.Param6 = loParams.Param6.Substring(0, loParams.Param6.Length - "_RS".Length)
                        ' The retried call's code replaces the 5, and ReturnData and Outcome come
                        ' from the retry.
                        llVSSReturnCode = oSalesSrvr.ExecVSSCmd(msTransIdTemp, "OrderTickets", loParams, returnData, outcome)
                    End If

                End If

                Return CInt(llVSSReturnCode)

            End If

            Return CInt(llVSSReturnCode)

        Catch ex As Exception
            Utility.ErrorMgr(0, ex.Message.ToString, "Session.OrderTicketsInternal", msConfigUtilAppName)
            outcome = ex.Message.ToString
            Return -3
        End Try
    End Function

    ''' <summary>
    ''' Sends the order as XML through OrderTicketsEx: Param1 the session id, Param2 the serialized
    ''' order, Param3 the seating mode. First the advance booking period for this cinema, session
    ''' and client class is read; while it has not ended and the parent has loyalty member data, the
    ''' member's matching advance booking recognition with the most minutes is attached to every
    ''' ticket. Returns -99 without sending when seats are already ordered, and -3 with the
    ''' exception message as outcome on failure.
    ''' </summary>
    Private Function OrderTicketsExInternal(ByRef returnData As String,
                                            ByRef oSalesSrvr As ISalesSrvrProxy,
                                            salesServerSessionIdParameter As String,
                                            salesServerSelectedSeatingParameter As String,
                                            listOfTicketsToOrder As List(Of Ticket),
                                            ByVal memberCardNumber As String,
                                            ByRef oParent As Order,
                                            ByRef outcome As String) As Integer
        Dim loParams As Utility.VSSParameters = New Utility.VSSParameters
        Dim llVSSReturnCode As Long = -99

        outcome = "OK"
        returnData = ""

        Try
            If Not SeatsOrdered Then

                ' The Using block disposes the data services object even when the sales server
                ' call throws.
                Using vbOrderDataServices As New DataServices(msConfigUtilAppName, msConnectionString)
                    Dim advanceBookingPeriodEndUtc As DateTime? = vbOrderDataServices.GetAdvanceBookingDateUtc(msCinemaId, mnSessionId, oParent.ClientClass, outcome)
                    ' Evaluate if we're outside the advance booking period
                    Dim advanceBookingRecognition As AdvanceBooking = Nothing

                    ' All three conditions must hold; a missing end date or a period already past
                    ' leaves the recognition Nothing, so no ticket gets extra booking fields.
                    If advanceBookingPeriodEndUtc.HasValue AndAlso Date.UtcNow < advanceBookingPeriodEndUtc.Value AndAlso oParent.LoyaltyMemberData IsNot Nothing Then
                        Dim advanceBookingRecognitions = vbOrderDataServices.GetAdvanceBookingRecognitionsForLoyaltyMember(oParent.LoyaltyMemberData, msCinemaId, mnSessionId, outcome)

                        If advanceBookingRecognitions IsNot Nothing AndAlso advanceBookingRecognitions.Any() Then
                            ' If more than one applies, use the longest advance booking time.
                            advanceBookingRecognition = advanceBookingRecognitions.OrderByDescending(Function(ab) ab.AdvanceBookingTimeInMinutes).First()
                        End If
                    End If

                    Dim salesServerOrder = BuildSalesServerOrder(listOfTicketsToOrder, oSalesSrvr.CinemaAllowsLoyalty, oSalesSrvr.CinemaAllowsVoucherRedemption, memberCardNumber, advanceBookingRecognition)
                    Dim serializerNamespaces As XmlSerializerNamespaces
                    Dim stringWriter As New StringWriter()
                    Dim serializer As New XmlSerializer(GetType(visVSSDataContract.Order))

                    ' Clear ns so no explicit names are added.
                    serializerNamespaces = New XmlSerializerNamespaces()
                    serializerNamespaces.Add("", "")

                    ' The XML declaration written through a StringWriter names UTF-16, the
                    ' writer's encoding.
                    serializer.Serialize(stringWriter, salesServerOrder, serializerNamespaces)

                    Utility.InitVSSParams(loParams)
                    loParams.Param1 = salesServerSessionIdParameter
                    loParams.Param2 = stringWriter.ToString()
                    loParams.Param3 = salesServerSelectedSeatingParameter

                    llVSSReturnCode = oSalesSrvr.ExecVSSCmd(msTransIdTemp, "OrderTicketsEx", loParams, returnData, outcome)
                End Using

            End If

            Return CInt(llVSSReturnCode)

        Catch ex As Exception
            Utility.ErrorMgr(0, ex.Message.ToString, "Session.OrderTicketsExInternal", msConfigUtilAppName)
            outcome = ex.Message.ToString
            Return -3
        End Try
    End Function

    ''' <summary>
    ''' A seat fits a ticket when both ticket type code and parent ticket type code are equal; VB
    ''' string comparison treats Nothing and an empty string as equal here.
    ''' </summary>
    Private Function ValidateVSSTicket(ByVal oTicket As Ticket, ByVal oSeat As CinemaSeat) As Boolean
        ValidateVSSTicket = True

        If oTicket.TicketType <> oSeat.TicketTypeCode Then
            ValidateVSSTicket = False
            Exit Function
        End If

        If oTicket.ParentTTypeCode <> oSeat.ParentTicketTypeCode Then
            ValidateVSSTicket = False
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' Dumps server seats and local tickets after a matching failure in two forms: an array of
    ''' readable lines for the application log, and one pipe-joined compact string for the database
    ''' log, written only when CentraliseErrorLogs is Y. Any exception is logged and swallowed, so
    ''' the caller's -16 still comes back. The seat list arrives as IEnumerable, so callers can pass
    ''' either the sorted list or the Hashtable's values.
    ''' </summary>
    Private Sub LogTicketData(ByVal seatList As IEnumerable)

        Dim lnPos As Integer
        Dim loSeat As CinemaSeat
        Dim loTicket, loSubTicket As Ticket
        Dim lsTemp As String = ""
        Dim lasErrorLog(2) As String

        Try

            lnPos = 2
            ReDim Preserve lasErrorLog(lnPos)
            lasErrorLog(0) = "Logging All Ticket Data For Match Ticket Error"
            lasErrorLog(1) = ""
            lasErrorLog(2) = "VSS Tickets Follow:"

            Dim lsTitle As String = lasErrorLog(0)
            Dim lsData As String = lasErrorLog(2)

            ' Each seat grows the array by two slots but fills only the second, leaving an empty
            ' line before every seat entry.
            For Each loSeat In seatList
                lnPos = lnPos + 1
                ReDim Preserve lasErrorLog(lnPos)
                lnPos = lnPos + 1
                ReDim Preserve lasErrorLog(lnPos)

                lsTemp = " TicketID: " & loSeat.TicketID & "; "
                lsTemp = lsTemp & " SeqNum: " & loSeat.SequenceNum & "; "
                lsTemp = lsTemp & " TicketTypeCode: " & loSeat.TicketTypeCode & "; "
                lsTemp = lsTemp & " PackageTicket: " & IIf(loSeat.IsTicketPackage, "Y", "N") & "; "
                lsTemp = lsTemp & " ParentTType: " & loSeat.ParentTicketTypeCode & "; "
                lsTemp = lsTemp & " PackageGroupNo: " & loSeat.PackageGroupNum & "; "

                lasErrorLog(lnPos) = lsTemp
                ' The compact form removes all spaces and then restores one after each semicolon,
                ' e.g. ' TicketID: 5; ' becomes 'TicketID:5; '.
                lsTemp = lsTemp.Replace(" ", "")
                lsTemp = lsTemp.Replace(";", "; ")
                lsData = lsData & "|" & lsTemp
            Next

            lnPos = lnPos + 1
            ' Grows by two so both the blank separator and the heading below fit.
            ReDim Preserve lasErrorLog(lnPos + 1)
            lasErrorLog(lnPos) = ""

            lnPos = lnPos + 1
            lasErrorLog(lnPos) = "Local Tickets Follow:"
            lsData = lsData & "|" & lasErrorLog(lnPos)

            For Each loTicket In Tickets

                ' Package tickets are logged as their sub-tickets only, the same level the
                ' matchers bind to seats.
                If loTicket.IsTicketPackage Then

                    For Each loSubTicket In loTicket.PackageTickets

                        lnPos = lnPos + 1
                        ReDim Preserve lasErrorLog(lnPos)

                        lsTemp = " TicketID: " & loSubTicket.TicketID & "; "
                        lsTemp = lsTemp & " SeqNum: " & loSubTicket.SequenceNo & "; "
                        lsTemp = lsTemp & " TicketTypeCode: " & loSubTicket.TicketType & "; "
                        lsTemp = lsTemp & " TicketDesc: " & loSubTicket.Description & "; "
                        lsTemp = lsTemp & " PackageTicket: ChildTicket; "
                        lsTemp = lsTemp & " ParentTType: " & loSubTicket.ParentTTypeCode & "; "
                        lsTemp = lsTemp & " PackageGroupNo: " & loSubTicket.PackageGroupNo & "; "

                        lasErrorLog(lnPos) = lsTemp
                        lsTemp = lsTemp.Replace(" ", "")
                        lsTemp = lsTemp.Replace(";", "; ")
                        lsData = lsData & "|" & lsTemp
                    Next

                Else

                    lnPos = lnPos + 1
                    ReDim Preserve lasErrorLog(lnPos)

                    lsTemp = " TicketID: " & loTicket.TicketID & "; "
                    lsTemp = lsTemp & " SeqNum: " & loTicket.SequenceNo & "; "
                    lsTemp = lsTemp & " TicketTypeCode: " & loTicket.TicketType & "; "
                    lsTemp = lsTemp & " TicketDesc: " & loTicket.Description & "; "
                    lsTemp = lsTemp & " PackageTicket: No; "
                    lsTemp = lsTemp & " ParentTType: " & loTicket.ParentTTypeCode & "; "
                    lsTemp = lsTemp & " PackageGroupNo: " & loTicket.PackageGroupNo & "; "

                    lasErrorLog(lnPos) = lsTemp
                    lsTemp = lsTemp.Replace(" ", "")
                    lsTemp = lsTemp.Replace(";", "; ")
                    lsData = lsData & "|" & lsTemp

                End If

            Next


            ' Database logging is opt-in through the LOGGING section setting, defaulting to N; the
            ' application log below is written either way.
            If Utility.GetSetting("CentraliseErrorLogs", Utility.IniSections.LOGGING, "N") = "Y" Then
                Utility.WriteLogToDB(msConfigUtilAppName, Now(), Utility.GetExeVersion(), "", "Match Ticket Error", lsTitle, lsData)
            End If

            Calrevel.Common.Config.LogMessage("CalrevelWebClient", "", lasErrorLog)

        Catch ex As Exception
            Utility.ErrorMgr(0, "Exception Writing Match Ticket Error Logging: " & ex.ToString, "Session.LogTicketData", msConfigUtilAppName)
        End Try

    End Sub

#End Region

#Region " Public functions "

    ''' <summary>
    ''' True as soon as any ticket has status B or BD, the same statuses SetBookedSeatData matches.
    ''' </summary>
    Public Function HasBookedSeats() As Boolean

        Dim loTicket As Ticket

        For Each loTicket In moTickets
            If loTicket.Status = "B" Or loTicket.Status = "BD" Then
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Loyalty and loyalty reward tickets count only when they carry no member provider name, so
    ''' member-card tickets are excluded even if flagged as loyalty.
    ''' </summary>
    Public Function HasLoyaltyTickets() As Boolean

        Dim loTicket As Ticket

        For Each loTicket In moTickets
            If (loTicket.IsLoyaltyTicket Or loTicket.IsLoyaltyRewardTicket) And String.IsNullOrEmpty(loTicket.MMCProviderName) Then
                Return True
            End If
        Next

        Return False

    End Function

#End Region

#Region " Private Helper functions extracted into OrderTicketsEx improvement project "

    ''' <summary>
    ''' Assembles the OrderTicketsEx payload: ticket records, package definitions and the loyalty
    ''' member's extra advance-seating minutes, 0 without a member.
    ''' </summary>
    Private Function BuildSalesServerOrder(ticketList As List(Of Ticket), cinemaAllowsLoyalty As Boolean, cinemaAllowsVoucherRedemption As Boolean, memberCardNumber As String, advanceBookingRecognition As AdvanceBooking) As visVSSDataContract.Order
        Dim salesServerOrder As New visVSSDataContract.Order()

        salesServerOrder.Tickets = BuildSalesServerTickets(ticketList, cinemaAllowsLoyalty, cinemaAllowsVoucherRedemption, memberCardNumber, advanceBookingRecognition)
        salesServerOrder.Packages = BuildSalesServerPackageDefinitions(ticketList)
        salesServerOrder.AdvanceSeatingExtraMinutes = GetExtraSeatingTimeInMins()
        Return salesServerOrder
    End Function

    ''' <summary>
    ''' Creates one record per ticket with empty Status, each with quantity 1. The price is the
    ''' discount price for a loyalty paid upgrade, else the price card price when member card data
    ''' is present and that price has a value, else the list price. Loyalty, voucher, member and
    ''' advance booking fields are filled only when their conditions hold, and a ticket type is
    ''' fetched from the repository for each ticket.
    ''' </summary>
    Private Function BuildSalesServerTickets(ticketList As List(Of Ticket), cinemaAllowsLoyalty As Boolean, cinemaAllowsVoucherRedemption As Boolean, memberCardNumber As String, advanceBookingRecognition As AdvanceBooking) As List(Of visVSSDataContract.Ticket)
        Dim serverTickets As New List(Of visVSSDataContract.Ticket)
        Dim webClientBFRepository As IWebClientSessionTicketTypeRepository = Calrevel.ServiceLocation.ServiceLocator.Current.Get(Of IWebClientSessionTicketTypeRepository)()

        For Each webClientTicket In ticketList
            If webClientTicket.Status = "" Then
                Dim ticketType = webClientBFRepository.GetTicketType(CinemaId, webClientTicket.SessionId.ToString(), webClientTicket.TicketType)

                Dim loTicket As New visVSSDataContract.Ticket()
                ' Free reward tickets need the cinema to allow loyalty; paid upgrades, defined by
                ' a balance type, a discount code and ApplyDiscount, do not check the cinema flag.
                Dim isLoyaltyFreeTicket As Boolean = cinemaAllowsLoyalty AndAlso webClientTicket.LoyaltyBalanceTypeId <> "" AndAlso webClientTicket.IsLoyaltyRewardTicket
                Dim isVoucherUsed As Boolean = cinemaAllowsVoucherRedemption AndAlso webClientTicket.CurrentBarcode <> ""
                Dim isLoyaltyPaidUpgrade As Boolean = webClientTicket.LoyaltyBalanceTypeId <> "" AndAlso webClientTicket.DiscountCodeToApply <> "" AndAlso webClientTicket.ApplyDiscount
                Dim hasMemberCard As Boolean = (Not String.IsNullOrEmpty(webClientTicket.MMCProviderName)) AndAlso (Not String.IsNullOrEmpty(memberCardNumber) OrElse Not String.IsNullOrEmpty(webClientTicket.MemberCard))
                Dim isLoyaltyMember = Not String.IsNullOrWhiteSpace(webClientTicket.MemberCardHash)

                loTicket.TicketTypeCode = webClientTicket.TicketType
                loTicket.Quantity = "1"
                loTicket.PromotionTicketTypeId = webClientTicket.PromotionTicketTypeId
                loTicket.DealSequence = webClientTicket.PromotionInstanceGroupNumber
                If isLoyaltyPaidUpgrade Then
                    loTicket.Price = CStr(webClientTicket.DiscountPrice)
                Else
                    If hasMemberCard Then
                        ' If with a nullable first argument returns the price card price when it
                        ' has a value, else the list price; e.g. Nothing and 1200 give 1200.
                        loTicket.Price = CStr(If(webClientTicket.PriceCardPriceInCents, webClientTicket.TicketPriceinCents))
                    Else
                        loTicket.Price = CStr(webClientTicket.TicketPriceinCents)
                    End If
                End If

                If isLoyaltyFreeTicket OrElse isLoyaltyPaidUpgrade Then
                    loTicket.RecognitionId = webClientTicket.LoyaltyRecognitionId
                    If webClientTicket.LoyaltyRecognitionSequence <> 0 Then
                        loTicket.RecognitionSequence = CStr(webClientTicket.LoyaltyRecognitionSequence)
                    End If
                    loTicket.BalanceTypeId = webClientTicket.LoyaltyBalanceTypeId

                    If isLoyaltyPaidUpgrade Then
                        ' Upgrades send the combined point cost, the discount report code and the
                        ' discount value, list price minus discount price, e.g. 1500 - 1000 gives
                        ' 500, each through SalesServerSafeDecimal.
                        loTicket.PointsCost = SalesServerSafeDecimal(webClientTicket.LoyaltyPointsCost + webClientTicket.DiscountPointsCost)
                        loTicket.DiscountRptCode = SalesServerSafeDecimal(webClientTicket.DiscountCodeToApply)
                        loTicket.DiscountValue = SalesServerSafeDecimal(webClientTicket.TicketPriceinCents - webClientTicket.DiscountPrice)
                    Else
                        loTicket.PointsCost = SalesServerSafeDecimal(webClientTicket.LoyaltyPointsCost)
                    End If

                    loTicket.BFeeConvRate = SalesServerSafeDecimal(webClientTicket.BookingFeePointsConversionRate)
                    loTicket.BFeeRecogId = webClientTicket.BookingFeeRecognitionId
                End If

                If isVoucherUsed Then
                    loTicket.VoucherBarcode = webClientTicket.CurrentBarcode
                    loTicket.VoucherPin = webClientTicket.VoucherPIN
                End If

                If hasMemberCard Then
                    ' Note this member data quite possibly could be enriched from the web client
                    ' database copy of the VL(+)/Vision DB record and not just the Connect API usage
                    Dim mcn As String = If(String.IsNullOrEmpty(webClientTicket.MemberCard), memberCardNumber, webClientTicket.MemberCard)
                    Dim dob = String.Format("{0:yyyyMMdd}", If(webClientTicket.MemberBirthDate, Date.MinValue))
                    loTicket.ProviderName = webClientTicket.MMCProviderName
                    loTicket.ProviderMemberCard = mcn
                    loTicket.MemberDob = dob

                    ' Check if selected ticket is loyalty and set its member card info
                    If ticketType.IsLoyaltyThirdPartyMemberTicket Then
                        loTicket.AdditionalMemberCard = mcn
                    End If

                End If

                ' Runs after the member-card block, so a hashed loyalty card overwrites the
                ' ProviderName and ProviderMemberCard set there.
                If isLoyaltyMember Then
                    loTicket.ProviderName = webClientTicket.MMCProviderName
                    loTicket.ProviderMemberCard = webClientTicket.MemberCardHash
                End If

                ' The same recognition id and minutes are attached to every ticket of the order.
                If advanceBookingRecognition IsNot Nothing Then
                    loTicket.ExtraAdvanceBookingTime = advanceBookingRecognition.AdvanceBookingTimeInMinutes
                    loTicket.ExtraAdvanceBookingRecognitionId = advanceBookingRecognition.RecognitionID
                End If

                serverTickets.Add(loTicket)
            End If
        Next

        Return serverTickets
    End Function

    ''' <summary>
    ''' Builds one package definition per package ticket type. Unlike GetVSSPackageTicketString,
    ''' each sub-ticket becomes its own entry with quantity 1 instead of being merged. Discounted
    ''' prices and loyalty fields apply when the main ticket has ApplyDiscount and a discount code,
    ''' without any cinema or call-level loyalty check.
    ''' </summary>
    Private Function BuildSalesServerPackageDefinitions(ticketList As List(Of Ticket))
        Dim packages As New List(Of visVSSDataContract.Package)

        For Each loMainTicket In ticketList
            ' Only append valid unallocated tickets
            If loMainTicket.Status = "" AndAlso loMainTicket.IsTicketPackage Then

                ' Lookup by ticket type in the list built so far; a second package ticket of the
                ' same type adds nothing.
                Dim package = packages.FirstOrDefault(Function(p) p.TicketTypeCode = loMainTicket.TicketType)
                If package IsNot Nothing Then
                    Continue For
                End If

                Dim loPackage = New visVSSDataContract.Package()
                loPackage.PackageTickets = New List(Of visVSSDataContract.PackageTicket)
                loPackage.PackageItems = New List(Of visVSSDataContract.PackageItem)

                loPackage.TicketTypeCode = loMainTicket.TicketType

                ' Process package tickets, append into array
                For Each loTicket As Ticket In loMainTicket.PackageTickets

                    Dim loPackageTicket As New visVSSDataContract.PackageTicket()
                    loPackageTicket.Code = loTicket.TicketType
                    loPackageTicket.Qty = "1"

                    'price in cents
                    If loMainTicket.ApplyDiscount AndAlso loMainTicket.DiscountCodeToApply <> "" Then
                        loPackageTicket.PriceCents = CStr(loTicket.DiscountPrice)

                        loPackageTicket.DiscountRptCode = loTicket.DiscountCodeToApply
                        loPackageTicket.DiscountValue = CStr((loTicket.TicketPriceinCents - loTicket.DiscountPrice))

                        loPackageTicket.RecognitionId = loTicket.LoyaltyRecognitionId
                        If loTicket.LoyaltyRecognitionSequence <> 0 Then
                            loPackageTicket.RecognitionSequence = CStr(loTicket.LoyaltyRecognitionSequence)
                        End If

                        loPackageTicket.PointsCost = CStr(loTicket.DiscountPointsCost)

                        loPackageTicket.BalanceTypeId = loTicket.LoyaltyBalanceTypeId
                    Else
                        loPackageTicket.PriceCents = CStr(loTicket.TicketPriceinCents)
                    End If

                    loPackageTicket.STaxCode = loTicket.SalesTaxCode

                    loPackage.PackageTickets.Add(loPackageTicket)

                Next

                ' Process package concessions, append into array
                For Each loConcession As Concession In loMainTicket.PackageConcessions

                    Dim loPackageItem As New visVSSDataContract.PackageItem()
                    loPackageItem.Code = loConcession.Item_strItemId
                    loPackageItem.Qty = CStr(loConcession.OrderI_intQty)

                    'price in cents
                    If loMainTicket.ApplyDiscount And loMainTicket.DiscountCodeToApply <> "" Then
                        loPackageItem.PriceCents = CStr(loConcession.DiscountPrice)

                        loPackageItem.DiscountRptCode = loConcession.DiscountCodeToApply
                        loPackageItem.DiscountValue = CStr((loConcession.OrderI_intPriceInCents - loConcession.DiscountPrice))

                        loPackageItem.RecognitionId = loConcession.LoyaltyRecognitionId
                        If loConcession.LoyaltyRecognitionSequence <> 0 Then
                            loPackageItem.RecognitionSequence = CStr(loConcession.LoyaltyRecognitionSequence)
                        End If

                        loPackageItem.PointsCost = CStr(loConcession.DiscountPointsCost)
                        loPackageItem.BalanceTypeId = loConcession.LoyaltyBalanceTypeId
                    Else
                        loPackageItem.PriceCents = CStr(loConcession.OrderI_intPriceInCents)
                    End If

                    loPackageItem.STaxCode = loConcession.STax_strCode

                    loPackage.PackageItems.Add(loPackageItem)

                Next
                packages.Add(loPackage)
            End If
        Next

        Return packages
    End Function

    ''' <summary>
    ''' Returns what GetMaxAdvanceSeatingTimeInMins reports for the loyalty member, used by both the
    ''' layout request and the XML order; 0 when the parent chain holds no member.
    ''' </summary>
    Private Function GetExtraSeatingTimeInMins() As Integer
        If LoyaltyMember Is Nothing Then
            Return 0
        End If
        Return LoyaltyMember.GetMaxAdvanceSeatingTimeInMins()
    End Function

#End Region

End Class
