' Holds the state of one customer order: cinema, client, customer contact details, booking
' identifiers, value totals and loyalty data, with Sessions, Concessions and Deliveries
' collections built on first use. CinemaID must be set before those collections are read, because
' their getters throw while it is unset, and changing CinemaID drops the sessions and concessions
' so they are rebuilt for the new cinema. ClientID and CinemaID cannot change once TotalOrderCount
' reports any tickets or concession quantity. Constructors check the user ID, store the app ID and
' connection string, then call LoadOrder. Dispose releases the data-services object once, guarded
' by a flag.
Imports System.Data.SqlClient
Imports Calrevel.Connect.WebClient.BusinessLogic.Utility
Imports System.Linq
Imports Calrevel.Loyalty.Interpreter

Partial Public Class Order : Implements IDisposable

    Public ReadOnly Property HasAnyTicketsOrConcessions() As Boolean
        Get
            ' The cinema check has to come first, because the Concessions getter on the next line
            ' throws when no cinema is set.
            If String.IsNullOrEmpty(CinemaID) Then Return False
            ' Reading Concessions here builds the collection if it does not exist yet. AllTickets
            ' returns an empty sequence rather than building Sessions, so an order with no
            ' sessions created counts as having no tickets.
            If (Concessions Is Nothing OrElse Concessions.Count <= 0) AndAlso Not AllTickets.Any() Then Return False
            Return True
        End Get
    End Property
    Public ReadOnly Property IsExistingBooking() As Boolean
        Get
            Return mbExistingBooking
        End Get
    End Property
    Public ReadOnly Property OrderEditable() As Boolean
        Get
            ' A new order is always editable; an existing booking is editable only while it is in
            ' booking-edit mode.
            Return (Not mbExistingBooking OrElse mbBookingEdit)
        End Get
    End Property
    ''' <summary>
    ''' Nullable, so TotalTicketFeeValueInCents can report that no fee total is held as distinct
    ''' from a zero total.
    ''' </summary>
    Private _totalTicketFeeValueInCents As Integer?

#Region " Data Properties "
    Public ReadOnly Property Sessions() As Sessions
        Get
            ' msCinemaID has no initializer, and in Visual Basic Nothing = "" is True, so this
            ' throws both before CinemaID is ever set and after it is set to an empty string.
            If msCinemaID = "" Then Dim oErr As New Exception("CALREVEL: The Sessions property cannot be referenced until a cinema is selected") : Throw oErr
            If moSessions Is Nothing Then
                ' Only Sessions receives the sales-server decompression flag chosen in the
                ' constructor.
                moSessions = New Sessions(msUserID, msCinemaID, msConfigUtilAppName, Me, msConnectionString, _enableSalesServerDecompression)
                ' These three values are copied only when the collection is created. Of them, only
                ' ClientId is later pushed into an existing Sessions, by the ClientID setter.
                moSessions.ClientId = msClientID
                moSessions.TransIdTemp = msTransIdTemp
                moSessions.OfflineTransNo = mnOfflineTransNo
            End If
            Return moSessions
        End Get
    End Property

    Public ReadOnly Property AllTickets() As IEnumerable(Of Ticket)
        Get
            If msCinemaID = "" Then Return Enumerable.Empty(Of Ticket)()
            ' Tests the field rather than the Sessions property, so reading tickets never causes a
            ' Sessions collection to be created.
            If moSessions Is Nothing Then Return Enumerable.Empty(Of Ticket)()
            Return Sessions.AllTickets
        End Get
    End Property

    Public ReadOnly Property Concessions() As Concessions
        Get
            If msCinemaID = "" Then Dim oErr As New Exception("CALREVEL: The Concessions property cannot be referenced until a cinema is selected") : Throw oErr
            ' Built once and reused until a CinemaID change clears the field.
            If moConcessions Is Nothing Then
                moConcessions = New Concessions(msUserID, msCinemaID, msConfigUtilAppName, Me, msConnectionString)
                moConcessions.ClientId = msClientID
                moConcessions.TransIdTemp = msTransIdTemp
                moConcessions.OfflineTransNo = mnOfflineTransNo
            End If
            Return moConcessions
        End Get
    End Property

    Public ReadOnly Property Deliveries() As Deliveries
        Get
            If msCinemaID = "" Then Dim oErr As New Exception("CALREVEL: The Deliveries property cannot be referenced until a cinema is selected") : Throw oErr
            If moDeliveries Is Nothing Then
                ' Unlike Sessions and Concessions, the deliveries collection is not given the
                ' client ID, temp transaction ID or offline number.
                moDeliveries = New Deliveries(msUserID, msCinemaID, msConfigUtilAppName, Me, msConnectionString)
            End If
            Return moDeliveries
        End Get
    End Property
    Public ReadOnly Property LastUpdated() As Date
        Get
            Return mdTransLastUpdated
        End Get
    End Property

