Imports System
Imports System.Collections.Generic
Imports System.LINQ
Imports System.Data
Imports System.Configuration
Imports System.Web

Partial Public NotInheritable Class DataServices
  Implements IDisposable


#Region "Declarations"

#End Region

#Region "Properties"

  Public Function GetMobileList(ByVal MobileMake As String, _
                                ByRef Outcome As String) As DataSet

    Dim strErr As String = ""
    ' Row 0 holds the parameter names and row 1 their values, indexed by parameter position. So
    ' (1, 0) holds one parameter and (1, 6) holds seven.
    Dim parameters(1, 0) As String

    Outcome = OUT_OK

    Try
      If Me.EstablishConnection(strErr) = False Then
        Outcome = "Could Not Retrieve Mobile List: " & strErr
        Return Nothing
      End If

      parameters(0, 0) = "@Mobile_strMake"
      parameters(1, 0) = MobileMake

      Return Me.GetDataSet("spGetMobileList", parameters, Outcome)

    Catch ex As Exception
      Outcome = ex.Message
      Utility.ErrorMgr(0, ex.Message, "DataServices.GetMobileList", msConfigUtilAppName)
      Return Nothing
    Finally
      ' Runs on every exit path, including the early Return on a failed connection and after an
      ' exception, as in every public method here.
      Me.Dispose()
    End Try

  End Function
  Public Function GetSMSSessionData(ByVal CinemaID As String, _
                                ByVal SessionID As String, _
                                ByRef Outcome As String) As DataSet

    Dim strErr As String = ""
    Dim parameters(1, 1) As String

    Outcome = OUT_OK

    Try
      If Me.EstablishConnection(strErr) = False Then
        Outcome = "Could Not Retrieve Mobile Session Data: " & strErr
        Return Nothing
      End If


      parameters(0, 0) = "@Cinema_strID"
      parameters(1, 0) = CinemaID
      parameters(0, 1) = "@Session_strID"
      parameters(1, 1) = SessionID

      Return Me.GetDataSet("spGetSMSSessionDetails", parameters, Outcome)

    Catch ex As Exception
      Outcome = ex.Message
      Utility.ErrorMgr(0, ex.Message, "DataServices.GetSMSSessionData", msConfigUtilAppName)
      Return Nothing
    Finally
      Me.Dispose()
    End Try

  End Function

  ''' <summary>Return Showtimes for a cinema for a date</summary>
  ''' <param name="CinemaID">Specific cinema to query for</param>
  ''' <param name="BizDate">Business Date of Showtimes</param>
  ''' <param name="BizStartTimeOfDay">Hour Business Day Begins</param>
  ''' <param name="ClientClass">Who are we displaying the data to (SI=Screen Injection)</param>
  ''' <remarks>
  ''' Showtimes are based on a business day, where 2am is the beginning of the Showtimes
  ''' - Therefore a 1:00 am Showtime on let's say 2-Dec-05 would actually be 3-Dec-05 01:00:00
  ''' </remarks>
  Public Function GetMovieShowtimes(ByVal CinemaID As String, ByVal BizDate As String, ByVal BizStartTimeOfDay As Integer, ByVal ClientClass As String, ByVal OrderMode As String, ByRef Outcome As String) As DataSet
    ' Defaults to no display cut-off (0) and AllSalesChannels False.
    Return GetMovieShowtimes(CinemaID, BizDate, BizStartTimeOfDay, ClientClass, OrderMode, 0, False, Outcome)
  End Function
  ''' <summary>Return Showtimes for a cinema for a date</summary>
  ''' <param name="CinemaID">Specific cinema to query for</param>
  ''' <param name="BizDate">Business Date of Showtimes</param>
  ''' <param name="BizStartTimeOfDay">Hour Business Day Begins</param>
  ''' <param name="ClientClass">Who are we displaying the data to (SI=Screen Injection)</param>
  ''' <param name="AllSalesChannles">Sales channel switch</param>
  ''' <remarks>
  ''' Showtimes are based on a business day, where 2am is the beginning of the Showtimes
  ''' - Therefore a 1:00 am Showtime on let's say 2-Dec-05 would actually be 3-Dec-05 01:00:00
  ''' </remarks>
  Public Function GetMovieShowtimes(ByVal CinemaID As String, _
                                    ByVal BizDate As String, _
                                    ByVal BizStartTimeOfDay As Integer, _
                                    ByVal ClientClass As String, _
                                    ByVal OrderMode As String, _
                                    ByVal AllSalesChannles As Boolean, _
                                    ByRef Outcome As String) As DataSet
    Return GetMovieShowtimes(CinemaID, _
                             BizDate, _
                             BizStartTimeOfDay, _
                             ClientClass, _
                             OrderMode, _
                             0, _
                             AllSalesChannles, _
                             Outcome)
  End Function
  ''' <summary>Return Showtimes for a cinema for a date</summary>
  ''' <param name="CinemaID">Specific cinema to query for</param>
  ''' <param name="BizDate">Business Date of Showtimes</param>
  ''' <param name="BizStartTimeOfDay">Hour Business Day Begins</param>
  ''' <param name="ClientClass">Who are we displaying the data to (SI=Screen Injection)</param>
  ''' <param name="OrderMode">Order mode, either online or offline</param>
  ''' <param name="SessionDisplayCutOffInMins">Threshold in minutes before a Showtime should be displayed as not available for online sales</param>
  ''' <remarks>
  ''' Showtimes are based on a business day, where 2am is the beginning of the Showtimes
  ''' - Therefore a 1:00 am Showtime on let's say 2-Dec-05 would actually be 3-Dec-05 01:00:00
  ''' </remarks>
  Public Function GetMovieShowtimes(ByVal CinemaID As String, _
                                    ByVal BizDate As String, _
                                    ByVal BizStartTimeOfDay As Integer, _
                                    ByVal ClientClass As String, _
                                    ByVal OrderMode As String, _
                                    ByVal SessionDisplayCutOffInMins As Integer, _
                                    ByRef Outcome As String) As DataSet
    Return GetMovieShowtimes(CinemaID, _
                       BizDate, _
                       BizStartTimeOfDay, _
                       ClientClass, _
                       OrderMode, _
                       SessionDisplayCutOffInMins, _
                       False, _
                       Outcome)
  End Function
  ''' <summary>Return Showtimes for a cinema for a date</summary>
  ''' <param name="CinemaID">Specific cinema to query for</param>
  ''' <param name="BizDate">Business Date of Showtimes</param>
  ''' <param name="BizStartTimeOfDay">Hour Business Day Begins</param>
  ''' <param name="ClientClass">Who are we displaying the data to (SI=Screen Injection)</param>
  ''' <param name="OrderMode">Order mode, either online or offline</param>
  ''' <param name="SessionDisplayCutOffInMins">Threshold in minutes before a Showtime should be displayed as not available for online sales</param>
  ''' <param name="AllSalesChannles">Sales channel switch</param>
  ''' <remarks>
  ''' Showtimes are based on a business day, where 2am is the beginning of the Showtimes
  ''' - Therefore a 1:00 am Showtime on let's say 2-Dec-05 would actually be 3-Dec-05 01:00:00
  ''' </remarks>
  Public Function GetMovieShowtimes(ByVal CinemaID As String, _
                                    ByVal BizDate As String, _
                                    ByVal BizStartTimeOfDay As Integer, _
                                    ByVal ClientClass As String, _
                                    ByVal OrderMode As String, _
                                    ByVal SessionDisplayCutOffInMins As Integer, _
                                    ByVal AllSalesChannles As Boolean, _
                                    ByRef Outcome As String) As DataSet

    Dim strErr As String = ""
    ' Object rather than String, so the nullable date, the integers and the Boolean reach
    ' GetDataSet with their own types.
    Dim parameters(1, 6) As Object

    ' Stays Nothing when BizDate is empty, so @BizDate is sent without a date.
    Dim utcBizDate As Nullable(Of DateTime)

    Outcome = OUT_OK

    Try

      'Populate a UTC date (if one was passed in)
      If String.IsNullOrEmpty(BizDate) = False Then
        ' BizDate must be exactly 14 digits in yyyyMMddHHmmss form; for example, "20051203013000"
        ' gives 3 Dec 2005 01:30:00. The value is used as given, without time zone conversion. An
        ' impossible part such as month 13 makes the DateTime constructor throw, and the Catch
        ' turns that into Outcome.
        If BizDate.Length = 14 AndAlso IsNumeric(BizDate) Then
          utcBizDate = New DateTime(CInt(BizDate.Substring(0, 4)), _
                       CInt(BizDate.Substring(4, 2)), _
                       CInt(BizDate.Substring(6, 2)), _
                       CInt(BizDate.Substring(8, 2)), _
                       CInt(BizDate.Substring(10, 2)), _
                       CInt(BizDate.Substring(12, 2)))
        Else
          ' Thrown inside the Try, so the error is logged and the caller gets this text in Outcome
          ' with a Nothing result.
          Throw New Exception("Invalid date string passed.  Dates should be in the format 'yyyyMMddHHmmss'")
        End If
      End If

      ' The date is checked first, so a malformed date fails before any connection is attempted.
      If Me.EstablishConnection(strErr) = False Then
        Outcome = "Could Not Retrieve Showtime Information: " & strErr
        Return Nothing
      End If

      parameters(0, 0) = "@Cinema_strID"
      parameters(1, 0) = CinemaID
      parameters(0, 1) = "@BizDate"
      parameters(1, 1) = utcBizDate
      parameters(0, 2) = "@BizStartTimeOfDay"
      parameters(1, 2) = BizStartTimeOfDay
      parameters(0, 3) = "@ClientClass"
      parameters(1, 3) = ClientClass
      parameters(0, 4) = "@OrderMode"
      parameters(1, 4) = OrderMode
      parameters(0, 5) = "@SessionDisplayCutOffInMins"
      parameters(1, 5) = SessionDisplayCutOffInMins
      ' The procedure parameter is spelled "@AllSalesChannels", while the argument is named
      ' AllSalesChannles.
      parameters(0, 6) = "@AllSalesChannels"
      parameters(1, 6) = AllSalesChannles

      Return Me.GetDataSet("spGetMovieShowtimes", parameters, Outcome)

    Catch ex As Exception
      Outcome = ex.Message
      Utility.ErrorMgr(0, ex.Message, "DataServices.GetMovieShowtimes", msConfigUtilAppName)
      Return Nothing
    Finally
      Me.Dispose()
    End Try

  End Function

  ''' <summary>Return distinct dates for showtimes</summary>
  ''' <param name="BizStartTimeOfDay">Hour Business Day Begins</param>
  ''' <remarks>
  ''' Showtimes are based on a business day, where 2am is the beginning of the Showtimes
  ''' - Therefore a 1:00 am Showtime on let's say 2-Dec-05 would actually be 3-Dec-05 01:00:00
  ''' </remarks>
  Public Function GetDatesWithShowtimes(ByVal BizStartTimeOfDay As Integer, _
                                   ByRef Outcome As String) As DataSet
    Return GetDatesWithShowtimes(BizStartTimeOfDay, Nothing, Nothing, Nothing, Outcome)
  End Function

  Public Function GetDatesWithShowtimes(ByVal BizStartTimeOfDay As Integer, _
                                        ByVal CinemaID As String, _
                                        ByVal CinOpCode As String, _
                                        ByVal MovieName As String, _
                                        ByRef Outcome As String) As DataSet

    Dim strErr As String = ""
    Dim parameters(1, 3) As String

    Outcome = OUT_OK

    Try
      If Me.EstablishConnection(strErr) = False Then
        Outcome = "Could Not Retrieve dates from Showtime Information: " & strErr
        Return Nothing
      End If

      parameters(0, 0) = "@StartTimeOfBizDay"
      ' The array is String, so the Integer is stored as its string form; for example, 2 becomes
      ' "2".
      parameters(1, 0) = BizStartTimeOfDay
      parameters(0, 1) = "@Cinema_strID"
      ' Empty filters are sent as Nothing, the same value the short overload passes, so "" and an
      ' omitted filter are treated alike.
      If String.IsNullOrEmpty(CinemaID) Then
        parameters(1, 1) = Nothing
      Else
        parameters(1, 1) = CinemaID
      End If
      parameters(0, 2) = "@CinOperator_strCode"
      If String.IsNullOrEmpty(CinOpCode) Then
        parameters(1, 2) = Nothing
      Else
        parameters(1, 2) = CinOpCode
      End If
      parameters(0, 3) = "@Movie_strName"
      If String.IsNullOrEmpty(MovieName) Then
        parameters(1, 3) = Nothing
      Else
        parameters(1, 3) = MovieName
      End If

      Return Me.GetDataSet("spGetDatesWithShowtimes", parameters, Outcome)

    Catch ex As Exception
      Outcome = ex.Message
      Utility.ErrorMgr(0, ex.Message, "DataServices.GetDatesWithShowtimes", msConfigUtilAppName)
      Return Nothing
    Finally
      Me.Dispose()
    End Try

  End Function

  ''' <summary>Get bank service of a card type</summary>
  ''' <params name="CardType">VISA, AMEX</params>
  ''' <params name="CinemaID">cinema id</params>
  Public Function GetPayTypeBankService(ByVal CardType As String, _
                                        ByRef Outcome As String) As DataSet
    Return GetPayTypeBankService(CardType, "-", Outcome)
  End Function
  Public Function GetPayTypeBankService(ByVal CardType As String, _
                                        ByVal CinemaID As String, _
                                        ByRef Outcome As String) As DataSet

    Dim strErr As String = ""
    Dim parameters(1, 1) As String

    Outcome = OUT_OK

    Try
      If Me.EstablishConnection(strErr) = False Then
        Outcome = "Could Not Retrieve Payment Type Bank Service: " & strErr
        Return Nothing
      End If

      ' An empty CinemaID is sent as "-", the same value the two-argument overload passes.
      If String.IsNullOrEmpty(CinemaID) Then CinemaID = "-"

      parameters(0, 0) = "@WebPay_strCardType"
      parameters(1, 0) = CardType
      parameters(0, 1) = "Cinema_strID"
      parameters(1, 1) = CinemaID

      Return Me.GetDataSet("spGetPayTypeBankService", parameters, Outcome)

    Catch ex As Exception
      Outcome = ex.Message
      Utility.ErrorMgr(0, ex.Message, "DataServices.GetPayTypeBankService", msConfigUtilAppName)
      Return Nothing
    Finally
      Me.Dispose()
    End Try

  End Function
  ''' <summary>Get service setting of a bank service</summary>
  ''' <params name="CardType">VISA, AMEX</params>
  ''' <params name="CinemaID">cinema id</params>
  Public Function GetPayTypeServiceSettings(ByVal CardType As String, _
                                      ByVal BankService As String, _
                                      ByRef Outcome As String) As DataSet
    Return GetPayTypeServiceSettings(CardType, BankService, "-", Outcome)
  End Function
  ''' <summary>Get service setting of a bank service</summary>
  ''' <params name="CardType">VISA, AMEX</params>
  ''' <params name="CinemaID">cinema id</params>
  Public Function GetPayTypeServiceSettings(ByVal CardType As String, _
                                      ByVal BankService As String, _
                                      ByVal CinemaID As String, _
                                      ByRef Outcome As String) As DataSet

    Dim strErr As String = ""
    Dim parameters(1, 2) As String

    Outcome = OUT_OK

    Try
      If Me.EstablishConnection(strErr) = False Then
        Outcome = "Could Not Retrieve Payment Type Service Settings: " & strErr
        Return Nothing
      End If

      parameters(0, 0) = "@WebPay_strCardType"
      parameters(1, 0) = CardType
      parameters(0, 1) = "@WebPay_strBankService"
      parameters(1, 1) = BankService
      parameters(0, 2) = "Cinema_strID"
      ' Unlike GetPayTypeBankService, an empty CinemaID is not replaced with "-" here.
      parameters(1, 2) = CinemaID

      Return Me.GetDataSet("spGetPayTypeServiceSettings", parameters, Outcome)

    Catch ex As Exception
      Outcome = ex.Message
      Utility.ErrorMgr(0, ex.Message, "DataServices.GetPayTypeServiceSettings", msConfigUtilAppName)
      Return Nothing
    Finally
      Me.Dispose()
    End Try

  End Function
  Public Function GetCinemaOpName(ByVal CinemaID As String, ByVal SessionID As String, ByRef Outcome As String) As DataSet

    Dim strErr As String = ""
    Dim parameters(1, 1) As String


    Outcome = OUT_OK

    Try
      If Me.EstablishConnection(strErr) = False Then
        Outcome = "Could Not Get Cinema Operator for this session: " & strErr
        Return Nothing
      End If

      parameters(0, 0) = "@Cinema_strID"
      parameters(1, 0) = CinemaID
      parameters(0, 1) = "@Session_strID"
      parameters(1, 1) = SessionID

      Return Me.GetDataSet("spGetCinemaOpName", parameters, Outcome)

    Catch ex As Exception
      Outcome = ex.Message
      Utility.ErrorMgr(0, ex.Message, "DataServices.GetCinemaOpName", msConfigUtilAppName)
      Return Nothing
    Finally
      Me.Dispose()
    End Try

  End Function
  ''' <remarks>contact phone details</remarks>
  Public Function GetCinemaPhoneDetails(ByVal CinemaID As String, _
                                          ByRef Outcome As String) As DataSet
    Dim strErr As String = ""
    Dim parameters(1, 0) As String


    Outcome = OUT_OK

    Try
      If Me.EstablishConnection(strErr) = False Then
        Outcome = "Could Not Get Cinema phone details: " & strErr
        Return Nothing
      End If

      parameters(0, 0) = "@Cinema_strID"
      parameters(1, 0) = CinemaID

      Return Me.GetDataSet("spGetCinemaPhoneDetails", parameters, Outcome)

    Catch ex As Exception
      Outcome = ex.Message
      Utility.ErrorMgr(0, ex.Message, "DataServices.GetCinemaPhoneDetails", msConfigUtilAppName)
      Return Nothing
    Finally
      Me.Dispose()
    End Try
  End Function

  Public Function GetCinemaSofaSetting(ByVal CinemaId As String, ByRef Outcome As String) As DataSet

    Dim strErr As String = ""
    Dim parameters(1, 0) As String


    Outcome = OUT_OK

    Try
      If Me.EstablishConnection(strErr) = False Then
        Outcome = "Could Not Retrieve Cinema Sofa Setting: " & strErr
        Return Nothing
      End If

      parameters(0, 0) = "@Cinema_strID"
      parameters(1, 0) = CinemaId

      Return Me.GetDataSet("spGetCinemaSofaSetting", parameters, Outcome)

    Catch ex As Exception
      ' The Catch does not write Outcome, so a Nothing result with Outcome "OK" means an exception
      ' was logged.
      Utility.ErrorMgr(0, ex.Message, "DataServices.GetCinemaSofaSetting", msConfigUtilAppName)
      Return Nothing
    Finally
      Me.Dispose()
    End Try

  End Function

  ''' <summary>
  ''' Returns one table with one row holding the cinema's two online voucher flags, with nulls
  ''' turned into "". Returns Nothing when the cinema is not found.
  ''' </summary>
  Public Function GetCinemaOVVSettings(ByVal CinemaId As String, ByRef Outcome As String) As DataSet

    Dim strErr As String = ""
    Dim parameters(1, 5) As String


    Outcome = OUT_OK

    Dim ds As DataSet, dsCir As DataSet, _
        drCir As DataRow, drNewCir As DataRow, dtCinGrp As DataTable

    Try
      If Me.EstablishConnection(strErr) = False Then
        Outcome = "Could Not Retrieve Cinema OVV Setting: " & strErr
        Return Nothing
      End If

      ' The other filters are blank or "N", so only the cinema ID narrows the list.
      parameters(0, 0) = "@Movie_strName"
      parameters(1, 0) = ""
      parameters(0, 1) = "@CinOperator_strCode"
      parameters(1, 1) = ""
      parameters(0, 2) = "@IncludeCinemaOperator"
      parameters(1, 2) = "N"
      parameters(0, 3) = "@OrderByOperator"
      parameters(1, 3) = "N"
      parameters(0, 4) = "@ClientClass"
      parameters(1, 4) = ""
      parameters(0, 5) = "@Cinema_strID"
      parameters(1, 5) = CinemaId

      dsCir = GetDataSet("spGetCinemas", parameters, Outcome)
      If dsCir IsNot Nothing AndAlso dsCir.Tables.Count > 0 AndAlso dsCir.Tables(0).Rows.Count > 0 Then
        drCir = dsCir.Tables(0).Rows(0)
        Dim validationSetting As String = CStr(Utility.Nz(drCir("Cinema_strAllowOnlineVoucherValidation"), ""))
        ds = New DataSet()
        dtCinGrp = New DataTable()
        dtCinGrp.Columns.Add("Cinema_strAllowOnlineVoucherValidation")
        dtCinGrp.Columns.Add("Cinema_strAllowOnlineVoucherRedemption")
        drNewCir = dtCinGrp.NewRow()
        drNewCir("Cinema_strAllowOnlineVoucherValidation") = Utility.Nz(drCir("Cinema_strAllowOnlineVoucherValidation"), "")
        drNewCir("Cinema_strAllowOnlineVoucherRedemption") = Utility.Nz(drCir("Cinema_strAllowOnlineVoucherRedemption"), "")
        dtCinGrp.Rows.Add(drNewCir)
        ds.Tables.Add(dtCinGrp)
        Return ds
      Else
        Return Nothing
      End If

    Catch ex As Exception
      ' Unlike GetCinemaSofaSetting, Outcome carries the message when an exception is logged.
      Outcome = ex.Message
      Utility.ErrorMgr(0, ex.Message, "DataServices.GetCinemaOVVSetting", msConfigUtilAppName)
      Return Nothing
    Finally
      Me.Dispose()
    End Try

  End Function

