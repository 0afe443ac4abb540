' Rebuilds a stored order's history rows from the live booking held at the cinema, then reloads
' the order object from them. LoadBookingFromCinema looks up the cinema, booking number and user
' of a tblOrderHistory row. It opens a temporary sales-server transaction through the proxy, asks
' for the booking as XML and walks that XML with one forward-only reader. Ticket and concession
' entries become INSERT statements and running cent totals, and the header status and totals
' become a single UPDATE. All of these reach ExecuteBuffer together before
' RehydrateOrderFromHistory and LoadOrder run, and the Finally block releases the temporary
' transaction, proxy and data services. The two GetBookingRefundStatus overloads only forward to a
' wider overload with fixed values for the arguments they do not take.
Option Explicit On

Imports vis = Calrevel.Connect.WebClient
Imports System.Xml
Imports System.IO
Imports calrevel.EnterpriseServices
Imports Calrevel.EnterpriseServices.CTO
Imports System.Security.Cryptography
Imports Calrevel.Utilities.StringEncryption
Imports Calrevel.DTO


Partial Public Class Order
    Implements IDisposable

#Region "Private data declarations"

#End Region

    ''' <summary>
    ''' Returns 0 with Outcome "OK" on success. It returns -1 when the proxy cannot initialise
    ''' against the cinema and -2 for database-side failures: connection, history row not found,
    ''' buffer execution, rehydration or reload. It returns -4 when no temporary transaction can be
    ''' created, and the sales server's own nonzero code when GetBookingDataXML fails. It returns -3
    ''' for an unparseable reply, an empty booking payload or any exception, including the one
    ''' raised when the booking is not available. Every Return inside the Try still passes through
    ''' the Finally block.
    ''' </summary>
    Public Function LoadBookingFromCinema(ByVal OrderHistoryID As Integer, ByVal AppId As String, ByRef Outcome As String) As Integer

        ' One parameter object serves both the GetBookingDataXML call and the TransCancel call in
        ' Finally; it is re-initialised with InitVSSParams before each use.
        Dim oParams As Utility.VSSParameters
        ' Ordered SQL buffer handed to ExecuteBuffer. Slot 0 is reserved for the tblOrderHistory
        ' UPDATE and filled last, and slots 1 and 2 hold the DELETEs. Each ticket INSERT, non-fee
        ' concession INSERT and the optional payment UPDATE are appended after them.
        Dim sReturn() As String
        Dim cCollection As Collection
        ' bProcessingBHeader ends the header loop but is reused as the end flag of each Ticket and
        ' each Concession loop; bProcessingBDetail ends both the detail loop and the inventory
        ' loop.
        Dim bProcessingBHeader As Boolean
        Dim bProcessingBDetail As Boolean
        ' True while the current Concession is a booking fee, which routes its value to the fee
        ' total instead of producing an INSERT.
        Dim bProcessingBInv As Boolean
        Dim sPriceCode As String
        Dim sPackageGroupNo As String
        Dim sParentTypeCode As String
        Dim sStatus As String
        Dim sSeatRowId As String
        Dim sSeatNumber As String
        Dim nGridSeatRowId As String
        Dim nGridSeatNumber As String
        Dim dtmSessionDateTime As DateTime
        Dim lSessionId As Integer
        Dim sHOFilmCode As String
        Dim sHOPK As String
        Dim sItemId As String
        ' Held as text although it is filled from CLng; it is converted back with CLng when
        ' written into an INSERT.
        Dim nSequence As String

        Dim xmlPriceDetails As XmlTextReader
        Dim sXMLPart As String
        Dim sPriceDescr As String
        Dim sPriceDescrAlt As String
        Dim sPriceParentDescr As String
        Dim sPriceParentDescrAlt As String
        Dim sDataValue As String
        Dim sMovieName As String
        ' Unit value as text: BookingD_curValue for tickets and BookingI_curValueEach for
        ' concessions. It is converted with CLng when written, so an empty or non-numeric value
        ' raises an exception that ends the load with -3.
        Dim nTicketValue As String
        Dim nQuantity As String
        ' Running totals written to the ...inCents columns of tblOrderHistory; tickets, non-fee
        ' concessions and booking-fee concessions are summed separately.
        Dim nOrderHTicketValue As Integer
        Dim nOrderHConcValue As Integer
        Dim nOrderHBFeeValue As Integer
        ' Filled by TransNew; while it is still empty the Finally block sends no TransCancel.
        Dim sLTXID As String
        ' Stays unset unless the header carries a numeric TransC_lgnNumber.
        Dim sCalrevelTransNumber As String
        Dim sCalrevelRetXML As String
        Dim sCinemaID As String
        Dim sUserID As String
        ' Becomes the first SET item of the tblOrderHistory UPDATE; every other assignment is
        ' appended after it with a leading comma.
        Dim sBookingHCancSet As String
        Dim sCardExpiry As String
        Dim sCardNumber As String
        Dim ds As DataServices
        Dim nResultCode As Long
        Dim lBookingNumber As Integer
        Dim oProxy As ISalesSrvrProxy '@ Interface reference
        Dim sContents As String = ""
        Dim taxCodeValue As String

        ' The proxy is created before the Try, so an exception here is not handled by this
        ' method's Catch and the Finally block does not run.
        oProxy = SalesSrvrProxy.CreateProxy(msConfigUtilAppName, msConnectionString, msUserID, _enableSalesServerDecompression)

        '
        ' Initialize local variables to a defined state
        '
        nResultCode = 0
        ' DataServices runs the history query and the final SQL buffer, and it is disposed in
        ' Finally.
        ds = New DataServices(AppId)
        oParams = New Utility.VSSParameters
        sCinemaID = ""
        lBookingNumber = 0
        sCalrevelRetXML = ""
        ' Three slots, 0 to 2, for the header UPDATE and the two DELETEs; later statements grow
        ' the array with ReDim Preserve.
        ReDim sReturn(2)
        bProcessingBHeader = False
        bProcessingBDetail = False
        sStatus = ""
        lSessionId = 0
        sPriceCode = ""
        nTicketValue = ""
        sSeatRowId = ""
        sSeatNumber = ""
        nGridSeatRowId = ""
        nGridSeatNumber = ""
        nSequence = ""
        sPackageGroupNo = ""
        sParentTypeCode = ""
        sPriceDescr = ""
        sPriceDescrAlt = ""
        sPriceParentDescr = ""
        sPriceParentDescrAlt = ""
        sMovieName = ""
        sHOFilmCode = ""
        sHOPK = ""
        taxCodeValue = ""
        sDataValue = ""
        nQuantity = ""
        sItemId = ""
        nOrderHBFeeValue = 0
        nOrderHTicketValue = 0
        nOrderHConcValue = 0
        sBookingHCancSet = ""
        sCardExpiry = ""
        ' Totals start at zero and text fields start empty, so each call accumulates from a known
        ' state.
        sCardNumber = ""
        '
        ' Retrieve Cinema ID, Calrevel Booking Number 
        '
        Try

            ' -2 when the data connection cannot be opened; no temporary transaction exists yet,
            ' so Finally only disposes the proxy and data services.
            If Not EstablishDataConnection() Then
                Return -2
            End If

            ' When BookingAvailable returns False, the thrown exception is caught below, so the
            ' caller gets -3 with this message in Outcome.
            If Not BookingAvailable(OrderHistoryID, Outcome) Then
                Dim oex As New System.Exception("CALREVEL: Booking is being viewed or modified by another User")
                Throw (oex)
            End If


            ' OrderHistoryID is an Integer, so concatenating it puts only digits into the WHERE
            ' clause.
            sContents = "SELECT OrderH_strCinemaId, OrderH_intCalrevelBookingNumber, OrderH_strUserId" & _
                " FROM tblOrderHistory" & _
                " WHERE OrderH_intID = " & OrderHistoryID

            ' A Nothing reader is treated as a database failure and returns -2.
            Dim dr As SqlClient.SqlDataReader = ds.GetDataReader(sContents, Outcome)
            If dr Is Nothing Then
                Return -2
            End If
            ' Only the first row is read; if there is no row, the ID is logged and -2 is returned
            ' before any cinema work starts.
            If dr.Read Then
                ' Columns are read by name into typed locals; a NULL in any of them fails the
                ' assignment and is caught as -3.
                sCinemaID = dr("OrderH_strCinemaId")
                lBookingNumber = dr("OrderH_intCalrevelBookingNumber")
                sUserID = dr("OrderH_strUserId")
            Else
                Utility.ErrorMgr(0, "Booking History Record Not Found: " & OrderHistoryID, "Order.LoadBookingFromCinema", msConfigUtilAppName)
                Return -2
            End If
            ' Closed once the cinema ID, booking number and user ID have been copied out.
            dr.Close()

            '
            ' Create a temporary transaction on the Cinema
            '
            If Not oProxy.Init(sCinemaID, msClientID, IsOfflineTransaction, IsOfflineUpload, False, msClientClass) Then
                ' Init failed, so -1 is returned; sLTXID is still empty, so Finally sends no
                ' cancel.
                Outcome = "Could Not Connect to Cinema"
                Utility.ErrorMgr(0, Outcome, "Order.LoadBookingFromCinema", msConfigUtilAppName)
                Return -1
            End If
            ' If this object already holds orders, CancelOrder is called with the same proxy
            ' before the temporary transaction is opened; its result is not checked.
            If TotalOrderCount() > 0 Then
                CancelOrder(oProxy, Outcome)
            End If
            ' TransNew fills sLTXID with the id of the temporary transaction used for the booking
            ' query; once it is set, Finally cancels it whichever way the method exits.
            nResultCode = oProxy.TransNew(sLTXID, False, 0, 0, Outcome)
            ' -4 when the transaction cannot be created; the sales server code is appended to
            ' Outcome and logged.
            If nResultCode <> 0 Then
                Outcome = "Error Creating New Transaction at Cinema" & nResultCode & ". Consult Sales Srvr Log for more Detail"
                Utility.ErrorMgr(0, Outcome, "Order.LoadBookingFromCinema", msConfigUtilAppName)
                Return -4
            End If
            '
            ' Get the booking details from the Cinema.  Just prices and inventory now
            '
            Utility.InitVSSParams(oParams)
            ' The booking number read from the history row is the only parameter set for
            ' GetBookingDataXML.
            oParams.Param1 = lBookingNumber
            nResultCode = oProxy.ExecVSSCmd(sLTXID, "GetBookingDataXML", oParams, sCalrevelRetXML, Outcome)
            If nResultCode <> 0 Then
                Outcome = "Error: Sales Srvr GetBookingDataXML Returns: " & nResultCode & ". Consult Sales Srvr Log for more Detail"
                Utility.ErrorMgr(0, Outcome, "Order.LoadBookingFromCinema", msConfigUtilAppName)
                ' The sales server's nonzero code is returned as it is, narrowed from Long to
                ' Integer with CInt.
                Return CInt(nResultCode)
            End If
            ' ParseVSSReturn splits the raw reply into cCollection; a False result returns -3.
            If Not oProxy.ParseVSSReturn(sCalrevelRetXML, cCollection, Outcome) Then
                Return -3
            End If
            '
            ' Load the Order header details from the retrieved cCollection
            '
            If Len(cCollection(1)) = 0 Then
                ' An empty payload is logged and returns -3 before any SQL is built.
                Utility.ErrorMgr(0, "No Booking Data Returned", "Order.LoadBookingFromCinema", msConfigUtilAppName)
                Return -3
            End If
            ' Item 1 of the one-based Collection is the booking XML checked above; it is wrapped
            ' in a StringReader so XmlTextReader can walk it.
            Dim oStringReader As New StringReader(cCollection(1))

            '
            ' First build an array of SQL 'buffer' contents to delete the appropriate
            ' Concession and Ticket informaiton for this order in case it has previously 
            ' been loaded.  It should not have been but we may as well be careful out there
            '
            sReturn(0) = ""
            ' Slot 0 stays empty until parsing ends because the header UPDATE needs the totals;
            ' these DELETEs sit in slots 1 and 2, ahead of every INSERT.
            sContents = "DELETE FROM tblOrderTicketHistory WHERE OrderH_intID = " & OrderHistoryID
            sReturn(1) = sContents

            sContents = "DELETE FROM tblOrderInventoryHistory WHERE OrderH_intID = " & OrderHistoryID
            sReturn(2) = sContents
            ' Index of the last filled slot. Each append increments it first, then grows sReturn
            ' to that index with ReDim Preserve. Example: after two tickets and one non-fee
            ' concession it is 5.
            Dim nBufferSqlLine = 2
            ' The reader is forward-only and every inner loop advances this same reader, so when
            ' an inner loop stops, the outer loop resumes from that position.
            xmlPriceDetails = New XmlTextReader(oStringReader)
            With xmlPriceDetails

                ' Only element starts named tblBooking_Header, tblBooking_Detail and
                ' tblBooking_Inv do any work; every other node is read past.
                Do While .Read
                    Select Case .NodeType

                        Case XmlNodeType.Element

                            Select Case .LocalName

                                Case "tblBooking_Header"

                                    sContents = ""
                                    ' An empty element such as <tblBooking_Header/> has no
                                    ' children and no closing tag. Starting with the flag True
                                    ' skips the loop, which would otherwise read on into the
                                    ' following sibling.
                                    bProcessingBHeader = .IsEmptyElement  '@ Bug Fix MCV-116
                                    ' Each child element is consumed with ReadString, which leaves
                                    ' the reader on that child's closing tag. The loop ends at the
                                    ' first node read that is not an element start, such as the
                                    ' header's closing tag.
                                    Do While Not bProcessingBHeader
                                        .Read()
                                        Select Case .NodeType
                                            Case XmlNodeType.Element
                                                If .LocalName = "BookingH_strStatus" Then
                                                    sStatus = .ReadString
                                                    ' The header status sets the cancelled and paid
                                                    ' flags. Example: "P" gives OrderH_strCancelled =
                                                    ' 'N' and OrderH_strPaid = 'Y'; "A" or "C" sets only
                                                    ' the cancelled flag to 'Y' and leaves paid as
                                                    ' stored.
                                                    Select Case sStatus
                                                        Case "A", "C"
                                                            sBookingHCancSet = " OrderH_strCancelled = 'Y' "
                                                        Case "P"
                                                            sBookingHCancSet = " OrderH_strCancelled = 'N', OrderH_strPaid = 'Y' "
                                                        Case "U"
                                                            sBookingHCancSet = " OrderH_strCancelled = 'N', OrderH_strPaid = 'N' "
                                                        Case Else
                                                            ' Any other status assigns each column to itself, so
                                                            ' the UPDATE still has a first SET item and both
                                                            ' flags keep their stored values.
                                                            sBookingHCancSet = " OrderH_strCancelled = OrderH_strCancelled, OrderH_strPaid = OrderH_strPaid "

                                                    End Select

                                                ElseIf .LocalName = "TransC_lgnNumber" Then
                                                    sDataValue = .ReadString
                                                    ' The sales server sends 0 for a cancelled
                                                    ' transaction. A value of 0, or no value, leaves
                                                    ' OrderH_intCalrevelTransNumber untouched further
                                                    ' down. An unset string converts to 0 in the
                                                    ' comparison there.
                                                    If Not String.IsNullOrEmpty(sDataValue) And IsNumeric(sDataValue) Then
                                                        '
                                                        ' When transaction is cancelled, returned value from 
                                                        ' Sales Server is 0.  
                                                        '
                                                        sCalrevelTransNumber = CInt(sDataValue)
                                                    End If
                                                ' Card expiry and number are kept only for the
                                                ' tblOrderPaymentHistory update after parsing.
                                                ElseIf .LocalName = "BookingH_strCardExpiry" Then
                                                    sCardExpiry = .ReadString

                                                ElseIf .LocalName = "BookingH_strCardNo" Then
                                                    sCardNumber = .ReadString
                                                Else
                                                    ' Other header fields are read only to move the
                                                    ' reader past them; their values are discarded.
                                                    sDataValue = .ReadString

                                                End If

                                            ' A non-element node, such as the header's closing
                                            ' tag, ends the header loop.
                                            Case Else
                                                bProcessingBHeader = True
                                        End Select
                                    Loop

                                ' Each complete Ticket element inside this section becomes one
                                ' INSERT into tblOrderTicketHistory and adds to the ticket total.
                                Case "tblBooking_Detail"
                                    sContents = ""
                                    bProcessingBDetail = .IsEmptyElement  '@ Bug Fix MCV-116
                                    Do While Not bProcessingBDetail
                                        .Read()
                                        Select Case .NodeType
                                            Case XmlNodeType.Element
                                                If .LocalName = "Ticket" Then
                                                    ' The header flag is reused to end the Ticket loop;
                                                    ' it is set True once the Ticket's end is reached
                                                    ' and its INSERT is buffered.
                                                    bProcessingBHeader = False
                                                    ' Ticket fields are not cleared between tickets, so
                                                    ' a field absent from one Ticket keeps the value
                                                    ' read for the previous Ticket.
                                                    Do While Not bProcessingBHeader
                                                        .Read()
                                                        Select Case .NodeType
                                                            Case XmlNodeType.Element
                                                                sXMLPart = .LocalName
                                                                Select Case sXMLPart
                                                                    Case "BookingD_strStatus"
                                                                        sStatus = .ReadString
                                                                        ' "A" or "C" marks the ticket row "BD"; every other
                                                                        ' value read marks it "B".
                                                                        If sStatus = "A" Or sStatus = "C" Then
                                                                            sStatus = "BD"
                                                                        Else
                                                                            sStatus = "B"
                                                                        End If
                                                                    Case "Session_lngSessionId"
                                                                        ' The text is converted implicitly to Integer;
                                                                        ' non-numeric text throws, and the load ends with
                                                                        ' -3.
                                                                        lSessionId = .ReadString
                                                                    Case "Price_strCode"
                                                                        sPriceCode = .ReadString
                                                                    Case "ScreenD_strPhyRowId"
                                                                        sSeatRowId = .ReadString
                                                                    Case "ScreenD_strSeatId"
                                                                        sSeatNumber = .ReadString
                                                                    Case "ScreenD_bytGridRowId"
                                                                        nGridSeatRowId = .ReadString
                                                                    Case "BookingD_bytGridColId"
                                                                        nGridSeatNumber = .ReadString
                                                                    Case "BookingD_intSequence"
                                                                        ' CLng checks that the sequence is numeric as it is
                                                                        ' read; the result is stored back as text.
                                                                        nSequence = CLng(.ReadString)
                                                                    Case "BookingD_strParentTType_strCode"
                                                                        sParentTypeCode = .ReadString
                                                                    Case "BookingD_intPackageGroupNo"
                                                                        sPackageGroupNo = .ReadString
                                                                    Case "BookingD_curValue"
                                                                        nTicketValue = .ReadString
                                                                    Case "Price_strDescription"
                                                                        sPriceDescr = .ReadString
                                                                    Case "Price_strDescriptionAlt"
                                                                        sPriceDescrAlt = .ReadString
                                                                    Case "Price_strParentDescription"
                                                                        sPriceParentDescr = .ReadString
                                                                    Case "Price_strParentDescriptionAlt"
                                                                        sPriceParentDescrAlt = .ReadString
                                                                    Case "Session_dtmRealShow"
                                                                        sDataValue = .ReadString
                                                                        ' The show time must be exactly fourteen digits in
                                                                        ' yyyyMMddHHmmss order; any other text throws
                                                                        ' FormatException, which is caught below as -3.
                                                                        ' Passing Nothing as provider uses the current
                                                                        ' culture.
                                                                        dtmSessionDateTime = DateTime.ParseExact(sDataValue, "yyyyMMddHHmmss", Nothing)
                                                                    Case "Film_strTitle"
                                                                        sMovieName = .ReadString
                                                                    Case "Film_strHOFilmCode"
                                                                        sHOFilmCode = .ReadString
                                                                    Case "Film_HOPK"
                                                                        sHOPK = .ReadString
                                                                    Case "STax_strCode"
                                                                        taxCodeValue = .ReadString

                                                                    Case Else
                                                                        ' Unlisted ticket fields are read only to advance
                                                                        ' the reader.
                                                                        sDataValue = .ReadString
                                                                End Select
                                                            ' A non-element node after the Ticket's fields, such
                                                            ' as its closing tag, marks the Ticket complete and
                                                            ' builds its INSERT from the values gathered so far.
                                                            Case Else

                                                                '
                                                                ' SQL to insert Ticket accordingly.
                                                                '
                                                                sContents = " INSERT INTO tblOrderTicketHistory"
                                                                sContents &= "("
                                                                sContents &= "OrderH_intID, OrderH_strUserId,"
                                                                sContents &= "OrderTH_intSessionId, Price_strCode,"
                                                                sContents &= "OrderTH_intTicketPriceInCents, OrderTH_strSeatsSelected,"
                                                                sContents &= "OrderTH_strSeatRowId, OrderTH_strSeatNum,"
                                                                sContents &= "OrderTH_intGridSeatRowId, OrderTH_intGridSeatNum, "
                                                                sContents &= "OrderTH_intSequence,"
                                                                sContents &= "OrderTH_intPackageGroupNo, OrderTH_strParentTTypeCode, "
                                                                sContents &= "OrderTH_strStatus,"
                                                                sContents &= "Price_strDescription, Price_strDescriptionAlt,"
                                                                sContents &= "Price_strParentDescription, Price_strParentDescriptionAlt,"
                                                                sContents &= "OrderTH_dtmSessionDateTime, OrderTH_strMovieName,"
                                                                sContents &= "OrderTH_strFilmHOPK, OrderTH_strFilmHOCode,"
                                                                sContents &= "STax_strCode"
                                                                sContents &= ") VALUES("
                                                                sContents &= OrderHistoryID & "," & DataServices.SQLStr(Trim(sUserID)) & ","
                                                                ' Text values are quoted through DataServices.SQLStr
                                                                ' and numeric ones pass through CLng. An empty
                                                                ' value, grid, sequence or package field therefore
                                                                ' raises InvalidCastException and aborts the whole
                                                                ' load with -3.
                                                                sContents &= lSessionId & "," & DataServices.SQLStr(sPriceCode) & ","
                                                                sContents &= CLng(nTicketValue) & ", 'Y'," 'sSeatsSelected + TicketSeatRow coalesced here from Cinema
                                                                sContents &= DataServices.SQLStr(sSeatRowId) & "," & DataServices.SQLStr(sSeatNumber) & ","
                                                                sContents &= CLng(nGridSeatRowId) & "," & CLng(nGridSeatNumber) & ","
                                                                sContents &= CLng(nSequence) & ","
                                                                sContents &= CLng(sPackageGroupNo) & "," & DataServices.SQLStr(sParentTypeCode) & ","
                                                                sContents &= DataServices.SQLStr(sStatus) & ","
                                                                sContents &= DataServices.SQLStr(sPriceDescr) & "," & DataServices.SQLStr(sPriceDescrAlt) & ","
                                                                sContents &= DataServices.SQLStr(sPriceParentDescr) & "," & DataServices.SQLStr(sPriceParentDescrAlt) & ","
                                                                sContents &= DataServices.SQLStr(dtmSessionDateTime) & ", " & DataServices.SQLStr(sMovieName) & ","
                                                                sContents &= DataServices.SQLStr(sHOPK) & ", " & DataServices.SQLStr(sHOFilmCode) & ","
                                                                sContents &= DataServices.SQLStr(taxCodeValue)
                                                                sContents &= ")"
                                                                ' The ticket's value text is converted implicitly
                                                                ' and added to the ticket total. Example: two
                                                                ' tickets of 1250 leave nOrderHTicketValue at 2500.
                                                                nOrderHTicketValue += nTicketValue
                                                                ' Append step: increment the index, grow the array
                                                                ' while keeping earlier slots, then store the INSERT
                                                                ' in the new last slot.
                                                                nBufferSqlLine += 1
                                                                ReDim Preserve sReturn(nBufferSqlLine)
                                                                sReturn(nBufferSqlLine) = sContents
                                                                ' Ends this Ticket's loop; the detail loop then
                                                                ' reads the next Ticket or the section's closing
                                                                ' tag.
                                                                bProcessingBHeader = True

                                                        End Select
                                                    Loop 'Reading Booking Price detail
                                                End If
                                            ' A non-element node at detail level, such as the
                                            ' section's closing tag, ends the detail loop and
                                            ' hands control back to the outer loop.
                                            Case Else
                                                bProcessingBDetail = True
                                        End Select
                                    Loop 'Reading Booking details

                                ' Concession elements in this section become
                                ' tblOrderInventoryHistory INSERTs, except booking-fee ones, which
                                ' only add to the fee total.
                                Case "tblBooking_Inv"
                                    sContents = ""  'sContents is SQL to insert inv accordingly
                                    sStatus = ""    'sStatus is tblOrderInventoryHistory.OrderIH_strStatus
                                    ' These fields are cleared once per inventory section, not per
                                    ' Concession, so a later Concession without one of them reuses
                                    ' the previous value; sItemId and nQuantity are not cleared
                                    ' here at all.
                                    nTicketValue = ""
                                    sPriceDescr = ""
                                    sPriceDescrAlt = ""
                                    sParentTypeCode = ""
                                    sPackageGroupNo = ""
                                    taxCodeValue = ""
                                    nSequence = ""
                                    ' Same empty-element guard as the other two sections.
                                    bProcessingBDetail = .IsEmptyElement  '@ Bug Fix MCV-116
                                    Do While Not bProcessingBDetail
                                        .Read()
                                        Select Case .NodeType
                                            Case XmlNodeType.Element
                                                If .LocalName = "Concession" Then
                                                    bProcessingBHeader = False
                                                    ' The fee flag is reset for each Concession, so it
                                                    ' reflects only that Concession's
                                                    ' BookingI_strBookingFee.
                                                    bProcessingBInv = False
                                                    Do While Not bProcessingBHeader
                                                        .Read()
                                                        Select Case .NodeType
                                                            Case XmlNodeType.Element
                                                                Select Case .LocalName
                                                                    Case "BookingI_strBookingFee"
                                                                        sDataValue = .ReadString
                                                                        ' Only the text "Y" marks a booking fee; any other
                                                                        ' value or no value leaves the Concession as a
                                                                        ' regular item.
                                                                        If sDataValue = "Y" Then
                                                                            bProcessingBInv = True
                                                                        Else
                                                                            bProcessingBInv = False
                                                                        End If
                                                                    Case "BookingI_intQuantity"
                                                                        nQuantity = .ReadString
                                                                    Case "BookingI_strStatus"
                                                                        sStatus = .ReadString
                                                                        ' Same status mapping as tickets: "A" or "C" becomes
                                                                        ' "BD", anything else read becomes "B".
                                                                        If sStatus = "A" Or sStatus = "C" Then
                                                                            sStatus = "BD"
                                                                        Else
                                                                            sStatus = "B"
                                                                        End If
                                                                    Case "Item_strItemId"
                                                                        sItemId = .ReadString
                                                                    Case "BookingI_intSequence"
                                                                        nSequence = CLng(.ReadString)
                                                                    Case "BookingI_strParentTType_strCode"
                                                                        sParentTypeCode = .ReadString
                                                                    Case "BookingI_intPackageGroupNo"
                                                                        sPackageGroupNo = .ReadString
                                                                    Case "BookingI_curValueEach"
                                                                        nTicketValue = .ReadString
                                                                    Case "Item_strItemDescription"
                                                                        sPriceDescr = .ReadString
                                                                    Case "Item_strItemDescriptionAlt"
                                                                        sPriceDescrAlt = .ReadString
                                                                    Case "STax_strCode"
                                                                        taxCodeValue = .ReadString
                                                                    Case Else
                                                                        ' Unlisted concession fields are read only to
                                                                        ' advance the reader.
                                                                        sDataValue = .ReadString
                                                                End Select
                                                            Case Else
                                                                ' Non-fee Concession: buffered as an INSERT with its
                                                                ' unit value and quantity, both converted with CLng.
                                                                If Not bProcessingBInv Then
                                                                    sContents = "INSERT INTO tblOrderInventoryHistory"
                                                                    sContents &= "("
                                                                    sContents &= "OrderH_intID, OrderH_strUserId,"
                                                                    sContents &= "Item_strItemId,"
                                                                    sContents &= "OrderIH_intPriceInCents,"
                                                                    sContents &= "OrderIH_intSequence,"
                                                                    sContents &= "OrderIH_intPackageGroupNo, OrderIH_strParentTTypeCode, "
                                                                    sContents &= "OrderIH_strStatus,"
                                                                    sContents &= "OrderIH_intQty,"
                                                                    sContents &= "Item_strItemDescription, Item_strItemDescriptionAlt,"
                                                                    sContents &= "STax_strCode"
                                                                    sContents &= ") VALUES("
                                                                    sContents &= OrderHistoryID & "," & DataServices.SQLStr(Trim(sUserID)) & ","
                                                                    sContents &= DataServices.SQLStr(sItemId) & ","
                                                                    sContents &= CLng(nTicketValue) & ","
                                                                    sContents &= CLng(nSequence) & ","
                                                                    sContents &= CLng(sPackageGroupNo) & "," & DataServices.SQLStr(sParentTypeCode) & ","
                                                                    sContents &= DataServices.SQLStr(sStatus) & ","
                                                                    sContents &= CLng(nQuantity) & ","
                                                                    sContents &= DataServices.SQLStr(sPriceDescr) & "," & DataServices.SQLStr(sPriceDescrAlt) & ","
                                                                    sContents &= DataServices.SQLStr(taxCodeValue)
                                                                    sContents &= ")"
                                                                    ' The concession total grows by unit value times
                                                                    ' quantity. Example: 300 each with quantity 2 adds
                                                                    ' 600 to nOrderHConcValue.
                                                                    nOrderHConcValue += CLng(nTicketValue) * CLng(nQuantity)
                                                                    nBufferSqlLine += 1
                                                                    ReDim Preserve sReturn(nBufferSqlLine)
                                                                    sReturn(nBufferSqlLine) = sContents
                                                                    bProcessingBHeader = True
                                                                Else
                                                                    ' Booking-fee Concession: no row is written, and its
                                                                    ' value times quantity goes to nOrderHBFeeValue.
                                                                    ' Example: 75 each with quantity 2 adds 150.
                                                                    nOrderHBFeeValue += CLng(nTicketValue) * CLng(nQuantity)
                                                                    bProcessingBHeader = True
                                                                End If
                                                        End Select
                                                    Loop 'Reading Booking inventory detail
                                                End If
                                            ' A non-element node at section level ends the
                                            ' inventory loop.
                                            Case Else
                                                bProcessingBDetail = True
                                        End Select
                                    Loop 'Reading Booking inventory  
                                ' Elements with any other name are left to the outer loop, which
                                ' reads past them.
                                Case Else
                            End Select

                        Case Else

                    End Select

                Loop

            End With
            '
            ' Write Order Header to buffer
            '
            sContents = "UPDATE tblOrderHistory SET " & sBookingHCancSet  'NB String format to enable later update of total
            ' OrderH_strTransIdTemp is cleared in the same UPDATE that writes the four totals.
            sContents &= ", OrderH_strTransIdTemp = ''"
            sContents &= ", OrderH_intBFeeValueinCents = " & nOrderHBFeeValue
            sContents &= ", OrderH_intTicketValueinCents = " & nOrderHTicketValue
            sContents &= ", OrderH_intConcValueinCents = " & nOrderHConcValue
            ' The order value is the sum of the three totals. Example: 2500 for tickets, 600 for
            ' concessions and 150 in fees give 3250.
            sContents &= ", OrderH_intOrderValueinCents = " & (nOrderHConcValue + nOrderHTicketValue + nOrderHBFeeValue) 'Total TTC Value only
            'Add Order History modification: When associating a cinema transaction with the OrderHistory record,
            'also store the associated Calrevel TransactionNumber for subsequent Cancellation.
            '
            If sCalrevelTransNumber > 0 Then
                sContents &= ", OrderH_intCalrevelTransNumber = " & sCalrevelTransNumber
            End If
            '
            ' where OrderH_intID = OrderHistoryID
            '
            sContents &= " WHERE OrderH_intID = " & OrderHistoryID
            ' The header UPDATE fills slot 0, so it is the first statement in the buffer.
            sReturn(0) = sContents

            'Update duplicated payment details on the tblOrderPaymentHistory for display during Order Summary
            If Not String.IsNullOrEmpty(sCardExpiry) AndAlso sCardExpiry.Length = 6 AndAlso
               Not String.IsNullOrEmpty(sCardNumber) Then
                ' A six-character expiry is split into four year characters followed by two month
                ' characters; any other length, or no card number, skips this update.
                Dim sExpYr As String = sCardExpiry.Substring(0, 4)
                Dim sExpMth As String = sCardExpiry.Substring(4, 2)


                ' Updates only this order's payment rows whose OrderPH_strCard equals the card
                ' number from the booking; with no match, nothing changes.
                sContents = String.Format("UPDATE dbo.tblOrderPaymentHistory SET OrderPH_strExpiryYear = {0}, " &
                                          "OrderPH_strExpiryMonth = {1} WHERE OrderH_intId = {2} AND OrderPH_strCard = {3}",
                                          DataServices.SQLStr(sExpYr),
                                          DataServices.SQLStr(sExpMth),
                                          OrderHistoryID,
                                          DataServices.SQLStr(sCardNumber))

                ' Appended after every ticket and concession statement.
                nBufferSqlLine = nBufferSqlLine + 1
                ReDim Preserve sReturn(nBufferSqlLine)
                sReturn(nBufferSqlLine) = sContents

            End If

            ' All buffered statements are handed over in one call; a False result returns -2, and
            ' the rehydrate and reload steps are skipped.
            If Not ds.ExecuteBuffer(sReturn) Then
                Return -2
            End If

            ' Runs only after the buffer has executed; a False result returns -2.
            If Not RehydrateOrderFromHistory(OrderHistoryID, Outcome) Then
                Return -2
            End If

            ' Runs only after RehydrateOrderFromHistory succeeds; a False result returns -2.
            If Not LoadOrder(Outcome) Then
                Return -2
            End If

            'reset private variables
            msTransIdTemp = ""
            ' Cleared on success only; the error returns leave msTransIdTemp and mnOfflineTransNo
            ' as they were.
            mnOfflineTransNo = 0
            Outcome = "OK"
            Return 0
        Catch oex As System.Exception

            ' Any exception, such as a failed conversion during the XML walk or the
            ' unavailable-booking exception, is logged and returned as -3 with its message in
            ' Outcome.
            Outcome = oex.Message.ToString()
            Utility.ErrorMgr(0, Outcome, "Order.LoadBookingFromCinema", msConfigUtilAppName)
            Return -3

        Finally

            ' Finally also runs for exits taken before the reader was created, hence the Nothing
            ' check.
            If Not (xmlPriceDetails Is Nothing) Then
                xmlPriceDetails.Close()
            End If
            If Not (oProxy Is Nothing) Then
                If sLTXID <> "" Then 'We didn't create a new transaction so there's nothing to cancel 
                    Utility.InitVSSParams(oParams)
                    ' The temporary transaction is cancelled on success as well as on error. A
                    ' cancel failure is logged and overwrites Outcome, but the code already being
                    ' returned does not change.
                    nResultCode = oProxy.ExecVSSCmd(sLTXID, "TransCancel", oParams, sCalrevelRetXML, Outcome)
                    If nResultCode <> 0 Then
                        Outcome = "Error Cancelling Temporary Conversation at Cinema.  Return: " & nResultCode & ". Consult Sales Server Log for more Detail"
                        Utility.ErrorMgr(0, Outcome, "Order.LoadBookingFromCinema", msConfigUtilAppName)
                    End If
                End If
                ' Disposed only after the cancel, because the cancel is sent through this proxy.
                oProxy.Dispose()
                oProxy = Nothing
            End If
            If Not (ds Is Nothing) Then
                ' Released last, after every use of the data connection in this method.
                ds.Dispose()
                ds = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' This method calls the Cinema to get the status of the booking number
    ''' </summary>
    ''' <param name="BookingNumber">The booking number.</param>
    ''' <param name="CinemaID">The cinema number.</param>
    ''' <param name="ClientID">The client number</param>
    ''' <param name="AppId">The Application ID, used to identify application on the cinema.</param>
    ''' <param name="Outcome">Any description of error or exceptions when they occur.</param>
    ''' <remarks>This class is used to create the Cinema session/TransactionsDT
    ''' to interrogate the status of the booking with its Calrevel Booking Number</remarks>
    Public Shared Function GetBookingRefundStatus(ByVal BookingNumber As Integer,
                                     ByVal CinemaID As String,
                                     ByVal ClientID As String,
                                     ByVal AppId As String,
                                     ByRef Outcome As String) As Integer

        ' Forwards to the ten-argument overload with Nothing for the XML, ticket and concession
        ' outputs and for the two trailing arguments, so only the result code and Outcome come
        ' back.
        Return GetBookingRefundStatus(BookingNumber,
                                      CinemaID,
                                      ClientID,
                                      AppId,
                                      Outcome, Nothing, Nothing, Nothing, Nothing, Nothing)


    End Function
    ''' <summary>
    ''' This method calls the Cinema to get the status of the booking number with tickets and concessions
    ''' </summary>
    ''' <param name="BookingNumber">The booking number.</param>
    ''' <param name="CinemaID">The cinema number.</param>
    ''' <param name="ClientID">The client number</param>
    ''' <param name="AppId">The Application ID, used to identify application on the cinema.</param>
    ''' <param name="Outcome">Any description of error or exceptions when they occur.</param>
    ''' <param name="BookingXml">Returns the xml containing the booking information in string format</param>
    ''' <param name="BookingTickets">Returns the tickets in Ticket object form</param>
    ''' <param name="BookingConcessions">Returns the concessions in Concession object form</param>
    ''' <remarks>This class is used to create the Cinema session/TransactionsDT
    ''' to interrogate the status of the booking with its Calrevel Booking Number</remarks>
    Public Shared Function GetBookingRefundStatus(ByVal BookingNumber As Integer,
                                     ByVal CinemaID As String,
                                     ByVal ClientID As String,
                                     ByVal AppId As String,
                                     ByRef Outcome As String,
                                     ByRef BookingXml As String,
                                     ByRef BookingTickets() As Ticket,
                                     ByRef BookingConcessions() As Concession) As Integer

        ' Same call, but the three outputs are passed through by reference, and an empty string
        ' and False fill the two trailing arguments.
        Return GetBookingRefundStatus(BookingNumber,
                                      CinemaID,
                                      ClientID,
                                      AppId,
                                      Outcome, BookingXml, BookingTickets, BookingConcessions, "", False)

    End Function

End Class
