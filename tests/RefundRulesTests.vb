Imports Calrevel.Connect.WebClient
Imports Calrevel.Connect.WebClient.Refunds

''' <summary>
''' The masked card check that RefundBooking runs before it refunds to a card.
''' </summary>
Public Class RefundRulesTests

    Private ReadOnly _verification As IMaskedCardVerification = New MaskedMaskedCardVerification(New Logger("CalrevelWebClientTests"))

    <Theory>
    <InlineData("411111......1111", True)>
    <InlineData("411111......2222", False)>
    <InlineData("41111.......1111", False)>
    <InlineData("4111111111111111", False)>
    <InlineData("411111...1", False)>
    Public Sub MaskedNumberMustKeepTheCardsEndsInTheSixFourOrSixTwoShape(masked As String, expected As Boolean)
        Assert.Equal(expected, _verification.IsMaskedCardNumberMatchToFullCardNumber(masked, "4111111111111111"))
    End Sub

End Class