#End Region

#Region "Concessions"
  ''' <summary>
  ''' Get Concession Item list
  ''' </summary>
  ''' <param name="CinemaId">The name of the cinema</param>
  ''' <param name="ClientID">The ID of the client</param>

  Public Function GetConcessionItemsList(ByVal CinemaId As String, _
                                         ByVal ClientID As String, _
                                         ByRef Outcome As String) As DataSet
    ' Without an OrderUserId, no member pricing or loyalty card filtering is applied.
    Return GetConcessionItemsList(CinemaId, ClientID, Nothing, Outcome)
  End Function

  ''' <summary>
  ''' Get Concession Item list for specified user order and client.
  ''' </summary>
  ''' <param name="CinemaId">The name of the cinema</param>
  ''' <param name="ClientID">The ID of the client, IS, IAS or SCREEN</param>
  ''' <param name="OrderUserId">Legacy cookie value</param>
  ''' <param name="Outcome">Function outcome message</param>
  ''' <returns>A DataSet of concession item details</returns>
  ''' <remarks>For legacy reasons, if an OrderUserId is provided and the OrderUserID order is in progress and loyate, then return dataset will
  ''' include loyalty member rewards.</remarks>

  Public Function GetConcessionItemsList(ByVal CinemaId As String, _
                                         ByVal ClientID As String, _
                                         ByVal OrderUserId As String, _
                                         ByRef Outcome As String) As DataSet

    ' Defaults LoyaltyUsesHoCodes to False, so item IDs are compared rather than master item
    ' codes.
    Return GetConcessionItemsList(CinemaId, ClientID, OrderUserId, False, Outcome)

  End Function


  ''' <summary>
  ''' Get Concession Item list for a specified user.
  ''' </summary>
  ''' <param name="CinemaId">The name of the cinema</param>
  ''' <param name="ClientID">The ID of the client, IS, IAS or SCREEN</param>
  ''' <param name="OrderUserId">Legacy cookie value</param>
  ''' <param name="LoyaltyUsesHoCodes">Is this cinema using Calrevel Item codes (true) or Loyalty System item codes (False)</param>
  ''' <param name="Outcome">Function outcome message</param>
  ''' <returns>A DataSet of concession item details</returns>

  Public Function GetConcessionItemsList(ByVal CinemaId As String, _
                                         ByVal ClientID As String, _
                                         ByVal OrderUserId As String, _
                                         ByVal LoyaltyUsesHoCodes As Boolean, _
                                         ByRef Outcome As String) As DataSet

    ' Defaults IncludeLoyaltyCardItems to False.
    Return GetConcessionItemsList(CinemaId, ClientID, OrderUserId, LoyaltyUsesHoCodes, False, Outcome)

  End Function

  ''' <summary>
  ''' Get Concession Item list for a specified user.
  ''' </summary>
  ''' <param name="CinemaId">The name of the cinema</param>
  ''' <param name="ClientID">The ID of the client, IS, IAS or SCREEN</param>
  ''' <param name="OrderUserId">Legacy cookie value</param>
  ''' <param name="LoyaltyUsesHoCodes">Is this cinema using Calrevel Item codes (true) or Loyalty System item codes (False)</param>
  ''' <param name="IncludeLoyaltyCardItems">If True, the list will include items designated as Loyalty Cards</param>
  ''' <param name="Outcome">Function outcome message</param>
  ''' <returns>A DataSet of concession item details</returns>

  Public Function GetConcessionItemsList(ByVal CinemaId As String, _
                                         ByVal ClientID As String, _
                                         ByVal OrderUserId As String, _
                                         ByVal LoyaltyUsesHoCodes As Boolean, _
                                         ByVal IncludeLoyaltyCardItems As Boolean, _
                                         ByRef Outcome As String) As DataSet
    Dim ds As DataSet, dsex As DataSet


    Outcome = OUT_OK

    'If member is logged in, read member details from loyalty system
    Dim loyaltyMemberDetail As Loyalty.Interpreter.LoyaltyMember, strErrNum As Integer = 0
    Dim strDetails As String = ""

    Try

      'If we ever spin an order off-box, we'd need to change this logic.
      Dim CinemaIsLoyaltyEnabled As Boolean = IsCinemaLoyaltyEnabled(CinemaId) And (Not String.IsNullOrEmpty(OrderUserId))

      'Loyalty
      Dim ConcessionsList As New ArrayList

      ' Because And does not short-circuit, IsCinemaLoyaltyEnabled is called even when OrderUserId
      ' is empty. When no member data is found, ConcessionsList stays empty and no member rows are
      ' added below.
      If CinemaIsLoyaltyEnabled Then

        'Get Order Extended Details to see if the order is a Loyalty based order
        dsex = GetOrderExData(OrderUserId, Outcome)
        If dsex IsNot Nothing AndAlso dsex.Tables.Count > 0 Then
          If dsex.Tables(0).Rows.Count > 0 Then
            ' Only the first row is read. OrderEx_strMsg holds the member data that
            ' Order.LoyaltyMemberDataTranslation parses.
            strDetails = dsex.Tables(0).Rows(0)("OrderEx_strMsg")
          End If
        End If
        If Not String.IsNullOrEmpty(strDetails) Then
          loyaltyMemberDetail = Order.LoyaltyMemberDataTranslation(strDetails, strErrNum)
          If loyaltyMemberDetail IsNot Nothing Then

            'Use the current date and time to filter the available Conession items
            'Sold concession items will only become available on the Concession's release date
            'For Loyalty Card Rewards and Gift Vouchers, the date of purchase will have the Concession's QtyAvail decremented
            Dim LoyaltyCinemaSite As String = GetCinemaLoyaltyCode(CinemaId, Outcome)
            Dim LoyaltyCinemaOperator As String = String.Empty
            ' The operator code comes from the session of the in-progress order. With no such
            ' session it stays empty, and the filter gets an empty operator.
            Dim CurrentSessionId As String = GetCurrentSessionIdForInProgressOrder(OrderUserId, Outcome)

            If Not String.IsNullOrEmpty(CurrentSessionId) Then
              Dim dsSess As DataSet = GetSessionDetail(CinemaId, CurrentSessionId, Outcome)
              If Me.HasRows(dsSess) Then
                LoyaltyCinemaOperator = Utility.Nz(dsSess.Tables(0).Rows(0)("CinOperator_strCode"), String.Empty)
              End If
              dsSess = Nothing
            End If

            Dim filters As New Loyalty.Interpreter.GetConcessionListFilters
            With filters
              ' Server local time decides which rewards are currently available.
              .SaleDateTime = DateTime.Now
              .CinemaSite = LoyaltyCinemaSite
              .CinemaOperator = LoyaltyCinemaOperator
              .Sort = Loyalty.Interpreter.LoyaltyMember.SortType.Sequence
            End With

            ConcessionsList = loyaltyMemberDetail.GetConcessionListForMember(filters)

          End If
        End If
        dsex = Nothing

      End If 'CinemaIsLoyaltyEnabled

      ' The key holds only the cinema and client, so member-specific prices never enter the cache;
      ' they are applied afterwards to a copy. For example, cinema "001" and client "IS" give
      ' "ConcessionsForCinemaID-001-ClientID-IS", kept for one hour.
      Dim tKey As String = String.Format("ConcessionsForCinemaID-{0}-ClientID-{1}", CinemaId, ClientID)

      Dim cachedResult As DataSet = _dataSetCache.Get(tKey, Function() GetConcessionItemList(CinemaId, ClientID), TimeSpan.FromHours(1))

      If cachedResult IsNot Nothing Then
        ' The cached DataSet is shared by every request for the same cinema and client, so rows
        ' are removed and member rows imported only on this copy. If the cache yields Nothing, ds
        ' stays Nothing and the method returns Nothing with Outcome still "OK".
        ds = cachedResult.Copy 'So we give back a new copy each time
      End If

      ' Filtering and member pricing run only when an OrderUserId is given. Without one, loyalty
      ' card items ("L") stay in the list even when IncludeLoyaltyCardItems is False.
      If ds IsNot Nothing AndAlso (Not String.IsNullOrEmpty(OrderUserId)) AndAlso ds.Tables.Count > 0 Then

        Dim bvFlagged As Boolean, bvLoyalty As Boolean, Key As String, FilterKey As String
        ' dtAddable is an empty clone with the same schema. Member-priced copies are collected
        ' there and merged back only after the loop, so the loop never visits them.
        Dim dtAddable As DataTable = ds.Tables(0).Clone(), drAddable As DataRow

        ' Walks backwards so that RemoveAt on row i does not shift rows still to be visited.
        For i As Integer = ds.Tables(0).Rows.Count - 1 To 0 Step -1
          ' "Y" marks an item offered only as a member reward. The comparison ignores case, and a
          ' null value counts as not flagged.
          bvFlagged = (Utility.Nz(ds.Tables(0).Rows(i)("Item_strAvailRecognitionOnly"), "").ToString.ToUpper = "Y")
          ' "L" marks a loyalty card item, which is removed unless IncludeLoyaltyCardItems is set.
          bvLoyalty = (Utility.Nz(ds.Tables(0).Rows(i)("Item_strRedeemable"), "").ToString.ToUpper = "L")
          If Not IncludeLoyaltyCardItems AndAlso bvLoyalty Then
            ds.Tables(0).Rows.RemoveAt(i)
          Else
            'This is a group of VIP concessions. Modify the Concessions data to contain the correct pricing
            'for this member. The pricing must be stored in the Loyalty Standard fields.
            drAddable = ds.Tables(0).Rows(i)

            'For each applicable concession found, add the Concession to the list and set applicable fields.
            'A concession can exist twice in the list: once highlighted (group) , once as an additional entry (individual)
            Key = Utility.Nz(drAddable("Item_strID"), "").ToString
            FilterKey = Utility.Nz(drAddable("Item_strMasterItemCode"), "").ToString

            For Each VipItem As Loyalty.Interpreter.Concession In ConcessionsList
              ' With LoyaltyUsesHoCodes the master item code is compared, otherwise the item ID;
              ' both are compared against VipItem.CalrevelID. Each matching reward adds its own
              ' copy, so one item can yield several member rows.
              If LoyaltyUsesHoCodes AndAlso FilterKey = VipItem.CalrevelID Then
                'filter by Calrevel item code and Calrevel code matches
              ElseIf (Not LoyaltyUsesHoCodes) AndAlso Key = VipItem.CalrevelID Then
                'filter by Loyalty item code and Loyalty code matches
              Else : Continue For
              End If

              dtAddable.ImportRow(drAddable)
              Dim count As Integer = dtAddable.Rows.Count - 1
              Dim row = dtAddable.Rows(count)

              ' Item_intPrice is in cents, while the loyalty calculations work in dollars. For
              ' example, 450 becomes 4.50, and a display price of 3.75 is stored back as 375. The
              ' points cost is computed from the dollar price.
              Dim NwPrice As Decimal = Utility.Nz(ds.Tables(0).Rows(i)("Item_intPrice"), 0) / 100 'Price in Cents. In the DB AS Concession Loyalty Price fields are in dollars
              row("Item_intPrice") = VipItem.CalcDisplayPrice(NwPrice) * 100
              row("Loyalty_intMaxQuantity") = Convert.ToInt32(VipItem.QtyAvailable) 'This will have been filtered and adjusted by the LoyaltySystem's dates process data method to be the current member's max purchasable value
              row("Loyalty_intRecognitionId") = VipItem.RecognitionID
              row("Loyalty_decPointsCost") = VipItem.CalcPointsCost(NwPrice)
              row("Loyalty_intRecognitionSequence") = VipItem.SequenceNumber
              row("Loyalty_dtmRecognitionExpiryDate") = VipItem.GetLatestDateAvail

              row("Item_strDescription") = VipItem.Name
              row("Item_strItemDescriptionAlt") = VipItem.NameAlt
              row("Item_strExtendedDescription") = VipItem.Description
              row("Item_strAltExtendedDescription") = VipItem.DescriptionAlt

            Next

            ' Recognition-only items survive only as member copies. The original row is removed
            ' after the loop over rewards because ImportRow above still reads drAddable.
            If bvFlagged Then
              ds.Tables(0).Rows.RemoveAt(i)
            End If

          End If
        Next
        ds.Merge(dtAddable)

      End If

      Return ds

    Catch ex As Exception
      Outcome = ex.Message
      Utility.ErrorMgr(0, ex.Message, "DataServices.GetConcessionItemsList", msConfigUtilAppName)
      Return Nothing
    Finally
      Me.Dispose()
    End Try


  End Function

  ''' <summary>
  ''' Unlike the public methods, this does not connect, catch exceptions or dispose; the caller
  ''' handles all three.
  ''' </summary>
  Private Function GetOrderExData(ByVal OrderUserId As String, ByRef Outcome As String) As DataSet
    Dim parameters(1, 0) As String

    parameters(0, 0) = "@UserId"
    parameters(1, 0) = OrderUserId

    Return Me.GetDataSet("spGetOrderExData", parameters, Outcome)

  End Function

  ''' <summary>
  ''' Loader for the concession cache. It has no Outcome to return, so it logs connection failures
  ''' and empty results itself and returns Nothing.
  ''' </summary>
  Private Function GetConcessionItemList(ByVal CinemaId As String, _
                                         ByVal ClientID As String) As DataSet

    ' setup database connection
    Dim strOutcome As String = OUT_OK
    Dim bConnectOK As Boolean = Me.EstablishConnection(strOutcome)

    If Not bConnectOK Then
      strOutcome = "Could Not Get Concession details: " & strOutcome
      Utility.ErrorMgr(0, strOutcome, "GetConcessionItemList", msConfigUtilAppName)
      Return Nothing
    End If

    'setup parameters
    Dim parameters(1, 1) As String
    parameters(0, 0) = "@Cinema_strID"
    parameters(1, 0) = CinemaId
    parameters(0, 1) = "@Client_strID"
    parameters(1, 1) = ClientID

    ' fill dataset pms to reply
    Dim ds As DataSet = Me.GetDataSet("spGetConcessionItemList", parameters, strOutcome)

    If ds Is Nothing Then
      strOutcome = "Nothing returned from GetDataSet(""spGetConcessionItemList""). " & strOutcome
      Utility.ErrorMgr(0, strOutcome, "GetConcessionItemList", msConfigUtilAppName)
    End If

    Return ds
  End Function
