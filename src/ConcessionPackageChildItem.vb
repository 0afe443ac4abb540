''' <summary>
''' One item inside a concession package. Nothing is validated: zero or negative quantities and
''' prices are accepted, and strings and ItemDeliveryInfo start as Nothing.
''' </summary>
Public Class ConcessionPackageChildItem

    ''' <summary>
    ''' Nothing here checks that this differs from the parent package's item.
    ''' </summary>
    Public Property ItemId() As String
        Get
            Return _ItemId
        End Get
        Set(ByVal value As String)
            _ItemId = value
        End Set
    End Property
    Private _ItemId As String

    Public Property Quantity() As Integer
        Get
            Return _Quantity
        End Get
        Set(ByVal value As Integer)
            _Quantity = value
        End Set
    End Property
    Private _Quantity As Integer

    ''' <summary>
    ''' Quantity and PriceInCents are never multiplied here, so whether this is a unit price or a
    ''' line total is left to callers.
    ''' </summary>
    Public Property PriceInCents() As Integer
        Get
            Return _PriceInCents
        End Get
        Set(ByVal value As Integer)
            _PriceInCents = value
        End Set
    End Property
    Private _PriceInCents As Integer

    ''' <summary>
    ''' A plain string with no reference to a parent object, so it can name an item that no
    ''' ConcessionData holds.
    ''' </summary>
    Public Property ParentAlternateItemId() As String
        Get
            Return _ParentAlternateItemId
        End Get
        Set(ByVal value As String)
            _ParentAlternateItemId = value
        End Set
    End Property
    Private _ParentAlternateItemId As String

    ''' <summary>
    ''' Held separately for each child. It is not copied from or linked to the parent's
    ''' ItemDeliveryInfo, and the stored reference is shared with the caller.
    ''' </summary>
    Public Property ItemDeliveryInfo() As ItemDeliveryInfo
        Get
            Return _ItemDeliveryInfo
        End Get
        Set(ByVal value As ItemDeliveryInfo)
            _ItemDeliveryInfo = value
        End Set
    End Property
    Private _ItemDeliveryInfo As ItemDeliveryInfo

End Class
