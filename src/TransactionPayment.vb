''' <summary>
''' Holds one payment row of a transaction, read once from its XML node and unchanged afterwards.
''' Every child element it reads is required; a missing one makes SelectSingleNode return Nothing
''' and the constructor throw NullReferenceException.
''' </summary>
Public Class TransactionPayment

    Private ReadOnly _typeName As String
    Private ReadOnly _dateTime As Date
    Private ReadOnly _cardNumber As String
    Private ReadOnly _bankReference As String
    Private ReadOnly _workstation As String
    Private ReadOnly _amountInCents As Integer
    Private ReadOnly _typeCode As String

    Public ReadOnly Property TypeName() As String
        Get
            Return _typeName
        End Get
    End Property

    Public ReadOnly Property DateTime() As Date
        Get
            Return _dateTime
        End Get
    End Property

    Public ReadOnly Property CardNumber() As String
        Get
            Return _cardNumber
        End Get
    End Property

    Public ReadOnly Property BankReference() As String
        Get
            Return _bankReference
        End Get
    End Property

    Public ReadOnly Property Workstation() As String
        Get
            Return _workstation
        End Get
    End Property

    Public ReadOnly Property AmountInCents() As Integer
        Get
            Return _amountInCents
        End Get
    End Property

    Public ReadOnly Property PaymentTypeCode() As String
        Get
            Return _typeCode.ToString()
        End Get
    End Property

#Region " Constructors "

    Friend Sub New(ByVal paymentElement As Xml.XmlNode)
        With paymentElement
            _typeName = .SelectSingleNode("PayType_strDescription").InnerText
            ' The PaymentTypeCode property returns this raw code text unchanged.
            _typeCode = .SelectSingleNode("TransC_strType").InnerText
            _dateTime = Utility.CDateFromVSSDate(.SelectSingleNode("TransC_dtmDateTime").InnerText)
            _cardNumber = .SelectSingleNode("TransC_strBKCardNo").InnerText
            _bankReference = .SelectSingleNode("TransC_strPaymentTransRef").InnerText
            _workstation = .SelectSingleNode("Workstation_strCode").InnerText
            ' The sign from the XML is kept. Transaction adds these amounts together, and a
            ' negative net total is one of the conditions for a prior-day refund transaction. Text
            ' that is not numeric throws InvalidCastException.
            _amountInCents = .SelectSingleNode("TransC_curValue").InnerText
        End With
    End Sub

#End Region

End Class
