Imports Calrevel.Connect.WebClient

''' <summary>
''' A user's working order is saved and comes back.
''' </summary>
Public Class OrderTests

    <Fact>
    Public Sub SavedOrderComesBackForItsUser()
        Dim outcome As String = ""
        Dim userId As String
        Using order = NewOrder()
            userId = order.UserId
            ' Another cinema chosen before anything is ordered is the one that the collections take.
            Assert.Equal(CinemaId, order.Sessions.CinemaId)
            order.CinemaID = "0009"
            Assert.Equal("0009", order.Sessions.CinemaId)
            Assert.Equal("0009", order.Concessions.CinemaId)
            order.CinemaID = CinemaId
            Dim session = order.Sessions.Add(SessionId)
            Assert.NotNull(session)
            Assert.True(session.Tickets.Add(AdultTicket, 2, AdultPriceCents))
            Assert.True(order.PersistOrder(outcome), outcome)
        End Using
        Using reloaded = ReloadOrder(userId)
            Assert.Equal(CinemaId, reloaded.CinemaID)
            Assert.Equal(2, reloaded.AllTickets.Count(Function(t) t.TicketType = AdultTicket))
        End Using
    End Sub

End Class
