''' <summary>
''' Carries one payment through an order. Callers set card details, the amount and routing flags.
''' The results (status, error code and description, billing value, card balance and transaction
''' reference) can only be written inside the assembly, through the write-only properties whose
''' names end in I, and anyone can read them through the matching read-only properties. Every
''' property passes straight through to its backing field, with no validation or conversion. The
''' Friend properties hold bookkeeping values for other code in the assembly: secure store id, index
''' position, continue-on-fail, and pay and void sequence numbers.
''' </summary>
Public Class PaymentData
    ''' <summary>
    ''' The string fields start as empty strings rather than Nothing, so their getters can be read
    ''' without a Nothing check even before a caller sets them.
    ''' </summary>
    Private msCardNo As String = ""
    Private msCardType As String = ""
    Private msCardExpiryMonth As String = ""
    Private msCardExpiryYear As String = ""
    Private msCardValidFromMonth As String = ""
    Private msCardValidFromYear As String = ""
    Private msCardIssueNumber As String = ""
    Private msCardCVC As String = ""
    Private msNameOnCard As String = ""
    Private msPaymentWSCode As String = ""
    ''' <summary>
    ''' The amount is held in cents as a Long, while the billing value and card balance further down
    ''' are Integer fields.
    ''' </summary>
    Private miPaymentValueinCents As Long = 0
    ''' <summary>
    ''' One Hashtable is created per instance and is never replaced. PaymentExtraParams hands out
    ''' this same object, so callers add entries to it directly.
    ''' </summary>
    Private hashPaymentExtraParams As New Hashtable
    Private mbHonourForceUnpaidFlag As Boolean = False
    ''' <summary>
    ''' The order payment id, the pay sequence and the void sequence all start at -1, while the
    ''' secure store id and the index position start at 0.
    ''' </summary>
    Private miOrderPaymentID As Integer = -1
    ''' <summary>
    ''' Both routing flags default to True, while the offline, already-paid, use-as-booking-ref and
    ''' bill-full-outstanding flags all default to False.
    ''' </summary>
    Private mbProcessedThroughCalrevel As Boolean = True
    Private mbRemotePaymentModule As Boolean = True
    Private mbOfflinePayment As Boolean = False
    Private mbAlreadyPaid As Boolean = False
    Private msPaymentTypeCode As String = ""
    ''' <summary>
    ''' The tender category is "CREDIT" unless a caller assigns another value.
    ''' </summary>
    Private msPaymentTenderCategory As String = "CREDIT"
    Private mbUseAsBookingRef As Boolean = False
    Private mbBillFullOutstandingAmount As Boolean = False
    Private miSecureStoreId As Integer = 0
    Private miIndex As Integer = 0
    Private mbContinueOnFail As Boolean = False
    Private miPaySequence As Integer = -1
    Private miVoidSequence As Integer = -1

    ''' <summary>
    ''' The result fields below change only through the Friend write-only properties. Code outside
    ''' the assembly can read them but cannot overwrite a status or error that was recorded during
    ''' processing.
    ''' </summary>
    Private msPaymentErrorCode As String = ""
    Private msPaymentErrorDescription As String = ""
    Private msPaymentStatus As String = ""
    Private miBillingValueInCents As Integer = 0
    Private miCardBalance As Integer = 0
    Private msTransactionRef As String = ""
    Private msCardHash As String = ""

    ''' <summary>
    ''' These auto-implemented properties have no backing field declared in this class. The strings
    ''' start as Nothing, not as empty strings like the fields above, and SaveCardToWallet starts as
    ''' False.
    ''' </summary>
    Public Property BankReference As String
    Public Property SaveCardToWallet As Boolean
    Public Property CardAccessToken As String
    Public Property BankTransactionNumber As String
    Public Property CustomerTaxName As String
    Public Property CustomerTaxNumber As String
    Public Property MemberId As String

