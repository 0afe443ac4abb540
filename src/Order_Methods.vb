Imports Calrevel.Connect.WebClient.Utility
Imports Calrevel.EF.Data.Entity
Imports Calrevel.Connect.Utility
Imports System.Web

Partial Public Class Order
    Implements IDisposable


#Region "Local Member Variable Definitions"

#End Region

    ''' <summary>
    ''' Local method used to contact the Loyalty Component via an asynch thread. If by setting
    ''' (lmc_strIfTimeoutTrySalesSrvr=Y) then if a timeout situation arises, 
    ''' then once the asynch thread completes
    ''' another call is made to the loylaty componet via the sales server. 
    ''' NOTE THIS QUICK FIX
    ''' IS ONLY FOR GETTING WEB CHANNNEL READY. BEGINNING OF DEC 2008
    ''' BELIEVE IT WILL OCCUR VERY RARELY IF AT ALL AS THIS ONLY OCCURS 
    ''' IF SQL SERVER HAS ISSUE
    ''' </summary>
    ''' <param name="CardType"></param>
    ''' <param name="RequestType"></param>
    ''' <param name="RequestParams"></param>
    ''' <param name="DataItems"></param>
    ''' <param name="LoyaltySettings"></param>
    ''' <param name="ReturnData"></param>
    ''' <param name="Outcome"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ExecuteLoyaltyRequestLocal(ByVal CardType As String, _
                                        ByVal RequestType As String, _
                                        ByVal RequestParams As String, _
                                        ByVal DataItems As String, _
                                        ByVal LoyaltySettings As String, _
                                        ByRef ReturnData As String, _
                                        ByRef Outcome As String) As Integer

        'Local Variable Definition
        Dim blnAsynchRequestComplete As Boolean
        Dim dtmTimeoutAt As Date
        Dim strStepList As String = ""

        Dim lngResult As Integer

        'Init Vars
        blnAsynchRequestComplete = False
        ' -3 is the general failure code. It stays -3 only if the background thread reported -3,
        ' and then Finally logs the failure text that was read from the thread.
        lngResult = -3

        Try
            'Create a new Asynch Data Obj(Persistent Data Store Used By Non-UI Asynch Thread)
            m_LoyaltyAsynchData = New LoyaltyAsynchData
            SyncLock m_LoyaltyAsynchData
                With m_LoyaltyAsynchData
                    .RequestData = RequestParams
                    .Settings = LoyaltySettings
                    .CardType = CardType
                    .RequestType = RequestType
                    .RequestDataItemNodes = DataItems
                    .ReturnData = ""
                    .Result = -3
                End With
            End SyncLock

            'Calc the date & time at which the 'Timeout' will be consided expired
            dtmTimeoutAt = Date.Now.AddSeconds(m_intLoyaltyTimeoutSecs)

            'Fire up the asynch thread on a subroutine that will do the work
            With New Threading.Thread(AddressOf ExecuteLoyaltyRequestLocalAsynch)
                'Start the thread
                .Start()

                'Spin until completion the asynch thread or timeout
                Do
                    'use apartment sleep time to yield over to the other thread
                    Threading.Thread.Sleep(100)

                    'Check to see if request has timed out
                    If Date.Compare(Date.Now, dtmTimeoutAt) > 0 Then
                        'Reading from asynch thread persistent data store
                        SyncLock m_LoyaltyAsynchData
                            ' StepList holds the stages the background thread has reached, so the
                            ' timeout log shows where it stopped.
                            strStepList = m_LoyaltyAsynchData.StepList
                        End SyncLock
                        'Log the timeout
                        ErrorMgr(-25, "Asynch Call To Loyalty Component has timed out after: " _
                                        & m_intLoyaltyTimeoutSecs & " seconds. Stage: " & strStepList, _
                                        "ExecuteLoyaltyRequestLocal", msConfigUtilAppName)

                        'set return code to timeout condition code
                        lngResult = -25

                        'break out of the loop
                        Exit Do
                    End If

                    'Reading from asynch thread persistent data store
                    SyncLock m_LoyaltyAsynchData
                        blnAsynchRequestComplete = m_LoyaltyAsynchData.RequestComplete
                    End SyncLock

                    ' ReturnData, Outcome and Result are read in one lock so they come from a
                    ' single write by the background thread.
                    If blnAsynchRequestComplete Then
                        'Reading from asynch thread persistent data store
                        SyncLock m_LoyaltyAsynchData
                            With m_LoyaltyAsynchData
                                ReturnData = .ReturnData
                                Outcome = .Outcome
                                lngResult = .Result
                            End With
                        End SyncLock

                        'break out of the loop
                        Exit Do
                    End If
                Loop
            End With

            'NOTE THIS QUICK FIX NOTE THIS QUICK FIX NOTE THIS QUICK FIX NOTE THIS QUICK FIX 
            '-------------------------------------------------------------------
            'IS ONLY FOR GETTING WEB CHANNNEL READY. BEGINNING OF DEC 2008
            'BELIEVE IT WILL OCCUR VERY RARELY IF AT ALL AS THIS ONLY OCCURS IF SQL SERVER HAS ISSUE
            If lngResult = -25 _
                And InStr(UCase(LoyaltySettings), "LMC_STRIFTIMEOUTTRYSALESSRVR=Y") > 0 Then
                'The Loyalty Component call via the asynch thread timedout.
                'if the LMC_strIfTimeoutTrySalesSrvr setting is specfified execute this code branch,
                'Sadly now we have to try and connect via the Sales System
                'which is gonna punish...
                lngResult = ExecuteLoyaltyRequest(RequestType, RequestParams, ReturnData, Outcome)
                'Test for real success
                If lngResult = 0 Then
                    'Log success via the sales server
                    ErrorMgr(-25, "Success calling loyalty via sales server after timeout", "ExecuteLoyaltyRequestLocal", msConfigUtilAppName)
                Else
                    'Test for real failure
                    'Set ExecuteLoyaltyRequestLocal To timeout
                    lngResult = -25
                End If
            End If

            'ExecuteLoyaltyRequestLocal Code Processing Completed
            ExecuteLoyaltyRequestLocal = lngResult

        Catch ex As Exception
            'Unexpected Exception, Log and return error
            ErrorMgr(-3, "Unexpected exception" & ex.ToString, "ExecuteLoyaltyRequestLocal", msConfigUtilAppName)

            ' The exception path always returns -3, whatever lngResult held.
            ExecuteLoyaltyRequestLocal = -3
        Finally
            If lngResult = -3 Then
                ErrorMgr(-3, Outcome, "ExecuteLoyaltyRequestLocal", msConfigUtilAppName)
            End If
        End Try

    End Function
    ''' <summary>
    ''' Appends one stage name to StepList for the timeout log. Any error, including a missing data
    ''' store, is swallowed because this is best effort.
    ''' </summary>
    Private Sub UpdateLoyaltyAsynchStage(ByVal Stage As String)

        Try
            SyncLock m_LoyaltyAsynchData
                m_LoyaltyAsynchData.StepList = m_LoyaltyAsynchData.StepList & Stage & ".  "
            End SyncLock
        Catch 'Squelch update errors. This is a best effort functionality
        End Try

    End Sub
    ''' <summary>
    ''' Method executed by asynch thread
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ExecuteLoyaltyRequestLocalAsynch()
        'Local Variable Definitions
        Dim lngUnPackParamsResult As Integer = 0
        Dim lngRequestParams As Int32 = 0
        Dim colRequestParams As Collection
        Dim ResponseParam As Object

        'Loyalty Web Service Params
        Dim strClientSettings As String
        Dim strCardType As String
        Dim strRequestType As String
        Dim strRequestParams As String
        Dim strDataItemNodes As String
        Dim objLoyaltyRequest As Calrevel.Loyalty.Client.LoyaltyRequest
        Dim intLoyaltyRequestResult As Integer
        Dim strResponseMsg As String = ""
        Dim strResponseDesc As String = ""
        Dim strOutcome As String = ""
        Dim objAsynchData As LoyaltyAsynchData = m_LoyaltyAsynchData

        'Initialise Variables to Default Values
        intLoyaltyRequestResult = -3
        Dim SetToReturnTimeout As Boolean = False

        Try
            'Reading from asynch thread persistent data store
            SyncLock m_LoyaltyAsynchData
                With m_LoyaltyAsynchData
                    strClientSettings = .Settings
                    strCardType = .CardType
                    strRequestType = .RequestType
                    strRequestParams = .RequestData
                    strDataItemNodes = .RequestDataItemNodes
                End With
            End SyncLock

            'Setup the PLM Interface
            UpdateLoyaltyAsynchStage("Create PLM")
            objLoyaltyRequest = New Calrevel.Loyalty.Client.LoyaltyRequest

            With objLoyaltyRequest
                'Action LMC Request
                If strCardType = "" Then strCardType = "-"

                'Setup the PLM Interface
                UpdateLoyaltyAsynchStage("Set Properties")
                'Set the PLM Object parmas
                .ClientSettings = strClientSettings
                .SkipParse = True
                .ClientId = ClientID
                .AppID = ClientClass
                .ClientDataItems = strDataItemNodes

                'Extract out the Request Params discovered above
                colRequestParams = UnPackDelimitedString(strRequestParams)
                UpdateLoyaltyAsynchStage("Set Params")
                If Not colRequestParams Is Nothing Then
                    'Set the Request Params
                    'PLM U/I dictates the format of the Req Params thus in the for loop below
                    'we are extracting the the name and value items that are to be passed to the PLM
                    For lngRequestParams = 1 To colRequestParams.Count Step 2
                        'NOTE: Any param values that have Param names like @request1, @request2 and
                        'contain ^~^ must be resolved. They have been split across rows as each
                        'row entry is capped at 100 characters.
                        'First resolve the row entries e.g.  ^~^ back into "|"

                        'Then pass to the PLM
                        .RequestParams(colRequestParams(lngRequestParams)) = colRequestParams(lngRequestParams + 1).Replace("^~^", "|")
                    Next
                End If

                'Make the request
                UpdateLoyaltyAsynchStage("Request")
                intLoyaltyRequestResult = objLoyaltyRequest.Request(strCardType, strRequestType)

                'Process Response Params
                UpdateLoyaltyAsynchStage("Process Response Params")
                ' "responsemsg" becomes ReturnData, and "responsedesc" is used only in the failure
                ' text when the result is negative.
                For Each ResponseParam In objLoyaltyRequest.ResponseParams
                    Select Case LCase(ResponseParam.Name)
                        Case "responsemsg"
                            strResponseMsg = ResponseParam.Value
                    End Select
                    Select Case LCase(ResponseParam.Name)
                        Case "responsedesc"
                            strResponseDesc = ResponseParam.Value
                    End Select
                Next

                ' A negative result from the loyalty module counts as failure. Zero and positive
                ' results leave the outcome empty.
                If intLoyaltyRequestResult < 0 Then
                    strOutcome = "Calrevel Loyalty Module (visPLM) Returned Request Failed with system error: " _
                                & intLoyaltyRequestResult & ". Desc: " & strResponseDesc
                End If
            End With

        Catch ex As Exception
            'Set state of failure in asynch data store
            UpdateLoyaltyAsynchStage("Exception: " & ex.ToString)
            strOutcome = ex.ToString
            ' An exception gives -3, the same code as the initial default.
            SetToReturnTimeout = True
            intLoyaltyRequestResult = -3
        Finally
            UpdateLoyaltyAsynchStage("Finally Block")
            'Destructor Called in explicitly to insure cleanup in scenario when (timeout < processing time)
            If Not objLoyaltyRequest Is Nothing Then objLoyaltyRequest = Nothing

            'make result avail to waiting thread...
            UpdateLoyaltyAsynchStage("Asynch Property Write")
            ' RequestComplete is set in Finally on every path, including exceptions, so the
            ' waiting thread stops polling at once instead of waiting for the deadline. Errors
            ' here are swallowed so the write cannot end the thread before the flag is set.
            Try
                'Writing asynch thread persistent data store
                SyncLock objAsynchData
                    With objAsynchData
                        .ReturnData = strResponseMsg
                        .Result = intLoyaltyRequestResult
                        .Outcome = strOutcome
                        .RequestComplete = True
                    End With
                End SyncLock
            Catch
                'Should only squelch here. Otherwise the foreground thread will have to
                'wait until the timeout period elapses before returning to the presentation layer cleanly
            End Try
        End Try

    End Sub
    ''' <summary>
    ''' Initialises the Calrevel.SalesServer.Client.ISalesSrvrProxy object for Loyalty calls
    ''' </summary>
    ''' <param name="salesSrvrProxy"></param>
    ''' <returns></returns>
    ''' <remarks>Sales Server client needs cinema Id set before it will successfully initialise</remarks>
    Private Function InitialiseSalesServerForLoyalty(ByVal salesSrvrProxy As ISalesSrvrProxy) As Boolean
        ' A non-empty LoyaltyDefaultCinemaId takes precedence over the order's cinema.
        Dim strLoyaltyCinemaId As String = If(Not String.IsNullOrEmpty(LoyaltyDefaultCinemaId), LoyaltyDefaultCinemaId, msCinemaID)
        Return salesSrvrProxy.Init(strLoyaltyCinemaId, msClientID, IsOfflineTransaction, IsOfflineUpload, False, msClientClass)
    End Function
    ''' <summary>
    ''' Returns the browser session of the user's most recent extended-data row. Connection failure,
    ''' query failure, no rows and exceptions all return "". Outcome tells them apart and stays "OK"
    ''' when there are simply no rows.
    ''' </summary>
    Public Shared Function GetLoyaltyBrowserSession(ByVal UserID As String, _
                                                    ByVal AppId As String, _
                                                    ByVal ConnectString As String, _
                                                    ByRef Outcome As String) As String
        Dim dsOrderExData As DataSet = Nothing
        Dim moData As DataServices = Nothing

        Outcome = "OK"

        Try
            'Connect to the database
            moData = New DataServices(AppId, ConnectString)

            If moData.EstablishConnection(Outcome) = False Then
                Outcome = "Could not get loyalty browser session. Error connecting to the database. Message - " & Outcome
                Return ""
            End If

            ' Single quotes in the user id are doubled so the value stays inside the string
            ' literal.
            Dim sSQL As String = "SELECT TOP 1 OrderEx_strBrowserSession FROM tblOrderExData WHERE Order_strUserId ='" & Replace(UserID, "'", "''") & "' ORDER BY OrderEx_dtmDateTime DESC"
            dsOrderExData = moData.GetSQLDataSet(sSQL, Outcome)
            If dsOrderExData Is Nothing Then
                Outcome = "No loyalty session found. Error performing query. Message - " & Outcome
                Return ""
            Else
                If dsOrderExData.Tables.Count > 0 AndAlso dsOrderExData.Tables(0).Rows.Count > 0 Then
                    Return dsOrderExData.Tables(0).Rows(0).Item("OrderEx_strBrowserSession").ToString().Trim()
                End If
                Return ""
            End If

        Catch ex As Exception
            Outcome = ex.Message.ToString()
            Return ""
        Finally
            ' This shared method owns its own connection and dataset and disposes both on every
            ' path.
            If Not moData Is Nothing Then
                moData.Dispose()
            End If
            If Not dsOrderExData Is Nothing Then
                dsOrderExData.Dispose()
            End If
        End Try
    End Function
    Private Function UnPackDelimitedString(ByVal vstrDelimString As String _
                                           ) As Collection
        'Section       : 'Class Method
        'Purpose       : Popluates a Coll obj with the discrete values
        'Arguments In  : Delimted string
        'Returns       : Instantiated Collection Ref or Nothing

        'Local Variable Definition
        Dim colStringAmounts As Collection
        Dim lngFirstDelimPos As Long
        Dim strDelimStrng As String = ""

        Try
            UnPackDelimitedString = Nothing

            colStringAmounts = New Collection

            'Init Vars
            lngFirstDelimPos = 0

            'First access the delimiter which should be the first character in the string
            Dim strDelim As String = Left(vstrDelimString, 1)

            'Then throw away the delimiter and set the search string
            Dim strSearchString As String = Mid(vstrDelimString, 2)

            'Search for the delimiter
            Do
                ' Each value must be followed by the delimiter, which is the first character of
                ' the input. Text after the last delimiter is not added. For ",a,b," the result is
                ' {"a","b"}, and ",a,b" gives only {"a"}. Empty input gives an empty collection.
                lngFirstDelimPos = InStr(1, strSearchString, strDelim)

                'Add to list or exit loop
                If lngFirstDelimPos = 0 Then
                    Exit Do
                Else
                    colStringAmounts.Add(Left(strSearchString, lngFirstDelimPos - 1))
                    strSearchString = Mid(strSearchString, lngFirstDelimPos + 1)
                End If
            Loop

            'Return Coll of params extracted from the Delimited string
            Return colStringAmounts

        Catch ex As Exception
            strDelimStrng = ex.Message.ToString
            ErrorMgr(0, strDelimStrng, "Order.UnPackDelimitedString", msConfigUtilAppName)

            'return nothing
            Return Nothing
        End Try
    End Function

