' Partial members of the Order class that rebuild a group booking from order history, set the
' order's delivery method, mark bookings as collected, flatten tickets and concessions into a
' serialized order list, manage the loyalty member (delete, replace card, cached XML), validate
' member tickets and read the member's card wallet. Most methods return an integer code with a
' ByRef Outcome or message, using 0 for success and -3 when an exception is caught and logged. The
' database methods share moData, which EstablishDataConnection must prepare before use. Loyalty
' requests are all built with MsgBuilder, sent either through the sales server or locally
' according to a flag, and then parsed with MsgReader.Response. The parsed response code overrides
' the transport result.
Imports System.IO
Imports System.Text
Imports System.Xml.Serialization
Imports Calrevel.Connect.WebClient.Utility
Imports Calrevel.SalesServer.Client
Imports Calrevel.Loyalty.Interpreter
Imports Calrevel.Connect.WebClient.CalrevelDBComponent


Imports Calrevel.CT.Data
Imports Calrevel.Connect.WebClient.Commerce
Imports Calrevel.Connect.WebClient.Clients
Imports Calrevel.Customers.Data
Imports Calrevel.Common.SecureIdentifiers
Imports Calrevel.Customers.Client
Imports Calrevel.Connect.WebClient.Exceptions
Imports Calrevel.Framework.Client.Security
Imports Calrevel.Customers.Service.Client.Contracts

