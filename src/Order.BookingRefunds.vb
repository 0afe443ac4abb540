' Queries a cinema sales server for a booking's refund status and turns the returned booking XML
' into arrays of Ticket and Concession records. Those arrays have the shape
' PopulateBookingItemFieldsInOrder takes, and it copies booking numbers, sequence numbers, refund
' status and collection flags from them onto an Order's tickets and concessions. The file also
' cancels unpaid bookings, then releases their seats and marks the local order history. It also
' provides QueryBookingRefund overloads that fill in default arguments and forward to a fuller
' overload. Every server call follows the same order: create a proxy, Init it with the cinema and
' client IDs, run a VSS command with VSSParameters, then dispose the proxy in a Finally block.
' Results return as an integer code, with text in the ByRef Outcome.
Imports System.Collections.Generic
Imports System.IO
Imports System.Xml
Imports System.Diagnostics

Imports Calrevel.SalesServer.Client.Seating
Imports ceTe.DynamicPDF
Imports System.Drawing
Imports Calrevel.Connect.Logging
Imports Calrevel.EBusiness.DataContracts
Imports Calrevel.VSS.SoapAdaptors

Partial Public Class Order
    Implements IDisposable

#Region " Methods "

    ' Added for v11.8
#Region " Get Booking Refund Status "
    ''' <summary>
    ''' Returns 0 on success with BookingXml, BookingTickets and BookingConcessions filled. It
    ''' returns -8 when an ID is blank, -1 when the proxy cannot Init, and -3 on a parse failure or
    ''' exception. Any other server code is returned unchanged, for example 10 for not found or 77
    ''' for already refunded or cancelled. GetVoucherStatus is passed ByRef but is only read.
    ''' </summary>
    Public Shared Function GetBookingRefundStatus(ByVal BookingNumber As Integer, ByVal CinemaID As String, ByVal ClientID As String, ByVal AppId As String, ByRef Outcome As String, ByRef BookingXml As String, ByRef BookingTickets As Ticket(), ByRef BookingConcessions As Concession(), ByVal ConnectionString As String, ByRef GetVoucherStatus As Boolean) As Integer

        Const THIS_METH As String = "GetBookingRefundStatus"
        Dim objParsed As Collection
        Dim sReturned As String
        Dim iReturn As Integer
        Dim cnCinema As ISalesSrvrProxy = Nothing
        Dim VSSParams As VSSParameters
        VSSParams = New VSSParameters

        Try
            Outcome = "OK"

            ' In Visual Basic, comparing Nothing with "" gives True, so a null ID also returns -8.
            ' These checks run before any proxy exists, so the Finally block has nothing to
            ' dispose.
            If CinemaID = "" Then
                Outcome = "Cinema ID Required - Order Not Correctly Initialised"
                Return -8
            End If

            If ClientID = "" Then
                Outcome = "Client ID Required - Order Not Correctly Initialised"
                Return -8
            End If

            ' Proxy Init
            cnCinema = SalesSrvrProxy.CreateProxy(AppId, ConnectionString, "", False)  'Limits connection to a single Cinema / To Accept Connection String from Client

            ' A failed Init still passes through Finally, which disposes the proxy that was
            ' created.
            If Not cnCinema.Init(CinemaID, ClientID, False) Then
                Outcome = "Could Not Connect To Cinema"
                Return -1
            End If

            With cnCinema
                ' Set Parameters and Process
                InitVSSParams(VSSParams)
                VSSParams.Param1 = CStr(BookingNumber)
                ' Sends the flag as a pipe-delimited name=value pair: True sends
                ' "|GetVoucherStatus=Y|" and False sends "|GetVoucherStatus=N|".
                VSSParams.Param2 = If(GetVoucherStatus, "|GetVoucherStatus=Y|", "|GetVoucherStatus=N|")
                ' Runs without a conversation name. ExecVSSCmd may write Outcome, but every branch
                ' below replaces it.
                iReturn = .ExecVSSCmd("", "GetBookingRefundStatus", VSSParams, sReturned, Outcome)

                ' Process Results
                Select Case iReturn
                    ' A server result of 0 can still become -3 here if either the VSS return data
                    ' or the booking XML fails to parse.
                    Case 0
                        ' Get Booking XML
                        If Not .ParseVSSReturn(sReturned, objParsed, Outcome) Then
                            Outcome = "Error parsing VSS return data for 'GetBookingRefundStatus'"
                            iReturn = -3
                        Else
                            ' VB Collection indexing starts at 1, so this takes the second parsed
                            ' value as the booking XML.
                            BookingXml = objParsed(2)
                            ' If this returns False, the arrays may still hold records that were
                            ' appended before the failure.
                            If ParseBooking(BookingXml, BookingTickets, BookingConcessions) Then
                                Outcome = "OK"
                            Else
                                Outcome = "Error parsing Booking XML data for 'GetBookingRefundStatus'"
                                iReturn = -3
                            End If
                        End If

                        ' Booking Not Found
                    Case 10
                        Outcome = "Booking could not be found with Booking Number: " & BookingNumber & " and Cinema ID: " & CinemaID

                        ' Already Refunded
                    Case 77
                        Outcome = "The booking has already been refunded or cancelled"

                        ' Other Error
                    Case Else
                        ' Every code other than 0, 10 and 77 falls here and is returned unchanged
                        ' to the caller.
                        Outcome = "An unexpected error occurred while searching for this booking"
                End Select
                ' Returning from inside the Try still runs the Finally block, so the proxy is
                ' disposed on this path too.
                Return iReturn
            End With

        Catch ex As Exception
            ' Exceptions share -3 with parse failures, so only the Outcome text tells the two
            ' apart.
            Outcome = ex.Message.ToString
            Return -3
        Finally
            ' Tidy Up
            If cnCinema IsNot Nothing Then
                ' Disposal here covers every exit after the proxy was created, including the Init
                ' failure and exceptions.
                cnCinema.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For callers that do not need card details: the card number and token are written into locals
    ''' and dropped.
    ''' </summary>
    Private Shared Function ParseBooking(ByVal BookingXml As String, ByRef BookingTickets As Ticket(), ByRef BookingConcessions As Concession()) As Boolean
        Dim CardNumber As String = "", CardToken As String = ""
        Return ParseBooking(BookingXml, BookingTickets, BookingConcessions, CardNumber, CardToken)
    End Function

    ''' <summary>
    ''' Reads the XML as a stream and remembers the name of the last start element. Each text node
    ''' is assigned to a field of the current Ticket or Concession according to that name. A new
    ''' object is created at each Ticket or Concession start element and appended to its array at
    ''' the matching end element. Returns False on null or empty input or on any exception, such as
    ''' malformed XML or a CInt on non-numeric text. Otherwise it returns True.
    ''' </summary>
    Private Shared Function ParseBooking(ByVal BookingXml As String, ByRef BookingTickets As Ticket(), ByRef BookingConcessions As Concession(), ByRef CardNumber As String, ByRef CardToken As String) As Boolean
        Dim objConcession As Concession
        Dim objTicket As Ticket
        Dim sr As StringReader
        Dim xmlr As XmlTextReader
        Dim sActiveNode As String

        Try

            ' Init Parms
            ReDim BookingTickets(-1)
            ' With the line above, resets both arrays to zero length. Callers therefore always get
            ' empty arrays rather than Nothing, and the append logic below can grow them from
            ' Length 0.
            ReDim BookingConcessions(-1)

            ' Null and empty input both return False after the arrays have been emptied.
            If BookingXml Is Nothing Then
                Return False
            End If

            If BookingXml = "" Then
                Return False
            End If

            ' Declare Stream Objects
            sr = New StringReader(BookingXml)
            xmlr = New XmlTextReader(sr)
            ' Stops the reader from resolving external resources, such as DTDs referenced by the
            ' document.
            xmlr.XmlResolver = Nothing

            ' Read XML from passed String
            With xmlr
                Do While .Read
                    ' Only Element, Text and EndElement nodes are acted on. Whitespace between
                    ' elements comes as a different node type and is ignored.
                    Select Case .NodeType
                        Case XmlNodeType.Element
                            sActiveNode = .LocalName
                            Select Case sActiveNode
                                ' Ticket and concession fields are expected inside these elements.
                                ' A field arriving before any object was created would throw, and
                                ' the method would return False.
                                Case "Ticket" : objTicket = New Ticket
                                Case "Concession" : objConcession = New Concession
                            End Select
                        Case XmlNodeType.Text
                            Select Case sActiveNode

                                ' Normal Transaction (OK)
                                Case "BookingH_intNextBookingNo"
                                ' These cases have empty bodies, so the names are recognised and
                                ' skipped. Visual Basic Case blocks do not fall through, so they
                                ' never reach the next assignment.
                                Case "BookingH_strName"
                                Case "BookingH_strPhone"
                                Case "BookingH_strStatus"
                                Case "BookingH_dtmDateBooked"
                                Case "BookingH_dtmDateCollected"
                                Case "BookingH_curValueOfBooking"
                                Case "BookingD_intNextBookingNo"
                                    ' Integer fields use CInt, so non-numeric text throws and the
                                    ' whole parse returns False.
                                    objTicket.BookingNumberI = CInt(.Value)
                                Case "BookingD_intSequence"
                                    objTicket.BookingSequenceNumberI = CInt(.Value)
                                Case "BookingD_strParentTType_strCode"
                                    ' An empty parent code leaves the ticket's child flag and
                                    ' parent code at their defaults, so the ticket is treated as a
                                    ' standalone ticket.
                                    If .Value <> "" Then                            ' Parent Ticket Type
                                        objTicket.IsChildTicketI = True             ' If not blank it is a Child
                                        objTicket.ParentTTypeCodeI = .Value         ' Store Parent code - to re-associate Seat Allocation
                                    End If
                                Case "BookingD_intPackageGroupNo"
                                    objTicket.PackageGroupNoI = CInt(.Value)
                                Case "PGroup_strCode"
                                Case "Price_strCode"
                                    objTicket.TicketTypeI = .Value
                                Case "AreaCat_strCode"
                                    objTicket.AreaCatSequenceNo = CInt(.Value)
                                Case "Price_strDescription"
                                    objTicket.Description = .Value                  ' Set to Seat Name by default, may be set to Price description on return from function if so indicated
                                Case "Price_strDescriptionAlt"
                                    objTicket.AltDescription = .Value
                                Case "BookingD_dtmDateCollected"
                                    If IsVSSNullDate(.Value) Then                   ' Evaluates dates to either Ticket Collected (True) or UnCollected (False)
                                        objTicket.BookingTicketCollectedI = False
                                    Else
                                        objTicket.BookingTicketCollectedI = True
                                    End If
                                Case "Session_lngSessionId"
                                    objTicket.SessionIdI = CInt(.Value)
                                Case "ScreenD_strPhyRowId"
                                    objTicket.SeatRowId = .Value
                                Case "ScreenD_strSeatId"
                                    objTicket.SeatNum = .Value

                                    ' Refunded Transaction
                                Case "TransT_strStatus"
                                    ' Refund status and historical refund type are stored as raw
                                    ' strings, unconverted.
                                    objTicket.BookingRefundStatusI = .Value
                                Case "TransT_strHistoricalRefundType"
                                    objTicket.BookingHistoricalRefundTypeI = .Value

                                    ' Item OK
                                Case "BookingI_intNextBookingNo"                 ' Need to Populate in Concession Object
                                    objConcession.BookingNumberI = CInt(.Value)
                                Case "BookingI_intSequence"
                                    objConcession.BookingSequenceNumberI = CInt(.Value)
                                Case "BookingI_strParentTType_strCode"
                                    If .Value <> "" Then
                                        ' As with tickets, the parent code is only stored when it
                                        ' is non-empty.
                                        objConcession.OrderI_strParentTTypeCodeI = .Value
                                    End If
                                Case "BookingI_intPackageGroupNo"
                                    objConcession.OrderI_intPackageGroupNoI = CInt(.Value)
                                Case "Item_strItemId"
                                    objConcession.Item_strItemIdI = .Value
                                Case "BookingI_intQuantity"
                                    objConcession.OrderI_intQtyI = CInt(.Value)
                                Case "BookingI_strBookingFee"
                                    ' Compares case-insensitively against "Y": "y" or "Y" gives
                                    ' True, and "N" or any other text gives False.
                                    objConcession.IsBookingFeeI = CBool(.Value.ToUpper = "Y")
                                Case "BookingI_dtmDateCollected"
                                    If IsVSSNullDate(.Value) Then                   ' Evaluates dates to either Ticket Collected (True) or UnCollected (False)
                                        objConcession.BookingItemCollectedI = False
                                    Else
                                        objConcession.BookingItemCollectedI = True
                                    End If
                                Case "Item_strItemDescription"
                                    objConcession.Item_strItemDescription = .Value
                                Case "Item_strItemDescriptionAlt"
                                    objConcession.Item_strItemDescriptionAlt = .Value
                                Case "Item_strRedeemedAsItem"
                                Case "Item_strRedeemable"
                                Case "Item_strPrintOnVoucher"
                                Case "Item_strReport"

                                    ' Refunded Item
                                Case "BookingI_curValueEach"
                                    ' The value is stored as an integer without scaling, so the
                                    ' XML value is taken to be already in cents.
                                    objConcession.OrderI_intPriceInCentsI = CInt(.Value)
                                Case "TransI_strStatus"
                                    objConcession.BookingRefundStatusI = .Value
                                Case "TransI_strHistoricalRefundType"
                                    objConcession.BookingHistoricalRefundTypeI = .Value

                                ' Pass back actual booking ticket Status for Details Report - 08/02/2010
                                Case "BookingD_strStatus"
                                    ' Stores the ticket's own status text, separate from its
                                    ' refund status.
                                    objTicket.BookingStatus = .Value
                                Case "BookingH_strCardNo"
                                    ' Card number and token are last-value-wins across the
                                    ' document. Only this five-argument overload passes them back.
                                    CardNumber = .Value
                                Case "TransC_strToken"
                                    CardToken = .Value
                            End Select
                        Case XmlNodeType.EndElement
                            Select Case .LocalName
                                ' Closing the header element is recognised but triggers no action.
                                Case "tblBooking_Header"
                                Case "Ticket"
                                    ' Grows the array by one slot and stores the current object
                                    ' there. For example, Length 0 becomes length 1 with the
                                    ' ticket at index 0.
                                    ReDim Preserve BookingTickets(BookingTickets.Length)
                                    BookingTickets(BookingTickets.Length - 1) = objTicket
                                Case "Concession"
                                    ' Same append pattern as tickets: each closing Concession
                                    ' element adds the most recently created concession.
                                    ReDim Preserve BookingConcessions(BookingConcessions.Length)
                                    BookingConcessions(BookingConcessions.Length - 1) = objConcession
                            End Select
                    End Select
                Loop
            End With

        Catch
            ' Catches every exception and reports only False; records appended before the failure
            ' remain in the arrays.
            Return False
        End Try

        ' Reaching the end of the document returns True even if no Ticket or Concession element
        ' was found.
        Return True

    End Function

    ' Added for V11.6
    Public Shared Function PopulateBookingItemFieldsInOrder(ByRef OrderToPopulate As Order, ByVal BookingTickets As Ticket(), ByVal BookingConcession As Concession()) As Boolean

        ' Declarations
        Dim bMatched As Boolean
        ' Each list holds server records already claimed by an order item, so no record is matched
        ' twice. The method returns False as soon as any order item finds no record, or a
        ' concession orders more than a record holds. Items populated before that point keep their
        ' new values.
        Dim colConVoucher As Generic.List(Of Concession)
        Dim colTicketVoucher As Generic.List(Of Ticket)
        Dim Session As Session
        Dim TicketInOrder As Ticket
        Dim ConcInOrder As Concession
        Dim TicketFromVSS As Ticket
        Dim ConcFromVSS As Concession

        Try
            colTicketVoucher = New Generic.List(Of Ticket)
            colConVoucher = New Generic.List(Of Concession)

            ' Loop Through Order Sessions
            For Each Session In OrderToPopulate.Sessions

                For Each TicketInOrder In Session.Tickets

                    ' Reset for each order ticket. For a package, the one flag covers all child
                    ' tickets and package concessions, so a single match anywhere in the package
                    ' passes the check below.
                    bMatched = False

                    If TicketInOrder.IsTicketPackage Then           ' Handle Ticket Packages

                        For Each ChildTicketInOrder As Ticket In TicketInOrder.PackageTickets
                            ' Find Matching Ticket Voucher
                            For Each TicketFromVSS In BookingTickets
                                ' A child record matches when it is flagged as a child and shares
                                ' the package's session. Its type must equal the child's type, its
                                ' parent code must equal the package's type, its package group
                                ' must match, and it must not already be claimed.
                                If TicketFromVSS.IsChildTicket AndAlso _
                                     (TicketInOrder.SessionId = TicketFromVSS.SessionId And _
                                     ChildTicketInOrder.TicketType = TicketFromVSS.TicketType And _
                                     TicketInOrder.TicketType = TicketFromVSS.ParentTTypeCode And _
                                     TicketInOrder.PackageGroupNo = TicketFromVSS.PackageGroupNo And _
                                     colTicketVoucher.IndexOf(TicketFromVSS) = -1) Then

                                    bMatched = True

                                    colTicketVoucher.Add(TicketFromVSS)

                                    ' Match Found
                                    ChildTicketInOrder.BookingSequenceNumberI = TicketFromVSS.BookingSequenceNumber
                                    ' The package ticket takes its booking values from each
                                    ' matched child record. With several children, the values from
                                    ' the last matched child are the ones kept.
                                    TicketInOrder.BookingNumberI = TicketFromVSS.BookingNumber
                                    TicketInOrder.BookingSequenceNumberI = TicketFromVSS.BookingSequenceNumber
                                    TicketInOrder.BookingRefundStatusI = TicketFromVSS.BookingRefundStatus
                                    TicketInOrder.BookingHistoricalRefundTypeI = TicketFromVSS.BookingHistoricalRefundType
                                    TicketInOrder.BookingTicketCollectedI = TicketFromVSS.BookingTicketCollected

                                    Exit For

                                End If
                            Next
                        Next

                        ' Loop Through Package Concessions 
                        For Each ConInOrder As Concession In TicketInOrder.PackageConcessions

                            For Each ConcFromVSS In BookingConcession
                                ' Concessions with package group 0 are skipped here and can only
                                ' be matched by the order-level concession loop below.
                                If ConcFromVSS.OrderI_intPackageGroupNo <> 0 Then     ' If Concession has PackageGroupNo - Added 30/01/09
                                    ' check Concession PackageGroupNo Matches a Ticket Package Defined in Order
                                    ' Also check that Ticket PackageGroupNo = Concession PackageGroupNo. (Added 30/01/09)
                                    If TicketInOrder.TicketType = ConcFromVSS.OrderI_strParentTTypeCode And _
                                      TicketInOrder.PackageGroupNo = ConcFromVSS.OrderI_intPackageGroupNo And _
                                      ConInOrder.Item_strItemId = ConcFromVSS.Item_strItemId And _
                                      colConVoucher.IndexOf(ConcFromVSS) = -1 Then

                                        bMatched = True

                                        ' Match Found
                                        If ConInOrder.OrderI_intQty = ConcFromVSS.OrderI_intQty Then        ' Quantity ordered matches quantity for redemption - quantities match - mark this concession as matched and remove from consideration
                                            colConVoucher.Add(ConcFromVSS)
                                        ElseIf ConInOrder.OrderI_intQty < ConcFromVSS.OrderI_intQty Then    ' Quantity ordered less than quantity for redemption - decrement quantity 
                                            ' Changes the element inside the caller's array, so
                                            ' the concessions passed in have reduced quantities
                                            ' after the call.
                                            ConcFromVSS.OrderI_intQtyI = ConcFromVSS.OrderI_intQty - ConInOrder.OrderI_intQty
                                        Else                                                                ' Quantity ordered greather than quantity for redemption - can never be found as term not met.
                                            Return False
                                        End If

                                        ConInOrder.BookingNumberI = ConcFromVSS.BookingNumber
                                        ConInOrder.BookingSequenceNumberI = ConcFromVSS.BookingSequenceNumber
                                        ConInOrder.BookingRefundStatusI = ConcFromVSS.BookingRefundStatus
                                        ConInOrder.BookingHistoricalRefundTypeI = ConcFromVSS.BookingHistoricalRefundType

                                        Exit For                                                            ' Once matched concession found and populated.

                                    End If
                                End If
                            Next
                        Next

                        ' Exit loop if unmatched concession package found
                        If bMatched = False Then
                            Return False
                        End If

                    Else                                       ' Handle Singles

                        ' Find Matching Ticket Voucher
                        For Each TicketFromVSS In BookingTickets
                            ' Single tickets match on session and ticket type only, taking the
                            ' first unclaimed record. The child flag is not checked here.
                            If TicketInOrder.SessionId = TicketFromVSS.SessionId And _
                                 TicketInOrder.TicketType = TicketFromVSS.TicketType And _
                                  colTicketVoucher.IndexOf(TicketFromVSS) = -1 Then

                                bMatched = True

                                colTicketVoucher.Add(TicketFromVSS)

                                ' Match Found
                                TicketInOrder.BookingNumberI = TicketFromVSS.BookingNumber
                                TicketInOrder.BookingSequenceNumberI = TicketFromVSS.BookingSequenceNumber
                                TicketInOrder.BookingRefundStatusI = TicketFromVSS.BookingRefundStatus
                                TicketInOrder.BookingHistoricalRefundTypeI = TicketFromVSS.BookingHistoricalRefundType
                                TicketInOrder.BookingTicketCollectedI = TicketFromVSS.BookingTicketCollected

                                Exit For

                            End If
                        Next

                        ' An unmatched single ticket ends the method with False. Tickets populated
                        ' earlier keep their values.
                        If bMatched = False Then
                            Return False
                        End If

                    End If
                Next
            Next

            ' Loop Through Order Concessions
            For Each ConcInOrder In OrderToPopulate.Concessions

                bMatched = False

                For Each ConcFromVSS In BookingConcession
                    ' The quantity handling below works the same way as for package concessions,
                    ' including the early False when the order quantity exceeds the record.
                    If ConcInOrder.Item_strItemId = ConcFromVSS.Item_strItemId And _
                         colConVoucher.IndexOf(ConcFromVSS) = -1 Then

                        bMatched = True

                        ' Match Found
                        If ConcInOrder.OrderI_intQty = ConcFromVSS.OrderI_intQty Then        ' Quantity ordered matches quantity for redemption - quantities match - mark this concession as matched and remove from consideration
                            colConVoucher.Add(ConcFromVSS)
                        ElseIf ConcInOrder.OrderI_intQty < ConcFromVSS.OrderI_intQty Then    ' Quantity ordered less than quantity for redemption - decrement quantity 
                            ConcFromVSS.OrderI_intQtyI = ConcFromVSS.OrderI_intQty - ConcInOrder.OrderI_intQty
                        Else                                                                 ' Quantity ordered greather than quantity for redemption - can never be found as term not met.
                            Return False
                        End If

                        ConcInOrder.BookingNumberI = ConcFromVSS.BookingNumber
                        ConcInOrder.BookingSequenceNumberI = ConcFromVSS.BookingSequenceNumber
                        ConcInOrder.BookingRefundStatusI = ConcFromVSS.BookingRefundStatus
                        ConcInOrder.BookingHistoricalRefundTypeI = ConcFromVSS.BookingHistoricalRefundType

                        Exit For

                    End If
                Next

                ' No Match Found
                If bMatched = False Then
                    Return False
                End If
            Next

        Catch
            ' Any exception during matching is reported only as False.
            Return False
        End Try

        ' True means every order ticket and concession found a record. Server records left
        ' unclaimed are not treated as an error.
        Return True

    End Function

#End Region

#Region " Cancel Booking "
    ''' <summary>
    ''' Simplest overload: passes an empty AppId. Exceptions from the overload chain become -3, with
    ''' the message in Outcome.
    ''' </summary>
    Public Shared Overloads Function CancelBooking(ByVal iCalrevelBookingNum As Integer, ByVal CinemaID As String, ByVal ClientId As String, ByRef Outcome As String) As Integer
        Try
            Return CancelBooking(iCalrevelBookingNum, CinemaID, ClientId, "", Outcome)
        Catch ex As Exception
            Outcome = ex.Message.ToString
            Return -3
        End Try
    End Function

    Public Shared Overloads Function CancelBooking(ByVal iCalrevelBookingNum As Integer, ByVal CinemaID As String, ByVal ClientId As String, ByVal AppId As String, ByRef Outcome As String) As Integer
        ' Passes an empty connection string to the full overload.
        Return CancelBooking(iCalrevelBookingNum, CinemaID, ClientId, AppId, Outcome, "")
    End Function

    ''' <summary>
    ''' Sends CancelUnpaidBooking for the booking number. On result 0 or 19 it releases the
    ''' booking's seats and marks the local order history as cancelled. It returns the server code,
    ''' or the value from UpdateOrderHistoryStatus when that value is non-zero.
    ''' </summary>
    Public Shared Overloads Function CancelBooking(ByVal iCalrevelBookingNum As Integer, ByVal CinemaID As String, ByVal ClientId As String, ByVal AppId As String, ByRef Outcome As String, ByVal ConnectionString As String) As Integer

        ' Implemented for v7.3
        ' For Simple Cancellation of a Booking in Cinema - CalrevelWeb is SYSTEMITEM object - SB-N-xxxx
        ' THis is a 2 Step process in VSS.
        ' A) Call Cancel Booking
        ' B) Cancel the Temporary Cancel Transaction Conversation created by the above it creates a new Temp conversation

        Dim VSSParams As VSSParameters
        Dim lErrNo As Integer
        Dim CalrevelWebTransNum As Long
        Dim CinemaConvName As String

        Dim VSSOutput As String = ""              ' Returns OK(0) + CalrevelTransNum (TransH_lngTransNo)

        '**********************************************************************************
        ' STEP 1: Proxy Init
        '**********************************************************************************
        Dim cnCinema As ISalesSrvrProxy = SalesSrvrProxy.CreateProxy(AppId, ConnectionString, "", False)    ' For Calls to the Cinema - Limits connection to a single Cinema / To Accept Connection String from Client
        Dim SupplierPrefix As String = ""         ' Part of the response 'VWI' for record insert in DB for proxy
        CinemaConvName = ""

        '**********************************************************************************
        ' STEP 0: Init
        '**********************************************************************************

        ' Init
        Outcome = "OK"
        VSSOutput = ""
        SupplierPrefix = ""

        Try
            ' Init failure returns -1; the Finally block still disposes the proxy.
            If Not cnCinema.Init(CinemaID, ClientId, False) Then
                Outcome = "Could Not Connect To Cinema"
                Return -1
            End If

            ' An empty conversation name sends the command without a named conversation. It also
            ' means the TransCancel cleanup in Finally is skipped.
            CinemaConvName = ""

            With cnCinema

                '**********************************************************************************
                ' STEP 2: "CancelBooking"
                '**********************************************************************************
                InitVSSParams(VSSParams)

                ' Set Cinema Booking Number
                VSSParams.Param1 = CStr(iCalrevelBookingNum)

                ' Issue Cancel Unpaid Booking Command
                lErrNo = .ExecVSSCmd(CinemaConvName, "CancelUnpaidBooking", VSSParams, VSSOutput, Outcome)

                '**********************************************************************************
                ' STEP 1a: Check Return - Specific errors
                '**********************************************************************************
                Select Case lErrNo
                    ' Success falls through to seat release and history update.
                    Case 0
                        ' Empty
                    Case 19
                        ' Already cancelled is not returned here: it also goes on to release seats
                        ' and update the history.
                        Outcome = "The Booking Has Already Been Cancelled"
                    ' Not unpaid: returns straight away, leaving seats and local history
                    ' untouched.
                    Case 18
                        Outcome = "The Booking Is Not Unpaid"
                        Return lErrNo
                    ' Not found: returns straight away, with no error logging.
                    Case 17
                        Outcome = "The Booking Was Not Found at the Selected Cinema"
                        Return lErrNo
                    ' Any other code is logged through ErrorMgr before it is returned.
                    Case Else
                        Outcome = "VSS.CancelUnpaidBooking Returned: " & lErrNo.ToString & " check VSS Log for more detail"
                        ErrorMgr(0, Outcome, "Order.CancelBooking", AppId)
                        Return lErrNo
                End Select

                ' Added for V3.3 - Release the Seats on Cancelation
                Call Order.ReleaseBookingSessionSeats(iCalrevelBookingNum, 0, AppId)

                ' ADDED FOR v6.4
                ' Set Order History Status to "Cancelled" in Web Database
                CalrevelWebTransNum = UpdateOrderHistoryStatus(CinemaID, iCalrevelBookingNum, 0, "Y", AppId, ConnectionString, Outcome)
                ' lErrNo can only be 0 or 19 at this point, so both reachable cases rewrite
                ' Outcome. For example, server 19 with a history result of 5 returns 5 and the
                ' "Order Already Cancelled" message.
                If CalrevelWebTransNum <> 0 Then
                    Select Case lErrNo
                        Case 0 : Outcome = "Order Cancelled OK. Error Setting Local Order Status as Cancelled"
                        Case 19 : Outcome = "Order Already Cancelled. Error Setting Local Order Status as Cancelled"
                    End Select
                    ' CInt narrows the Long. A value outside the Integer range raises an
                    ' OverflowException, which the Catch below turns into -3.
                    Return CInt(CalrevelWebTransNum)
                End If

                ' Returns the server code, 0 or 19, when the local history update returned 0.
                Return lErrNo

            End With

        Catch ex As Exception

            ' Exceptions replace Outcome with the message and return -3.
            Outcome = ex.Message.ToString
            Return -3           ' Return Error Message to Client
        Finally

            ' c) Finish any Temporary Conversation at Calrevel Cinema (Cinema Conv Name)
            ' Set ActionChoice to "Cancel" and Command to "TransCancel" to remove temp lock on transaction

            ' Tidy Up - Transaction Conversation with Cinema
            If cnCinema IsNot Nothing Then
                ' The temporary conversation is cancelled only when a conversation name was set. A
                ' failure there is logged and overwrites Outcome.
                If CinemaConvName <> "" Then
                    InitVSSParams(VSSParams)
                    If cnCinema.ExecVSSCmd(CinemaConvName, "TransCancel", VSSParams, VSSOutput, Outcome) <> 0 Then
                        Outcome = "Error Cancelling Temporary Conversation at Cinema.  Return: " & lErrNo & ". Consult Sales Server Log for more Detail"
                        ErrorMgr(0, Outcome, "Order.CancelBooking", AppId)
                    End If
                End If
                ' The proxy is disposed on every path through this Try, including early returns.
                cnCinema.Dispose()
                cnCinema = Nothing
            End If

        End Try

    End Function
