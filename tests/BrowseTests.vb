Imports Calrevel.Connect.WebClient

''' <summary>
''' What the web site shows before an order exists, read through DataServices.
''' </summary>
Public Class BrowseTests

    ''' <summary>
    ''' Each DataServices list call here returns a DataSet with its rows in the first table.
    ''' Asserting non-null first gives a clear test failure instead of a NullReferenceException when
    ''' a call returns Nothing.
    ''' </summary>
    Private Function Rows(ds As DataSet) As IEnumerable(Of DataRow)
        Assert.NotNull(ds)
        Return ds.Tables(0).Rows.Cast(Of DataRow)()
    End Function

    <Fact>
    Public Sub CinemaFilmsAndSessionsLeadToTheSampleSession()
        Dim outcome As String = ""
        Using data As New DataServices(AppId, ConnectionString)
            ' The steps follow a visitor's browsing. The cinema must be listed, and the film row
            ' taken from its film list supplies the ID for the session query. If the film is
            ' missing, First throws before any session is looked up.
            Assert.Contains(Rows(data.GetCinemaList("", outcome)), Function(r) CStr(r("Cinema_strID")) = CinemaId)
            Dim film = Rows(data.GetMovieList(CinemaId, outcome)).First(Function(r) CStr(r("Movie_strID")) = "HO00000001")
            Dim sessions = Rows(data.GetSessionList(CinemaId, CStr(film("Movie_strID")), outcome))
            Assert.Contains(sessions, Function(r) CInt(r("Session_intID")) = SessionId)
            ' Besides holding SessionId, the list must leave out session 201, so a session query
            ' that returns too many rows also fails.
            Assert.DoesNotContain(sessions, Function(r) CInt(r("Session_intID")) = 201)
        End Using
    End Sub

    <Fact>
    Public Sub SessionTicketTypesCarryTheirPrices()
        Dim outcome As String = ""
        Using data As New DataServices(AppId, ConnectionString)
            Dim adult = Rows(data.GetTicketTypeList(CinemaId, SessionId, outcome)).First(Function(r) CStr(r("Price_strCode")) = AdultTicket)
            ' The price the site shows is the sum of two columns. A change that moves part of the
            ' price into the surcharge still passes, but any change to the total fails.
            Assert.Equal(AdultPriceCents, CInt(adult("Price_intTicket_Price")) + CInt(adult("Price_intSurcharge")))
        End Using
    End Sub

End Class
