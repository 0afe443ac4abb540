' Stand-in for the maker's Sales Server data-contract library (namespace visVSSDataContract):
' the provider base class that visVSSProxy.VSSProxy talks through (Utility.CreateVssProvider,
' Utility.vb:916) and the XmlSerializer-shaped order that Session.OrderTicketsEx sends as the
' second parameter of the OrderTicketsEx command (Session.vb:2152-2545). Only the members
' that src/ uses; written from the callers.
Imports System.Xml.Serialization

Namespace visVSSDataContract

    ''' <summary>
    ''' One way of carrying a Sales Server command: a command name, up to six parameters, and
    ''' back a return code and the reply text. VSSSOAPProvider (visVSSSoap) is the one that
    ''' src/ makes; a test may set another with Utility.SetSalesServerProviderType.
    ''' </summary>
    Public MustInherit Class VSSProvider

        ''' <summary>Sends one command; returns the Sales Server's return code, the reply in returnData.</summary>
        Public MustOverride Function Execute(serverName As String, clientId As String, transIdTemp As String,
                                             cmdName As String, params As String(), ByRef returnData As String) As Integer

    End Class

    ''' <summary>The ticket order of OrderTicketsEx (param 2), serialised with XmlSerializer.</summary>
    <XmlRoot("Order")>
    Public Class Order
        <XmlArray("Tickets"), XmlArrayItem("Ticket")>
        Public Property Tickets As List(Of Ticket) = New List(Of Ticket)
        <XmlArray("Packages"), XmlArrayItem("Package")>
        Public Property Packages As List(Of Package) = New List(Of Package)
        Public Property AdvanceSeatingExtraMinutes As Integer
    End Class

    Public Class Ticket
        Public Property TicketTypeCode As String
        Public Property Quantity As String
        ''' <summary>The promotion's ticket type id (Nothing when none).</summary>
        Public Property PromotionTicketTypeId As Integer?
        ''' <summary>The promotion instance group number (Nothing when none).</summary>
        Public Property DealSequence As Integer?
        Public Property Price As String
        Public Property RecognitionId As String
        Public Property RecognitionSequence As String
        Public Property BalanceTypeId As String
        Public Property PointsCost As String
        Public Property DiscountRptCode As String
        Public Property DiscountValue As String
        Public Property BFeeConvRate As String
        Public Property BFeeRecogId As String
        Public Property VoucherBarcode As String
        Public Property VoucherPin As String
        Public Property ProviderName As String
        Public Property ProviderMemberCard As String
        Public Property MemberDob As String
        Public Property AdditionalMemberCard As String
        Public Property ExtraAdvanceBookingTime As String
        Public Property ExtraAdvanceBookingRecognitionId As String
    End Class

    Public Class Package
        Public Property TicketTypeCode As String
        <XmlArray("PackageTickets"), XmlArrayItem("PackageTicket")>
        Public Property PackageTickets As List(Of PackageTicket) = New List(Of PackageTicket)
        <XmlArray("PackageItems"), XmlArrayItem("PackageItem")>
        Public Property PackageItems As List(Of PackageItem) = New List(Of PackageItem)
    End Class

    Public Class PackageTicket
        Public Property Code As String
        Public Property Qty As String
        Public Property PriceCents As String
        Public Property DiscountRptCode As String
        Public Property DiscountValue As String
        Public Property RecognitionId As String
        Public Property RecognitionSequence As String
        Public Property PointsCost As String
        Public Property BalanceTypeId As String
        Public Property STaxCode As String
    End Class

    Public Class PackageItem
        Public Property Code As String
        Public Property Qty As String
        Public Property PriceCents As String
        Public Property DiscountRptCode As String
        Public Property DiscountValue As String
        Public Property RecognitionId As String
        Public Property RecognitionSequence As String
        Public Property PointsCost As String
        Public Property BalanceTypeId As String
        Public Property STaxCode As String
    End Class

End Namespace