#End Region

#Region " Query Booking Refund (and Item Availability for Refund) "
    ' Added for v6.7
    Public Shared Overloads Function QueryBookingRefund(ByVal iCalrevelTransNum As Integer, ByVal RefundBookingFee As Boolean, ByVal RefundInventory As Boolean, ByRef RefundableValueInCents As Long, ByVal CinemaID As String, ByVal ClientID As String, ByRef Outcome As String) As Integer
        ' Simplest overload: passes an empty AppId. Exceptions from the overload chain become -3,
        ' with the message in Outcome.
        Try
            Return QueryBookingRefund(iCalrevelTransNum, RefundBookingFee, RefundInventory, RefundableValueInCents, CinemaID, ClientID, "", Outcome)
        Catch ex As Exception
            Outcome = ex.Message.ToString
            Return -3
        End Try
    End Function

    Public Shared Overloads Function QueryBookingRefund(ByVal iCalrevelTransNum As Integer, ByVal RefundBookingFee As Boolean, ByVal RefundInventory As Boolean, ByRef RefundableValueInCents As Long, ByVal CinemaID As String, ByVal ClientID As String, ByVal AppId As String, ByRef Outcome As String) As Integer
        ' Passes an empty connection string to the next overload.
        Return QueryBookingRefund(iCalrevelTransNum, RefundBookingFee, RefundInventory, RefundableValueInCents, CinemaID, ClientID, AppId, Outcome, "")
    End Function

    Public Shared Overloads Function QueryBookingRefund(ByVal iCalrevelTransNum As Integer, ByVal RefundBookingFee As Boolean, ByVal RefundInventory As Boolean, ByRef RefundableValueInCents As Long, ByVal CinemaID As String, ByVal ClientID As String, ByVal AppId As String, ByRef Outcome As String, ByVal ConnectionString As String) As Integer
        ' Supplies Nothing for RefundItemSequence and False for IsPriorDayRefund, and keeps the
        ' other arguments.
        Return QueryBookingRefund(iCalrevelTransNum, RefundBookingFee, RefundInventory, RefundableValueInCents, Nothing, False, CinemaID, ClientID, AppId, Outcome, ConnectionString)
    End Function

    ' Added for v14.4
    Public Shared Overloads Function QueryBookingRefund(ByVal iCalrevelTransNum As Integer, ByVal RefundBookingFee As Boolean, ByVal RefundInventory As Boolean, ByRef RefundableValueInCents As Long, ByVal RefundItemSequence As String(), ByVal IsPriorDayRefund As Boolean, ByVal CinemaID As String, ByVal ClientID As String, ByVal AppId As String, ByRef Outcome As String, ByVal ConnectionString As String) As Integer
        ' Adds Nothing as the final argument and returns that overload's result unchanged, along
        ' with its ByRef RefundableValueInCents and Outcome.
        Return QueryBookingRefund(iCalrevelTransNum, RefundBookingFee, RefundInventory, RefundableValueInCents, RefundItemSequence, IsPriorDayRefund, CinemaID, ClientID, AppId, Outcome, ConnectionString, Nothing)
    End Function
#End Region

#End Region

End Class
