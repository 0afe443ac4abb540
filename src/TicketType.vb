''' <summary>
''' Holds a ticket type code, a price in cents, a quantity and two descriptions as plain mutable
''' fields. Each property only reads or writes its own backing field, with no validation or derived
''' values.
''' </summary>
Friend Class TicketType

    Private m_strTicketType As String = ""
    ''' <summary>
    ''' Starts at -1, so a price that was never assigned reads as negative and can be told apart
    ''' from a real price of zero.
    ''' </summary>
    Private m_intTicketPriceInCents As Integer = -1
    Private m_intQty As Integer = 0
    Private m_strDescription As String = ""
    Private m_strAltDescription As String = ""

    ''' <summary>
    ''' cs reads and writes m_strTicketType; no other property touches that field.
    ''' </summary>
    Public Property cs() As String
        Get
            Return m_strTicketType
        End Get
        Set(ByVal Value As String)
            m_strTicketType = Value
        End Set
    End Property

    Public Property TicketPriceinCents() As Integer
        Get
            Return m_intTicketPriceInCents
        End Get
        Set(ByVal Value As Integer)
            m_intTicketPriceInCents = Value
        End Set
    End Property

    Public Property Qty() As Integer
        Get
            Return m_intQty
        End Get
        Set(ByVal Value As Integer)
            m_intQty = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return m_strDescription
        End Get
        Set(ByVal Value As String)
            m_strDescription = Value
        End Set
    End Property

    Public Property AltDescription() As String
        Get
            Return m_strAltDescription
        End Get
        Set(ByVal Value As String)
            m_strAltDescription = Value
        End Set
    End Property

End Class