Partial Public Class Order
    Implements IDisposable


    ''' <summary>
    ''' Looks up the order history id for BookingNumber, reads the frame rows through
    ''' spGetGroupBookingFrame, and adds one session per row with TicketsToTake tickets each. It
    ''' then returns the result of loading the reserved seats. A frame of two rows with
    ''' TicketsToTake = 3 adds three tickets to each of the two sessions, six in all. Every failure
    ''' logs the error and returns -3.
    ''' </summary>
    Private Function LoadGroupBookingFrame(ByVal BookingNumber As String, ByVal TicketsToTake As Integer, ByRef Outcome As String) As Integer


        Dim oDR As Data.SqlClient.SqlDataReader

        Dim nSession As Integer
        Dim oS As Session
        Dim bFound As Boolean
        Dim nTicket As Integer
        Dim loTicket As Ticket
        Dim sOrderHNum As String

        ' Outcome starts as "OK" so the check after GetDataReader can compare against that
        ' literal. The data calls may overwrite it through their ByRef parameter.
        Outcome = "OK"
        Dim asNames(,) As String

        Try


            Me.EstablishDataConnection()
            sOrderHNum = moData.GetOrderHistoryID(msCinemaID,"0", BookingNumber, Outcome)

            EstablishDataConnection()
            ' Keeps the current connection string in msConnectionString, which
            ' ValidateMemberTickets later passes when it creates the sales server proxy.
            msConnectionString = moData.ConnectionString

            ' The parameter table is 2 x N: row 0 holds the parameter names and row 1 their
            ' values. Here there is a single column for the history id.
            ReDim asNames(1, 0)
            asNames(0, 0) = "@OrderH_intID"
            asNames(1, 0) = sOrderHNum

            oDR = moData.GetDataReader("spGetGroupBookingFrame", asNames, Outcome)

            ' The load stops if either the data layer reported a non-"OK" outcome or no reader
            ' came back.
            If Not Outcome = "OK" Or oDR Is Nothing Then
                ErrorMgr(0, "Group booking frame could not be retrieved from history", "Order.LoadGroupBookingFrame", msConfigUtilAppName)
                Return -3
            End If


            nSession = 0

            Do While oDR.Read

             
                ' A row with session id 0 aborts the whole load with -3, even after earlier rows
                ' have already added sessions.
                If oDR("OrderTH_intSessionId") = 0 Then
                    ErrorMgr(0, "No Session ID Stored for Group Booking", "Order.LoadGroupBookingFrame", msConfigUtilAppName)
                    Return -3
                End If

                ' Reaching here on any row marks the frame as found. This holds even when
                ' TicketsToTake is 0 and no tickets get added.
                bFound = True

                nSession = CInt(oDR("OrderTH_intSessionId"))
                ' This is set before each Add, so the collection carries the order's current
                ' temporary transaction id when the session is created.
                Sessions.TransIdTemp = msTransIdTemp

                oS = Me.Sessions.Add(nSession, CType(oDR("OrderTH_strMovieName"), String), CType(oDR("OrderTH_dtmSessionDateTime"), Date))
                ' Nz turns a DBNull distributor into "", so the name is only copied when the
                ' history row holds a non-empty value.
                If Nz(oDR("OrderTH_strDistribName"), "") <> "" Then
                    oS.DistributorNameI = CType(oDR("OrderTH_strDistribName"), String)
                End If
                ' Seats come from the stored booking through SetReservedSeatData below, so the
                ' session is flagged as already having its seat selection done.
                oS.SeatSelectionDone = "Y"

                ' With several rows, CurrentSessionID ends up holding the session id of the last
                ' row read.
                CurrentSessionID = CStr(nSession)

                ' The price comes from OrderTH_intTicketPriceInCents and is passed twice. The flag
                ' columns default to "Y" when null, so a missing flag becomes True.
                For nTicket = 0 To TicketsToTake - 1
                    'we dont add a showing session to this ticket price as we are adding a ticket to a newly inserted record
                    loTicket = oS.Tickets.Add(oDR("Price_strCode"), oDR("OrderTH_intTicketPriceInCents"), "S","","",0,0,0,0,"",0,True,0,Utility.Nz(oDR("OrderTH_strVoucherBarcode"), ""),"","",0,"","", Nz(oDR("OrderTH_strSeatAllocationOn"), "Y").Equals("Y"), Nz(oDR("OrderTH_strLoyaltyTicket"), "Y").Equals("Y"), Nz(oDR("OrderTH_strLoyaltyReward"), "Y").Equals("Y"), Nz(oDR("Price_strDescription"), ""), Nz(oDR("Price_strDescriptionAlt"), ""), Nz(oDR("OrderTH_strMemberCard"), "Y").Equals("Y"), "",oDR("OrderTH_intTicketPriceInCents"), "", False, 0, 0)
                    ' If any ticket cannot be added, the whole load stops with -3 rather than
                    ' keeping a partial frame.
                    If loTicket Is Nothing Then
                        ErrorMgr(0, "Could Not Load Order Ticket Elements", "Order.LoadGroupBookingFrame", msConfigUtilAppName)
                        Return -3
                    End If
                    loTicket.IsTicketPackageI = False
                    loTicket.SalesTaxCodeI = Utility.Nz(oDR("STax_strCode"), "")
                Next

            Loop

            oDR.Close()


            ' bFound is only True if at least one row was read. The return code of
            ' SetReservedSeatData becomes this method's result, and it may also update Outcome.
            If bFound Then
                'Retrieve the reserved seat
                Return oS.SetReservedSeatData(Outcome)
            Else
                ErrorMgr(0, "Group booking frame could not be read from history", "Order.LoadGroupBookingFrame", msConfigUtilAppName)
                Return -3
            End If

        Catch ex As Exception
            Outcome = ex.Message.ToString
            ErrorMgr(0, Outcome, "Order.LoadGroupBookingFrame", msConfigUtilAppName)
            Return -3
        Finally
            ' This runs on every exit path, including success. It closes the reader and disposes
            ' moData, so any later use of moData needs a fresh EstablishDataConnection.
            If Not oDR Is Nothing Then oDR.Close()
            If Not moData Is Nothing Then moData.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Uses a separate DataServices built from the given app id and connection string rather than
    ''' the order's moData. It is disposed before the DataSet is returned, and strOutcome is filled
    ''' by the data layer.
    ''' </summary>
    Public Function GetDeliveryMethods(ByVal ForCinemaID As String, ByVal AppId As String, ByVal ConnectString As String, ByRef strOutcome As String) As DataSet
        Dim oData As New DataServices(AppId, ConnectString)
        Dim oRet As DataSet
        oRet = oData.GetDeliveryMethods(ForCinemaID, strOutcome)
        oData.Dispose()
        Return oRet
    End Function

    ''' <summary>
    ''' Keeps the order at a single delivery entry and then applies it. More than one entry clears
    ''' the collection, an empty collection gets a new DeliveryData with methodCode, and a single
    ''' entry just has its code replaced. For example, three entries are cleared and one new entry
    ''' is added. Afterwards every concession receives the first entry's DeliveryOrderCode, and the
    ''' freight is stored in cents.
    ''' </summary>
    Public Sub SetDeliveryMethod(ByVal methodCode As String, ByVal freightValue As Long)
        If Me.Deliveries.Count > 1 Then
            Me.Deliveries.Clear()
        End If        
        ' ElementAtOrDefault returns Nothing for an empty collection, so this test replaces a
        ' Count check without risking an index error.
        If Me.Deliveries.Cast(Of Object)().ElementAtOrDefault(0) Is Nothing Then
            Me.Deliveries.Add(New DeliveryData() With {.DeliveryMethodCode = methodCode})
        Else
            Me.Deliveries(0).DeliveryMethodCode = methodCode
        End If
        Me.Concessions.SetDeliveryCodeAll(Me.Deliveries(0).DeliveryOrderCode)
        Me.FreightValueinCents = freightValue
    End Sub

    ''' <summary>
    ''' Sends the "BookingsCollected" command with the number of items printed (Param2) and the
    ''' booking number (Param3). It returns the server's code, -1 without calling when the proxy is
    ''' set to process offline, and -3 on an exception. The proxy is disposed on every path.
    ''' </summary>
    Public Shared Function MarkBookingsCollected(ByVal CalrevelBookingNum As Integer, ByVal ItemsPrinted As Integer, ByVal CinemaID As String, ByVal ClientId As String, ByVal AppId As String, ByRef Outcome As String) As Integer

        Dim oSS As ISalesSrvrProxy
        Dim sResponseData As String
        Dim vssParams As New VSSParameters
        Dim nRet As Integer

        sResponseData = ""
        nRet = 0

        oSS = SalesSrvrProxy.CreateProxy()

        Try

            If oSS.ProcessOffline = False Then

                oSS.Init(CinemaID, ClientId, False)
                ' InitVSSParams resets the parameter set before the four parameters used by this
                ' command are filled in.
                InitVSSParams(vssParams)
                vssParams.Param1 = ""
                vssParams.Param2 = ItemsPrinted
                vssParams.Param3 = CalrevelBookingNum
                vssParams.Param4 = ""

                nRet = oSS.ExecVSSCmd("", "BookingsCollected", vssParams, sResponseData, Outcome)

                ' Any non-zero code is logged as a printed-count mismatch, whatever its actual
                ' value, and is still returned to the caller.
                If Not nRet = 0 Then
                    ErrorMgr(0, "Number of items printed does not match tickets ordered at cinema " & CinemaID, "Order.MarkBookingsCollected", AppId)
                End If

                Return nRet
            Else
                Return -1
            End If


        Catch ex As Exception
            Outcome = ex.Message.ToString
            ErrorMgr(0, ex.Message.ToString, "Order.MarkBookingsCollected", AppId)
            Return -3
        Finally
            If Not oSS Is Nothing Then
                oSS.Dispose()
                oSS = Nothing
            End If

        End Try

    End Function

    ''' <summary>
    ''' Gets the order.
    ''' </summary>
    ''' <param name="additionalOrderDetails"> additionalOrderDetails to be appended to order.</param>
    ''' <returns>serialized order details in serialized format</returns>
    ''' <remarks>
    ''' </remarks>
    Public Function SerializeOrderDetails(Optional ByVal additionalOrderDetails As Dictionary(Of String, String) = Nothing, Optional ByVal isPrimaryLanguage As Boolean = True) As String

        ' Builds an OrderList with one ticket line per ticket type per session and one concession
        ' line per item id, then serializes it with the extra details. Line keys are consecutive
        ' numbers starting at "1". A missing dictionary is replaced with an empty one so Serialize
        ' always receives an instance.
        If additionalOrderDetails Is Nothing Then
            additionalOrderDetails = New Dictionary(Of String, String)
        End If

        Dim concessionGroupResult As IEnumerable(Of Calrevel.Payments.OrderList.OrderLine)
        Dim lineNo As Integer
        Dim categorySessionItemPair As New Dictionary(Of String, Calrevel.Payments.OrderList.OrderLine)
        Dim ticketTypeItemPair As New Dictionary(Of String, Calrevel.Payments.OrderList.OrderLine)
        Dim ticketLine As Calrevel.Payments.OrderList.OrderLine
        Dim concessionsOrderList As Calrevel.Payments.OrderList.OrderList
        concessionsOrderList = New Calrevel.Payments.OrderList.OrderList

        For Each session As Session In Me.Sessions
            categorySessionItemPair.Clear()
            For Each ticket As Calrevel.Connect.WebClient.Ticket In session.Tickets
                ' Tickets that carry a ParentTTypeCode never create or increment a line; only
                ' top-level tickets are listed.
                If String.IsNullOrEmpty(ticket.ParentTTypeCode) Then
                    If categorySessionItemPair.ContainsKey("T" & ticket.TicketType) Then
                        ticketLine = categorySessionItemPair("T" & ticket.TicketType)
                        ' A repeated type only bumps the seat count. The unit value stays that of
                        ' the first ticket of the type, so tickets of one type at different prices
                        ' merge under the first price.
                        ticketLine.Properties("TransT_intNoOfSeats") = ticketLine.Properties("TransT_intNoOfSeats") + 1
                    Else
                        lineNo = lineNo + 1
                        ticketLine = New Calrevel.Payments.OrderList.OrderLine()
                        ticketLine.LineType = Payments.OrderList.OrderList.LineType.Ticket
                        ticketLine.Properties("TType_strCode") = ticket.TicketType
                        ' Converts cents to currency units, so 1250 cents is written as 12.5.
                        ticketLine.Properties("TransT_curValueEach") = ticket.TicketPriceinCents / 100.0
                        ticketLine.Properties("TransT_intNoOfSeats") = 1
                        ticketLine.Properties("Film_strCode") = session.FilmCode
                        ticketLine.Properties("Session_lngSessionId") = session.SessionId
                        ticketLine.Properties("Film_strHOCode") = session.HOFilmCode
                        'adding film title and ticket description in both languages
                        If isPrimaryLanguage Then
                            ticketLine.Properties("Film_strTitle") = session.FilmTitle
                            ticketLine.Properties("TType_strDescription") = ticket.Description
                        Else
                            ' In the alternate language, the primary film title and ticket
                            ' description are used whenever the alternate text is empty.
                            ticketLine.Properties("Film_strTitle") = IIf(String.IsNullOrEmpty(session.AltFilmTitle), session.FilmTitle, session.AltFilmTitle)
                            ticketLine.Properties("TType_strDescription") = IIf(String.IsNullOrEmpty(ticket.AltDescription), ticket.Description, ticket.AltDescription)
                        End If
                        ' An invariant format is used so the showing time serializes the same way
                        ' regardless of the current culture.
                        ticketLine.Properties("Session_dtmShowing") = session.SessionTime.ToString("yyyy-MM-dd HH:mm:ss")
                        concessionsOrderList.Add(ticketLine, CStr(lineNo))
                        categorySessionItemPair.Add("T" & ticket.TicketType, ticketLine)
                    End If
                End If
            Next
        Next


        'Generate the grouped concessions order lines
        concessionGroupResult = Me.Concessions.OfType(Of Concession)() _
                      .GroupBy(Function(p) p.Item_strItemId) _
                      .[Select](Of Calrevel.Payments.OrderList.OrderLine)(Function(x) GetConcessionItem(x, isPrimaryLanguage))

        ' concessionGroupResult is a deferred query, so both Any and the loop below each run the
        ' grouping and GetConcessionItem again.
        If concessionGroupResult.Any Then
            ' Groups that produced Nothing are skipped before numbering, so line keys stay
            ' consecutive after the ticket lines.
            For Each item As Calrevel.Payments.OrderList.OrderLine In concessionGroupResult.Where(Function(x) Not x Is Nothing)
                lineNo = lineNo + 1
                concessionsOrderList.Add(item, CStr(lineNo))
            Next
        End If

        If Not concessionsOrderList Is Nothing Then
            Return concessionsOrderList.Serialize(additionalOrderDetails)
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Turns one group of concessions sharing an item id into a single concession line. Quantity,
    ''' unit price and description are all taken from the first record in the group; the other
    ''' records' quantities are not added. The method returns Nothing only for a group with no
    ''' records.
    ''' </summary>
    Private Function GetConcessionItem(ByVal concessionGroupedById As IGrouping(Of String, Concession), Optional ByVal isPrimaryLanguage As Boolean = True) As Calrevel.Payments.OrderList.OrderLine

        Dim item As New Calrevel.Payments.OrderList.OrderLine()
        item.LineType = Calrevel.Payments.OrderList.OrderList.LineType.Concession
        item.Properties("Item_strItemId") = concessionGroupedById.Key
        ' itemId , concessionitem(orderi_intItemId) should be same for every record in one group
        Dim referentConcession = concessionGroupedById.FirstOrDefault()

        If Not referentConcession Is Nothing Then

            item.Properties("TransI_decNoOfItems") = referentConcession.OrderI_intQty
            ' Converts cents to units, so 450 cents becomes 4.5.
            item.Properties("TransI_curValueEach") = referentConcession.OrderI_intPriceInCents / 100.0

            ' The alternate description is used only when the primary language is not requested
            ' and the alternate text is non-empty.
            If (isPrimaryLanguage OrElse String.IsNullOrEmpty(referentConcession.Item_strItemDescriptionAlt)) Then
                item.Properties("Item_strItemDescription") = referentConcession.Item_strItemDescription
            Else
                item.Properties("Item_strItemDescription") = referentConcession.Item_strItemDescriptionAlt
            End If

            Return item
        End If
        ' if referentconcession object is null which is a remote state , return null object.
        ' This condition may not happen.
        Return Nothing

    End Function

#Region " Loyalty "

    ''' <summary>Delete the loyalty member data</summary>
    Public Function DeleteLoyaltyMember(ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef Outcome As String) As Integer
        Dim loMsgReader As Calrevel.Loyalty.Interpreter.MsgReader
        Dim nRet As Long, nRespCode As Integer
        Dim sRequestType As String = ""
        Dim sRequestParams As String = ""
        Dim sDataItems As String = ""
        Dim sResponse, sRespMsg As String
        Try
            ' Without member data the method sends nothing and returns 1. Otherwise it builds a
            ' delete request, sends it through the sales server or the local settings, and clears
            ' LoyaltyMemberData only when the final code is 0. Exceptions return -3.
            If Not Me.LoyaltyMemberData Is Nothing Then
                Dim oLM As New Calrevel.Loyalty.Interpreter.MsgBuilder()
                oLM.BuildDeleteMember(Me.LoyaltyMemberData)
                sRequestType = oLM.RequestType
                sRequestParams = oLM.RequestDelimParams
                sDataItems = oLM.RequestDataItemNodes

                If LoyaltyViaSalesSrvr Then

                    nRet = ExecuteLoyaltyRequest(sRequestType, sRequestParams, sDataItems, sResponse, Outcome)
                Else

                    ' The local path receives an empty first argument and the LoyaltyLocalSettings
                    ' string, while the sales server path takes only the request parts.
                    nRet = ExecuteLoyaltyRequestLocal("", sRequestType, sRequestParams, sDataItems, LoyaltyLocalSettings, sResponse, Outcome)

                End If
                Calrevel.Loyalty.Interpreter.MsgReader.Response(sResponse, nRespCode, sRespMsg)
                ' A non-zero response code overrides the transport result. For example, a
                ' transport result of 0 with response code 5 returns 5, keeps the member data and
                ' logs the error.
                If nRespCode <> 0 Then nRet = nRespCode

                If nRet = 0 Then
                    Me.LoyaltyMemberData = Nothing
                Else
                    ErrorMgr(nRespCode, Outcome, "Order.DeleteLoyaltyMember", msConfigUtilAppName)
                End If
                oLM = Nothing
            Else
                nRet = 1
            End If
            Return nRet
        Catch ex As Exception
            Outcome = ex.Message.ToString
            ErrorMgr(0, Outcome, "Order.DeleteLoyaltyMember", msConfigUtilAppName)
            Return -3
        Finally
            If Not loMsgReader Is Nothing Then
                loMsgReader = Nothing
            End If
        End Try
    End Function

    ''' <summary>Invokes Replace Card Functionality in Calrevel Webhost/LS, to replace the existing card number of 
    ''' the specific order's loyalty member data with New Card Number</summary>
    ''' <param name="NewCardNumber"> New Card Number to be replaced</param>
    ''' <param name="LoyaltyViaSalesSrvr">Loyalty Via SalesSrvr/Local settings.</param>
    ''' <param name="LoyaltyLocalSettings">Loyalty Local Settings.</param>
    ''' <param name="Outcome">Response for the request</param>
    ''' <param name="CustomerLanguageCode">Customer Language Code</param>
    ''' <remarks></remarks>
    Public Function ReplaceLoyaltyCard(ByVal NewCardNumber As String, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef Outcome As String, Optional ByVal CustomerLanguageCode As String = "") As Integer
        ' Passes String.Empty into the ByRef ErrorDescription, so any error description the
        ' response carries is discarded by this overload.
        Return ReplaceLoyaltyCard(NewCardNumber, LoyaltyViaSalesSrvr, LoyaltyLocalSettings, Outcome, CustomerLanguageCode, String.Empty)
    End Function

    ''' <summary>Invokes Replace Card Functionality in Calrevel Webhost/LS, to replace the existing card number of 
    ''' the specific order's loyalty member data with New Card Number</summary>
    ''' <param name="NewCardNumber"> New Card Number to be replaced</param>
    ''' <param name="LoyaltyViaSalesSrvr">Loyalty Via SalesSrvr/Local settings.</param>
    ''' <param name="LoyaltyLocalSettings">Loyalty Local Settings.</param>
    ''' <param name="Outcome">Response for the request</param>
    ''' <param name="CustomerLanguageCode">Customer Language Code</param>
    ''' <param name="ErrorDescription">Error Description</param>
    ''' <remarks></remarks>
    Public Function ReplaceLoyaltyCard(ByVal NewCardNumber As String, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef Outcome As String, ByVal CustomerLanguageCode As String, ByRef ErrorDescription As String) As Integer
        Dim oMB As Calrevel.Loyalty.Interpreter.MsgBuilder
        Dim nRespCode As Integer
        Dim nRet As Long
        Dim sResponse As String
        Dim sRespMsg As String
        ' Follows the same build, send and parse flow as DeleteLoyaltyMember, using a replace-card
        ' request for NewCardNumber in the customer's language. On success it reloads the member
        ' through LoyaltyMemberRefresh so the stored data reflects the new card. It returns 1 when
        ' there is no member and -3 on an exception.
        Try
            oMB = New Calrevel.Loyalty.Interpreter.MsgBuilder
            Dim sRequestType As String = ""
            Dim sRequestParams As String = ""
            Dim sDataItems As String = ""
            If Not Me.LoyaltyMemberData Is Nothing Then
                oMB.BuildReplaceCard(Me.LoyaltyMemberData, NewCardNumber, CustomerLanguageCode)
                sRequestType = oMB.RequestType
                sRequestParams = oMB.RequestDelimParams
                sDataItems = oMB.RequestDataItemNodes
                If LoyaltyViaSalesSrvr Then
                    nRet = ExecuteLoyaltyRequest(sRequestType, sRequestParams, sDataItems, sResponse, Outcome)
                Else
                    nRet = ExecuteLoyaltyRequestLocal("", sRequestType, sRequestParams, sDataItems, LoyaltyLocalSettings, sResponse, Outcome)
                End If
                'For CalrevelWebHost/LS , error handling changes: In DB table response code, replace error decription will be sent. 
                ' ErrorDescription is the output parameter in CalrevelWebHost/LS which returns error decription inside response mesage in the custom scheme.
                Calrevel.Loyalty.Interpreter.MsgReader.Response(sResponse, nRespCode, sRespMsg, ErrorDescription)
                ' As with deletion, a non-zero code parsed from the response replaces the
                ' transport result, and the failure is logged with the parsed message.
                If nRespCode <> 0 Then nRet = nRespCode
                If nRet = 0 Then
                    moLoyaltyMemberData = LoyaltyMemberRefresh()
                Else
                    ErrorMgr(nRespCode, sRespMsg, "Order.ReplaceLoyaltyCard", msConfigUtilAppName)
                End If
            Else
                nRet = 1
            End If
            oMB = Nothing
            Return nRet
        Catch ex As Exception
            Outcome = ex.Message.ToString
            ErrorMgr(0, Outcome, "Order.ReplaceLoyaltyCard", msConfigUtilAppName)
            Return -3
        End Try
    End Function

    ''' <summary>Calculate the discount price to be applied</summary>
    ''' <param name="intPriceInCents">Original price in cents</param>
    ''' <param name="sngPercentDiscount">Discount percentage to be applied</param>
    ''' <param name="intFixedPrice">Fixed price to use</param>
    ''' <param name="intPriceOff">Amount of discount</param>
    ''' <remarks></remarks>
    Public Shared Function GetDiscountedPrice(ByVal intPriceInCents As Integer, ByVal sngPercentDiscount As Single,
                                       ByVal intFixedPrice As Integer, ByVal intPriceOff As Integer) As Integer

        ' Only the first non-zero rule applies, checked in the order percentage, fixed price, then
        ' amount off; all zeros give 0. The percentage acts as a multiplier, so 1000 cents with
        ' 0.8 gives 800, and 1000 minus 150 off gives 850. CInt rounds halves to even, so 1005
        ' with 0.5 gives 502. An amount off larger than the price gives a negative result, for
        ' example 100 - 150 = -50.
        Dim intResult As Integer = 0

        If sngPercentDiscount <> 0 Then
            intResult = CInt(intPriceInCents * sngPercentDiscount)
        ElseIf intFixedPrice <> 0 Then
            intResult = intFixedPrice
        ElseIf intPriceOff <> 0 Then
            intResult = intPriceInCents - intPriceOff
        End If

        GetDiscountedPrice = intResult

    End Function

#End Region

#Region " Order history "

    ''' <summary>Serialize the Loyalty Member Data object to XML</summary>
    ''' <param name="LoyaltyMember">Loyalty Member Data object</param>
    Public Function LoyaltyMemberDataSerializeXML(ByVal LoyaltyMember As LoyaltyMember) As String

        Dim oXs As XmlSerializer
        Dim oSW As StringWriter
        Dim sXML As String

        ' Returns Nothing for a Nothing member. Otherwise it returns the XmlSerializer output
        ' written through a StringWriter, whose declaration names UTF-16 encoding.
        ' LoyaltyMemberDataDeserializeXML reverses this.
        sXML = Nothing

        If Not LoyaltyMember Is Nothing Then

            oXs = New XmlSerializer(GetType(LoyaltyMember))
            oSW = New StringWriter

            oXs.Serialize(oSW, LoyaltyMember)
            sXML = oSW.ToString
            oXs = Nothing
            oSW.Dispose()
            oSW = Nothing

        End If

        LoyaltyMemberDataSerializeXML = sXML

    End Function

    ''' <summary>Deserialize the Loyalty Member Data object from XML</summary>
    ''' <param name="LoyaltyMemberXML">Loyalty Member Data xml</param>
    Public Function LoyaltyMemberDataDeserializeXML(ByVal LoyaltyMemberXML As String) As LoyaltyMember

        Dim oXs As XmlSerializer
        Dim oSR As StringReader
        Dim oRet As LoyaltyMember

        ' An empty or null string returns Nothing. Any deserialization exception is also caught
        ' and turned into Nothing, so callers cannot tell malformed XML from absent data.
        oRet = Nothing
        If Not String.IsNullOrEmpty(LoyaltyMemberXML) Then

            Try

                oXs = New XmlSerializer(GetType(LoyaltyMember))
                oSR = New StringReader(LoyaltyMemberXML)

                oRet = CType(oXs.Deserialize(oSR), LoyaltyMember)
                oXs = Nothing
                oSR.Dispose()
                oSR = Nothing

            Catch ex As Exception
                oRet = Nothing
            End Try

        End If

        Return oRet

    End Function

    ''' <summary>Get the cached loyalty member data to be activated from tblOrderExData table.</summary>
    Public Function GetLoyaltyMemberDataToBeActivated() As Calrevel.Loyalty.Interpreter.LoyaltyMember

        ' Reads the order's extended data row through spGetOrderExData using the current user id
        ' and deserializes the member stored in OrderEx_strMbrToBeActivated. It returns Nothing
        ' when no dataset, no rows, an empty string or unreadable XML comes back. sError is filled
        ' by the data layer but not checked here.
        Dim oRet As Calrevel.Loyalty.Interpreter.LoyaltyMember
        Dim oDs As DataSet
        Dim oAs As New Hashtable
        Dim sMember As String = String.Empty

        Dim sError As String
        sError = String.Empty

        oRet = Nothing

        oAs.Add("@UserId", msUserID)

        Me.EstablishDataConnection()
        oDs = moData.GetSQLDataSet("spGetOrderExData", oAs, sError)

        oAs = Nothing

        If Not oDs Is Nothing Then

            If oDs.Tables.Count > 0 AndAlso oDs.Tables(0).Rows.Count > 0 Then

                sMember = CType(oDs.Tables(0).Rows(0)("OrderEx_strMbrToBeActivated"), String)

            End If

            oDs.Dispose()
            oDs = Nothing

        End If

        ' When no loyalty member data to be activated, use empty string as a default value
        ' sMember is empty string as its default value is set to string.empty
        If Not String.IsNullOrEmpty(sMember) Then

            oRet = LoyaltyMemberDataDeserializeXML(sMember)

        End If

        Return oRet

    End Function

