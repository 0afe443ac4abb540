Imports Calrevel.Connect.WebClient
Imports Calrevel.Connect.WebClient.Interfaces
Imports Calrevel.ServiceLocation

''' <summary>
''' What the tests share: the project's database and Sales Server stand-ins that tests/run starts
''' (stubs/start), the sample data of db/90_data.sql, and the services that the web site registers.
''' </summary>
Public Module StandIns

    Public Const AppId As String = "CalrevelWebClient"
    Public ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("CALREVEL_TEST_CONNECTION"),
                                                     "Data Source=127.0.0.1,14330;Initial Catalog=calrevel;User ID=calrevel;Password=calrevel")
    Public Const CinemaId As String = "0001"
    Public Const ClientId As String = "WEBCLIENT01"
    Public Const SessionId As Integer = 101
    Public Const AdultTicket As String = "A001"
    Public Const AdultPriceCents As Integer = 1500

    Private ReadOnly _registered As New Lazy(Of Boolean)(AddressOf Register)

    Private Function Register() As Boolean
        ServiceLocator.Current.Register(Of Calrevel.Web.ILogger)(New Logger(AppId))
        ServiceLocator.Current.Register(Of IWebClientSessionTicketTypeRepository)(New WebClientSessionTicketTypeRepository(AppId, ConnectionString))
        ServiceLocator.Current.Register(Of IWebClientLoyaltyCommunicationSettings)(New WebClientLoyaltyCommunicationSettings())
        ServiceLocator.Current.Register(Of ICinemaBookingService)(New CinemaBookingService(ConnectionString))
        Return True
    End Function

    ''' <summary>A new order for a user of its own, at the sample cinema, as the web site starts one.</summary>
    Public Function NewOrder() As Order
        Dim ready = _registered.Value
        Dim outcome As String = ""
        Dim order As New Order(Guid.NewGuid().ToString("N"), AppId, outcome, ConnectionString, "N")
        Assert.Equal("OK", outcome)
        order.CinemaID = CinemaId
        order.ClientID = ClientId
        Return order
    End Function

    Public Function ReloadOrder(ByVal userId As String) As Order
        Dim outcome As String = ""
        Dim order As New Order(userId, AppId, outcome, ConnectionString, "N")
        Assert.Equal("OK", outcome)
        Return order
    End Function

End Module