#Region "Customer Parameters"
    Public Property CustomerID() As String
        Get
            Return msCustomerID
        End Get
        Set(Value As String)
            ' Nothing is stored as an empty string, so the getter never returns Nothing after a
            ' set.
            If Value Is Nothing Then Value = String.Empty
            ' Over-long IDs are rejected with an exception, whereas the name and address setters
            ' below silently truncate.
            If Value.Length > 32 Then Dim oErr As New Exception("CALREVEL: CustomerID Cannot Exceed 32 Chrs") : Throw oErr
            msCustomerID = Value
        End Set
    End Property

    Public Property CustomerFirstName() As String
        Get
            Return msCustFirstName
        End Get
        Set(value As String)
            ' Same pattern as the other contact setters: Nothing becomes "", then the value is
            ' trimmed and cut to the column limit. For example, "  Ann  " is stored as "Ann", and
            ' a 120-character name keeps its first 100 characters.
            If value IsNot Nothing Then msCustFirstName = value Else msCustFirstName = ""
            msCustFirstName = Left(msCustFirstName.Trim, 100)
        End Set
    End Property

    Public Property CustomerLastName() As String
        Get
            Return msCustLastName
        End Get
        Set(value As String)
            If value IsNot Nothing Then msCustLastName = value Else msCustLastName = ""
            msCustLastName = Left(msCustLastName.Trim, 100)
        End Set
    End Property
    Public Property CustomerMemberCode() As String
        Get
            Return msCustMemberCode
        End Get
        Set(value As String)
            If value IsNot Nothing Then msCustMemberCode = value Else msCustMemberCode = ""
            msCustMemberCode = Left(msCustMemberCode.Trim, 30)
        End Set
    End Property
    Public Property CustomerEmail() As String
        Get
            Return msCustEmail
        End Get
        Set(value As String)
            If value IsNot Nothing Then msCustEmail = value Else msCustEmail = ""
            msCustEmail = Left(msCustEmail.Trim, 255)
        End Set
    End Property

    Public Property CustomerPhone() As String
        Get
            Return msCustPhone
        End Get
        Set(value As String)
            If value IsNot Nothing Then msCustPhone = value Else msCustPhone = ""
            msCustPhone = Left(msCustPhone.Trim, 25)
        End Set
    End Property

    Public Property CustomerMobilePhone() As String
        Get
            Return msCustMobilePhone
        End Get
        Set(value As String)
            If value IsNot Nothing Then msCustMobilePhone = value Else msCustMobilePhone = ""
            msCustMobilePhone = Left(msCustMobilePhone.Trim, 25)
        End Set
    End Property

    Public Property CustomerAddress1() As String
        Get
            Return msCustAddress1
        End Get
        Set(value As String)
            If value IsNot Nothing Then msCustAddress1 = value Else msCustAddress1 = ""
            msCustAddress1 = Left(msCustAddress1.Trim, 80)
        End Set
    End Property

    Public Property CustomerAddress2() As String
        Get
            Return msCustAddress2
        End Get
        Set(value As String)
            If value IsNot Nothing Then msCustAddress2 = value Else msCustAddress2 = ""
            msCustAddress2 = Left(msCustAddress2.Trim, 80)
        End Set
    End Property

    Public Property CustomerSuburb() As String
        Get
            Return msCustSuburb
        End Get
        Set(value As String)
            If value IsNot Nothing Then msCustSuburb = value Else msCustSuburb = ""
            msCustSuburb = Left(msCustSuburb.Trim, 50)
        End Set
    End Property

    Public Property CustomerZipCode() As String
        Get
            Return msCustZipCode
        End Get
        Set(value As String)
            If value IsNot Nothing Then msCustZipCode = value Else msCustZipCode = ""
            msCustZipCode = Left(msCustZipCode.Trim, 20)
        End Set
    End Property

    Public Property CustomerState() As String
        Get
            Return msCustState
        End Get
        Set(value As String)
            If value IsNot Nothing Then msCustState = value Else msCustState = ""
            msCustState = Left(msCustState.Trim, 50)
        End Set
    End Property

    Public Property CustomerCity() As String
        Get
            Return msCustCity
        End Get
        Set(value As String)
            If value IsNot Nothing Then msCustCity = value Else msCustCity = ""
            msCustCity = Left(msCustCity.Trim, 50)
        End Set
    End Property

    Public Property CustomerPickupName() As String
        Get
            Return msCustPickupName
        End Get
        Set(value As String)
            ' Unlike the other contact fields, the pickup name is neither trimmed nor cut to a
            ' length.
            If value IsNot Nothing Then msCustPickupName = value Else msCustPickupName = ""
        End Set
    End Property

