' Handles the seat-selection side of an order. It saves the order header to the local database in
' a transaction, registers with the cinema's sales server and opens a sales-server transaction,
' cancels a session, sends chosen seats, checks that every ticket has a seat, and sends
' booking-fee surcharges. Most sales-server calls create a proxy for that call, Init it with the
' cinema and client ids, run commands keyed by the temporary transaction id msTransIdTemp, and
' dispose the proxy on exit. Seat selection refuses to run while msTransIdTemp is empty, and
' CancelSession can clear it. Results come back as integer codes, with text in the ByRef Outcome.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Text

Imports Calrevel.Connect.Logging

Imports redmpBR = Calrevel.SalesServer.Client.Seating

Imports ResourceNameConstants = Calrevel.Connect.WebClient.Constants.ResourceNames

Partial Public Class Order : Implements IDisposable

    ''' <summary>
    ''' Writes the header row inside one SQL transaction. Any exception from the update rolls the
    ''' transaction back and is rethrown to the caller unchanged. The Finally block disposes the
    ''' transaction on both paths, after the commit or after the rollback.
    ''' </summary>
    Public Sub PersistOrderHeader()
        ' Fails fast with an exception rather than a return code, because this method is a Sub and
        ' has no code to return.
        If Not EstablishDataConnection() Then
            Throw New Exception("Error Connecting to VISTAIT DB")
        End If

        Dim txn As SqlTransaction

        With moData
            ' The transaction comes from the shared data object, so the connection opened just
            ' above must stay open until the commit or rollback.
            txn = .GetSQLTransaction()
            If txn Is Nothing Then
                Throw New Exception("Could Not Initiate SQL Transaction - Abandoning PersistOrderHeader")
            End If

            Try
                UpdateHeaderDbRecord(txn)
                txn.Commit()
            Catch ex As Exception
                txn.Rollback()
                Throw
            Finally
                txn.Dispose()
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Builds a 2-by-37 array of strings: row 0 holds the stored-procedure parameter names and row
    ''' 1 holds the matching values, column by column. It then runs spSaveOrder inside the caller's
    ''' transaction. Numbers are converted to strings with CStr. Fewer than one affected row throws
    ''' an exception carrying the procedure's outcome text, so PersistOrderHeader rolls back.
    ''' </summary>
    Private Sub UpdateHeaderDbRecord(ByRef txn As SqlTransaction)
        Dim bookingTypeCode As String
        ' The upper bounds are inclusive, so the array has 2 rows and 37 columns (0 to 36). Adding
        ' a parameter means raising 36 and using the new column index.
        Dim params(1, 36) As String

        params(0, 0) = "@UserId"
        params(1, 0) = Me.UserId
        params(0, 1) = "@Order_strCustomerId"
        params(1, 1) = msCustomerID
        params(0, 2) = "@Order_strClientId"
        params(1, 2) = Me.ClientID
        params(0, 3) = "@Order_strCinemaId"
        params(1, 3) = Me.CinemaID
        params(0, 4) = "@Order_strTransIdTemp"
        params(1, 4) = msTransIdTemp
        params(0, 5) = "@Order_strBookingRef"
        params(1, 5) = msBookingRef
        params(0, 6) = "@Order_intOrderValueinCents"
        params(1, 6) = CStr(mnOrderValueinCents)
        params(0, 7) = "@Order_intTicketValueinCents"
        params(1, 7) = CStr(mnTicketValueinCents)
        params(0, 8) = "@Order_intConcValueinCents"
        params(1, 8) = CStr(mnConcessionValueinCents)
        params(0, 9) = "@Order_intBFeeValueinCents"
        params(1, 9) = CStr(mnBFeeValueinCents)
        params(0, 10) = "@Order_intCalrevelBookingNumber"
        params(1, 10) = CStr(mnCalrevelBookingNumber)
        params(0, 11) = "@Order_intCalrevelTransNumber"
        params(1, 11) = CStr(mnCalrevelTransNumber)
        params(0, 12) = "@Order_strFirstName"
        params(1, 12) = msCustFirstName
        params(0, 13) = "@Order_strLastName"
        params(1, 13) = msCustLastName
        params(0, 14) = "@Order_strCustomMemberCode"
        params(1, 14) = msCustMemberCode
        params(0, 15) = "@Order_strEmail"
        params(1, 15) = msCustEmail
        params(0, 16) = "@Order_strPhone"
        params(1, 16) = msCustPhone
        params(0, 17) = "@Order_intLtyTotalPointsTickets"
        params(1, 17) = CStr(mnLtyTotalPointsTickets)
        params(0, 18) = "@Order_intLtyTotalPointsConcessions"
        params(1, 18) = CStr(mnLtyTotalPointsConcessions)
        params(0, 19) = "@Order_intLtyTotalPointsBookingFees"
        params(1, 19) = CStr(mnLtyTotalPointsBookingFees)
        params(0, 20) = "@Order_intOfflineTransNo"
        params(1, 20) = CStr(mnOfflineTransNo)
        params(0, 21) = "@Order_intNumPrintItems"
        params(1, 21) = CStr(mnPrintItemsReceived)
        params(0, 22) = "@Order_strClientClass"
        params(1, 22) = msClientClass
        params(0, 23) = "@Order_intFreightValueinCents"
        params(1, 23) = CStr(mnFreightValueinCents)
        params(0, 24) = "@Order_strLastPromotionCode"
        params(1, 24) = msLastPromotionCode
        params(0, 25) = "@Order_strCalrevelBookingId"
        params(1, 25) = msCalrevelBookingId
        params(0, 26) = "@Order_intCurrentSessionId"
        params(1, 26) = msCurrentSessionID
        params(0, 27) = "@Order_strAddress1"
        params(1, 27) = msCustAddress1
        params(0, 28) = "@Order_strAddress2"
        params(1, 28) = msCustAddress2
        params(0, 29) = "@Order_strZipCode"
        params(1, 29) = msCustZipCode
        params(0, 30) = "@Order_strPhone2"
        params(1, 30) = msCustMobilePhone
        params(0, 31) = "@Order_strGroupBookingId"
        params(1, 31) = msGroupBookingId
        params(0, 32) = "@Order_strPickupComments"
        params(1, 32) = msPickupComments

        params(0, 33) = "@Order_intBookingFeeOverride"
        ' When there is no override, the value slot stays Nothing rather than being set to a
        ' number, so the procedure gets no value for this parameter.
        If (Me.BookingFeeOverride.HasValue) Then
            params(1, 33) = CStr(Me.BookingFeeOverride.Value)
        End If

        'PV-229 Booking type being overwritten on Order Summary page
        'make it a bit more robust when it comes to storing the booking type
        bookingTypeCode = String.Empty
        ' Maps the booking mode to a one-letter code. Paid maps to P, Unpaid to U and ZeroValue to
        ' Z. Legacy, and any mode not listed, leaves the empty string.
        If Me.BookingMode = BookingType.Legacy Then
            bookingTypeCode = String.Empty
        ElseIf Me.BookingMode = BookingType.PaidBooking Then
            bookingTypeCode = "P"
        ElseIf Me.BookingMode = BookingType.UnpaidBooking Then
            bookingTypeCode = "U"
        ElseIf Me.BookingMode = BookingType.ZeroValueBooking Then
            bookingTypeCode = "Z"
        End If

        params(0, 34) = "Order_strBookingType"
        params(1, 34) = bookingTypeCode

        params(0, 35) = "@Order_strPickupName"
        params(1, 35) = msCustPickupName

        params(0, 36) = "@Order_intTicketFeeValueInCents"
        ' As with the booking fee override, the value slot is only filled when a total ticket fee
        ' has been computed.
        If (_totalTicketFeeValueInCents.HasValue()) Then
            params(1, 36) = CStr(_totalTicketFeeValueInCents.Value())
        End If

        Dim outcome As String = String.Empty
        ' Runs against the transaction opened by PersistOrderHeader. outcome receives the
        ' procedure's message for the exception text.
        Dim rowsAffected As Integer = Me.moData.ExecuteCmd("spSaveOrder", params, txn, outcome)
        If (rowsAffected < 1) Then
            Throw New Exception("Error int UpdateHeaderDbRecord: " + outcome)
        End If
    End Sub

    ''' <summary>
    ''' Convenience overload that always starts a sales-server transaction after registering.
    ''' </summary>
    Private Function RegisterCinema(ByRef Outcome As String) As Integer
        Return RegisterCinema(Outcome, True)
    End Function

    ''' <summary>
    ''' Registers with the sales server and, when StartTransaction is True, opens a transaction and
    ''' persists the order. The work happens only when there is no temporary transaction id and
    ''' either no offline transaction number is set or this is an offline upload; otherwise it
    ''' returns 0 at once. Return codes: 0 for success, -1 for a failed Init or offline fallback, a
    ''' nonzero sales-server code from Register or TransNew, -5 when PersistOrder fails, and -3 on
    ''' an exception. The Finally block disposes the proxy on every exit.
    ''' </summary>
    Private Function RegisterCinema(ByRef Outcome As String, ByVal StartTransaction As Boolean) As Integer

        Dim moUtilComLogin As New Utility.VSSParameters
        Dim mnVSSReturnCode As Integer
        Dim moSalesSrvrProxy As ISalesSrvrProxy
        Dim OutParams As String = "", exeName As String = ""


        moSalesSrvrProxy = SalesSrvrProxy.CreateProxy(msConfigUtilAppName, _
                                                      msConnectionString, _
                                                      msUserID, _
                                                      _enableSalesServerDecompression)
        Try
            ' Example: with msTransIdTemp empty and mnOfflineTransNo at 0, the first clause is
            ' true and registration runs. With an offline number of 7 and no offline upload, both
            ' clauses are false and the method returns 0.
            If (msTransIdTemp = "" And mnOfflineTransNo <= 0) _
                    Or (msTransIdTemp = "" And IsOfflineUpload) Then

                Utility.InitVSSParams(moUtilComLogin)

                If (Not moSalesSrvrProxy.Init(msCinemaID, msClientID, Me.IsOfflineTransaction, Me.IsOfflineUpload, _
                         False, msClientClass) _
                    ) Then
                    ' When Init fails, the only way to continue is the offline path:
                    ' ProcessOffline must be set and SetOfflineTransNo must report success.
                    ' Otherwise the method returns -1.
                    If moSalesSrvrProxy.ProcessOffline Then
                        If Not SetOfflineTransNo() Then
                            Return -1
                        End If
                    Else
                        Return -1
                    End If
                End If

                If Not Me.IsOfflineTransaction AndAlso Not Me.IsOfflineUpload Then
                    exeName = Utility.GetExeNameVersion
                    ' Keeps only the text after the last backslash, so a full path becomes just
                    ' the file name. If there is no backslash, LastIndexOf returns -1 and the
                    ' whole string is kept.
                    exeName = exeName.Substring(exeName.LastIndexOf("\") + 1)
                    moUtilComLogin.Param1 = msWorkstationName
                    moUtilComLogin.Param2 = exeName
                    moUtilComLogin.Param3 = "0000"
                    moUtilComLogin.Param4 = "MULTITIMEZONE"
                    moUtilComLogin.Param5 = "NONE"
                    moUtilComLogin.Param6 = msClientClass

                    If Not Me.IsOfflineTransaction Then
                        ' Register runs with the parameter block built above. A nonzero code
                        ' either falls back to offline numbering or is logged and returned as it
                        ' stands.
                        mnVSSReturnCode = moSalesSrvrProxy.ExecVSSCmd(msTransIdTemp, "Register", moUtilComLogin, OutParams, Outcome)
                        If mnVSSReturnCode = 0 Then
                        Else
                            If moSalesSrvrProxy.ProcessOffline Then
                                If Not SetOfflineTransNo() Then
                                    Return -1
                                End If
                            Else
                                Outcome = "VSS.Register Returned: " + mnVSSReturnCode.ToString + " check VSS Log for more detail"
                                Utility.ErrorMgr(0, Outcome, "Order.RegisterCinema", msConfigUtilAppName)
                                Return mnVSSReturnCode
                            End If
                        End If
                    End If

                    ' The business partner is set only on the online path, after registration, so
                    ' the TransNew call below carries it.
                    moSalesSrvrProxy.BizPartner = msBizPartner
                End If

                If StartTransaction Then
                    If (Not Me.IsOfflineTransaction) Then
                        ' An existing booking reopens its transaction with the stored transaction
                        ' and booking numbers. A new order passes zeros and the offline
                        ' transaction number instead.
                        If mbExistingBooking Then
                            mnVSSReturnCode = moSalesSrvrProxy.TransNew(msTransIdTemp, True, mnCalrevelTransNumber, mnCalrevelBookingNumber, Outcome)
                        Else
                            mnVSSReturnCode = moSalesSrvrProxy.TransNew(msTransIdTemp, False, 0, 0, mnOfflineTransNo, Outcome)
                        End If

                        ' Sessions made before this transaction send its id from now on.
                        If mnVSSReturnCode = 0 AndAlso moSessions IsNot Nothing Then moSessions.TransIdTemp = msTransIdTemp

                        If mnVSSReturnCode = 0 Then
                        Else
                            If moSalesSrvrProxy.ProcessOffline Then
                                ' A failed TransNew is tolerated only when the offline fallback
                                ' succeeds. In every other case the sales-server code is returned
                                ' before anything is persisted.
                                If SetOfflineTransNo() Then
                                    'No-op
                                Else
                                    Return mnVSSReturnCode
                                End If
                            Else
                                Return mnVSSReturnCode
                            End If
                        End If
                    End If

                    ' Persisting happens even for an offline transaction, so the order is saved
                    ' whether or not TransNew was called.
                    If Not Me.PersistOrder(Outcome) Then
                        Return -5
                    End If
                    Return 0
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        Catch ex As Exception
            ' Exceptions are turned into code -3, with the message placed in Outcome, instead of
            ' being rethrown.
            Outcome = ex.Message.ToString
            Return -3
        Finally
            If moSalesSrvrProxy IsNot Nothing Then
                moSalesSrvrProxy.Dispose()
                moSalesSrvrProxy = Nothing
            End If
        End Try

    End Function
    Friend Function SetOfflineTransNo() As Boolean

        Return False

    End Function
    ''' <summary>
    ''' Cancels a session, resets the transaction id and keeps the concessions linked to that
    ''' session.
    ''' </summary>
    Public Function CancelSession(ByVal SessionId As Integer, ByRef Outcome As String) As Integer

        Return CancelSession(SessionId, True, Outcome)

    End Function
    ''' <summary>
    ''' Same as the full overload, but keeps the concessions linked to the session.
    ''' </summary>
    Public Function CancelSession(ByVal SessionId As Integer, ByVal ResetTransaction As Boolean, ByRef Outcome As String) As Integer

        Return CancelSession(SessionId, ResetTransaction, False, Outcome)

    End Function
    ''' <summary>
    ''' Removes one session from the order. It cancels the tickets on the sales server when online,
    ''' releases the seats, deletes the session's database rows, clears the session's tickets,
    ''' zeroes the order totals and can drop the session's concessions. The proxy is created before
    ''' the Try block, so each early exit above the Try disposes it by hand. Returns 0 on success,
    ''' -2 when the database cannot be reached, the sales-server code when TicketCancel fails, and
    ''' -3 on an exception.
    ''' </summary>
    Public Function CancelSession(ByVal SessionId As Integer, ByVal ResetTransaction As Boolean,
                                  ByVal RemoveAssociatedConcessions As Boolean, ByRef Outcome As String) As Integer

        Dim moUtilParams As New Utility.VSSParameters, paramList(1, 1) As String
        Dim loException As Exception, venVssCode As Integer
        Dim loSession As Session, moSalesSrvrProxy As ISalesSrvrProxy

        Dim CancelSessionOutParams As String = ""

        moSalesSrvrProxy = SalesSrvrProxy.CreateProxy(msConfigUtilAppName, _
                                                          msConnectionString, _
                                                          msUserID, _
                                                          _enableSalesServerDecompression)

        loSession = Me.Sessions.Session(SessionId)
        If loSession Is Nothing Then
            loException = New Exception("CALREVEL: The Selected Session does not exist in the Current Order")
            moSalesSrvrProxy.Dispose()
            Throw loException
        End If

        ' A failed Init is only fatal for an online order. An offline transaction carries on so
        ' that the session can still be removed locally.
        If moSalesSrvrProxy.Init(msCinemaID, msClientID, Me.IsOfflineTransaction, Me.IsOfflineUpload, False, msClientClass) = False Then
            If moSalesSrvrProxy.ProcessOffline Then
                SetOfflineTransNo()
            End If

            If Not Me.IsOfflineTransaction Then
                loException = New Exception("CALREVEL: The Selected Cinema Could Not be Contacted")
                moSalesSrvrProxy.Dispose()
                Throw loException
            End If

        End If

        If Not EstablishDataConnection() Then
            Outcome = "Error Cancelling Order - Could Not Connect to DB "
            moSalesSrvrProxy.Dispose()
            Return -2
        End If

        Try

            ' The sales server is only asked to cancel when the order is online and a transaction
            ' already exists. An order that was never registered skips straight to the local
            ' cleanup.
            If Not Me.IsOfflineTransaction AndAlso Not msTransIdTemp = "" Then
                Utility.InitVSSParams(moUtilParams)
                moUtilParams.Param1 = CStr(SessionId)
                ' Param1 carries the session id. A nonzero code is logged and returned before any
                ' local state changes, so the session stays in the order.
                venVssCode = moSalesSrvrProxy.ExecVSSCmd(msTransIdTemp, "TicketCancel", moUtilParams, CancelSessionOutParams, Outcome)
                If venVssCode = 0 Then
                Else
                    Utility.ErrorMgr(0, "Order Could Not be Cancelled by Sales Server for Session: " + CStr(SessionId), "Order.CancelSession", msConfigUtilAppName)
                    Return venVssCode
                End If

                ' Set Session Status Indicator
                For Each tic As Ticket In loSession.Tickets
                    ' Clears each ticket's status indicator once the sales server has accepted the
                    ' cancellation.
                    tic.StatusI = ""
                Next
            End If

            ReleaseOrderSessionSeats(SessionId)

            paramList(0, 0) = "@UserId"
            paramList(1, 0) = Me.UserId
            paramList(0, 1) = "@SessionId"
            paramList(1, 1) = CStr(SessionId)

            Me.moData.ExecuteCmd("spDeleteOrderSession", paramList, Outcome)
            'Errors don't matter here.  If we fail to delete from the DB, at worst we'll have bad data in the DB

            If ResetTransaction Then
                ' Clearing the transaction id makes the next RegisterCinema call register again
                ' and open a new sales-server transaction.
                msTransIdTemp = ""
                mnOfflineTransNo = 0
            End If

            ' Removes tickets from the last index down, so each removal does not shift the
            ' positions still to be visited.
            For idx As Integer = loSession.Tickets.Count - 1 To 0 Step -1
                loSession.Tickets.Remove(idx)
            Next

            Me.Sessions.RemoveBySessionID(SessionId)

            ' All four totals are zeroed rather than reduced by this session's share. They need to
            ' be recalculated by later pricing steps.
            mnOrderValueinCents = 0
            mnTicketValueinCents = 0
            mnBFeeValueinCents = 0
            mnConcessionValueinCents = 0

            If Me.Sessions.Count > 0 Then
                ' The current session becomes the last session left in the collection, or empty
                ' when none remain.
                msCurrentSessionID = CStr(Me.Sessions.Item(Me.Sessions.Count - 1).SessionId)
            Else
                msCurrentSessionID = ""
            End If

            If RemoveAssociatedConcessions Then

                ' Walks the concessions backwards so that RemoveAt does not skip the item that
                ' moves into the freed index.
                For idx As Integer = Me.Concessions.Count - 1 To 0 Step -1
                    Dim oConcession = Me.Concessions(idx)
                    If (oConcession.SessionID = SessionId) Then
                        Me.Concessions.RemoveAt(idx)
                    End If
                Next

                Dim msg As String = Nothing
                ' Re-orders the remaining concessions. A nonzero result throws, which the Catch
                ' below turns into -3 with the message in Outcome.
                Dim rtn As Integer = OrderConcessions(True, msg)
                If (rtn <> 0) Then
                    Throw New Exception(String.Format("Failed to refresh concessions: {0}", msg))
                End If
            End If

            Return 0


        Catch loError As Exception
            Outcome = "Error Encountered in CancelSession: " + loError.Message.ToString
            Utility.ErrorMgr(0, "Order Could Not be Cancelled for User: " + UserId + " Framework Error: " + loError.Message.ToString, "Order.CancelSession", msConfigUtilAppName)
            Return -3
        Finally
            If moSalesSrvrProxy IsNot Nothing Then
                moSalesSrvrProxy.Dispose()
                moSalesSrvrProxy = Nothing
            End If
        End Try

    End Function
    ''' <summary>
    ''' Takes seat data already in the pipe-delimited string form and sends it through the non-Ex
    ''' session path.
    ''' </summary>
    Public Function SetSelectedSeats(ByVal SessionId As Integer, ByRef SeatData As String, ByRef Outcome As String) As Integer

        Return SetSelectedSeats(SessionId, SeatData, False, Outcome)

    End Function
    ''' <summary>
    ''' Converts seat objects into a pipe-delimited string and sends it through the Ex session path.
    ''' The string starts with the seat count. Each seat then adds its area category code, area
    ''' number, and row and column turned from zero-based to one-based. Example: one seat with area
    ''' code X, area number 1, RowIndex 0 and ColumnIndex 4 gives "|1|X|1|1|5|".
    ''' </summary>
    Public Function SetSelectedSeatsEx(ByVal SessionId As Integer, _
                                       ByRef SeatData As IEnumerable(Of SeatData), _
                                       ByRef Outcome As String) As Integer

        Dim xmlString As New StringBuilder()
        xmlString.Append(String.Format("|{0}", SeatData.Count))
        For Each seat As SeatData In SeatData
            With seat
                xmlString.Append(String.Format("|{0}|{1}|{2}|{3}", _
                                               .AreaCategoryCode, .AreaNumber, _
                                               .RowIndex + 1, .ColumnIndex + 1))
            End With
        Next
        xmlString.Append("|")

        Return SetSelectedSeats(SessionId, xmlString.ToString(), True, Outcome)
    End Function

    ''' <summary>
    ''' Sends the seat choice for one session to the sales server, then refreshes the seat data
    ''' stored on its tickets. Return codes: -26 for an offline order, -8 when the transaction,
    ''' cinema or client id is empty, -1 when Init fails, -2 for a database failure, -5 when
    ''' PersistOrder fails, -3 on an exception, and otherwise the code from the last seat-data call.
    ''' The Finally block disposes both the proxy and the shared moData on every exit.
    ''' </summary>
    Private Function SetSelectedSeats(ByVal SessionId As Integer, _
                                      ByRef SeatData As String, _
                                      ByVal IsExValue As Boolean, _
                                      ByRef Outcome As String) As Integer

        Dim retVal As Integer, mbExistingBookedSeats As Boolean = False
        Dim loException As Exception

        Dim moSalesSrvrProxy As ISalesSrvrProxy = _
            SalesSrvrProxy.CreateProxy(msConfigUtilAppName, _
                 msConnectionString, _
                 msUserID, _
                 _enableSalesServerDecompression)

        Try

            ' These guards run inside the Try block, so even these early returns go through the
            ' Finally block and dispose the proxy and moData.
            If Me.IsOfflineTransaction Then Return -26
            If msTransIdTemp = "" Then Return -8
            If msCinemaID = "" Then Return -8
            If msClientID = "" Then Return -8

            ' An existing booking may only change seats while it is being edited.
            If mbExistingBooking And Not mbBookingEdit Then
                loException = New Exception("CALREVEL: Cannot Set Selected Seats using an Existing Booking")
                Throw loException
            End If

            Dim loSession As Session = Me.Sessions.Session(SessionId)

            If loSession Is Nothing Then
                loException = New Exception("CALREVEL: The requested Session is not a member of this Order")
                Throw loException
            End If

            If Not moSalesSrvrProxy.Init(msCinemaID, _
                                         msClientID, _
                                         Me.IsOfflineTransaction, _
                                         Me.IsOfflineUpload, _
                                         False, _
                                         msClientClass) Then
                Outcome = "Could Not Connect To Cinema"
                Return -1
            End If

            If IsExValue Then
                retVal = loSession.SetSelectedSeatsEx(moSalesSrvrProxy, SeatData, Outcome)
            Else
                retVal = loSession.SetSelectedSeats(moSalesSrvrProxy, SeatData, Outcome)
            End If

            If retVal = 0 Then
                ' When editing an existing booking, two kinds of ticket can be mixed. Tickets with
                ' an empty Status get reserved-seat data, and tickets with Status B get
                ' booked-seat data. A later step overwrites retVal, so the booked-seat result wins
                ' when both kinds exist.
                If mbExistingBooking And mbBookingEdit Then
                    'Check for existing booked seats
                    mbExistingBookedSeats = False
                    For Each ptic As Ticket In loSession.Tickets
                        If ptic.Status = "" Then
                            mbExistingBookedSeats = True
                            Exit For
                        End If
                    Next
                    If mbExistingBookedSeats Then
                        retVal = loSession.SetReservedSeatData(moSalesSrvrProxy, Outcome)
                    End If
                    'Check for existing booked seats
                    mbExistingBookedSeats = False
                    For Each ptic As Ticket In loSession.Tickets
                        If ptic.Status = "B" Then
                            mbExistingBookedSeats = True
                            Exit For
                        End If
                    Next
                    If mbExistingBookedSeats Then

                        retVal = loSession.SetBookedSeatData(moSalesSrvrProxy, Outcome)

                        If retVal = 0 Then

                            ' The history update needs an open connection. EstablishConnection is
                            ' called here instead of EstablishDataConnection so that its failure
                            ' text goes into Outcome.
                            If Not Me.moData.EstablishConnection(Outcome) Then Return -2
                            For Each ptic As Ticket In loSession.Tickets

                                ' A package ticket's own row is not updated; only its inner
                                ' tickets with status B or BD are. A plain ticket is checked
                                ' directly. The first failed update returns -2.
                                If ptic.IsTicketPackage Then
                                    For Each ptic1 As Ticket In ptic.PackageTickets
                                        If (ptic1.Status = "B") Or (ptic1.Status = "BD") Then
                                            If Not UpdateTicketHistory(ptic1, moData, Outcome) Then
                                                Return -2
                                            End If
                                        End If
                                    Next
                                Else
                                    If (ptic.Status = "B") Or (ptic.Status = "BD") Then
                                        If Not UpdateTicketHistory(ptic, moData, Outcome) Then
                                            Return -2
                                        End If
                                    End If
                                End If
                            Next

                        End If

                    End If
                Else
                    ' New orders, and existing bookings that are not being edited, only need
                    ' reserved-seat data.
                    retVal = loSession.SetReservedSeatData(moSalesSrvrProxy, Outcome)
                End If
            End If

            ' The order is persisted even when retVal is nonzero. The seat result is returned only
            ' after a successful save.
            If Not PersistOrder(Outcome) Then
                Utility.ErrorMgr(0, Outcome, "Order.SetSelectedSeats", msConfigUtilAppName)
                Return -5
            End If

            Return retVal
        Catch ex As Exception
            Outcome = ex.Message.ToString
            Return -3
        Finally
            If moSalesSrvrProxy IsNot Nothing Then
                moSalesSrvrProxy.Dispose()
                moSalesSrvrProxy = Nothing
            End If
            moData.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Copies a ticket's new grid position and seat labels into the stored history row. The row is
    ''' found by cinema, booking number and ticket sequence. Text values go through
    ''' DataServices.SQLStr, and numbers are formatted directly into the statement. The method
    ''' succeeds only when exactly one row is changed, so zero matches or several matches both
    ''' return False.
    ''' </summary>
    Private Function UpdateTicketHistory(ByVal ticket As Ticket, _
                                         ByRef dataService As DataServices, _
                                         ByRef Outcome As String) As Boolean
        ' Static keeps one copy of the statement template shared by all calls. Placeholders {0} to
        ' {6} are filled below in the order of the SET and WHERE clauses.
        Static SQL As String = String.Join(" ", New String() {"UPDATE tblOrderTicketHistory", _
                                                              "SET OrderTH_intGridSeatRowId = {0},", _
                                                              "    OrderTH_intGridSeatNum = {1},", _
                                                              "    OrderTH_strSeatRowId = {2},", _
                                                              "    OrderTH_strSeatNum = {3}", _
                                                              "FROM tblOrderTicketHistory T", _
                                                              "INNER JOIN tblOrderHistory H", _
                                                              "ON H.OrderH_intID = T.OrderH_intID", _
                                                              "WHERE H.OrderH_strCinemaId = {4}", _
                                                              "AND H.OrderH_intCalrevelBookingNumber = {5}", _
                                                              "AND T.OrderTH_intSequence = {6}"})

        Dim strUpdateSQL As String = String.Format(SQL, _
                                                   ticket.GridSeatRowId, _
                                                   ticket.GridSeatNum, _
                                                   DataServices.SQLStr(ticket.SeatRowId), _
                                                   DataServices.SQLStr(ticket.SeatNum), _
                                                   DataServices.SQLStr(msCinemaID), _
                                                   mnCalrevelBookingNumber, _
                                                   ticket.SequenceNo)

        Return dataService.ExecuteSQL(strUpdateSQL, Outcome) = 1
    End Function

    ''' <summary>
    ''' Confirms that seat selection is finished for a session. Returns 1 as soon as any plain
    ''' ticket, or any ticket inside a package, has a zero grid seat number or grid row, or an empty
    ''' seat number or row label. In that case nothing is marked or saved. Otherwise it sets
    ''' SeatSelectionDone to Y and persists, returning 0, -5 when the save fails, or -3 on an
    ''' exception.
    ''' </summary>
    Public Function MarkSeatsReviewed(ByVal SessionId As Integer, ByRef Outcome As String) As Integer

        Dim loException As Exception

        Try

            If mbExistingBooking And Not mbBookingEdit Then
                loException = New Exception("CALREVEL: Cannot Mark Selected Seats using an Existing Booking")
                Throw loException
            End If

            Dim loSession As Session = Me.Sessions.Session(SessionId)

            If loSession Is Nothing Then
                loException = New Exception("CALREVEL: The requested Session is not a member of this Order")
                Throw loException
            End If

            For Each loTic As Ticket In loSession.Tickets
                If Not loTic.IsTicketPackage Then
                    If loTic.GridSeatNum = 0 Or loTic.GridSeatRowId = 0 Or loTic.SeatNum = "" Or loTic.SeatRowId = "" Then
                        Return 1
                    End If
                Else
                    For Each loTicInPack As Ticket In loTic.PackageTickets
                        If loTicInPack.GridSeatNum = 0 Or loTicInPack.GridSeatRowId = 0 Or loTicInPack.SeatNum = "" Or loTicInPack.SeatRowId = "" Then
                            Return 1
                        End If
                    Next
                End If
            Next

            loSession.SeatSelectionDone = "Y"

            If Not PersistOrder(Outcome) Then
                Return -5
            End If

            Return 0
        Catch ex As Exception
            Outcome = ex.Message.ToString
            Return -3
        End Try

    End Function

    ''' <summary>
    ''' Sends booking-fee surcharges to the sales server. Returns True when there is nothing to send
    ''' or the call succeeds, and False after logging a nonzero return code.
    ''' </summary>
    Public Function AddSurcharge() As Boolean
        Dim iCount As Integer = 0
        Dim vssEvent As Integer
        Dim name As String = "AddSurcharge"

        Dim venv As visVSSProxy.ExtendedVSSResponse
        Dim vssProxy As visVSSProxy.VSSProxy = GetSalesServerProxy()

        Dim sCmdParams As String = String.Empty

        ' An order-wide override uses event 2 with a single entry. Example: an override of 150
        ' gives "|1|150|1|".
        If (Me.BookingFeeOverride.HasValue = True) Then
            Dim vssTicketTypeCount As Integer = 1
            iCount = 1
            vssEvent = 2
            sCmdParams = String.Format("|{0}|{1}|{2}|", iCount, Me.BookingFeeOverride.Value, vssTicketTypeCount)
        Else
            iCount = 0
            ' Otherwise, event 3 sends one entry per distinct fee value within each ticket type,
            ' taken from tickets that have their own override. Tickets without an override are
            ' skipped.
            vssEvent = 3 'New surcharge event
            Dim ticketData As New Dictionary(Of String, List(Of Integer))
            For Each objSession As Session In Me.Sessions
                For Each objTicket As Ticket In objSession.Tickets
                    If (Not objTicket.BookingFeeOverride.HasValue) Then
                        Continue For
                    End If

                    If (Not ticketData.ContainsKey(objTicket.TicketType)) Then
                        ticketData(objTicket.TicketType) = New List(Of Integer)
                    End If
                    ticketData(objTicket.TicketType).Add(objTicket.BookingFeeOverride.Value)
                Next
            Next

            For Each ticketType As String In ticketData.Keys
                ' Groups the fee values of one ticket type into value and count pairs. Example:
                ' ADULT tickets with fees 150, 150 and 200 give pairs (150, 2) and (200, 1), so
                ' iCount rises by 2.
                Dim query = From surcharge In ticketData(ticketType)
                            Group By surcharge Into Count()
                            Select Value = surcharge, Count
                Dim bookingFeeCount = query.ToList()

                Dim vssSurchargeTypeCount = bookingFeeCount.Count()
                iCount += vssSurchargeTypeCount
                For Each booking In bookingFeeCount
                    ' Each pair adds "value|count|type|". For the example above this gives
                    ' "150|2|ADULT|200|1|ADULT|".
                    sCmdParams &= String.Format("{0}|{1}|{2}|", booking.Value, booking.Count, ticketType)
                Next
            Next
            ' iCount is an Integer, so any nonzero count counts as True here. The total count is
            ' then put in front, giving "|2|150|2|ADULT|200|1|ADULT|" for the example.
            If (iCount) Then
                sCmdParams = String.Format("|{0}|{1}", iCount, sCmdParams)
            End If
        End If

        ' When no ticket has an override, sCmdParams stays empty and the sales server is never
        ' called.
        If (String.IsNullOrEmpty(sCmdParams)) Then
            Return True
        End If

        venv = vssProxy.AddSurcharge(sCmdParams, vssEvent)
        If (venv.ReturnCode <> 0) Then
            Utility.ErrorMgr(venv.ReturnCode, "visVSSProxy.AddSurcharge failed.", Order.CLASSNAME + name, Me.msConfigUtilAppName)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reads the cinema's sales-server settings through a short-lived data object and disposes it
    ''' before building the proxy. The proxy is bound to the current client and temporary
    ''' transaction id.
    ''' </summary>
    Public Function GetSalesServerProxy() As visVSSProxy.VSSProxy
        Dim orderData As New DataServices(Me.msConfigUtilAppName, Me.msConnectionString, Me.msUserID, Me.msTransIdTemp)
        Dim row As DataRow = orderData.GetCinemaServerSettings(Me.msCinemaID)
        orderData.Dispose()

        Return Utility.GetSalesServerProxy(row, Me.msClientID, Me.msTransIdTemp, _enableSalesServerDecompression)
    End Function

    ''' <summary>
    ''' Orders tickets for a session with automatic seat allocation left on.
    ''' </summary>
    Public Function OrderTickets(ByVal SessionId As Integer, ByRef Outcome As String) As Integer
        Return OrderTickets(SessionId, False, Outcome)
    End Function

    ''' <summary>
    ''' Forwards with ReplaceOrderedTickets set to False.
    ''' </summary>
    Public Function OrderTickets(ByVal SessionId As Integer, ByVal SkipAutoAllocateSeating As Boolean, ByRef Outcome As String) As Integer
        Return OrderTickets(SessionId, SkipAutoAllocateSeating, False, Outcome)
    End Function

    ''' <summary>
    ''' Forwards to the five-argument overload, passing False for its remaining flag.
    ''' </summary>
    Public Function OrderTickets(ByVal SessionId As Integer, ByVal SkipAutoAllocateSeating As Boolean, _
                                 ByVal ReplaceOrderedTickets As Boolean, ByRef Outcome As String) As Integer
        Return OrderTickets(SessionId, SkipAutoAllocateSeating, ReplaceOrderedTickets, False, Outcome)
    End Function

End Class
