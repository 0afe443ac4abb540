Option Strict On
Option Explicit On 

Imports System.Data.SqlClient
Imports VSS = Calrevel.SalesServer.Client
Imports Loy = Calrevel.Loyalty
Imports System.ServiceModel
Imports System.xml

Partial Public Class Order
    Implements IDisposable

    'local vars

    'Canellation Methods
    ''' <summary>
    ''' Return the ticket type string which will be passed to the server to remove a ticket
    ''' </summary>
    ''' <param name="ticket">Ticket to be removed</param>
    Private Function GetTicketTypeForRemoveElement(ticket As Ticket) As String
        ' "" and the already-deleted statuses BD and SD map to an empty string. Any status outside
        ' these five throws.
        Select Case ticket.Status
            Case "B"
                Return "BD"
            Case "S"
                Return "OT"
            Case "", "BD", "SD"
                Return String.Empty
            Case Else
                Throw New Exception("Invalid Ticket Status Encountered")
        End Select
    End Function

    ''' <summary>
    ''' Removal is refused if any ticket has an empty status, unless the order is both an existing
    ''' booking and in booking edit. Other statuses never block removal, and an empty list returns
    ''' True.
    ''' </summary>
    Private Function CanRemoveTickets(tickets As IEnumerable(Of Ticket)) As Boolean
        If tickets.Any(Function(t) t.Status = "") Then
            If Me.mbExistingBooking = False OrElse Me.mbBookingEdit = False Then
                Return False
            End If
        End If
        Return True
    End Function

    Private Sub RemoveTicketLocal(ByVal ticket As Ticket)
        Dim Session As Session
        Dim i As Integer
        Dim orderConcession As Concession
        Dim j As Integer
        Dim orderTicket As Ticket

        If ticket.IsTicketPackage = True Then
            ' Walk backwards so RemoveAt does not shift items that have not been visited yet.
            ' Items with "" or "S" are dropped, "B" items are kept and marked BD, and any other
            ' status is left untouched.
            For i = ticket.PackageConcessions.Count - 1 To 0 Step -1
                orderConcession = ticket.PackageConcessions(i)
                Select Case orderConcession.OrderI_strStatus
                    Case "", "S"
                        ticket.PackageConcessions.RemoveAt(i)
                    Case "B"
                        orderConcession.OrderI_strStatusI = "BD"
                End Select
            Next

            ' Same rule for the package's tickets: "" and "S" are removed, "B" is marked BD and
            ' kept.
            For j = ticket.PackageTickets.Count - 1 To 0 Step -1
                orderTicket = ticket.PackageTickets(j)
                Select Case orderTicket.Status
                    Case "", "S"
                        ticket.PackageTickets.RemoveAt(j)
                    Case "B"
                        orderTicket.StatusI = "BD"
                End Select
            Next

            'also remove the tickets in sessions, do that after event ticket collection
            Session = moSessions.Session(ticket.SessionId)


            ' The first session ticket with the package's group number is handled and the method
            ' returns. The package ticket's own status decides whether that session entry is
            ' removed or the package is marked BD.
            For i = 0 To Session.Tickets.Count - 1
                If Session.Tickets(i).PackageGroupNo = ticket.PackageGroupNo Then
                    Select Case ticket.Status
                        Case "", "S"
                            Session.Tickets.RemoveAt(i)
                            Return
                        Case "B"
                            ticket.StatusI = "BD"
                            Return
                        Case Else
                            Exit For
                    End Select
                End If
            Next

        Else
            ' "" and "S" tickets leave the session at once. "B" tickets stay on the order marked
            ' BD, and any other status is left as it is.
            Select Case ticket.Status
                '1- N or "S" --> Remove Ticket from the order right away
                Case "", "S"

                    'Seating hack special
                    If ticket.Status = "S" Then
                        ' In this branch the ticket always ends with an empty status once it is
                        ' taken out of the session.
                        ticket.StatusI = ""
                    End If

                    Session = moSessions.Session(ticket.SessionId)
                    Session.Tickets.RemoveById(ticket.TicketID)

                    '2- "B" --> Mark as BD (Booked Deleted) but don't delete just yet
                Case "B"
                    ticket.StatusI = "BD"

            End Select

        End If

    End Sub

    ''' <summary>
    ''' Returns 0 when the order is persisted, otherwise -5. Recovery escalates from cancelling the
    ''' order to moving it for cancelling, and neither step raises. outcome carries only the
    ''' PersistOrder message; recovery messages go to ConvertedOutcome and are not returned.
    ''' </summary>
    Private Function PersistChanges(ByRef outcome As String) As Integer

        Dim blnPersisted As Boolean

        blnPersisted = PersistOrder(outcome)

        If blnPersisted = False Then
            Dim ConvertedOutcome As String = String.Empty

            Utility.ErrorMgr(0, "Error Persisting Order After Removing Seats at VSS - Order Cancel will be attempted", "Order.PersistChanges", msConfigUtilAppName)

            'Attempt to Cancel the Order
            If Not CancelOrder(GetSalesServerProxy(), ConvertedOutcome) Then

                Utility.ErrorMgr(0, "Error Forcing Cancel Order - Move For Cancel will be attempted", "Order.PersistChanges", msConfigUtilAppName)

                'Not Cancelled - try to move the order for cancelling which will get tidied up later
                If Not MoveOrderForCancelling(ConvertedOutcome) Then
                    Utility.ErrorMgr(0, "Error Forcing Move For Cancel - Order Out Of Synch - Please Abandon Order for User: " & msUserID, "Order.PersistChanges", msConfigUtilAppName)
                    'Don't raise an error - we are at the end of a function anyway
                End If

            End If

            ' -5 is returned whether or not the cancel or the move succeeded. Only the log shows
            ' which step failed.
            Return -5
        End If
        Return 0
    End Function

    Public Function GetSessionSeatAvailability(ByVal SessionId As Integer, ByRef CountByArea(,) As String, ByRef Outcome As String) As Integer
        Dim VSSReturn As String
        Dim RegisterOutcome As String
        Dim VSSParams As New Utility.VSSParameters()
        Dim vssResults As Collection
        Dim returnValue As Integer = -1
        Dim Result As Long
        Dim seatsAvail As Integer
        Dim i As Integer
        Dim y As Integer
        Dim Areacode As String
        Dim NumSeats As String

        Using salesSrvr As ISalesSrvrProxy = SalesSrvrProxy.CreateProxy(msConfigUtilAppName, msConnectionString, msUserID, _enableSalesServerDecompression)

            Outcome = ""

            Try

                '*** if cinema id is not set, throw error
                If msCinemaID = "" Then
                    ' A missing cinema id or client id gives -8 before any registration or sales
                    ' server call. Exit Function inside the Using still disposes the proxy.
                    GetSessionSeatAvailability = -8
                    Exit Function
                End If

                '*** if client id is not set, throw error
                If msClientID = "" Then
                    GetSessionSeatAvailability = -8
                    Exit Function
                End If

                '*** make sure that an order object has a transaction id
                If (msTransIdTemp = "") And (mnOfflineTransNo <= 0) Then
                    ' Registration happens only when the order has neither a sales server
                    ' transaction id nor an offline transaction number above 0.
                    Result = RegisterCinema(RegisterOutcome)
                    ' -5 and -1 get their own messages. Every other nonzero result, positive ones
                    ' included, gets the generic message. In all cases Result itself is returned.
                    If Result <> 0 Then

                        If Result <= -1 Then
                            Select Case Result
                                Case -5
                                    Outcome = "An error was encountered persisting the Local Order: " + RegisterOutcome
                                    GoTo GetSessionSeatAvailabilityExit
                                Case -1
                                    Outcome = "The Requested Cinema Could Not be contacted.  Result: " + RegisterOutcome
                                    GoTo GetSessionSeatAvailabilityExit
                                Case Else
                                    'Drop through
                            End Select
                        End If

                        Outcome = "The following problem was encountered Registering with the requested cinema: " + RegisterOutcome

