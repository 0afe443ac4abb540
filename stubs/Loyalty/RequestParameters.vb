' Stand-in for the maker's loyalty interpreter library, its request parameter classes
' (namespace Calrevel.Loyalty.Interpreter.RequestParameters), written from src/'s callers
' (Order.LoyaltyMemberSearch.vb:772, Order.LoyaltyMembers.vb:185-232, Order.LoyaltyTransactions.vb:172, Order.BookingSearch.vb:579).

Namespace Calrevel.Loyalty.Interpreter.RequestParameters

    ''' <summary>How a member is looked up (the key) and, in ReturnMemberModes, what is asked back:
    ''' ReturnMember asks for the full member.</summary>
    Public Enum ReturnMemberMode
        ReturnMember = 0
        MemberNumber = 1
        CardNumber = 2
        UserNamePassword = 3
        EmailPassword = 4
    End Enum

    ''' <summary>The key and options of a ReturnMember request.</summary>
    Public Class ReturnMemberRequestParameters
        Public Property MemberId As String = ""
        Public Property CardNumber As String = ""
        Public Property UserName As String = ""
        Public Property Email As String = ""
        Public Property Password As String = ""
        Public Property ClubId As String = ""
        Public Property SalesChannel As String = ""
        Public Property CustomerLanguageTag As String = ""
        ''' <summary>The lookup key kind.</summary>
        Public Property ReturnMemberMode As ReturnMemberMode
        Public Property ReturnMemberModes As New List(Of ReturnMemberMode)

        Public Shared Function FromUserNamePasswordFactory(userName As String, password As String, clubId As String, salesChannel As String) As ReturnMemberRequestParameters
            Return New ReturnMemberRequestParameters With {.UserName = If(userName, ""), .Password = If(password, ""), .ClubId = If(clubId, ""),
                                                           .SalesChannel = If(salesChannel, ""), .ReturnMemberMode = ReturnMemberMode.UserNamePassword}
        End Function

        Public Shared Function FromEmailPasswordFactory(email As String, password As String, clubId As String, salesChannel As String) As ReturnMemberRequestParameters
            Return New ReturnMemberRequestParameters With {.Email = If(email, ""), .Password = If(password, ""), .ClubId = If(clubId, ""),
                                                           .SalesChannel = If(salesChannel, ""), .ReturnMemberMode = ReturnMemberMode.EmailPassword}
        End Function

        Public Shared Function FromCardNumberFactory(cardNumber As String, clubId As String, salesChannel As String) As ReturnMemberRequestParameters
            Return New ReturnMemberRequestParameters With {.CardNumber = If(cardNumber, ""), .ClubId = If(clubId, ""),
                                                           .SalesChannel = If(salesChannel, ""), .ReturnMemberMode = ReturnMemberMode.CardNumber}
        End Function

        Public Shared Function FromMemberIdFactory(memberId As String, clubId As String, salesChannel As String) As ReturnMemberRequestParameters
            Return FromMemberIdFactory(memberId, clubId, salesChannel, ReturnMemberMode.MemberNumber)
        End Function

        Public Shared Function FromMemberIdFactory(memberId As String, clubId As String, salesChannel As String, mode As ReturnMemberMode) As ReturnMemberRequestParameters
            Return New ReturnMemberRequestParameters With {.MemberId = If(memberId, ""), .ClubId = If(clubId, ""),
                                                           .SalesChannel = If(salesChannel, ""), .ReturnMemberMode = mode}
        End Function
    End Class

    ''' <summary>Asks for the next free card number of a club.</summary>
    Public Class GetNextCardNumberRequestParameters
        Public Property ClubId As Integer?
        Public Property ActivateItemCode As String = ""
        Public Property CustomerLanguageTag As String = ""

        Public Shared Function FromDefaultFactory(clubId As Integer?, activateItemCode As String, customerLanguageTag As String) As GetNextCardNumberRequestParameters
            Return New GetNextCardNumberRequestParameters With {.ClubId = clubId, .ActivateItemCode = If(activateItemCode, ""), .CustomerLanguageTag = If(customerLanguageTag, "")}
        End Function
    End Class

    ''' <summary>A member's rating of (feedback on) a movie.</summary>
    Public Class MemberRatingRequestParameters
        Public Property MemberId As String = ""
        Public Property MovieId As String = ""
        Public Property MovieName As String = ""
        ''' <summary>The rating, e.g. 1 to 5.</summary>
        Public Property Rating As Integer
        Public Property Comment As String = ""
        Public Property CinemaId As String = ""
        Public Property CustomerLanguageTag As String = ""
    End Class

End Namespace