#Region "Friend properties"
    ' secure store id for retrieving card details
    Friend Property SecureStoreID() As Integer
        Get
            SecureStoreID = miSecureStoreId
        End Get
        Set(ByVal Value As Integer)
            miSecureStoreId = Value
        End Set
    End Property
    Friend Property IndexPosition() As Integer
        Get
            IndexPosition = miIndex
        End Get
        Set(ByVal Value As Integer)
            miIndex = Value
        End Set
    End Property
    Friend Property ContinueOnFail() As Boolean
        Get
            ContinueOnFail = mbContinueOnFail
        End Get
        Set(ByVal Value As Boolean)
            mbContinueOnFail = Value
        End Set
    End Property
    ''' <summary>
    ''' The pay and void sequences are stored separately, each defaulting to -1, so setting one does
    ''' not change the other.
    ''' </summary>
    Friend Property PaymentSequence() As Integer
        Get
            PaymentSequence = miPaySequence
        End Get
        Set(ByVal Value As Integer)
            miPaySequence = Value
        End Set
    End Property

    Friend Property VoidSequence() As Integer
        Get
            VoidSequence = miVoidSequence
        End Get
        Set(ByVal Value As Integer)
            miVoidSequence = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' The setter accepts any Long, including zero or negative amounts, without checking it.
    ''' </summary>
    Public Property PaymentValueinCents() As Long
        Get
            PaymentValueinCents = miPaymentValueinCents
        End Get
        Set(ByVal Value As Long)
            miPaymentValueinCents = Value
        End Set
    End Property
    Public Property CardNumber() As String
        Get
            CardNumber = msCardNo
        End Get
        Set(ByVal Value As String)
            msCardNo = Value
        End Set
    End Property
    Public Property CardType() As String
        Get
            CardType = msCardType
        End Get
        Set(ByVal Value As String)
            msCardType = Value
        End Set
    End Property
    ''' <summary>
    ''' The expiry and valid-from month and year are separate strings with no format imposed, so
    ''' padding and digit count are left to whoever sets and reads them.
    ''' </summary>
    Public Property CardExpiryMonth() As String
        Get
            CardExpiryMonth = msCardExpiryMonth
        End Get
        Set(ByVal Value As String)
            msCardExpiryMonth = Value
        End Set
    End Property
    Public Property CardExpiryYear() As String
        Get
            CardExpiryYear = msCardExpiryYear
        End Get
        Set(ByVal Value As String)
            msCardExpiryYear = Value
        End Set
    End Property
    Public Property CardValidFromMonth() As String
        Get
            CardValidFromMonth = msCardValidFromMonth
        End Get
        Set(ByVal Value As String)
            msCardValidFromMonth = Value
        End Set
    End Property
    Public Property CardValidFromYear() As String
        Get
            CardValidFromYear = msCardValidFromYear
        End Get
        Set(ByVal Value As String)
            msCardValidFromYear = Value
        End Set
    End Property
    Public Property CardIssueNumber() As String
        Get
            CardIssueNumber = msCardIssueNumber
        End Get
        Set(ByVal Value As String)
            msCardIssueNumber = Value
        End Set
    End Property
    Public Property CardCVC() As String
        Get
            CardCVC = msCardCVC
        End Get
        Set(ByVal Value As String)
            msCardCVC = Value
        End Set
    End Property
    Public Property NameOnCard() As String
        Get
            NameOnCard = msNameOnCard
        End Get
        Set(ByVal Value As String)
            msNameOnCard = Value
        End Set
    End Property
    Public Property PaymentWSCode() As String
        Get
            PaymentWSCode = msPaymentWSCode
        End Get
        Set(ByVal Value As String)
            msPaymentWSCode = Value
        End Set
    End Property
    Public Property HonourForceUnpaidFlag() As Boolean
        Get
            HonourForceUnpaidFlag = mbHonourForceUnpaidFlag
        End Get
        Set(ByVal Value As Boolean)
            mbHonourForceUnpaidFlag = Value
        End Set
    End Property
    ''' <summary>
    ''' Only the reference is read-only. The Hashtable it returns stays mutable, and every caller
    ''' shares the same instance.
    ''' </summary>
    Public ReadOnly Property PaymentExtraParams() As Hashtable
        Get
            PaymentExtraParams = hashPaymentExtraParams
        End Get
    End Property
    Public Property OrderPaymentID() As Integer
        Get
            OrderPaymentID = miOrderPaymentID
        End Get
        Set(ByVal Value As Integer)
            miOrderPaymentID = Value
        End Set
    End Property
    Public Property OfflinePayment() As Boolean
        Get
            OfflinePayment = mbOfflinePayment
        End Get
        Set(ByVal Value As Boolean)
            mbOfflinePayment = Value
        End Set
    End Property
    Public Property PaymentProcessedThroughCalrevel() As Boolean
        Get
            PaymentProcessedThroughCalrevel = mbProcessedThroughCalrevel
        End Get
        Set(ByVal Value As Boolean)
            mbProcessedThroughCalrevel = Value
        End Set
    End Property
    Public Property RemotePayment() As Boolean
        Get
            RemotePayment = mbRemotePaymentModule
        End Get
        Set(ByVal Value As Boolean)
            mbRemotePaymentModule = Value
        End Set
    End Property
    Public Property AlreadyPaid() As Boolean
        Get
            AlreadyPaid = mbAlreadyPaid
        End Get
        Set(ByVal Value As Boolean)
            mbAlreadyPaid = Value
        End Set
    End Property
    Public Property PaymentTypeCode() As String
        Get
            PaymentTypeCode = msPaymentTypeCode
        End Get
        Set(ByVal Value As String)
            msPaymentTypeCode = Value
        End Set
    End Property
    Public Property PaymentTenderCategory() As String
        Get
            PaymentTenderCategory = msPaymentTenderCategory
        End Get
        Set(ByVal Value As String)
            msPaymentTenderCategory = Value
        End Set
    End Property
    Public Property UseAsBookingRef() As Boolean
        Get
            UseAsBookingRef = mbUseAsBookingRef
        End Get
        Set(ByVal Value As Boolean)
            mbUseAsBookingRef = Value
        End Set
    End Property
    Public Property BillFullOutstandingAmount() As Boolean
        Get
            BillFullOutstandingAmount = mbBillFullOutstandingAmount
        End Get
        Set(ByVal Value As Boolean)
            mbBillFullOutstandingAmount = Value
        End Set
    End Property
    Public Property CardHash() As String
        Get
            CardHash = msCardHash
        End Get
        Set(ByVal Value As String)
            msCardHash = Value
        End Set
    End Property
    Public ReadOnly Property PaymentErrorCode() As String
        Get
            PaymentErrorCode = msPaymentErrorCode
        End Get
    End Property
    Friend WriteOnly Property PaymentErrorCodeI() As String
        Set(ByVal Value As String)
            msPaymentErrorCode = Value
        End Set
    End Property
    Public ReadOnly Property PaymentErrorDescription() As String
        Get
            PaymentErrorDescription = msPaymentErrorDescription
        End Get
    End Property
    Friend WriteOnly Property PaymentErrorDescriptionI() As String
        Set(ByVal Value As String)
            msPaymentErrorDescription = Value
        End Set
    End Property
    Public ReadOnly Property PaymentStatus() As String
        Get
            PaymentStatus = msPaymentStatus
        End Get
    End Property
    Friend WriteOnly Property PaymentStatusI() As String
        Set(ByVal Value As String)
            msPaymentStatus = Value
        End Set
    End Property
    ''' <summary>
    ''' This value is an Integer, so its largest value is 2,147,483,647 cents, a narrower range than
    ''' the Long PaymentValueinCents.
    ''' </summary>
    Public ReadOnly Property BillingValueInCents() As Integer
        Get
            BillingValueInCents = miBillingValueInCents
        End Get
    End Property
    Friend WriteOnly Property BillingValueInCentsI() As Integer
        Set(ByVal Value As Integer)
            miBillingValueInCents = Value
        End Set
    End Property
    Public ReadOnly Property CardBalance() As Integer
        Get
            CardBalance = miCardBalance
        End Get
    End Property
    Friend WriteOnly Property CardBalanceI() As Integer
        Set(ByVal Value As Integer)
            miCardBalance = Value
        End Set
    End Property
    Public ReadOnly Property TransactionReference() As String
        Get
            TransactionReference = msTransactionRef
        End Get
    End Property
    Friend WriteOnly Property TransactionReferenceI() As String
        Set(ByVal Value As String)
            msTransactionRef = Value
        End Set
    End Property

End Class
