Namespace Interfaces
    ''' <summary>
    ''' Looks up a session's ticket type as the web client prices it.
    ''' </summary>
    Public Interface IWebClientSessionTicketTypeRepository
        Function GetTicketType(ByVal cinemaId As String, ByVal sessionId As String, ByVal ticketTypeCode As String) As WebClientSessionTicketType
    End Interface

    Public Class WebClientSessionTicketType
        Public Property TicketTypeCode As String
        ''' <summary>The ticket type asks for a third party member card (TType_strMemberCard "Y").</summary>
        Public Property IsLoyaltyThirdPartyMemberTicket As Boolean
    End Class

    ''' <summary>
    ''' Reads the ticket type from the project's database through DataServices.GetTicketTypeDetail.
    ''' </summary>
    Public Class WebClientSessionTicketTypeRepository
        Implements IWebClientSessionTicketTypeRepository

        Private ReadOnly _appName As String
        Private ReadOnly _connectionString As String

        Public Sub New(ByVal appName As String, ByVal connectionString As String)
            _appName = appName
            _connectionString = connectionString
        End Sub

        Public Function GetTicketType(ByVal cinemaId As String, ByVal sessionId As String, ByVal ticketTypeCode As String) As WebClientSessionTicketType Implements IWebClientSessionTicketTypeRepository.GetTicketType
            Dim outcome As String = ""
            Dim ticketType As New WebClientSessionTicketType With {.TicketTypeCode = ticketTypeCode}
            Using data As New DataServices(_appName, _connectionString)
                Dim ds As DataSet = data.GetTicketTypeDetail(cinemaId, CInt(sessionId), ticketTypeCode, outcome)
                If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                    ticketType.IsLoyaltyThirdPartyMemberTicket = (Utility.Nz(ds.Tables(0).Rows(0)("TType_strMemberCard"), "N") = "Y")
                End If
            End Using
            Return ticketType
        End Function
    End Class
End Namespace
