Namespace Services.Requests

    ''' <summary>
    ''' Used by the ActionCalrevelPayment action
    ''' </summary>
    Public Class ActionCalrevelPaymentRequest
        ''' <summary>
        ''' Everything starts off or empty. UserLanguageTag is left Nothing, so callers must allow
        ''' for both Nothing and an empty string.
        ''' </summary>
        Public Sub New()
            BookingName = String.Empty
            UnpaidBooking = False
            SetMemberOnPayment = False
            SplitPaymentProcess = False
            GetPrintData = False
            ' This holds an empty string, so a check for an empty template
            ' will treat the default as unset.
            PrintTemplate = String.Empty
            LoyaltyViaSalesServer = False
            LoyaltyLocalSettings = String.Empty
            BrowserSession = String.Empty
            PrintTickets = False
            GenerateConcessionVoucherPrintStream = False
            PrintReceipt = False
        End Sub

        ''' <summary>
        ''' Parameters share the property names, and Visual Basic is case-insensitive, so Me is
        ''' needed to reach the properties. Arguments follow the property order.
        ''' </summary>
        Public Sub New(BookingName As String, UnpaidBooking As Boolean, SetMemberOnPayment As Boolean, SplitPaymentProcess As Boolean, GetPrintData As Boolean, PrintTemplate As String, LoyaltyViaSalesServer As Boolean, LoyaltyLocalSettings As String, BrowserSession As String, PrintTickets As Boolean, GenerateConcessionVoucherPrintStream As Boolean, PrintReceipt As Boolean)
            Me.BookingName = BookingName
            Me.UnpaidBooking = UnpaidBooking
            Me.SetMemberOnPayment = SetMemberOnPayment
            Me.SplitPaymentProcess = SplitPaymentProcess
            Me.GetPrintData = GetPrintData
            Me.PrintTemplate = PrintTemplate
            Me.LoyaltyViaSalesServer = LoyaltyViaSalesServer
            Me.LoyaltyLocalSettings = LoyaltyLocalSettings
            Me.BrowserSession = BrowserSession
            Me.PrintTickets = PrintTickets
            Me.GenerateConcessionVoucherPrintStream = GenerateConcessionVoucherPrintStream
            Me.PrintReceipt = PrintReceipt
        End Sub

        ''' <summary>
        ''' Booking name
        ''' </summary>
        Public Property BookingName() As String
        ''' <summary>
        ''' Is this an un-paid booking?
        ''' </summary>
        Public Property UnpaidBooking() As Boolean

        Public Property SetMemberOnPayment As Boolean

        Public Property SplitPaymentProcess As Boolean
        ''' <summary>
        ''' Flag to set if to get additional print stream data
        ''' </summary>
        Public Property GetPrintData As Boolean
        ''' <summary>
        ''' Name of template used to generate print stream
        ''' </summary>
        Public Property PrintTemplate As String
        ''' <summary>
        ''' Property to setting the system for awarding loyalty
        ''' </summary>
        Public Property LoyaltyViaSalesServer As Boolean
        ''' <summary>
        ''' The two following properties are used when an awarding loyalty is being
        ''' processed on the UK member system via the sales server
        ''' </summary>
        Public Property LoyaltyLocalSettings As String
        ''' <summary>
        ''' Comma separated browser session value - required for awarding loyalty
        ''' on UK member system
        ''' </summary>
        Public Property BrowserSession As String
        Public Property PrintTickets As Boolean
        Public Property GenerateConcessionVoucherPrintStream As Boolean
        Public Property PrintReceipt As Boolean
        ''' <summary>
        ''' The client language code (used when processing a payment after the user has used the language selection
        ''' tool to change the language from the default).
        ''' Value can be null (session variable not set) or empty (in manual entry mode when session variable set explicity to empty string).
        ''' </summary>
        Public Property UserLanguageTag As String

    End Class

    ''' <summary>
    ''' Contains the response parameters from a successful payment completion phase request,
    ''' see <see cref="PaymentCompletionPhaseRequest"/>
    ''' </summary>
    Public Class ActionCalrevelPaymentCompletionPhaseRequest

        ''' <summary>
        ''' Unlike ActionCalrevelPaymentRequest, the receipt is printed by default. PayData is
        ''' created here, so it is never Nothing after default construction. BookingName,
        ''' PrintTemplate and UserLanguageTag stay Nothing.
        ''' </summary>
        Public Sub New()
            PayData = New PaymentData
            LoyaltyViaSalesServer = False
            LoyaltyLocalSettings = String.Empty
            BrowserSession = String.Empty
            PrintTickets = False
            GenerateConcessionVoucherPrintStream = False
            SetMemberOnPayment = False
            PrintReceipt = True
        End Sub

        ''' <summary>
        ''' Payment data
        ''' </summary>
        Public Property PayData As PaymentData
        ''' <summary>
        ''' Booking name
        ''' </summary>
        Public Property BookingName() As String
        ''' <summary>
        ''' Is this an un-paid booking?
        ''' </summary>
        Public Property UnpaidBooking() As Boolean

        Public Property ExternalPayment As Boolean
        ''' <summary>
        ''' Flag to set if to get additional print stream data
        ''' </summary>
        Public Property GetPrintData As Boolean
        ''' <summary>
        ''' Name of template used to generate print stream
        ''' </summary>
        Public Property PrintTemplate As String
        ''' <summary>
        ''' Property to setting the system for awarding loyalty
        ''' </summary>
        Public Property LoyaltyViaSalesServer As Boolean
        ''' <summary>
        ''' The two following properties are used when an awarding loyalty is being
        ''' processed on the UK member system via the sales server
        ''' </summary>
        Public Property LoyaltyLocalSettings As String
        ''' <summary>
        ''' Comma separated browser session value - required for awarding loyalty
        ''' on UK member system
        ''' </summary>
        Public Property BrowserSession As String

        Public Property SetMemberOnPayment As Boolean
        Public Property PrintTickets As Boolean
        Public Property GenerateConcessionVoucherPrintStream As Boolean
        Public Property PrintReceipt As Boolean

        ''' <summary>
        ''' Customer requested for a tax receipt requires a tax number?
        ''' </summary>
        Public Property CustomerTaxNumber As Boolean

        ''' <summary>
        ''' Customer requested for a tax receipt requires a tax name?
        ''' </summary>
        Public Property CustomerTaxName As Boolean

        ''' <summary>
        ''' The client language code (used when processing a payment after the user has used the language selection
        ''' tool to change the language from the default).
        ''' Value can be null (session variable not set) or empty (in manual entry mode when session variable set explicity to empty string).
        ''' </summary>
        Public Property UserLanguageTag As String

        Public Property IsBookingModeChanged As Boolean

    End Class
End Namespace