#End Region

#Region " Ticket Validation "

    ''' <summary>Validates tickets for member with Sales Server. </summary>       
    ''' <param name="SessionId">SessionId</param>
    ''' <param name="TicketType">Ticket type.</param>
    ''' <param name="MMCProviderName">MMC provider name.</param>
    ''' <param name="Quantity">Quantity</param>
    ''' <returns>
    ''' Returns vss return code and outcome.
    ''' </returns>
    Public Overloads Function ValidateMemberTicket(ByVal SessionId As Long, ByVal TicketType As String, ByVal MMCProviderName As String, ByVal Quantity As Integer, ByRef Outcome As String) As Integer
        ' Passes -1 as the ticket price, which ends up in the TicketPrice element of the request.
        Return ValidateMemberTicket(SessionId, TicketType, MMCProviderName, Quantity, -1L, Outcome)
    End Function

    ''' <summary>
    ''' Picks the member id from the loyalty card number first and falls back to CustomerID. It
    ''' returns -42 when neither is set. memberId starts as Nothing, so the first test depends only
    ''' on the loyalty data. The result is a one-element ticket array handed to
    ''' ValidateMemberTickets.
    ''' </summary>
    Public Overloads Function ValidateMemberTicket(ByVal sessionId As Long, ByVal ticketType As String, ByVal mmcProviderName As String, ByVal quantity As Integer, ByVal ticketPriceInCents As Long, ByRef outcome As String) As Integer
        Dim memberId As String
        If String.IsNullOrEmpty(memberId) And (Not Me.LoyaltyMemberData Is Nothing) AndAlso (Not String.IsNullOrEmpty(Me.LoyaltyMemberData.CardNumber)) Then
            memberId = Me.LoyaltyMemberData.CardNumber
        End If

        If String.IsNullOrEmpty(memberId) And (Not String.IsNullOrEmpty(Me.CustomerID)) Then
            memberId = Me.CustomerID
        End If

        If String.IsNullOrEmpty(memberId) Then
            outcome = "Card number required"
            Return -42
        End If

        Dim oTickets() As TicketData = New TicketData() {New TicketData() With {.TicketType = ticketType,
                                                                                .Qty = quantity,
                                                                                .MMCProviderName = mmcProviderName,
                                                                                .MemberTicketCardNumber = memberId,
                                                                                .TicketPriceCents = ticketPriceInCents}}

        Return ValidateMemberTickets(sessionId, oTickets, outcome)

    End Function

    ''' <summary>Validates ticket for member with Sales Server. </summary>       
    ''' <param name="SessionId">SessionId</param>
    ''' <param name="Tickets">Array of Ticket objects with tickettype=concession code, Quantity and Price in cents, MMCProvider name, Member ticket card number</param>
    ''' <returns>
    ''' Returns vss return code and outcome.
    ''' </returns>
    Public Function ValidateMemberTickets(ByVal SessionId As Long, ByVal Tickets() As TicketData, ByRef Outcome As String) As Integer
        Dim oSS As ISalesSrvrProxy
        Dim oVss As VSSParameters
        Dim nRet As Integer
        Dim sResp As String
        Dim sMsg As String
        Dim sData() As String

        Dim memberTickets As New System.Text.StringBuilder

        Dim registerCinemaRet As Integer
        Dim registerCinemaErrMsg As String

        Try

            ' The input is checked in stages. A null or empty array returns -2, and any ticket
            ' without a card number, ticket type or provider name returns -8. For example, three
            ' tickets where one has no provider count as 2 valid against a length of 3, giving -8.
            If Tickets Is Nothing Then
                Outcome = "Ticket(s) required."
                Return -2
            End If

            If Tickets.Length = 0 Then
                Outcome = "Ticket(s) required."
                Return -2
            End If

            If Tickets.Length <> (From t As TicketData In Tickets Where t.MemberTicketCardNumber IsNot Nothing AndAlso t.TicketType IsNot Nothing AndAlso t.MMCProviderName IsNot Nothing).Count Then
                Outcome = "Invalid member ticket."
                Return -8
            End If

            ' If the transaction is off-line and in process of being re-submitted AND another offline trans has already been saved
            ' on this Order record, then we must register cinema again. does another transaction
            ' This ensures the Order.PriceTickets (which overlays the ticket entries with the Saved Offline versions if also on this order)
            If (msTransIdTemp = "" And mnOfflineTransNo <= 0) Or IsOfflineUpload Then

                ' Registration runs when the order has neither a temporary transaction id nor an
                ' offline transaction number, or during an offline upload. A failed registration
                ' returns its own code, with specific messages for -1 and -5.
                registerCinemaRet = Me.RegisterCinema(registerCinemaErrMsg)

                If Not registerCinemaRet = 0 Then
                    Select Case registerCinemaRet
                        Case -1
                            Outcome = "The Requested Cinema Could Not be contacted.  Result: " & registerCinemaErrMsg
                        Case -5
                            Outcome = "An error was encountered persisting the Local Order: " & registerCinemaErrMsg
                        Case Else
                            Outcome = "The following problem was encountered Registering with the requested cinema: " & registerCinemaErrMsg
                    End Select
                    Return registerCinemaRet
                End If

                ' After a successful registration, the new temporary id and offline number are
                ' copied onto Sessions.
                Sessions.TransIdTemp = msTransIdTemp
                Sessions.OfflineTransNo = mnOfflineTransNo

            End If

            ' The proxy uses the order's app name, connection string, user and decompression flag,
            ' and Init also receives the order's offline state. An Init failure returns -1.
            oSS = SalesSrvrProxy.CreateProxy(msConfigUtilAppName, msConnectionString, msUserID, _enableSalesServerDecompression)

            If Not oSS.Init(msCinemaID, msClientID, IsOfflineTransaction, IsOfflineUpload, False, msClientClass) Then
                Outcome = "Could not connect to Sales Server"
                Return -1
            End If

            ' Builds a MemberTickets document with one MemberTicket element per ticket holding its
            ' code, provider, card number, a fixed date of birth, price in cents and quantity. The
            ' values are inserted as plain text.
            memberTickets.Append("<?xml version=""1.0""?>")
            memberTickets.Append("<MemberTickets>")
            For Each ticket In Tickets
                memberTickets.Append("<MemberTicket>")
                memberTickets.AppendFormat("<TicketCode>{0}</TicketCode>", ticket.TicketType)
                memberTickets.AppendFormat("<ProviderName>{0}</ProviderName>", ticket.MMCProviderName)
                memberTickets.AppendFormat("<ProviderMemberCard>{0}</ProviderMemberCard>", ticket.MemberTicketCardNumber)
                ' Currently MMC does not yet require the DOB, however the validation fails if DOB is empty
                memberTickets.Append("<MemberDOB>00010101</MemberDOB>")
                memberTickets.AppendFormat("<TicketPrice>{0}</TicketPrice>", ticket.TicketPriceCents)
                memberTickets.AppendFormat("<TicketQty>{0}</TicketQty>", ticket.Qty)
                memberTickets.Append("</MemberTicket>")
            Next
            memberTickets.Append("</MemberTickets>")

            oVss = New VSSParameters
            InitVSSParams(oVss)
            oVss.Param1 = SessionId.ToString()
            oVss.Param2 = memberTickets.ToString()
            oVss.Param3 = "Y"   ' Add new param to indicate its coming from order class

            ' The command runs under the order's TransIdTemp. The sales server message becomes the
            ' default Outcome.
            nRet = oSS.ExecVSSCmd(TransIdTemp, "ValidateMemberTickets", oVss, sResp, sMsg)
            Outcome = sMsg
            ' On failure with a response body, the body is split on "|" and the ninth field, when
            ' present, replaces Outcome. For example, "a|b|c|d|e|f|g|h|Card expired" yields "Card
            ' expired", while a body with fewer than nine fields keeps the server message.
            If nRet <> 0 And Not String.IsNullOrEmpty(sResp) Then
                sData = sResp.Split({"|"}, StringSplitOptions.None)
                ' The Error Message can be in Column 9 (Item #8)
                If sData.Length >= 9 Then
                    Outcome = sData(8)
                End If
            End If

            Return nRet

        Catch ex As Exception
            ' Unlike the other methods here, exceptions are returned as -3 with the message in
            ' Outcome but are not passed to ErrorMgr.
            Outcome = ex.Message.ToString
            Return -3
        Finally
            If Not oSS Is Nothing Then
                oSS.Dispose()
            End If
        End Try

    End Function

