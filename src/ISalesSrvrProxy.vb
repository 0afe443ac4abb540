''' <summary>
''' The Sales Server channel that Order, Sessions and OfflineTask talk through. SalesSrvrProxy is
''' the implementation that SalesSrvrProxy.CreateProxy builds unless another type was set.
''' </summary>
Public Interface ISalesSrvrProxy
    Inherits IDisposable

    Property CinemaAllowsLoyalty() As Boolean
    Property CinemaAllowsVoucherValidation() As Boolean
    Property CinemaAllowsVoucherRedemption() As Boolean
    Property CinemaAllowsPaymentVoid() As Boolean
    Property BizPartner() As String
    ''' <summary>
    ''' Order.TransContinue reads ProcessOffline only after Init returns False, to decide whether a
    ''' new offline transaction number must be set.
    ''' </summary>
    ReadOnly Property ProcessOffline() As Boolean
    ReadOnly Property OfflineModePermitted() As Boolean

    ''' <summary>
    ''' ExecVSSCmd runs the named command for the temporary transaction ID; Order.UpdateTickets
    ''' sends its whole ticket payload in Param1, passes the Integer result back unchanged and gets
    ''' error text through Outcome.
    ''' </summary>
    Function ExecVSSCmd(ByVal TransIdTemp As String, ByVal CmdName As String, ByVal aParameters As Utility.VSSParameters, ByRef ReturnData As String, ByRef Outcome As String) As Integer
    Function ParseVSSReturn(ByVal ReturnData As String, ByRef colReturnData As Collection, ByRef Outcome As String) As Boolean
    ''' <summary>
    ''' Each Init overload adds one argument to the one before; Order calls the six-argument form
    ''' and treats False as no Sales Server connection, returning -1 in UpdateTickets.
    ''' </summary>
    Function Init(ByVal CinemaID As String, ByVal ClientID As String, ByVal IsOfflineTransaction As Boolean) As Boolean
    Function Init(ByVal CinemaID As String, ByVal ClientID As String, ByVal IsOfflineTransaction As Boolean, ByVal OverrideOfflineState As Boolean) As Boolean
    Function Init(ByVal CinemaID As String, ByVal ClientID As String, ByVal IsOfflineTransaction As Boolean, ByVal OverrideOfflineState As Boolean, ByVal IsPaymentRequest As Boolean) As Boolean
    Function Init(ByVal CinemaID As String, ByVal ClientID As String, ByVal IsOfflineTransaction As Boolean, ByVal OverrideOfflineState As Boolean, ByVal IsPaymentRequest As Boolean, ByVal ClientClass As String) As Boolean
    Function GetVersion(ByRef Outcome As String) As String
    Function TransNew(ByRef TransIdTemp As String, ByVal IsAdditionToBooking As Boolean, ByVal TransNo As Integer, ByVal BookingNo As Integer, ByRef Outcome As String) As Integer
    ''' <summary>
    ''' This overload adds an offline transaction number before Outcome.
    ''' </summary>
    Function TransNew(ByRef TransIdTemp As String, ByVal IsAdditionToBooking As Boolean, ByVal TransNo As Integer, ByVal BookingNo As Integer, ByVal OfflineTransNo As Integer, ByRef Outcome As String) As Integer

End Interface