#Region "Order ExtendedData"

    ''' <summary>
    ''' Stores the ExtendedData and marks the MemberLinked status of the order as unconfirmed
    ''' </summary>
    ''' <param name="OrderExData">The string containing the information to be persisted</param>
    ''' <param name="ConfirmUserSelection">Indicates whether user selection is/ not confirmed.</param>
    ''' <param name="BrowserSession">The loyalty transaction no </param>
    ''' <param name="Outcome">any error message</param>
    ''' <returns>True if everything OK, false if errors occured</returns>
    Private Function PersistOrderExData(ByVal OrderExData As String, _
                                        ByVal ConfirmUserSelection As Boolean, _
                                        ByVal BrowserSession As String, _
                                        ByRef Outcome As String) As Boolean

        ' MemberToBeActivated defaults to empty here.
        Return PersistOrderExData(OrderExData, ConfirmUserSelection, BrowserSession, String.Empty, Outcome)
    End Function

    Public Function PersistOrderExData(ByVal OrderExData As String, _
                                       ByVal ConfirmUserSelection As Boolean, _
                                       ByVal BrowserSession As String, _
                                       ByVal MemberToBeActivated As String, _
                                       ByRef Outcome As String) As Boolean

        ' ValidatedByPassword defaults to False here.
        Return PersistOrderExData(OrderExData, ConfirmUserSelection, BrowserSession, MemberToBeActivated, False, Outcome)

    End Function

    Public Function PersistOrderExData(ByVal OrderExData As String, _
                                       ByVal ConfirmUserSelection As Boolean, _
                                       ByVal BrowserSession As String, _
                                       ByVal MemberToBeActivated As String, _
                                       ByVal ValidatedByPassword As Boolean, _
                                       ByRef Outcome As String) As Boolean

        Dim sParams(,) As String

        Try

            If Me.EstablishDataConnection() = False Then
                Outcome = "Error Cancelling Order - Could Not Connect to DB "
                Return False
            End If

            'Call stored procedure for inserting order extended data
            Dim sConfUserSelection As String
            If ConfirmUserSelection Then
                sConfUserSelection = "Y"
            Else
                sConfUserSelection = "N"
            End If

            ' Row 0 holds parameter names and row 1 their values, for six parameters.
            ReDim sParams(1, 5)
            sParams(0, 0) = "@UserId"
            sParams(1, 0) = Me.UserId
            sParams(0, 1) = "@OrderEx_strMsg"
            sParams(1, 1) = OrderExData
            sParams(0, 2) = "@ConfirmUserSelection"
            sParams(1, 2) = sConfUserSelection
            sParams(0, 3) = "@BrowserSession"
            sParams(1, 3) = BrowserSession
            sParams(0, 4) = "@OrderEx_strMbrToBeActivated"
            sParams(1, 4) = MemberToBeActivated
            sParams(0, 5) = "@OrderEx_strMemberValidatedByPassword"
            sParams(1, 5) = IIf(ValidatedByPassword, "Y", "N")

            ' A result of 0 from ExecuteCmd is treated as failure and any other value as success.
            If moData.ExecuteCmd("spSaveOrderExData", sParams, Outcome) = 0 Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            Outcome = ex.Message.ToString()
            ErrorMgr(0, Outcome, "Order.PersistOrderExData", msConfigUtilAppName)
            Return False
        End Try

    End Function

    Public Function LoyaltyMemberConfirmed(ByRef Outcome As String) As Boolean
        Dim sParams(,) As String

        Try

            If Me.EstablishDataConnection() = False Then
                Outcome = "Error Cancelling Order - Could Not Connect to DB "
                Return False
            End If

            'Call stored procedure for confirming the loyalty member
            ReDim sParams(1, 0)
            sParams(0, 0) = "@UserId"
            sParams(1, 0) = Me.UserId

            ' Exactly 1 is required for success. Any other count, including 0 or more than one, is
            ' failure.
            If moData.ExecuteCmd("spConfirmLoyaltyMember", sParams, Outcome) <> 1 Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            Outcome = ex.Message.ToString()
            ErrorMgr(0, Outcome, "Order.LoyaltyMemberConfirmed", msConfigUtilAppName)
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Determine if sufficient points exist for all items in order
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Friend Function LoyaltyCheckPointsBalance(ByVal BalanceTypeID As String) As Boolean

        Dim lTickets As Ticket
        Dim lSessions As Session
        Dim decTotal As Decimal
        Dim BalType As Calrevel.Loyalty.Interpreter.BalanceType
        Dim LoyaltyBalance As Calrevel.Loyalty.Interpreter.BalanceType

        Try
            ' An empty BalanceTypeID checks every balance type in the member's list.
            If BalanceTypeID <> "" Then 'check specific balance type
                decTotal = 0
                ' With no sessions, nothing is summed or updated and the function returns True.
                If Not moSessions Is Nothing Then
                    For Each lSessions In moSessions
                        If Not lSessions.Tickets Is Nothing Then
                            For Each lTickets In lSessions.Tickets
                                'only interested in valid cost items
                                If lTickets.LoyaltyBalanceTypeId = BalanceTypeID Then
                                    decTotal = decTotal + lTickets.LoyaltyPointsCost
                                End If
                            Next
                        End If
                    Next

                    'find our balance type
                    For Each BalType In Me.LoyaltyMemberData.BalanceList
                        ' The total is compared only after every ticket of this type has been
                        ' summed. Example: tickets costing 150 and 200 points of this type set
                        ' PointsUsedRecognition to 350.
                        If BalType.BalanceTypeID = BalanceTypeID Then
                            BalType.PointsUsedRecognition = decTotal
                            If BalType.PointsRemaining < 0 Then
                                Return False
                            End If
                        End If
                    Next
                End If
            Else 'check all balance types
                ' Each balance is reset to 0 and then rebuilt from the tickets. The check follows
                ' each added ticket, so the first balance to go negative returns False and the
                ' balances after it are left untouched.
                For Each LoyaltyBalance In Me.LoyaltyMemberData.BalanceList
                    LoyaltyBalance.PointsUsedRecognition = 0
                    If Not moSessions Is Nothing Then
                        For Each lSessions In moSessions
                            If Not lSessions.Tickets Is Nothing Then
                                For Each lTickets In lSessions.Tickets
                                    'only interested in valid cost items
                                    If LoyaltyBalance.BalanceTypeID = lTickets.LoyaltyBalanceTypeId Then
                                        LoyaltyBalance.PointsUsedRecognition = LoyaltyBalance.PointsUsedRecognition + lTickets.LoyaltyPointsCost
                                        If LoyaltyBalance.PointsRemaining < 0 Then
                                            Return False
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            ' Any exception counts as insufficient points.
            Return False
        End Try

    End Function


End Class
