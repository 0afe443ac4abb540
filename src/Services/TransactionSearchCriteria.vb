' Holds the criteria for a transaction search in one of two shapes: card digits with a date range
' and a voucher-status flag, or a single transaction number. Every property can be read anywhere
' but set only from within the same assembly.
Namespace Services
Public Class TransactionSearchCriteria
    Private _firstSixDigits As String
    Private _lastFourDigits As String
    ''' <summary>
    ''' Neither constructor checks StartDate against EndDate, so an EndDate earlier than StartDate
    ''' is stored as given.
    ''' </summary>
    Private _startDate As Date
    Private _endDate As Date
    Private _transactionNumber As String
    Private _getVoucherStatus As Boolean

    Public Property FirstSixDigits As String
        Get
            Return _firstSixDigits
        End Get
        Friend Set(ByVal value As String)
            _firstSixDigits = value
        End Set
    End Property

    Public Property LastFourDigits As String
        Get
            Return _lastFourDigits
        End Get
        Friend Set(ByVal value As String)
            _lastFourDigits = value
        End Set
    End Property

    Public Property StartDate As Date
        Get
            Return _startDate
        End Get
        Friend Set(ByVal value As Date)
            _startDate = value
        End Set
    End Property

    Public Property EndDate As Date
        Get
            Return _endDate
        End Get
        Friend Set(ByVal value As Date)
            _endDate = value
        End Set
    End Property

    Public Property TransactionNumber As String
        Get
            Return _transactionNumber
        End Get
        Friend Set(ByVal value As String)
            _transactionNumber = value
        End Set
    End Property

    Public Property GetVoucherStatus As Boolean
        Get
            Return _getVoucherStatus
        End Get
        Friend Set(ByVal value As Boolean)
            _getVoucherStatus = value
        End Set
    End Property

    ''' <summary>
    ''' Builds card-based criteria, and TransactionNumber stays Nothing.
    ''' </summary>
    Public Sub New(ByVal firstSixDigits As String, ByVal lastFourDigits As String, ByVal startDate As Date, ByVal endDate As Date, ByVal getVoucherStatus As Boolean)
        _firstSixDigits = firstSixDigits
        _lastFourDigits = lastFourDigits
        _startDate = startDate
        _endDate = endDate
        _getVoucherStatus = getVoucherStatus
    End Sub

    ''' <summary>
    ''' Builds number-only criteria, so both digit fields stay Nothing, both dates keep Date's
    ''' default value and GetVoucherStatus stays False.
    ''' </summary>
    Public Sub New(ByVal transactionNumber As String)
        _transactionNumber = transactionNumber
    End Sub
End Class
End Namespace