#End Region

#Region "Loyalty"

  ''' <summary>
  ''' Special call to get the Loyalty card items for this client
  ''' </summary>

  Public Function GetLoyaltyCardItem(ByVal ClientID As String, ByRef Outcome As String) As DataSet

    ' setup database connection
    Dim parameters(1, 1) As String
    Dim strOutcome As String = OUT_OK
    Dim cinemaId As String = String.Empty
    Dim strLoyaltyCinemaId As String = String.Empty
    Dim ds As DataSet = Nothing
    Dim dsCinema As DataSet = Nothing
    Dim bConnectOK As Boolean

    Try
      ' The cinema whose items are read comes from GetCinemaGiftStore, not from a caller argument.
      dsCinema = GetCinemaGiftStore(cinemaId)

      If dsCinema IsNot Nothing AndAlso dsCinema.Tables.Count > 0 AndAlso dsCinema.Tables(0).Rows.Count > 0 Then
        strLoyaltyCinemaId = Utility.Nz(dsCinema.Tables(0).Rows(0)("Cinema_strID"), String.Empty)
      End If

      ' With no gift store cinema, the method returns Nothing and leaves Outcome as the caller
      ' passed it. Outcome is written only by GetDataSet or on failure.
      If Not String.IsNullOrEmpty(strLoyaltyCinemaId) Then
        bConnectOK = EstablishConnection(strOutcome)

        If bConnectOK Then
          parameters(0, 0) = "@Cinema_strID"
          parameters(1, 0) = strLoyaltyCinemaId
          parameters(0, 1) = "@Client_strID"
          parameters(1, 1) = ClientID

          ds = GetDataSet("spGetConcessionItemList", parameters, Outcome)
        Else
          Outcome = "Could Not Get Card details: " & strOutcome
          ds = Nothing
        End If

        If ds IsNot Nothing Then
          For i As Integer = ds.Tables(0).Rows.Count - 1 To 0 Step -1
            ' Keeps only loyalty card items ("L", ignoring case).
            If Utility.Nz(ds.Tables(0).Rows(i)("Item_strRedeemable"), "").ToString.ToUpper <> "L" Then
              ds.Tables(0).Rows.RemoveAt(i)
            End If
          Next

          ' At most one card is returned. Extra rows are logged with code -40 and all but the
          ' first are removed, so the procedure's row order decides which card stays.
          If ds.Tables(0).Rows.Count > 1 Then
            Utility.ErrorMgr(-40, "Multiple loyalty cards found.", "DataServices.GetLoyaltyCardItem")

            For i As Integer = ds.Tables(0).Rows.Count - 1 To 1 Step -1
              ds.Tables(0).Rows.RemoveAt(i)
            Next
          End If

          ' If no card is left after filtering, this is reported as a failure with a Nothing
          ' result.
          If ds.Tables(0).Rows.Count = 0 Then
            Outcome = "Could Not Get Card details: " & strOutcome
            ds = Nothing
          End If
        End If
      End If

    Catch ex As Exception
      Outcome = ex.Message
      Utility.ErrorMgr(0, ex.Message, "DataServices.GetLoyaltyCardItem", msConfigUtilAppName)
      ds = Nothing
    Finally
      If dsCinema IsNot Nothing Then
        dsCinema.Dispose()
      End If
      dsCinema = Nothing
      parameters = Nothing
      Me.Dispose()
    End Try

    ' Returned after the Finally, so ds survives the disposal of dsCinema and Me.
    Return ds

  End Function


#End Region

End Class