#End Region

#Region "Card Wallet"

    ''' <summary>
    ''' Returns True only when the order's extended data row for msUserID has
    ''' OrderEx_strMemberValidatedByPassword equal to "Y". No rows or a null value gives False. It
    ''' uses moData directly, so the connection must already be established.
    ''' </summary>
    Private Function MemberUsedPassword() As Boolean
        Dim orderExData As DataSet = Nothing

        Dim errorMessage = ""
        Dim sql As String = String.Join(" ", {"SELECT OrderEx_strMemberValidatedByPassword", _
                                              "FROM tblOrderExData", _
                                              "WHERE Order_strUserId = " & DataServices.SQLStr(msUserID)})
        orderExData = moData.GetSQLDataSet(sql, errorMessage)

        If Not DataServices.HasRows(orderExData) Then
            Return False
        End If

        Return (Nz(orderExData.Tables(0).Rows(0)("OrderEx_strMemberValidatedByPassword"), "N") = "Y")
    End Function

    ''' <summary>
    ''' Works like the parameterless overload, but matches the supplied string against
    ''' Order_strUserId instead of the order's own user id.
    ''' </summary>
    Private Function MemberUsedPassword(ByVal memberId As String) As Boolean
        Dim orderExData As DataSet = Nothing

        Dim errorMessage = ""
        Dim sql As String = String.Join(" ", {"SELECT OrderEx_strMemberValidatedByPassword", _
                                               "FROM tblOrderExData", _
                                               "WHERE Order_strUserId = " & DataServices.SQLStr(memberId)})
        orderExData = moData.GetSQLDataSet(sql, errorMessage)

        If Not DataServices.HasRows(orderExData) Then
            Return False
        End If

        Return (Nz(orderExData.Tables(0).Rows(0)("OrderEx_strMemberValidatedByPassword"), "N") = "Y")
    End Function

    ''' <summary>
    ''' The checks run in order. There must be a loyalty member with a MemberID, or
    ''' LoyaltyMemberRequiredException is thrown. The database must connect, or the failure is
    ''' logged and Nothing returned. The member must have validated by password, or
    ''' SecureLoyaltyLoginRequiredException is thrown. The connection is opened before
    ''' MemberUsedPassword because that check queries moData.
    ''' </summary>
    Public Function GetCardWallet() As List(Of Calrevel.Connect.WebClient.WalletCard)
        If Me.LoyaltyMemberData Is Nothing OrElse String.IsNullOrEmpty(Me.LoyaltyMemberData.MemberID) Then
            Throw New LoyaltyMemberRequiredException("Can not retrieve cards from wallet if no loyalty member associated to the order")
        End If
        If Not Me.EstablishDataConnection Then
            ErrorMgr(0, "Failed to retrieve cards from wallet. Could not connect to database.", "Calrevel.Connect.WebClient.GetCardWallet")
            Return Nothing
        End If

        If Not Me.MemberUsedPassword() Then
            Throw New SecureLoyaltyLoginRequiredException("Can not retrieve cards from wallet if the loyalty member was not validated by their username and password")
        End If

        Dim client As CardWalletClient = New CardWalletClient(moData)

        Dim memberId = LoyaltyMemberData.MemberID
        ' The member id is passed with the LoyaltyUserId storage type so the wallet client looks
        ' cards up by the loyalty user id.
        Return client.GetCards(memberId, UidStorageType.LoyaltyUserId)
    End Function

#End Region

End Class