#End Region

    ReadOnly Property TransIdTemp() As String
        Get
            Return msTransIdTemp
        End Get
    End Property
    Public Sub SetTempTransId(tempTransactionId As String)
        ' Stores the ID only; Sessions and Concessions that already exist keep the value they
        ' copied when they were created.
        msTransIdTemp = tempTransactionId
    End Sub
    ReadOnly Property OfflineTransNumber() As Integer
        Get
            Return mnOfflineTransNo
        End Get
    End Property
    Friend Property IsOfflineUpload() As Boolean
        Get
            Return mbOfflineUploadMode
        End Get
        Set(ByVal Value As Boolean)
            mbOfflineUploadMode = Value
            ' Entering upload mode clears the temporary transaction ID.
            If Value Then msTransIdTemp = ""
        End Set
    End Property
    ReadOnly Property IsOfflineTransaction() As Boolean
        Get
            ' While in upload mode, the order is not reported as offline even though it holds an
            ' offline number.
            If IsOfflineUpload Then Return False
            ' The default of 0 means online, so only a positive offline number marks the order as
            ' offline.
            Return (mnOfflineTransNo > 0)
        End Get
    End Property
    ReadOnly Property BookingRef() As String
        Get
            Return msBookingRef
        End Get
    End Property
    ReadOnly Property CalrevelBookingNumber() As Integer
        Get
            Return mnCalrevelBookingNumber
        End Get
    End Property
    ReadOnly Property CalrevelBookingId() As String
        Get
            Return msCalrevelBookingId
        End Get
    End Property
    ReadOnly Property CalrevelTransNumber() As Integer
        Get
            Return mnCalrevelTransNumber
        End Get
    End Property
    Public Property GroupBookingId() As String
        Get
            Return msGroupBookingId
        End Get
        Set(ByVal Value As String)
            msGroupBookingId = Value
        End Set
    End Property

    ReadOnly Property IsLoyaltyMembershipPurchase() As Boolean
        Get
            Return mbIsLoyaltyMembershipPurchase
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of tickets across all sessions plus the summed concession quantities. For
    ''' example, sessions with 2 and 3 tickets plus one concession with quantity 4 give 9. It reads
    ''' the fields directly, so it never creates the collections.
    ''' </summary>
    Function TotalOrderCount() As Integer
        ' Returns 0 at once when neither collection has been created yet.
        If moSessions Is Nothing AndAlso moConcessions Is Nothing Then Return 0

        Dim nCnt As Integer
        If Not moSessions Is Nothing Then
            For Each oSession As Session In moSessions
                nCnt += oSession.Tickets.Count
            Next
        End If
        If Not moConcessions Is Nothing Then
            For Each oConcession As Concession In moConcessions
                nCnt += oConcession.OrderI_intQty
            Next
        End If

        Return nCnt

    End Function

    Property ClientID() As String
        Get
            Return msClientID
        End Get
        Set(Value As String)
            ' The value must not be Nothing, because its Length is read before anything else.
            If Value.Length > 20 Then Dim oErr As New Exception("CALREVEL: ClientID cannot exceed 20 chrs") : Throw oErr
            ' Setting the same value again is allowed even after tickets are ordered; only a real
            ' change is blocked.
            If Value <> msClientID Then
                If TotalOrderCount() > 0 Then Dim oErr As New Exception(String.Format("CALREVEL: The ClientID property ({0} -> {1}) cannot be altered once tickets are ordered", msClientID, Value)) : Throw oErr
                msClientID = Value
                ' Keeps an already-built Sessions in step; a Sessions created later copies the new
                ' value anyway.
                If moSessions IsNot Nothing Then moSessions.ClientId = Value
            End If
        End Set
    End Property

    Public Property BizPartner As String
        Get
            Return msBizPartner
        End Get
        Set(Value As String)
            msBizPartner = Value
        End Set
    End Property

    Property WorkstationName() As String
        Get
            Return msWorkstationName
        End Get
        Set(Value As String)
            ' Left keeps at most the first 30 characters.
            msWorkstationName = Left(Value, 30)
        End Set
    End Property
    Property ClientClass() As String
        Get
            Return msClientClass
        End Get
        Set(Value As String)
            msClientClass = Value
        End Set
    End Property
    Property CinemaID() As String
        Get
            Return msCinemaID
        End Get
        Set(Value As String)
            Dim oErr As Exception
            ' Values longer than 20 characters are rejected before any comparison is made.
            If Value.Length > 20 Then oErr = New Exception("CALREVEL: ClientID cannot exceed 20 chrs") : Throw oErr
            ' Because Nothing equals "" in this comparison, setting "" on a fresh order counts as
            ' no change and keeps the collections.
            If msCinemaID <> Value Then
                If TotalOrderCount() > 0 Then oErr = New Exception("CALREVEL: The CinemaID property cannot be altered once tickets are ordered") : Throw oErr
                msCinemaID = Value
                ' Clearing both fields makes the next read of Sessions or Concessions build fresh
                ' collections for the new cinema.
                moSessions = Nothing
                moConcessions = Nothing
            End If
        End Set
    End Property

    Public Property LoyaltyDefaultCinemaId As String
    Public ReadOnly Property UserId() As String
        Get
            Return msUserID
        End Get
    End Property

    Property UserSelectedSeating() As Boolean
        Get
            Return mbUserSelSeating
        End Get
        Set(Value As Boolean)
            mbUserSelSeating = Value
        End Set
    End Property
    ReadOnly Property OrderValueinCents() As Long
        Get
            ' The backing fields are Integer and are widened to Long here.
            Return mnOrderValueinCents
        End Get
    End Property

    ReadOnly Property TicketValueinCents() As Long
        Get
            Return mnTicketValueinCents
        End Get
    End Property

    ReadOnly Property ConcessionValueinCents() As Long
        Get
            Return mnConcessionValueinCents
        End Get
    End Property

    ReadOnly Property BFeeValueinCents() As Long
        Get
            Return mnBFeeValueinCents
        End Get
    End Property

    ReadOnly Property TotalTicketFeeValueInCents As Integer?
        Get
            Return Me._totalTicketFeeValueInCents
        End Get
    End Property

    Property FreightValueinCents() As Long
        Get
            Return mnFreightValueinCents
        End Get
        Set(Value As Long)
            ' CInt throws an OverflowException for values outside the Integer range, because the
            ' backing field is an Integer.
            mnFreightValueinCents = CInt(Value)
        End Set
    End Property
    ReadOnly Property LtyTotalPointsTickets() As Long
        Get
            Return mnLtyTotalPointsTickets
        End Get
    End Property
    ReadOnly Property LtyTotalPointsConcessions() As Long
        Get
            Return mnLtyTotalPointsConcessions
        End Get
    End Property
    ReadOnly Property LtyTotalPointsBookingFees() As Long
        Get
            Return mnLtyTotalPointsBookingFees
        End Get
    End Property
    ReadOnly Property LtyItemsExist As Boolean
        Get
            ' Reads the field so the check never creates Sessions; with no sessions built, the
            ' result is False.
            If moSessions IsNot Nothing Then
                Dim ticket As Ticket
                For Each session As Session In moSessions
                    For Each ticket In session.Tickets
                        ' The first ticket whose LoyaltyBalanceTypeId gives a non-empty result
                        ' through nz ends the scan and returns True.
                        If nz(ticket.LoyaltyBalanceTypeId, "") <> "" Then Return True
                    Next
                Next
            End If
            Return False
        End Get
    End Property
    ReadOnly Property PaymentStarted() As Boolean
        Get
            Return mbPaymentStarted
        End Get
    End Property

    ReadOnly Property PaymentAuthorised() As Boolean
        Get
            Return _paymentAuthorised
        End Get
    End Property

    ReadOnly Property PaymentConfirmed() As Boolean
        Get
            Return _paymentConfirmed
        End Get
    End Property

    Property LastPromotionCode() As String
        Get
            Return msLastPromotionCode
        End Get
        Set(Value As String)
            msLastPromotionCode = Value
        End Set
    End Property

    Property CurrentSessionID() As String
        Get
            Return msCurrentSessionID
        End Get
        Set(Value As String)
            msCurrentSessionID = Value
        End Set
    End Property

    Public Property PickupComments As String
        Get
            Return msPickupComments
        End Get
        Set(Value As String)
            msPickupComments = Value
        End Set
    End Property

#End Region

#Region " Data Methods "


    Private mbLoyaltyLoaded As Boolean = False
    Public Property LoyaltyMemberData() As LoyaltyMember
        Get
            ' The member is loaded at most once: mbLoyaltyLoaded is set even when
            ' LoyaltyMemberRefresh throws or returns Nothing, so later reads return the cached
            ' value without retrying.
            If Not mbLoyaltyLoaded AndAlso moLoyaltyMemberData Is Nothing Then
                Try
                    moLoyaltyMemberData = LoyaltyMemberRefresh()

                Catch ex As Exception
                    'do nothing        
                End Try
                mbLoyaltyLoaded = True
            End If
            Return moLoyaltyMemberData
        End Get
        Set(value As LoyaltyMember)
            ' Only clearing is supported; any non-Nothing value is ignored. Clearing does not
            ' reset mbLoyaltyLoaded, so the getter will not reload the member afterwards.
            If value Is Nothing Then
                ' DeleteOrderExData runs before the cached member is cleared.
                DeleteOrderExData() '1.34.600
                moLoyaltyMemberData = value     'was nothing so set
            End If
        End Set
    End Property


    Public ReadOnly Property LoyaltyMemberList() As MemberDetailsList
        Get
            Return moLoyaltyMemberList
        End Get
    End Property
    '10.3.91.8002
    Public Property LoyaltyLocalTimeoutSecs() As Integer
        Get
            Return m_intLoyaltyTimeoutSecs
        End Get
        Set(value As Integer)
            m_intLoyaltyTimeoutSecs = value
        End Set
    End Property

    Public ReadOnly Property ContainsMemberTickets() As Boolean
        Get
            Dim blnContainsMemberTickets As Boolean = False
            ' Uses the Sessions property, so this throws when no cinema is set and creates the
            ' Sessions collection if it does not exist yet.
            If Sessions IsNot Nothing Then
                For i As Integer = 0 To Sessions.Count - 1
                    If Sessions(i).Tickets IsNot Nothing Then
                        For j As Integer = 0 To Sessions(i).Tickets.Count - 1
                            ' A ticket counts as a member ticket when MMCProviderName is neither
                            ' Nothing nor empty.
                            blnContainsMemberTickets = Not String.IsNullOrEmpty(Sessions(i).Tickets(j).MMCProviderName)
                            If blnContainsMemberTickets Then Exit For
                        Next
                    End If
                    ' The inner Exit For only leaves the ticket loop; this second check also
                    ' leaves the session loop once a match is found.
                    If blnContainsMemberTickets Then Exit For
                Next
            End If
            Return blnContainsMemberTickets
        End Get
    End Property

    Public Property BookingFeeOverride As Integer?

    ''' <summary>
    ''' New orders start in Legacy booking mode unless a caller changes it.
    ''' </summary>
    Public Property BookingMode As BookingType = BookingType.Legacy

    Public Property OrderHistoryId As Integer
    Public Property AltLang As Object
