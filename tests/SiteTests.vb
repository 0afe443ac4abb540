Imports System.Data.SqlClient
Imports System.IO
Imports Calrevel.Connect.WebClient

''' <summary>
''' The web site's member accounts and loyalty links, printable listings,
''' workstations and settings, promotions and payment types, read and written through
''' DataServices (a new one a call: its methods dispose it when they end).
''' </summary>
Public Class SiteTests

    Private Function Data() As DataServices
        Return New DataServices(AppId, ConnectionString)
    End Function

    ''' <summary>
    ''' Returns the first table of a result as rows; a result of Nothing fails the test here.
    ''' </summary>
    Private Function Rows(ds As DataSet) As IEnumerable(Of DataRow)
        Assert.NotNull(ds)
        Return ds.Tables(0).Rows.Cast(Of DataRow)()
    End Function

    Private Function NewTag() As String
        ' Twelve hex characters of a new GUID make emails, loyalty numbers and client ids differ
        ' on each run, so they never meet rows left from an earlier run.
        Return Guid.NewGuid().ToString("N").Substring(0, 12)
    End Function

    <Fact>
    Public Sub WebMemberJoinsUpdatesActivatesAndLinksALoyaltyMembership()
        Dim outcome As String = "", memberId As String = ""
        Dim email = NewTag() & "@example.com", loyaltyNo = "LN" & NewTag()
        ' CreateMember returns SUCCESS and writes the new member id into memberId; the same email
        ' a second time returns ALREADY_EXISTS.
        Assert.Equal(DataServices.CreateMbr.SUCCESS, Data().CreateMember(memberId, email, "pw1", "Web", "Joiner", #1/2/1990#, "F", "1 Road", "", "", "5550100", "0400000000", "Drama", outcome))
        Assert.Equal(DataServices.CreateMbr.ALREADY_EXISTS, Data().CreateMember("", email, "pw2", "Other", "Person", #1/2/1990#, "M", "", "", "", "", "", "", outcome))
        ' GetMember finds the member only with the matching password; the stored id is trimmed
        ' before comparing, and the wrong password gives no rows.
        Assert.Equal(memberId, CStr(Rows(Data().GetMember(email, "pw1", outcome)).Single()("Members_strMSCSSID")).Trim())
        Assert.Empty(Rows(Data().GetMember(email, "pw2", outcome)))

        ' Only the named fields change: the last name becomes "Renamed" while the first name stays
        ' "Web".
        Assert.True(Data().UpdateMember(memberId, MemberLastName:="Renamed", LoyaltyMembershipNumber:=loyaltyNo, Outcome:=outcome), outcome)
        Dim member = Rows(Data().GetMember(email, "pw1", outcome)).Single()
        Assert.Equal("Renamed", member("Members_strLastName"))
        Assert.Equal("Web", member("Members_strFirstName"))
        ' An unknown member id returns False.
        Assert.False(Data().UpdateMember("NOSUCHMEMBER", MemberLastName:="X", Outcome:=outcome))
        ' The activation date stays null until MemberActivation, which returns 1 and sets it.
        Assert.True(IsDBNull(member("Members_dtmActivated")))
        Assert.Equal(1, Data().MemberActivation(memberId, outcome))
        Assert.False(IsDBNull(Rows(Data().GetMember(email, "pw1", outcome)).Single()("Members_dtmActivated")))

        ' Links the loyalty number to the member; looking up the link returns the same member id.
        Assert.True(Data().CreateMemberLoyaltyLink(loyaltyNo, memberId, outcome), outcome)
        Assert.Equal(memberId, CStr(Rows(Data().GetMemberLoyaltyLink(loyaltyNo, outcome)).Single()("Members_strMSCSSID")).Trim())
    End Sub

    <Fact>
    Public Sub LoyaltyActivationAndEmailChangeAreVerified()
        Dim outcome As String = "", loyaltyNo = "LN" & NewTag(), newEmail = NewTag() & "@example.com"
        ' The activation is created unactivated (0), and LoyaltyMemberActivation then sets it to
        ' 1.
        Assert.True(Data().CreateLoyaltyMemberActivation(loyaltyNo, False, "http://example.com/activate/" & loyaltyNo, outcome), outcome)
        Assert.Equal(0, CInt(Rows(Data().GetLoyaltyMemberActivation(loyaltyNo, outcome)).Single()("LoyaltyMemberActivation_intActivated")))
        Assert.True(Data().LoyaltyMemberActivation(loyaltyNo, True, outcome), outcome)
        Assert.Equal(1, CInt(Rows(Data().GetLoyaltyMemberActivation(loyaltyNo, outcome)).Single()("LoyaltyMemberActivation_intActivated")))

        ' The email change request stores the new address unverified (0) until
        ' LoyaltyEmailChangeVerification marks it verified (1).
        Assert.True(Data().CreateLoyaltyMemberEmailChangeVerification(loyaltyNo, newEmail, False, "CODE1", outcome), outcome)
        Dim request = Rows(Data().GetLoyaltyMemberEmailChangeVerification(loyaltyNo, outcome)).Single()
        Assert.Equal(newEmail, request("LoyaltyMemberEmailChange_strNewEmailAddress"))
        Assert.Equal(0, CInt(request("LoyaltyMemberEmailChange_intVerified")))
        Assert.True(Data().LoyaltyEmailChangeVerification(loyaltyNo, newEmail, Now, True, outcome), outcome)
        Assert.Equal(1, CInt(Rows(Data().GetLoyaltyMemberEmailChangeVerification(loyaltyNo, outcome)).Single()("LoyaltyMemberEmailChange_intVerified")))
    End Sub

    <Fact>
    Public Sub WorkstationIsCreatedFoundAndUpdated()
        ' The client id is "WS" plus a tag; the second argument is "W" and the six characters
        ' after "WS".
        Dim outcome As String = "", clientId = "WS" & NewTag()
        ' CreateClient returns the same CreateMbr values as CreateMember: SUCCESS, then
        ' ALREADY_EXISTS for the same id.
        Assert.Equal(DataServices.CreateMbr.SUCCESS, Data().CreateClient(clientId, "W" & clientId.Substring(2, 6), "Kiosk", "WWW", outcome))
        Assert.Equal(DataServices.CreateMbr.ALREADY_EXISTS, Data().CreateClient(clientId, "W" & clientId.Substring(2, 6), "Kiosk", "WWW", outcome))
        ' Fields passed as Nothing stay as they are: only the description changes, and the sales
        ' channel stays "WWW".
        Assert.True(Data().UpdateClient(clientId, Nothing, "Lobby kiosk", Nothing, Nothing, Nothing, Nothing, outcome), outcome)
        Dim client = Rows(Data().GetClientList(clientId, "", outcome)).Single()
        Assert.Equal("Lobby kiosk", client("Client_strDescription"))
        Assert.Equal("WWW", client("Client_strSalesChannel"))
        Assert.False(Data().UpdateClient("NOSUCHCLIENT", Nothing, "X", Nothing, Nothing, Nothing, Nothing, outcome))
    End Sub

    <Fact>
    Public Sub PromotionsAndPaymentTypeSettingsOfTheCinema()
        Dim outcome As String = ""
        ' CinemaId has active promotions, cinema "9999" has none.
        Assert.True(Data().HasActivePromotions(CinemaId, outcome), outcome)
        Assert.False(Data().HasActivePromotions("9999", outcome))
        ' The POPDEAL items in the order the rows come, A001 then 0001, and their count is 2.
        Dim items = Rows(Data().GetPromotionDetails(CinemaId, "", "POPDEAL", outcome)).ToList()
        Assert.Equal({"A001", "0001"}, items.Select(Function(r) CStr(r("PromotionI_strCode"))))
        Assert.Equal(2, Data().GetPromotionItemCount(CinemaId, "", "POPDEAL", outcome))

        ' VISA maps to the DEMOBANK bank service; AMEX's settings for that service are name/value
        ' rows turned into a dictionary, which throws if a name repeats.
        Assert.Equal("DEMOBANK", CStr(Rows(Data().GetPayTypeBankService("VISA", CinemaId, outcome)).Single()("WebPay_strBankService")))
        Dim settings = Rows(Data().GetPayTypeServiceSettings("AMEX", "DEMOBANK", outcome)).ToDictionary(Function(r) CStr(r("WebPaySS_strName")), Function(r) CStr(r("WebPaySS_strValue")))
        Assert.Equal("CALREVEL-DEMO-AMEX", settings("MerchantId"))
        Assert.Equal("USD", settings("Currency"))
    End Sub

    <Theory>
    <InlineData("4111111111111111", "S001", True)>
    <InlineData("4111-9", "S001", True)>
    <InlineData("5500000000000004", "S001", False)>
    <InlineData("5500000000000004", "A001", True)>
    Public Sub CardPromotionTicketsNeedACardInTheirRange(card As String, ticketType As String, allowed As Boolean)
        ' Whether the card may buy the ticket type: S001 is allowed with the first two cards but
        ' not the third, which may buy A001.
        Assert.Equal(allowed, Data().CheckPaymentPromotionsOnTicket(card, ticketType, CinemaId, ""))
    End Sub

    <Fact>
    Public Sub PrintableListingsGroupTheShowtimesByFilmAndDate()
        ' Showtimes printed for CinemaId on the WWW channel; the test session must be among them.
        Dim showtimes = Rows(Data().GetShowtimesForPrint(CinemaId, 0, "WWW", "")).ToList()
        Assert.Contains(showtimes, Function(r) CInt(r("Session_strID")) = SessionId)

        ' The web site's listings page: a film per name, its business dates (in the order the rows
        ' come, sorted after), the showtimes of each date.
        Dim listings As New PrintableListings()
        For Each filmRows In showtimes.GroupBy(Function(r) CStr(r("Movie_strName")))
            ' One printFilm for each film name, with the rating taken from its first row.
            Dim film As New printFilm With {.Name = filmRows.Key, .Rating = CStr(filmRows.First()("Movie_strRating"))}
            ' The dates are added in reverse of the order they come and sorted by SortDates
            ' afterwards; for The Long Voyage the first date is tomorrow's, as yyyyMMdd, with two
            ' showtimes.
            For Each dateRows In filmRows.GroupBy(Function(r) CStr(r("Session_strBusinessDate"))).Reverse()
                Dim day As New printDate With {.pDate = dateRows.Key}
                For Each r In dateRows
                    day.AddShowTime(New printShowTime With {.ShowTime = CDate(r("Session_dtmDate_Time"))})
                Next
                film.AddDates(day)
            Next
            film.SortDates()
            listings.AddFilms(film)
        Next

        Dim voyage = listings.Films.Single(Function(f) f.Name = "The Long Voyage")
        Assert.Equal(Now.AddDays(1).ToString("yyyyMMdd"), voyage.Dates(0).pDate)
        Assert.Equal(2, voyage.Dates(0).ShowTimes.Length)
        Assert.Equal(2, voyage.ActiveDateCount())
        ' A date marked Deleted stays in Dates but drops out of ActiveDateCount, so 2 becomes 1.
        voyage.Dates(1).Deleted = True
        Assert.Equal(1, voyage.ActiveDateCount())

        Dim xml As New IO.StringWriter()
        ' The listings serialize to XML with each film's name in a Name element.
        Call New Xml.Serialization.XmlSerializer(GetType(PrintableListings)).Serialize(xml, listings)
        Assert.Contains("<Name>The Long Voyage</Name>", xml.ToString())
    End Sub

    <Fact>
    Public Sub ConfigSettingsAreReadByNameInAnyCase()
        ' Names match without regard to case; the unknown name gives no row, so one row comes
        ' back.
        Dim settings = Rows(Data().GetConfigSettingList({"loyaltyuseshocodes", "NoSuchSetting"}, ""))
        Assert.Equal("No", CStr(settings.Single()("Configure_strValue")))
    End Sub

End Class

''' <summary>Error and trace logging switch what is shared by the whole program: it runs alone.</summary>
<CollectionDefinition("Logging", DisableParallelization:=True)>
Public Class LoggingCollection
End Class

''' <summary>
''' Error and trace logging to the log files (CALREVEL_ROOT/Logs) and to the database.
''' </summary>
<Collection("Logging")>
Public Class LoggingTests

    ''' <summary>
    ''' The log folder sits under CALREVEL_ROOT, or under the test program's base directory when the
    ''' variable is not set.
    ''' </summary>
    Private Shared ReadOnly LogFolder As String = Path.Combine(If(Environment.GetEnvironmentVariable("CALREVEL_ROOT"), AppDomain.CurrentDomain.BaseDirectory), "Logs")

    Private Function LogText(app As String) As String
        ' One file per app per day, named app_yyyyMMdd.log; a missing file reads as "", so the
        ' asserts fail with a message instead of an exception.
        Dim file = Path.Combine(LogFolder, app & "_" & Now.ToString("yyyyMMdd") & ".log")
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

    Private Function CountRows(sql As String, value As String) As Integer
        Using cn As New SqlConnection(ConnectionString), cmd As New SqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("@value", value)
            cn.Open()
            Return CInt(cmd.ExecuteScalar())
        End Using
    End Function

    <Fact>
    Public Sub ErrorsGoToTheLogFileAndTheDatabase()
        ' A new GUID makes the message unique, so a count of exactly one matching row shows that
        ' this call wrote it.
        Dim message = "Test error " & Guid.NewGuid().ToString("N")
        Utility.ErrorMgr(77, message, "LoggingTests", AppId)
        ' The file line carries the error number as "ErrorNo:77: " before the message.
        Assert.Contains("ErrorNo:77: " & message, LogText(AppId))
        Assert.Equal(1, CountRows("SELECT COUNT(*) FROM tblCalrevelWebClientErrorLog WHERE Log_strDetail = @value", message))
    End Sub

    <Fact>
    Public Sub SalesServerCommandsAreTracedWhenTheOrderAsksForIt()
        Dim outcome As String = ""
        Dim userId = Guid.NewGuid().ToString("N")
        Try
            ' The fifth argument "TD" makes this order trace its Sales Server commands; ordering
            ' writes one activity row of step '3' under the order's user id.
            Using order As New Order(userId, AppId, outcome, ConnectionString, "TD")
                order.CinemaID = CinemaId
                order.ClientID = ClientId
                Assert.True(order.Sessions.Add(SessionId).Tickets.Add(AdultTicket, 1, AdultPriceCents))
                Assert.Equal(0, order.OrderTickets(SessionId, outcome))
                Assert.Equal(1, CountRows("SELECT COUNT(*) FROM tblWebClientActivityLog WHERE ActivityLog_strCookie = @value AND ActivityLog_strStep = '3'", userId))
                ' The ordered tickets are cancelled before the order is disposed.
                order.Cancel(outcome)
            End Using
        Finally
            Using NewOrder()    ' (an order without trace turns it off again)
            End Using
        End Try
    End Sub

    <Fact>
    Public Sub WebPaymentRequestIsLoggedThroughTheSalesServerOrTheLocalPaymentModule()
        Dim outcome As String = ""
        Using order = NewOrder()
            Assert.True(order.Sessions.Add(SessionId).Tickets.Add(AdultTicket, 1, AdultPriceCents))
            Assert.Equal(0, order.OrderTickets(SessionId, outcome))
            ' The same request is logged once with the flag set and once with it cleared, and each
            ' call must return True.
            Assert.True(order.LogWebPaymentRequest("900100", "BANK1", "AUTH1", "00", "Gateway", AdultPriceCents, ClientId, "4111111111111111", True, "VISA", New Hashtable()))
            Assert.True(order.LogWebPaymentRequest("900100", "BANK1", "AUTH1", "00", "Gateway", AdultPriceCents, ClientId, "4111111111111111", False, "VISA", New Hashtable()))
            order.Cancel(outcome)
        End Using
    End Sub

    <Fact>
    Public Sub DiagnosticLoggerTracesTimeAndValuesThroughTheRegisteredLogger()
        Dim tag = Guid.NewGuid().ToString("N")
        Using NewOrder()    ' (registers the web site's services first)
        End Using
        Try
            ' A logger made with True is registered for the trace, and the Finally block puts back
            ' the plain one so later tests log as before.
            Calrevel.ServiceLocation.ServiceLocator.Current.Register(Of Calrevel.Web.ILogger)(New Logger(AppId, True))
            ' Disposing the DiagnosticLogger writes its name, elapsed time and key/value to the
            ' AppId_Trace log file.
            Using New Loggers.DiagnosticLogger("LoadSeats").WithKeyValue("Tag", tag)
            End Using
        Finally
            Calrevel.ServiceLocation.ServiceLocator.Current.Register(Of Calrevel.Web.ILogger)(New Logger(AppId))
        End Try
        Assert.Matches("LoadSeats completed in [0-9]+ milliseconds with Tag: " & tag, LogText(AppId & "_Trace"))
    End Sub

End Class