GetSessionSeatAvailabilityExit:

                        GetSessionSeatAvailability = CInt(Result)
                        Exit Function

                    End If
                End If

                ' When Init fails, SetOfflineTransNo runs before IsOfflineTransaction is checked.
                ' Only an order that is not offline gets -1; an offline one carries on.
                If salesSrvr.Init(msCinemaID, msClientID, IsOfflineTransaction, IsOfflineUpload, False, msClientClass) = False Then
                    If salesSrvr.ProcessOffline Then
                        SetOfflineTransNo()
                    End If
                    If IsOfflineTransaction = False Then
                        GetSessionSeatAvailability = -1
                        Exit Function
                    End If
                End If

                'end of initialisation checks
                'now start the guts of the function

                If IsOfflineTransaction Then
                    ' Offline, only the total comes from the offline store. CountByArea is not
                    ' filled and the session's seat count is not updated.
                    seatsAvail = OfflineGetSeatsAvail(msCinemaID, SessionId)
                    GetSessionSeatAvailability = seatsAvail
                    Exit Function
                End If

                'initialize VSS parameters
                Utility.InitVSSParams(VSSParams)

                'this is a first call to VSS, hence dont bother persisting as there 
                VSSParams.Param1 = CStr(SessionId)

                '************** VSS Call GetNumSeatsLeftPerArea ******************
                Result = salesSrvr.ExecVSSCmd(msTransIdTemp, "GetNumSeatsLeftPerArea", VSSParams, VSSReturn, Outcome)
                '************** VSS Call GetNumSeatsLeftPerArea ******************

                Select Case Result
                    ' Any nonzero Result leaves the return value at -1, with Outcome as ExecVSSCmd
                    ' set it.
                    Case 0
                        If salesSrvr.ParseVSSReturn(VSSReturn, vssResults, Outcome) = False Then
                            GetSessionSeatAvailability = -3
                            Exit Function
                        Else
                            ' Item 2 is the total number of seats left. A non-numeric value throws
                            ' here, and the outer handler returns -3. The session total is stored
                            ' before the area list is read, so a later area failure does not undo
                            ' it.
                            seatsAvail = CInt(vssResults(2))
                            'Update session
                            UpdateSessionSeats(SessionId, seatsAvail)

                            'continue with Seat availability count per area
                            y = 0
                            i = 1
                            ' A failure while reading areas is swallowed. Areas read so far stay
                            ' in CountByArea, and the total seat count is still returned.
                            Try
                                ' vssResults is a 1-based Collection. Items 1 to 4 are skipped,
                                ' and from item 5 each area is an area code followed by its seat
                                ' count. Testing i < Count before reading i + 1 keeps the second
                                ' read in range: with 9 items, areas come from items 5/6 and 7/8,
                                ' and item 9 is ignored. The cap of 100 allows at most 48 areas,
                                ' for pairs starting at 5 through 99.
                                While i < vssResults.Count And i < 100
                                    If i >= 5 Then 'Start of area-by-area counts at [5], not at [1]
                                        Areacode = CStr(vssResults(i))
                                        i = i + 1
                                        NumSeats = CStr(vssResults(i))
                                        i = i + 1

                                        ' ReDim Preserve can only grow the last dimension, so the
                                        ' area index is the second subscript. Row 0 holds the area
                                        ' code and row 1 the seat count. If no pairs are read,
                                        ' CountByArea is left as the caller passed it.
                                        ReDim Preserve CountByArea(1, y)
                                        CountByArea(0, y) = Areacode
                                        CountByArea(1, y) = NumSeats
                                        y = y + 1
                                    Else
                                        i = i + 1
                                    End If
                                End While
                            Catch parseEx As Exception


                            End Try
                        End If

                        returnValue = seatsAvail

                    Case Else
                        'do nothing more
                End Select

            Catch ex As Exception
                Outcome = ex.Message.ToString
                Utility.ErrorMgr(0, Outcome, "Order.GetSessionSeatAvailability", msConfigUtilAppName)
                Return -3
            End Try
        End Using

        Return returnValue
    End Function

    'offline

    Private Function OfflineGetSeatsAvail(ByVal CinemaId As String,
                              ByVal SessionId As Integer) As Integer

        Dim ds As DataServices
        Dim SeatsAvail As Integer
        Dim OutVar As String = ""

        ' Opens its own connection and disposes it in Finally, also on the early return. A failed
        ' connection returns 0, the same value as a session with no seats left.
        ds = New DataServices(msConfigUtilAppName, msConnectionString, msUserID, msTransIdTemp)

        Try
            'get DB connection
            If ds.EstablishConnection(OutVar) = False Then
                Utility.ErrorMgr(-2, "Failed to connect to DB.", "Order.OfflineGetSeatsAvail")
                Return 0
            End If

            SeatsAvail = Me.OfflineGetSeatsAvail(CinemaId, SessionId, ds)

        Finally
            If Not ds Is Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try

        Return SeatsAvail
    End Function

    Private Function OfflineGetSeatsAvail(ByVal CinemaId As String,
                              ByVal SessionId As Integer,
                              ByRef DataSvc As DataServices) As Integer

        Dim SeatsAvail As Integer = 0
        Dim Params(1, 1) As String
        Dim OutVar As String = ""

        Try
            ' One column per parameter: row 0 holds the name and row 1 the value.
            Params(0, 0) = "Cinema_strID"
            Params(1, 0) = CinemaId
            Params(0, 1) = "Session_strID"
            Params(1, 1) = CStr(SessionId)

            ' Nz turns a null scalar into 0. Any exception is logged and also gives 0.
            SeatsAvail = CInt(Utility.Nz(DataSvc.GetScalar("spGetOfflineSeatAvail",
                                        Params,
                                        OutVar),
                            0))

            Return SeatsAvail

        Catch ex As Exception
            Utility.ErrorMgr(-2,
                                 "Unexpected exception: " & ex.ToString,
                                 "Order.OfflineGetSeatsAvail")
            Return 0
        End Try

    End Function

    Private Function OfflineGetSeatsSold(ByVal CinemaId As String,
                              ByVal SessionId As Integer) As Integer

        Dim ds As DataServices
        Dim SeatsSold As Integer
        Dim OutVar As String = ""

        ' Same connection handling as the seats-available lookup: a failed connection gives 0.
        ds = New DataServices(msConfigUtilAppName, msConnectionString, msUserID, msTransIdTemp)

        Try
            'get DB connection
            If ds.EstablishConnection(OutVar) = False Then
                Utility.ErrorMgr(-2, "Failed to connect to DB.", "Order.OfflineGetSeatsSold")
                Return 0
            End If

            SeatsSold = Me.OfflineGetSeatsSold(CinemaId, SessionId, ds)

        Finally
            If Not ds Is Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try

        Return SeatsSold
    End Function

    Private Function OfflineGetSeatsSold(ByVal CinemaId As String,
                          ByVal SessionId As Integer,
                          ByRef DataSvc As DataServices) As Integer

        Dim SeatsSold As Integer = 0
        Dim Params(1, 1) As String
        Dim OutVar As String = ""

        Try
            Params(0, 0) = "Cinema_strID"
            Params(1, 0) = CinemaId
            Params(0, 1) = "Session_strID"
            Params(1, 1) = CStr(SessionId)

            ' A null scalar or an exception gives 0 seats sold.
            SeatsSold = CInt(Utility.Nz(DataSvc.GetScalar("spGetOfflineSeatSold",
                                                          Params,
                                                          OutVar),
                                        0))
            Return SeatsSold

        Catch ex As Exception
            Utility.ErrorMgr(-2,
                             "Unexpected exception: " & ex.ToString,
                             "Order.GetOfflineSeatsSold")
            Return 0
        End Try

    End Function

    ''' <param name="FirstName">First name of member to search for</param>
    ''' <param name="LastName">Last name, exact match</param>
    ''' <param name="Phone">Home phone, exact match</param>
    ''' <param name="Email">Email address, exact match</param>
    ''' <param name="LoyaltyViaSalesSrvr">True if Loyalty via sales server, false for local POS to sales server communication</param>
    ''' <param name="LoyaltyLocalSettings">Loyalty client settings</param>
    ''' <param name="Outcome">Error description if something goes wrong</param>
    Public Function LoyaltyMemberSearch(ByVal FirstName As String, ByVal LastName As String, ByVal Phone As String, ByVal Email As String, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef Outcome As String) As Integer
        ' Forwards with an empty UserName.
        Return LoyaltyMemberSearch(FirstName, LastName, Phone, Email, "", LoyaltyViaSalesSrvr, LoyaltyLocalSettings, Outcome)
    End Function

    ''' <param name="FirstName">First name of member to search for</param>
    ''' <param name="LastName">Last name, exact match</param>
    ''' <param name="Phone">Home phone, exact match</param>
    ''' <param name="Email">Email address, exact match</param>
    ''' <param name="LoyaltyViaSalesSrvr">True if Loyalty via sales server, false for local POS to sales server communication</param>
    ''' <param name="LoyaltyLocalSettings">Loyalty client settings</param>
    ''' <param name="Outcome">Error description if something goes wrong</param>
    Public Function LoyaltyMemberSearch(ByVal FirstName As String, ByVal LastName As String, ByVal Phone As String, ByVal Email As String, ByVal UserName As String, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef Outcome As String) As Integer
        ' Forwards with empty CardNumber and ReturnFormat.
        Return LoyaltyMemberSearch(FirstName, LastName, Phone, Email, UserName, "", "", LoyaltyViaSalesSrvr, LoyaltyLocalSettings, Outcome)
    End Function


    ''' <summary>
    ''' Early atempt to populate moLoyaltyMemberList
    ''' in one call. Keep for the moment.
    ''' </summary>
    ''' <param name="FirstName">First name of member to search for</param>
    ''' <param name="LastName">Last name, exact match</param>
    ''' <param name="Phone">Home phone, exact match</param>
    ''' <param name="Email">Email address, exact match</param>
    ''' <param name="LoyaltyViaSalesSrvr">True if Loyalty via sales server, false for local POS to sales server communication</param>
    ''' <param name="LoyaltyLocalSettings">Loyalty client settings</param>
    ''' <param name="Outcome">Error description if something goes wrong</param>
    ''' <returns>
    '''    0, or a standard error code if an exception occurs.
    ''' </returns>
    Public Function LoyaltyMemberSearch(ByVal FirstName As String,
                                        ByVal LastName As String,
                                        ByVal Phone As String,
                                        ByVal Email As String,
                                        ByVal UserName As String,
                                        ByVal CardNumber As String,
                                        ByVal ReturnFormat as String,
                                        ByVal LoyaltyViaSalesSrvr As Boolean,
                                        ByVal LoyaltyLocalSettings As String,
                                        ByRef Outcome As String) As Integer
        Dim Result As Integer
        Dim ReturnXML As String = ""
        Dim ErrorDescription As String
        Dim SearchCount As Integer

        Result = 0
        SearchCount = 0
        ErrorDescription = ""

        Try

            ' The inner call's code is not passed on. This overload returns 0 unless an exception
            ' gives -3.
            Result = Me.LoyaltyMemberSearch(FirstName,
                                            LastName,
                                            Phone,
                                            Email,
                                            UserName,
                                            CardNumber,
                                            ReturnFormat,
                                            LoyaltyViaSalesSrvr,
                                            LoyaltyLocalSettings,
                                            ReturnXML, Outcome,
                                            "")

            ' moLoyaltyMemberList is replaced only when the search returns 0; otherwise the
            ' previous list stays.
            If Result = 0 Then

                moLoyaltyMemberList = New Loy.Interpreter.MemberDetailsList()
                'Build member result list object
                moLoyaltyMemberList = Loy.Interpreter.MsgReader.LoadMemberList(ReturnXML, SearchCount, ErrorDescription)

            End If

        Catch ex As Exception
            Outcome = ex.Message.ToString
            Utility.ErrorMgr(0, Outcome, "Order.LoyaltyMemberSearch", msConfigUtilAppName)
            LoyaltyMemberSearch = -3
        End Try

    End Function

    ''' <param name="FirstName">First name of member to search for</param>
    ''' <param name="LastName">Last name, exact match</param>
    ''' <param name="Phone">Home phone, exact match</param>
    ''' <param name="Email">Email address, exact match</param>
    ''' <param name="LoyaltyViaSalesSrvr">True if Loyalty via sales server, false for local POS to sales server communication</param>
    ''' <param name="LoyaltyLocalSettings">Loyalty client settings</param>
    ''' <param name="ReturnXML">Returned XML</param>
    ''' <param name="Outcome">Error description if something goes wrong</param>
    ''' <returns>
    '''    Containing the id of the best match member if successful, 0 (none found) 
    '''     -1 (multiple found) or standard error codes otherwise.
    ''' </returns>
    Public Function LoyaltyMemberSearch(ByVal FirstName As String,
                                        ByVal LastName As String,
                                        ByVal Phone As String,
                                        ByVal Email As String,
                                        ByVal UserName As String,
                                        ByVal CardNumber As String,
                                        ByVal ReturnFormat as String,
                                        ByVal LoyaltyViaSalesSrvr As Boolean,
                                        ByVal LoyaltyLocalSettings As String,
                                        ByRef ReturnXML As String,
                                        ByRef Outcome As String,
                                        optional ByVal CustomerLanguageTag as String = "") As Integer
        ' LoyaltyResult starts at 0 and the response code it receives is dropped here.
        Return LoyaltyMemberSearch(FirstName, LastName, Phone, Email, UserName, CardNumber, ReturnFormat, LoyaltyViaSalesSrvr, LoyaltyLocalSettings, ReturnXML, Outcome, 0, CustomerLanguageTag)
    End Function

    ''' <param name="FirstName">First name of member to search for</param>
    ''' <param name="LastName">Last name, exact match</param>
    ''' <param name="Phone">Home phone, exact match</param>
    ''' <param name="Email">Email address, exact match</param>
    ''' <param name="LoyaltyViaSalesSrvr">True if Loyalty via sales server, false for local POS to sales server communication</param>
    ''' <param name="LoyaltyLocalSettings">Loyalty client settings</param>
    ''' <param name="ReturnXML">Returned XML</param>
    ''' <param name="Outcome">Error description if something goes wrong</param>
    ''' <returns>
    '''    Containing the id of the best match member if successful, 0 (none found) 
    '''     -1 (multiple found) or standard error codes otherwise.
    ''' </returns>
    Public Function LoyaltyMemberSearch(ByVal FirstName As String,
                                        ByVal LastName As String,
                                        ByVal Phone As String,
                                        ByVal Email As String,
                                        ByVal UserName As String,
                                        ByVal CardNumber As String,
                                        ByVal ReturnFormat as String,
                                        ByVal LoyaltyViaSalesSrvr As Boolean,
                                        ByVal LoyaltyLocalSettings As String,
                                        ByRef ReturnXML as String,
                                        ByRef Outcome As String,
                                        ByRef LoyaltyResult as Integer,
                                        optional ByVal CustomerLanguageTag as String = "") As Integer

        Dim Result As Long
        Dim MsgBuild As Loy.Interpreter.MsgBuilder
        Dim LoyaltyReturnError As String
        Dim LoyaltyRequestType As String
        Dim LoyaltyDelimParams As String
        Dim memberDetails As Loy.Interpreter.MemberSearchDetails

        LoyaltyRequestType = ""
        LoyaltyDelimParams = ""
        Try
            'Build req out message
            MsgBuild = New Loy.Interpreter.MsgBuilder()

            memberDetails = New Loy.Interpreter.MemberSearchDetails()
            memberDetails.FirstName = FirstName
            memberDetails.LastName = LastName
            memberDetails.HomePhone = Phone
            memberDetails.Email = Email

            memberDetails.UserName = UserName
            memberDetails.CardNumber = CardNumber
            memberDetails.ReturnFormat = ReturnFormat
            memberDetails.CustomerLanguageTag = CustomerLanguageTag

            MsgBuild.BuildMemberSearch(memberDetails)

            LoyaltyRequestType = MsgBuild.RequestType
            LoyaltyDelimParams = MsgBuild.RequestDelimParams

            'goes via the client - skip the local XML code used by postlb.
            If LoyaltyViaSalesSrvr = True Then
                ' Result is the transport code only. The search outcome read from the response XML
                ' is in LoyaltyResult, so callers must check both.
                Result = ExecuteLoyaltyRequest(LoyaltyRequestType, LoyaltyDelimParams, ReturnXML, Outcome)
            Else
                Result = ExecuteLoyaltyRequestLocal("", LoyaltyRequestType, LoyaltyDelimParams, LoyaltyLocalSettings, ReturnXML, Outcome)
            End If

            LoyaltyReturnError = ""

            If Result = 0 Then
                'Check response failure XML             
                Loy.Interpreter.MsgReader.Response(ReturnXML, LoyaltyResult, Outcome, LoyaltyReturnError)
                If LoyaltyResult <> 0 Then
                    Utility.ErrorMgr(LoyaltyResult, Outcome, "Order.LoyaltyMemberSearch", msConfigUtilAppName)
                End If
            End If

            'Strip the passwords out of ReturnXML
            RemovePasswordsFromLoyaltySearch(ReturnXML)

            ' Outcome ends holding LoyaltyReturnError, replacing any message from the request or
            ' from Response. When Result is nonzero it is empty.
            Outcome = LoyaltyReturnError

            Return CInt(Result)

        Catch ex As Exception
            Outcome = ex.Message.ToString
            Utility.ErrorMgr(0, Outcome, "Order.LoyaltyMemberSearch", msConfigUtilAppName)
            Return -3
        Finally
            If memberDetails IsNot Nothing Then
                memberDetails = Nothing
            End If
        End Try
    End Function


    Private Shared Sub RemovePasswordsFromLoyaltySearch(ByRef memberSearchXml as String)
        Dim rawResponse As XmlDocument = New XmlDocument()
        ' An empty or malformed string throws XmlException to the caller.
        rawResponse.LoadXml(memberSearchXml)

        'Parse the out of response Params
        Dim paramNodes As XmlNodeList = rawResponse.GetElementsByTagName("Param")

        For Each paramNode As XmlElement In paramNodes

            If paramNode.NodeType = XmlNodeType.Element Then

                ' GetElementsByTagName matches Param elements at any depth. Name is lowercased
                ' with the invariant culture, so MemberPassword and MEMBERPASSWORD both match. A
                ' Param without a Name attribute reads as "" and is skipped. Only the value is
                ' cleared; the element itself stays.
                Dim paramName As String = paramNode.GetAttribute("Name").ToLower(Globalization.CultureInfo.InvariantCulture)

                If String.Equals(paramName, "memberpassword") Then
                    ' Clear the password.
                    paramNode.InnerText = ""
                End If
            End If
        Next

        ' Finally save the updated xml back.
        memberSearchXml = rawResponse.OuterXml
    End Sub

    Public Shared Function LoyaltyMemberDataTranslation(ByVal MemberXML As String, ByRef LoyaltyResult As Integer) As Loy.Interpreter.LoyaltyMember

        Dim LoyaltyReturnError As String
        Dim LoyaltyReturnErrDesc As String

        LoyaltyReturnError = ""
        LoyaltyReturnErrDesc = ""
        Try

            Dim MsgRead As Loy.Interpreter.MsgReader = New Loy.Interpreter.MsgReader()
            Dim doc As XmlDocument = New XmlDocument
            ' Malformed input throws here, which gives LoyaltyResult -1 and Nothing.
            doc.LoadXml(MemberXML)

            ' The third value filled by LoadMemberData is the one that gets logged.
            LoyaltyMemberDataTranslation = Loy.Interpreter.MsgReader.LoadMemberData(doc.InnerXml, LoyaltyResult, LoyaltyReturnErrDesc, LoyaltyReturnError)

            ' Any nonzero result discards the member and returns Nothing.
            If LoyaltyResult <> 0 Then
                LoyaltyMemberDataTranslation = Nothing
                Utility.ErrorMgr(LoyaltyResult, LoyaltyReturnErrDesc, "Order.LoyaltyMemberDataTranslation")
            End If

        Catch ex As Exception
            LoyaltyResult = -1
            LoyaltyMemberDataTranslation = Nothing
        End Try

    End Function

    Public Shared Function LoyaltyMemberDataTranslation(ByVal MemberXML As String, ByRef LoyaltyResult As Integer, ByRef strOutcome As String) As Loy.Interpreter.LoyaltyMember

        Dim LoyaltyReturnError As String

        LoyaltyReturnError = ""
        Try

            Dim MsgRead As Loy.Interpreter.MsgReader = New Loy.Interpreter.MsgReader()
            Dim doc As XmlDocument = New XmlDocument
            doc.LoadXml(MemberXML)

            LoyaltyMemberDataTranslation = Loy.Interpreter.MsgReader.LoadMemberData(doc.InnerXml, LoyaltyResult, LoyaltyReturnError, strOutcome)

            If LoyaltyResult <> 0 Then
                LoyaltyMemberDataTranslation = Nothing
                Utility.ErrorMgr(LoyaltyResult, LoyaltyReturnError, "Order.LoyaltyMemberDataTranslation")
            End If

        Catch ex As Exception
            ' On exception LoyaltyResult is left as it was, unlike the two-argument form, which
            ' sets -1.
            LoyaltyMemberDataTranslation = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns False at once when there is no current member. Outcome is ByVal, so messages do not
    ''' reach the caller.
    ''' </summary>
    Public Function RefreshLoyatyMemberData(ByRef LoyaltyReturn As Integer, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByVal Outcome As String) As Boolean

        'attempt to refresh data if minimum data was returned in first call
        If moLoyaltyMemberData Is Nothing Then
            Return False
        End If

        Dim tempMember As Loy.Interpreter.LoyaltyMember
        ' Kept so that a failed refresh leaves the previous member on the order.
        tempMember = moLoyaltyMemberData

        Dim returnParameters As Loy.Interpreter.RequestParameters.ReturnMemberRequestParameters =
            Loy.Interpreter.RequestParameters.ReturnMemberRequestParameters.FromMemberIdFactory(
                moLoyaltyMemberData.MemberID,
                moLoyaltyMemberData.ClubID,
                ClientClass,
                Loy.Interpreter.RequestParameters.ReturnMemberMode.MemberNumber
            )

        Dim Result As Integer = ValidateLoyaltyMember(returnParameters, LoyaltyReturn, LoyaltyViaSalesSrvr, LoyaltyLocalSettings, False, Me.UserId, Outcome)

        ' Success needs both the call result and LoyaltyReturn to be 0.
        If Result = 0 AndAlso LoyaltyReturn = 0 Then
            Return True
        Else
            moLoyaltyMemberData = tempMember
            Return False
        End If


    End Function

    ''' <summary>
    ''' Retrieve basic member information for the provided member ID.
    ''' </summary>
    Public Function ValidateLoyaltyMember(ByVal LoyaltyCardNumber As String, ByRef LoyaltyReturn As Integer, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByVal Outcome As String) As Integer
        ' Forwards with ConfirmUserSelection False and no browser session.
        Return ValidateLoyaltyMember(LoyaltyCardNumber,
                                          LoyaltyReturn,
                                          LoyaltyViaSalesSrvr,
                                          LoyaltyLocalSettings,
                                          False, "", Outcome)
    End Function
    ''' <summary>
    ''' Retrieve basic member information for the provided member ID.
    ''' </summary>
    ''' <param name="LoyaltyCardNumber">Loyalty swipe card</param>
    ''' <param name="BrowserSession">Users browser session ID for caching purposes</param>
    ''' <param name="LoyaltyViaSalesSrvr">True if Loyalty via sales server, false for local POS to sales server communication</param>
    ''' <param name="LoyaltyLocalSettings">Loyalty client settings</param>
    ''' <param name="Outcome">Error description if something goes wrong</param>
    ''' <returns>Membership ID on successful completion, or standard error code otherwise</returns>
    Public Function ValidateLoyaltyMember(ByVal LoyaltyCardNumber As String, ByRef LoyaltyReturn As Integer, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByVal ConfirmUserSelection As Boolean, ByVal BrowserSession As String, ByVal Outcome As String) As Integer
        Dim strErrorDescription As String = String.Empty
        Return ValidateLoyaltyMember(LoyaltyCardNumber,
                                          LoyaltyReturn,
                                          LoyaltyViaSalesSrvr,
                                          LoyaltyLocalSettings,
                                          ConfirmUserSelection,
                                          BrowserSession,
                                          Outcome,
                                          strErrorDescription)

    End Function

    ''' <summary>
    ''' Retrieve basic member information for the provided member ID.
    ''' </summary>
    ''' <param name="LoyaltyCardNumber">Loyalty swipe card</param>
    ''' <param name="LoyaltyViaSalesSrvr">True if Loyalty via sales server, false for local POS to sales server communication</param>
    ''' <param name="LoyaltyLocalSettings">Loyalty client settings</param>
    ''' <param name="BrowserSession">Users browser session ID for caching purposes</param>
    ''' <param name="Outcome">Error description if something goes wrong</param>
    ''' <returns>Membership ID on successful completion, or standard error code otherwise</returns>
    Public Function ValidateLoyaltyMember(
                                        ByVal LoyaltyCardNumber As String,
                                        ByRef LoyaltyReturn As Integer,
                                        ByVal LoyaltyViaSalesSrvr As Boolean,
                                        ByVal LoyaltyLocalSettings As String,
                                        ByVal ConfirmUserSelection As Boolean,
                                        ByVal BrowserSession As String,
                                        ByVal Outcome As String,
                                        ByRef ErrorDescription As String,
                                        Optional ByVal customerLanguageTag as String = ""
                                        ) As Integer

        Dim LoyaltyReturnErrDesc As String
        Dim LoyaltyRequestType As String = ""
        Dim LoyaltyDelimParams As String
        Dim MsgBuild As Loy.Interpreter.MsgBuilder
        Dim MsgRead As Loy.Interpreter.MsgReader
        Dim Params(2) As String

        LoyaltyDelimParams = ""

        ' Card lookup parameters: 0 is the card number, 1 is left empty, 2 is the language tag.
        Params(0) = LoyaltyCardNumber
        Params(1) = ""
        Params(2) = customerLanguageTag


        Try

            'Build req out message
            MsgBuild = New Loy.Interpreter.MsgBuilder
            MsgBuild.BuildReturnMember("CARDNUMBER", Params, Me.ClientClass)

            LoyaltyRequestType = MsgBuild.RequestType
            LoyaltyDelimParams = MsgBuild.RequestDelimParams

            'goes via the client - skip the local XML code used by postlb.
            If LoyaltyViaSalesSrvr = True Then
                ' LoyaltyReturnErrDesc receives the response XML, which is then read by Response
                ' and loaded as member data.
                LoyaltyReturn = ExecuteLoyaltyRequest(LoyaltyRequestType, LoyaltyDelimParams, LoyaltyReturnErrDesc, Outcome)
            Else
                LoyaltyReturn = ExecuteLoyaltyRequestLocal("", LoyaltyRequestType, LoyaltyDelimParams, LoyaltyLocalSettings, LoyaltyReturnErrDesc, Outcome)
            End If

            If LoyaltyReturn = 0 Then
                'Check response failure XML             
                Loy.Interpreter.MsgReader.Response(LoyaltyReturnErrDesc, LoyaltyReturn, Outcome, ErrorDescription)
                ' Translation resets LoyaltyReturn from the member data, replacing the code set by
                ' Response.
                Me.moLoyaltyMemberData = LoyaltyMemberDataTranslation(LoyaltyReturnErrDesc, LoyaltyReturn)

                ' -5 means the member is valid but saving the order data failed.
                If LoyaltyReturn = 0 AndAlso Not PersistOrderExData(LoyaltyReturnErrDesc, ConfirmUserSelection, BrowserSession, Outcome) Then
                    Return -5
                End If

            End If

            Return CInt(LoyaltyReturn)

        Catch ex As Exception
            ' Outcome is ByVal, so this message only reaches the log. Callers get details through
            ' ErrorDescription.
            Outcome = ex.Message.ToString
            Utility.ErrorMgr(0, Outcome, "Order.ValidateLoyaltyMember", msConfigUtilAppName)
            Return -3
        Finally
            If Not MsgBuild Is Nothing Then
                MsgBuild = Nothing
            End If
            If Not MsgRead Is Nothing Then
                MsgRead = Nothing
            End If
            Params = Nothing

        End Try

    End Function

    Public Function ValidateLoyaltyMember(ByVal UserName As String, ByVal Password As String, ByRef LoyaltyReturn As Integer, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByVal Outcome As String) As Integer
        Return ValidateLoyaltyMember(UserName, Password, LoyaltyReturn, LoyaltyViaSalesSrvr, LoyaltyLocalSettings, False, "", Outcome)
    End Function

    Public Function ValidateLoyaltyMember(ByVal UserName As String,
                                          ByVal Password As String,
                                          ByRef LoyaltyReturn As Integer,
                                          ByVal LoyaltyViaSalesSrvr As Boolean,
                                          ByVal LoyaltyLocalSettings As String,
                                          ByVal ConfirmUserSelection As Boolean,
                                          ByVal BrowserSession As String,
                                          ByVal Outcome As String) As Integer

        Return ValidateLoyaltyMember(UserName, Password, LoyaltyReturn, LoyaltyViaSalesSrvr, LoyaltyLocalSettings, ConfirmUserSelection, BrowserSession, Outcome, "")
    End Function


    Public Function ValidateLoyaltyMember(ByVal UserName As String,
                                          ByVal Password As String,
                                          ByRef LoyaltyReturn As Integer,
                                          ByVal LoyaltyViaSalesSrvr As Boolean,
                                          ByVal LoyaltyLocalSettings As String,
                                          ByVal ConfirmUserSelection As Boolean,
                                          ByVal BrowserSession As String,
                                          ByVal Outcome As String,
                                          ByRef ErrorDescription as String,
                                          optional ByVal CustomerLanguageTag as String = "") As Integer
        Dim LoyaltyError As Long
        Dim LoyaltyReturnErrDesc As String
        Dim LoyaltyRequestType As String
        Dim LoyaltyDelimParams As String
        Dim MsgBuild As Loy.Interpreter.MsgBuilder
        Dim MsgRead As Loy.Interpreter.MsgReader
        Dim Params(3) As String

        LoyaltyRequestType = ""
        LoyaltyDelimParams = ""

        ' Parameters: 0 user name, 1 password, 2 left empty, 3 language tag.
        Params(0) = UserName
        Params(1) = Password
        Params(2) = ""
        Params(3) = CustomerLanguageTag

        Try

            'Build req out message
            MsgBuild = New Loy.Interpreter.MsgBuilder
            MsgBuild.BuildReturnMember("USERNAME", Params, Me.ClientClass)

            LoyaltyRequestType = MsgBuild.RequestType
            LoyaltyDelimParams = MsgBuild.RequestDelimParams

            'goes via the client - skip the local XML code used by postlb.
            If LoyaltyViaSalesSrvr = True Then
                LoyaltyError = ExecuteLoyaltyRequest(LoyaltyRequestType, LoyaltyDelimParams, LoyaltyReturnErrDesc, Outcome)
            Else
                LoyaltyError = ExecuteLoyaltyRequestLocal("", LoyaltyRequestType, LoyaltyDelimParams, LoyaltyLocalSettings, LoyaltyReturnErrDesc, Outcome)
            End If

            ' There is no Response check here. The three-argument translation fills
            ' ErrorDescription instead.
            If LoyaltyError = 0 Then
                Me.moLoyaltyMemberData = LoyaltyMemberDataTranslation(LoyaltyReturnErrDesc, LoyaltyReturn, ErrorDescription)
                If LoyaltyReturn = 0 AndAlso Not PersistOrderExData(LoyaltyReturnErrDesc, ConfirmUserSelection, BrowserSession, String.Empty, True, Outcome) Then
                    Return -5
                ElseIf LoyaltyReturn <> 0 Then
                    ' A member error replaces the transport code 0, so it is what the caller sees.
                    LoyaltyError = LoyaltyReturn
                End If

            End If

            Return CInt(LoyaltyError)

        Catch ex As Exception
            Outcome = ex.Message.ToString
            Utility.ErrorMgr(0, Outcome, "Order.ValidateLoyaltyMember", msConfigUtilAppName)
            Return -3
        Finally
            If Not MsgBuild Is Nothing Then
                MsgBuild = Nothing
            End If
            If Not MsgRead Is Nothing Then
                MsgRead = Nothing
            End If

        End Try

    End Function


    Public Function ValidateLoyaltyMember(ByVal Mode As ValidateLoyaltyMemberMode, ByVal Params() As String, ByRef LoyaltyReturn As Integer, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByVal ConfirmUserSelection As Boolean, ByVal BrowserSession As String, ByVal Outcome As String) As Integer

        ' Forwards with AttemptLogon True and ReturnMemberDetail starting as Nothing.
        Dim AttemptLogon As Boolean = True
        Dim ReturnMemberDetail As Loy.Interpreter.LoyaltyMember = Nothing

        'OverLoad 3/6/2005
        Return ValidateLoyaltyMember(Mode, Params, LoyaltyReturn, LoyaltyViaSalesSrvr, LoyaltyLocalSettings, ConfirmUserSelection, BrowserSession, Outcome, AttemptLogon, ReturnMemberDetail)

    End Function

End Class