#End Region

#Region " Declarations "
    Private _paymentAuthorised As Boolean
    Private _paymentConfirmed As Boolean
    Private moSessions As Sessions
    Private moConcessions As Concessions
    Private moDeliveries As Deliveries
    Private msUserID As String
    Private msCinemaID As String
    Private moData As DataServices
    Private msOutcome As String = ""
    Private msClientID As String = ""
    Private msServerName As String = ""
    Private msTransIdTemp As String = ""
    Private msWorkstationName As String = ""
    Private msClientClass As String = ""
    Private msConfigUtilAppName As String = ""
    Private mbUserSelSeating As Boolean = False
    Private mdTransLastUpdated As Date
    Private mnOrderValueinCents As Integer = 0
    Private mnTicketValueinCents As Integer = 0
    Private mnConcessionValueinCents As Integer = 0
    Private mnBFeeValueinCents As Integer = 0
    Private mnFreightValueinCents As Integer = 0
    Private msBookingRef As String = ""
    Private msCustomerID As String = ""
    Private mnCalrevelBookingNumber As Integer = 0
    Private msCalrevelBookingId As String = ""
    Private mnCalrevelTransNumber As Integer = 0
    Private msBizPartner As String = ""
    Private mbPaymentStarted As Boolean = False
    Private msLastPromotionCode As String = ""
    Private msCurrentSessionID As String = ""
    Private msGroupBookingId As String = ""
    Private msPickupComments As String = ""
    Private mbIsLoyaltyMembershipPurchase As Boolean = False
    Private mblnIsDisposed As Boolean = False
    Private moLoyaltyMemberData As LoyaltyMember
    Private moLoyaltyMemberList As MemberDetailsList
    Private PayStatus_Started As Boolean = False
    Private PayStatus_Authorised As Boolean = False
    Private PayStatus_OrderMoved As Boolean = False
    Private mbExistingBooking As Boolean = False
    Private mbBookingEdit As Boolean = False
    Private msCustFirstName As String = ""
    Private msCustLastName As String = ""
    Private msCustMemberCode As String = ""
    Private msCustEmail As String = ""
    Private msCustPhone As String = ""
    Private msCustMobilePhone As String = ""
    Private msCustAddress1 As String = ""
    Private msCustAddress2 As String = ""
    Private msCustSuburb As String = ""
    Private msCustZipCode As String = ""
    Private msCustState As String = ""
    Private msCustCity As String = ""
    Private msCustPickupName As String = ""
    Private mnLtyTotalPointsTickets As Integer = 0
    Private mnLtyTotalPointsConcessions As Integer = 0
    Private mnLtyTotalPointsBookingFees As Integer = 0
    ''' <summary>
    ''' The default loyalty timeout is 45 seconds; LoyaltyLocalTimeoutSecs can change it.
    ''' </summary>
    Private m_intLoyaltyTimeoutSecs As Integer = 45
    Private m_LoyaltyAsynchData As LoyaltyAsynchData
    Private mnOfflineTransNo As Integer = 0
    Private mblnPrintUseAnsiToOEM As Boolean = False
    Private mnPrintItemsReceived As Integer = 0
    Private mbOfflineUploadMode As Boolean = False
    Private msConnectionString As String = ""
    Private m_strForceLocalPayments As String = ""
    Private Const CLASSNAME As String = "Order."
    ''' <summary>
    ''' The Win32 CharToOemA entry point in user32, which converts ANSI text to the OEM character
    ''' set.
    ''' </summary>
    Private Declare Function CharToOem Lib "user32" Alias "CharToOemA" (ByVal lpszSrc As String, ByVal lpszDst As String) As String

#End Region

#Region " Constructors / Destructors "
    Public Sub New(ByVal UserID As String, ByRef Outcome As String)
        ' Chains with an empty app ID and decompression turned off.
        Me.New(UserID, "", Outcome, False)
    End Sub

    Public Sub New(ByVal UserID As String, ByVal AppId As String, ByRef Outcome As String, Optional enableSalesServerDecompression As Boolean = False)
        ' Chains with an empty connection string and "N" for debug logging. Because "N" is not
        ' empty, the full constructor also assigns "N" to TRACE_LOG.
        Me.New(UserID, AppId, Outcome, "", "N", enableSalesServerDecompression)
    End Sub

    Private _enableSalesServerDecompression As Boolean = False
    Public Sub New(ByVal UserID As String, ByVal AppId As String, ByRef Outcome As String, ByVal ConnectionString As String, ByVal DebugLogging As String, Optional enableSalesServerDecompression As Boolean = False)
        Dim oErr As Exception
        ' Outcome is cleared first, so a caller's variable reads "" when the user-ID checks throw.
        Outcome = ""
        ' Nothing also fails this test, because Nothing = "" is True in Visual Basic.
        If UserID = "" Then oErr = New Exception("CALREVEL: User ID Must Exist") : Throw oErr
        If UserID.Length > 32 Then oErr = New Exception("CALREVEL: User ID Cannot exceed 32 chrs") : Throw oErr

        ' An empty DebugLogging leaves TRACE_LOG as it is; any other value, including "N",
        ' replaces it.
        If DebugLogging <> "" Then
            TRACE_LOG = DebugLogging
        End If

        msUserID = Left(UserID, 32)
        msConfigUtilAppName = AppId
        msConnectionString = ConnectionString
        ' Outcome is already "OK" when LoadOrder receives it.
        Outcome = "OK"
        _enableSalesServerDecompression = enableSalesServerDecompression
        ' LoadOrder runs only after the user ID, app ID, connection string and decompression flag
        ' are stored.
        LoadOrder(Outcome)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Follows the standard dispose pattern: explicit disposal releases managed resources and
        ' then suppresses finalization.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Sub Dispose(ByVal Disposing As Boolean)
        ' The flag makes a second call a no-op, so moData is disposed at most once.
        If Not mblnIsDisposed Then
            ' Managed objects are released only on explicit disposal, not when Disposing is False.
            If Disposing Then
                ' Release the managed resources you added in your New method here.
                DropResources()
            End If
            Me.mblnIsDisposed = True
        End If
    End Sub

    Private Sub DropResources()
        If Not (moData Is Nothing) Then
            moData.Dispose()
            ' Clearing the field after disposal means a later DropResources call skips it.
            moData = Nothing
        End If
    End Sub

#End Region

End Class
