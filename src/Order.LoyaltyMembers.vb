' Sends loyalty-member requests (lookup, create, update, membership validation and reference-data
' load) to a loyalty service and turns the XML replies into member or reference objects for the
' order. Each public method gets a MsgBuilder, either building one itself or taking one from the
' caller. It reads the builder's RequestType, RequestDelimParams and sometimes
' RequestDataItemNodes, then sends them through ExecuteLoyaltyRequest (Sales Server) or
' ExecuteLoyaltyRequestLocal, chosen by LoyaltyViaSalesSrvr. The Integer result reports the
' transport or setup outcome: 0 for success, -3 for a caught exception, -8 for missing identity
' inputs and -5 when persisting to the order fails. The loyalty service's own code comes back
' separately in the ByRef LoyaltyReturn. Successful lookups and updates store the translated
' member in the shared field moLoyaltyMemberData, and validations can also persist the reply XML
' onto the order through PersistOrderExData.
Imports System.Xml
Imports Calrevel.SalesServer.Client.Seating
Imports Calrevel.SeatingData
Imports vue = Calrevel.SeatingData.UserSettings
Imports vbu = Calrevel.BusinessData

Imports Calrevel.Loyalty.Interpreter
Imports cTP = Connect.ThirdParty

Partial Public Class Order
    Implements IDisposable


    ''' <summary>
    ''' Looks up a member by one identifier kind chosen by Mode, passing Params unchanged to
    ''' BuildReturnMember. With LinkToOrder the result is stored in moLoyaltyMemberData and, on a
    ''' zero loyalty code, persisted to the order. Without it, only MemberData is filled and the
    ''' field is left as it was. A transport failure returns its non-zero code and leaves MemberData
    ''' untouched.
    ''' </summary>
    Public Function ValidateLoyaltyMember(Mode As ValidateLoyaltyMemberMode, Params As String(), ByRef LoyaltyReturn As Integer, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByVal ConfirmUserSelection As Boolean, ByVal BrowserSession As String, ByVal Outcome As String, LinkToOrder As Boolean, ByRef MemberData As Calrevel.Loyalty.Interpreter.LoyaltyMember) As Integer

        Const METHOD_NAME As String = "Order.ValidateLoyaltyMember"
        Dim MsgReader As Calrevel.Loyalty.Interpreter.MsgReader = Nothing ' as MsgReader
        Dim Moli As Calrevel.Loyalty.Interpreter.MsgBuilder = Nothing ' as MsgBuilder
        Dim lResult As Long
        Dim sResultXML As String
        Dim sRequestType As String = ""
        Dim sRequestDelimParams As String = ""
        Dim bSuccessfulBuild As Boolean
        Dim bLinkMemberIdToOrder As Boolean

        Try
            'create the messages objects
            Moli = New Calrevel.Loyalty.Interpreter.MsgBuilder
            'building 
            Select Case Mode
                Case ValidateLoyaltyMemberMode.MemberID
                    ' The first argument selects the lookup key. Params must be laid out the way
                    ' BuildReturnMember expects for that key. In the other overloads that layout
                    ' puts the identifier first and the club id last.
                    bSuccessfulBuild = Moli.BuildReturnMember("MEMBERID", Params, ClientClass)
                Case ValidateLoyaltyMemberMode.CardNumber
                    bSuccessfulBuild = Moli.BuildReturnMember("CARDNUMBER", Params, ClientClass)
                Case ValidateLoyaltyMemberMode.Username
                    bSuccessfulBuild = Moli.BuildReturnMember("USERNAME", Params, ClientClass)
                Case ValidateLoyaltyMemberMode.Email
                    bSuccessfulBuild = Moli.BuildReturnMember("EMAIL", Params, ClientClass)
            End Select

            ' bSuccessfulBuild starts as False, so a Mode outside the four handled cases also ends
            ' here with -8, and no request is sent.
            If bSuccessfulBuild = False Then
                Outcome = "Message could not be built. Parameters missing for loyalty validation."
                Return -8
            End If

            ' get the post values
            sRequestType = Moli.RequestType
            sRequestDelimParams = Moli.RequestDelimParams

            If LoyaltyViaSalesSrvr Then
                'VSS
                lResult = ExecuteLoyaltyRequest(sRequestType, sRequestDelimParams, sResultXML, Outcome)
            Else
                'local loyalty transactions
                lResult = ExecuteLoyaltyRequestLocal("", sRequestType, sRequestDelimParams, LoyaltyLocalSettings, sResultXML, Outcome)
            End If

            If lResult = 0 Then
                If LinkToOrder Then
                    ' Login linking is requested only for a username lookup whose second parameter
                    ' is present. Because of AndAlso, Params(1) is read only in Username mode.
                    ' There it must exist, or the exception is caught and -3 is returned.
                    bLinkMemberIdToOrder = (Mode = ValidateLoyaltyMemberMode.Username AndAlso Not String.IsNullOrEmpty(Params(1)))
                    moLoyaltyMemberData = LoyaltyMemberDataTranslation(sResultXML, LoyaltyReturn)

                    ' The reply is persisted to the order only when the loyalty service returned
                    ' code 0. A non-zero code still falls through and returns the transport
                    ' result, so callers must check LoyaltyReturn as well as the return value.
                    If LoyaltyReturn = 0 Then
                        'Calrevel Loyalty Harmony Requirements
                        'Persist whether user wants to link their Login anyway
                        'Failure to save AnonymousUser into SS will prevent Sale. Return vbFalse so calling code can cease buy in with msg
                        If Not PersistOrderExData(sResultXML, ConfirmUserSelection, BrowserSession, "", bLinkMemberIdToOrder, Outcome) Then
                            Return -5
                        End If
                    End If
                    MemberData = moLoyaltyMemberData
                Else
                    MemberData = LoyaltyMemberDataTranslation(sResultXML, LoyaltyReturn)
                End If
            End If
            Return lResult
        Catch ex As Exception
            Outcome = ex.Message.ToString
            Utility.ErrorMgr(0, Outcome, METHOD_NAME, msConfigUtilAppName)
            Return -3
        Finally
            If Not Moli Is Nothing Then Moli = Nothing
            If Not MsgReader Is Nothing Then MsgReader = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Picks the lookup key from the inputs in a fixed order: username plus password first, then
    ''' card number, otherwise -8. It always persists a successful result with linking set to True.
    ''' With ReturnLoyaltyCodeAsResult, a non-zero loyalty code replaces the 0 transport result.
    ''' </summary>
    Public Function ValidateLoyaltyMember(ByVal LoyaltyCardNumber As String, ByVal UserName As String, ByVal Password As String, ByVal ClubId As String, ByRef LoyaltyReturn As Integer, ByVal ReturnLoyaltyCodeAsResult As Boolean, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByVal ConfirmUserSelection As Boolean, ByVal BrowserSession As String, ByVal Outcome As String) As Integer

        Const METHOD_NAME As String = "Order.ValidateLoyaltyMember"
        Dim MsgReader As Calrevel.Loyalty.Interpreter.MsgReader = Nothing ' as MsgReader
        Dim Moli As Calrevel.Loyalty.Interpreter.MsgBuilder = Nothing ' as MsgBuilder
        Dim lResult As Long
        Dim sResultXML As String
        Dim sRequestType As String = ""
        Dim sRequestDelimParams As String = ""
        Try
            'create the messages objects
            Moli = New Calrevel.Loyalty.Interpreter.MsgBuilder
            'building 
            If UserName <> "" And Password <> "" Then
                ' Login parameters are ordered username, password, club id. The card branch below
                ' uses card number, club id.
                Dim sParams(2) As String
                sParams(0) = UserName
                sParams(1) = Password
                sParams(2) = ClubId
                Moli.BuildReturnMember("USERNAME", sParams, ClientClass)
            ElseIf LoyaltyCardNumber <> "" Then
                Dim sParams(1) As String
                sParams(0) = LoyaltyCardNumber
                sParams(1) = ClubId
                Moli.BuildReturnMember("CARDNUMBER", sParams, ClientClass)
            Else
                Return -8
            End If

            ' get the post values
            sRequestType = Moli.RequestType
            sRequestDelimParams = Moli.RequestDelimParams

            If LoyaltyViaSalesSrvr Then
                'VSS
                lResult = ExecuteLoyaltyRequest(sRequestType, sRequestDelimParams, sResultXML, Outcome)
            Else
                'local loyalty transactions
                lResult = ExecuteLoyaltyRequestLocal("", sRequestType, sRequestDelimParams, LoyaltyLocalSettings, sResultXML, Outcome)
            End If

            If lResult = 0 Then
                ' moLoyaltyMemberData is overwritten on every successful transport call, even when
                ' the loyalty code is non-zero.
                moLoyaltyMemberData = LoyaltyMemberDataTranslation(sResultXML, LoyaltyReturn)

                If LoyaltyReturn = 0 Then
                    'persist a user selection if loyalty came back selected
                    'failure to save AnonymousUser into SS will prevent Sale. Return vbFalse so calling code can cease buy in with msg
                    If Not PersistOrderExData(sResultXML, ConfirmUserSelection, BrowserSession, String.Empty, True, Outcome) Then
                        Return -5
                    End If
                End If

                ' Worked example: with transport result 0, LoyaltyReturn 7 and the flag True, the
                ' method returns 7. With the flag False it returns 0 and the caller must read
                ' LoyaltyReturn.
                If ReturnLoyaltyCodeAsResult AndAlso LoyaltyReturn <> 0 Then
                    'The calling code wants the returned logic code
                    lResult = LoyaltyReturn
                End If
            End If
            Return lResult
        Catch ex As Exception
            Outcome = ex.Message.ToString
            Utility.ErrorMgr(0, Outcome, METHOD_NAME, msConfigUtilAppName)
            Return -3
        Finally
            If Not Moli Is Nothing Then Moli = Nothing
            If Not MsgReader Is Nothing Then MsgReader = Nothing
        End Try
    End Function

    Public Function ValidateLoyaltyMember(ByVal Member As Calrevel.Loyalty.Interpreter.LoyaltyMember, ByRef LoyaltyReturn As Integer, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByVal ConfirmUserSelection As Boolean, ByVal BrowserSession As String, ByVal Outcome As String) As Integer
        ' Delegates with an empty sales channel.
        Return ValidateLoyaltyMember(Member, "", LoyaltyReturn, LoyaltyViaSalesSrvr, LoyaltyLocalSettings, ConfirmUserSelection, BrowserSession, Outcome)

    End Function

    ''' <summary>
    ''' Converts a LoyaltyMember into typed request parameters, choosing the first usable identity
    ''' in priority order: username+password, email+password, card number, member id. It then hands
    ''' off to the parameter-object overload. Whitespace-only values count as missing. Each factory
    ''' also carries ClubID and SalesChannel.
    ''' </summary>
    Public Function ValidateLoyaltyMember(ByVal Member As Calrevel.Loyalty.Interpreter.LoyaltyMember, ByVal SalesChannel As String, ByRef LoyaltyReturn As Integer, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByVal ConfirmUserSelection As Boolean, ByVal BrowserSession As String, ByVal Outcome As String) As Integer


        Dim returnMemberRequestParameters As Calrevel.Loyalty.Interpreter.RequestParameters.ReturnMemberRequestParameters
        ' A password is required for the username and email routes. A member with only an email
        ' and no password therefore skips to the card-number or member-id checks.
        If (Not String.IsNullOrWhiteSpace(Member.UserName) AndAlso Not String.IsNullOrWhiteSpace(Member.Password)) Then
            returnMemberRequestParameters = Calrevel.Loyalty.Interpreter.RequestParameters.ReturnMemberRequestParameters.FromUserNamePasswordFactory(Member.UserName, Member.Password, Member.ClubID, SalesChannel)
        ElseIf (Not String.IsNullOrWhiteSpace(Member.Email) AndAlso Not String.IsNullOrWhiteSpace(Member.Password)) Then
            returnMemberRequestParameters = Calrevel.Loyalty.Interpreter.RequestParameters.ReturnMemberRequestParameters.FromEmailPasswordFactory(Member.Email, Member.Password, Member.ClubID, SalesChannel)
        ElseIf (Not String.IsNullOrWhiteSpace(Member.CardNumber)) Then
            returnMemberRequestParameters = Calrevel.Loyalty.Interpreter.RequestParameters.ReturnMemberRequestParameters.FromCardNumberFactory(Member.CardNumber, Member.ClubID, SalesChannel)
        ElseIf (Not String.IsNullOrWhiteSpace(Member.MemberID)) Then
            returnMemberRequestParameters = Calrevel.Loyalty.Interpreter.RequestParameters.ReturnMemberRequestParameters.FromMemberIdFactory(Member.MemberID, Member.ClubID, SalesChannel)
        Else
            ' -8 means no usable identity was found, and no request was built or sent.
            Return -8
        End If

        ' With seven arguments and a ReturnMemberRequestParameters first, this resolves to the
        ' overload below that supplies its own ErrorDescription.
        Return ValidateLoyaltyMember(returnMemberRequestParameters, LoyaltyReturn, LoyaltyViaSalesSrvr,
                                     LoyaltyLocalSettings, ConfirmUserSelection, BrowserSession, Outcome)


    End Function

    Public Function ValidateLoyaltyMember(returnMemberRequestParameters As Calrevel.Loyalty.Interpreter.RequestParameters.ReturnMemberRequestParameters, ByRef LoyaltyReturn As Integer, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByVal ConfirmUserSelection As Boolean, ByVal BrowserSession As String, ByVal Outcome As String) As Integer
        Dim ErrorDescription As String = ""
        ' Uses a local ErrorDescription for callers that do not need the service's error text.
        Return ValidateLoyaltyMember(returnMemberRequestParameters, LoyaltyReturn, LoyaltyViaSalesSrvr,
                                     LoyaltyLocalSettings, ConfirmUserSelection, BrowserSession, Outcome,
                                     ErrorDescription)
    End Function

    ''' <summary>
    ''' Core typed lookup. It builds the request from parameter objects, sends it, and reads the
    ''' reply status with MsgReader.Response before translating the member. The member is translated
    ''' and persisted only when that status is 0. A non-zero status is logged through
    ''' Utility.ErrorMgr with the loyalty code and still returns the transport result.
    ''' </summary>
    Public Function ValidateLoyaltyMember(returnMemberRequestParameters As Calrevel.Loyalty.Interpreter.RequestParameters.ReturnMemberRequestParameters, ByRef LoyaltyReturn As Integer, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByVal ConfirmUserSelection As Boolean, ByVal BrowserSession As String, ByVal Outcome As String, ByRef ErrorDescription As String) As Integer

        Const METHOD_NAME As String = "Order.ValidateLoyaltyMember"
        Dim MsgReader As Calrevel.Loyalty.Interpreter.MsgReader = Nothing ' as MsgReader
        Dim Moli As Calrevel.Loyalty.Interpreter.MsgBuilder = Nothing ' as MsgBuilder
        Dim lResult As Long
        Dim sResultXML As String
        Dim sRequestType As String = ""
        Dim sRequestDelimParams As String = ""

        Try
            'create the messages objects
            Moli = New Calrevel.Loyalty.Interpreter.MsgBuilder

            'building
            returnMemberRequestParameters.ReturnMemberModes = (New List(Of Calrevel.Loyalty.Interpreter.RequestParameters.ReturnMemberMode) From {Calrevel.Loyalty.Interpreter.RequestParameters.ReturnMemberMode.ReturnMember, returnMemberRequestParameters.ReturnMemberMode})

            Moli.BuildReturnMember(returnMemberRequestParameters)

            ' get the post values
            sRequestType = Moli.RequestType
            sRequestDelimParams = Moli.RequestDelimParams

            If LoyaltyViaSalesSrvr Then
                'VSS
                lResult = ExecuteLoyaltyRequest(sRequestType, sRequestDelimParams, sResultXML, Outcome)
            Else
                'local loyalty transactions
                lResult = ExecuteLoyaltyRequestLocal("", sRequestType, sRequestDelimParams, LoyaltyLocalSettings, sResultXML, Outcome)
            End If

            If lResult = 0 Then
                ' Fills LoyaltyReturn and ErrorDescription from the reply status before any member
                ' translation. The LoyaltyReturn = 0 test below therefore depends on this call.
                Calrevel.Loyalty.Interpreter.MsgReader.Response(sResultXML, LoyaltyReturn, Outcome, ErrorDescription)
                If LoyaltyReturn = 0 Then
                    moLoyaltyMemberData = LoyaltyMemberDataTranslation(sResultXML, LoyaltyReturn)

                    'Calrevel Loyalty Harmony Requirements
                    'Persist whether user wants to link their Login anyway
                    'Failure to save AnonymousUser into SS will prevent Sale. Return vbFalse so calling code can cease buy in with msg
                    If Not PersistOrderExData(sResultXML, ConfirmUserSelection, BrowserSession, String.Empty, Not String.IsNullOrEmpty(returnMemberRequestParameters.Password), Outcome) Then
                        Return -5
                    End If
                Else
                    Utility.ErrorMgr(CInt(LoyaltyReturn), Outcome, METHOD_NAME, msConfigUtilAppName)
                End If
            End If
            Return lResult
        Catch ex As Exception
            Outcome = ex.Message.ToString
            Utility.ErrorMgr(0, Outcome, METHOD_NAME, msConfigUtilAppName)
            Return -3
        Finally
            If Not Moli Is Nothing Then Moli = Nothing
            If Not MsgReader Is Nothing Then MsgReader = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Sends a member-creation request that the caller has already built into LIMsgBuilder, and
    ''' returns the translated member through LoyaltyMember. A non-zero loyalty code returns the
    ''' transport result, 0, without setting LoyaltyMember. A zero code with no translatable member
    ''' returns -1. Unlike the validate methods, nothing is written to moLoyaltyMemberData or the
    ''' order.
    ''' </summary>
    Public Function CreateLoyaltyMember(ByVal UserID As String, ByVal LIMsgBuilder As Calrevel.Loyalty.Interpreter.MsgBuilder, ByRef LoyaltyReturn As Integer, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByVal BrowserSession As String, ByRef LoyaltyMember As Calrevel.Loyalty.Interpreter.LoyaltyMember, ByRef Outcome As String) As Integer

        Const METHOD_NAME As String = "Order.CreateLoyaltyMember"
        Dim MsgReader As Calrevel.Loyalty.Interpreter.MsgReader = Nothing ' as MsgReader
        Dim lResult As Long
        Dim sResultXML As String
        Dim sRequestType As String = ""
        Dim sRequestDelimParams As String = ""
        Dim oLoyaltyMember As Calrevel.Loyalty.Interpreter.LoyaltyMember
        Try

            ' get the post values
            sRequestType = LIMsgBuilder.RequestType
            sRequestDelimParams = LIMsgBuilder.RequestDelimParams

            If LoyaltyViaSalesSrvr Then
                'VSS
                lResult = ExecuteLoyaltyRequest(sRequestType, sRequestDelimParams, sResultXML, Outcome)
            Else
                'local loyalty transactions
                lResult = ExecuteLoyaltyRequestLocal("", sRequestType, sRequestDelimParams, LoyaltyLocalSettings, sResultXML, Outcome)
            End If

            If lResult = 0 Then
                oLoyaltyMember = LoyaltyMemberDataTranslation(sResultXML, LoyaltyReturn, Outcome)

                ' The early return keeps LoyaltyMember unchanged whenever the service reports an
                ' error code. The caller distinguishes this case only through LoyaltyReturn.
                If LoyaltyReturn <> 0 Then
                    Return lResult
                ElseIf oLoyaltyMember Is Nothing Then
                    lResult = -1
                Else
                    LoyaltyMember = oLoyaltyMember
                End If
            End If
            Return lResult
        Catch ex As Exception
            Outcome = ex.Message.ToString
            Utility.ErrorMgr(0, Outcome, METHOD_NAME, msConfigUtilAppName)
            Return -3
        Finally
            If Not LIMsgBuilder Is Nothing Then LIMsgBuilder = Nothing
            If Not MsgReader Is Nothing Then MsgReader = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Defaults ReturnLoyaltyCodeAsResult to True.
    ''' </summary>
    Public Function UpdateLoyaltyMember(ByVal UserID As String, ByVal LIMsgBuilder As Calrevel.Loyalty.Interpreter.MsgBuilder, ByRef LoyaltyReturn As Integer, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByVal BrowserSession As String, ByRef Outcome As String) As Integer

        Return UpdateLoyaltyMember(UserID, LIMsgBuilder, LoyaltyReturn, True, LoyaltyViaSalesSrvr, LoyaltyLocalSettings, BrowserSession, Outcome)

    End Function

    Public Function UpdateLoyaltyMember(ByVal UserID As String, ByVal LIMsgBuilder As Calrevel.Loyalty.Interpreter.MsgBuilder, ByRef LoyaltyReturn As Integer, ByVal ReturnLoyaltyCodeAsResult As Boolean, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByVal BrowserSession As String, ByRef Outcome As String) As Integer

        ' Defaults to linking the updated member to the order, with no MemberData output.
        Return UpdateLoyaltyMember(UserID, LIMsgBuilder, LoyaltyReturn, ReturnLoyaltyCodeAsResult, LoyaltyViaSalesSrvr, LoyaltyLocalSettings, BrowserSession, Outcome,
                                   True, Nothing)

    End Function

    ''' <summary>
    ''' Sends a caller-built update request, including its data-item nodes, and translates the
    ''' returned member into moLoyaltyMemberData. The flow then takes one of two routes. When a
    ''' member came back and LinkToOrder is set, a zero loyalty code persists it to the order.
    ''' Otherwise the translated member goes to MemberData, and the field is reloaded from the
    ''' order's stored data.
    ''' </summary>
    Public Function UpdateLoyaltyMember(ByVal UserID As String, ByVal LIMsgBuilder As Calrevel.Loyalty.Interpreter.MsgBuilder, ByRef LoyaltyReturn As Integer, ByVal ReturnLoyaltyCodeAsResult As Boolean, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByVal BrowserSession As String, ByRef Outcome As String, ByVal LinkToOrder As Boolean, ByRef MemberData As Calrevel.Loyalty.Interpreter.LoyaltyMember) As Integer

        Const METHOD_NAME As String = "Order.UpdateLoyaltyMember"
        Dim MsgReader As Calrevel.Loyalty.Interpreter.MsgReader = Nothing ' as MsgReader
        Dim lResult As Long
        Dim sResultXML As String
        Dim RequestType As String = ""
        Dim RequestParams As String = ""
        Dim RequestDataItems As String = ""

        Try

            ' get the post values
            RequestType = LIMsgBuilder.RequestType
            RequestParams = LIMsgBuilder.RequestDelimParams
            RequestDataItems = LIMsgBuilder.RequestDataItemNodes

            If LoyaltyViaSalesSrvr Then
                'VSS
                lResult = ExecuteLoyaltyRequest(RequestType, RequestParams, RequestDataItems, sResultXML, Outcome)
            Else
                'local loyalty transactions
                lResult = ExecuteLoyaltyRequestLocal("", RequestType, RequestParams, RequestDataItems, LoyaltyLocalSettings, sResultXML, Outcome)
            End If

            If lResult = 0 Then
                moLoyaltyMemberData = LoyaltyMemberDataTranslation(sResultXML, LoyaltyReturn, Outcome)

                ' The And operator evaluates both sides. The persist route needs a translated
                ' member and LinkToOrder together, and every other combination takes the Else
                ' branch.
                If Not moLoyaltyMemberData Is Nothing And LinkToOrder Then

                    If LoyaltyReturn = 0 Then
                        'Calrevel Loyalty Harmony Requirements
                        'Persist member to the Order add the membership, id & name to order
                        If Not PersistOrderExData(sResultXML, True, BrowserSession, Outcome) Then
                            Return -5
                        End If
                    End If

                Else

                    MemberData = moLoyaltyMemberData

                    ' Replaces the freshly translated member with whatever LoyaltyMemberRefresh
                    ' reads back from the order's stored data. If nothing is stored, the field
                    ' becomes Nothing even though MemberData holds the update reply.
                    moLoyaltyMemberData = LoyaltyMemberRefresh()

                    'The calling code want's the returned value from the updates returns membership code etc
                    If ReturnLoyaltyCodeAsResult Then
                        'The calling code wants the returned logic code
                        If LoyaltyReturn <> 0 Then
                            lResult = LoyaltyReturn
                        Else
                            lResult = -1
                        End If
                    End If
                End If

            End If
            Return lResult

        Catch ex As Exception
            Outcome = ex.Message.ToString
            Utility.ErrorMgr(0, Outcome, METHOD_NAME, msConfigUtilAppName)
            Return -3
        Finally
            If Not LIMsgBuilder Is Nothing Then LIMsgBuilder = Nothing
            If Not MsgReader Is Nothing Then MsgReader = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Sends a caller-built membership-validation request and reads the loyalty status from the
    ''' reply. It returns only the transport result. The loyalty code goes out through LoyaltyReturn
    ''' and is logged when non-zero. Nothing is translated or stored on the order.
    ''' </summary>
    Public Function LoyaltyValidateMembership(ByVal LIMsgBuilder As Calrevel.Loyalty.Interpreter.MsgBuilder, ByRef LoyaltyReturn As Integer, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef Outcome As String) As Integer
        Const METHOD_NAME As String = "Order.ValidateMembership"
        Dim lResult As Integer
        Dim sResultXML As String
        Dim sRequestType As String = String.Empty
        Dim sRequestDelimParams As String = String.Empty
        Dim sRequestDataItems As String = String.Empty
        Try

            ' get the post values
            sRequestType = LIMsgBuilder.RequestType
            sRequestDelimParams = LIMsgBuilder.RequestDelimParams
            sRequestDataItems = LIMsgBuilder.RequestDataItemNodes

            If LoyaltyViaSalesSrvr Then
                'VSS
                lResult = ExecuteLoyaltyRequest(sRequestType, sRequestDelimParams, sRequestDataItems, sResultXML, Outcome)
            Else
                'local loyalty transactions
                lResult = ExecuteLoyaltyRequestLocal("", sRequestType, sRequestDelimParams, sRequestDataItems, LoyaltyLocalSettings, sResultXML, Outcome)
            End If

            Dim sErrorDescription As String
            ' The reply status is read whatever lResult is, so after a failed transport it is
            ' parsed from whatever the executor left in sResultXML.
            Calrevel.Loyalty.Interpreter.MsgReader.Response(sResultXML, LoyaltyReturn, sErrorDescription, Outcome)
            If LoyaltyReturn <> 0 Then Utility.ErrorMgr(LoyaltyReturn, sErrorDescription, METHOD_NAME, msConfigUtilAppName)
            Return lResult

        Catch ex As Exception
            Outcome = ex.Message.ToString
            Utility.ErrorMgr(0, Outcome, METHOD_NAME, msConfigUtilAppName)
            Return -3
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the current member from the order's stored extra data. It runs spGetOrderExData for
    ''' msUserID, takes OrderEx_strMsg from the first row of the first table, and translates it as
    ''' member XML. Any missing connection, table, row or value, or any exception, yields Nothing.
    ''' The loyalty code from the translation is discarded.
    ''' </summary>
    Private Function LoyaltyMemberRefresh() As Calrevel.Loyalty.Interpreter.LoyaltyMember
        Dim ht As Hashtable
        Dim dsCheck As DataSet
        Dim sError As String = ""
        Dim orderExDataMemberPurchasingFor As String

        Try

            If Not EstablishDataConnection() Then
                sError = "Error Cancelling Order - Could Not Connect to DB "
                Return Nothing
            End If

            ht = New Hashtable
            ht.Add("@UserId", msUserID)

            dsCheck = moData.GetSQLDataSet("spGetOrderExData", ht, sError)
            If dsCheck Is Nothing Then Return Nothing
            If dsCheck.Tables.Count = 0 Then Return Nothing
            If dsCheck.Tables(0).Rows.Count = 0 Then Return Nothing

            ' CStr of a database null throws. That case ends in the Catch and returns Nothing,
            ' like an empty value.
            orderExDataMemberPurchasingFor = CStr(dsCheck.Tables(0).Rows(0).Item("OrderEx_strMsg"))
            If String.IsNullOrWhiteSpace(orderExDataMemberPurchasingFor) Then Return Nothing

            Dim nLoyaltyReturn As Integer
            Return LoyaltyMemberDataTranslation(orderExDataMemberPurchasingFor, nLoyaltyReturn)

        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Parses a reference-data reply into a LoyaltyReferenceData object. The text is first loaded
    ''' into an XmlDocument with XmlResolver set to Nothing, so no external resources are resolved.
    ''' InnerXml is then passed on. Malformed XML or any other exception returns Nothing and leaves
    ''' LoyaltyResult as it was.
    ''' </summary>
    Public Shared Function LoyaltyBaseDataLoad(MemberXML As String, ByRef LoyaltyResult As Integer) As Calrevel.Loyalty.Interpreter.LoyaltyReferenceData
        Dim MsgReader As Calrevel.Loyalty.Interpreter.MsgReader = Nothing ' as MsgReader
        Dim sErrorDescription As String = ""
        Try

            MsgReader = New Calrevel.Loyalty.Interpreter.MsgReader

            Dim xmlDocuemnt As New System.Xml.XmlDocument
            xmlDocuemnt.XmlResolver = Nothing
            xmlDocuemnt.LoadXml(MemberXML)

            Dim refData As LoyaltyReferenceData =
                Calrevel.Loyalty.Interpreter.MsgReader.LoadLoyaltyReferenceData(xmlDocuemnt.InnerXml, LoyaltyResult,
                                                                             sErrorDescription)
            ' A non-zero result from the reader discards any partly loaded data, so callers
            ' receive either complete reference data with LoyaltyResult 0 or Nothing.
            If LoyaltyResult <> 0 Then refData = Nothing
            Return refData
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Requests the loyalty reference-data package for ClientClass and the optional PosType, and
    ''' returns the raw reply XML in XMLReturn. The Integer result is the transport code from the
    ''' chosen executor.
    ''' </summary>
    Public Function LoadLoyaltyMemberReferenceData(ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef XMLReturn As String, ByRef Outcome As String, Optional PosType As String = Nothing) As Integer

        Dim lResult As Long
        Dim oLIMsgBuilder As New Calrevel.Loyalty.Interpreter.MsgBuilder
        Dim sRequestType As String
        Dim sRequestDelimParams As String
        sRequestType = ""
        sRequestDelimParams = ""

        Try
            'get the instance of LoyaltyInterpreter
            oLIMsgBuilder = New Calrevel.Loyalty.Interpreter.MsgBuilder
            'get the go get the data package from loyalty
            oLIMsgBuilder.BuildReturnReferenceData(ClientClass, PosType)
            sRequestType = oLIMsgBuilder.RequestType
            ' When the builder produces no delimited parameters, the fixed string
            ' "|nothing|nothing|" is sent in their place.
            sRequestDelimParams = CStr(IIf(oLIMsgBuilder.RequestDelimParams = String.Empty, "|nothing|nothing|", oLIMsgBuilder.RequestDelimParams))

            If LoyaltyViaSalesSrvr Then
                'VSS
                lResult = ExecuteLoyaltyRequest(sRequestType, sRequestDelimParams, XMLReturn, Outcome)
            Else
                'local loyalty transactions
                lResult = ExecuteLoyaltyRequestLocal("", sRequestType, sRequestDelimParams, LoyaltyLocalSettings, XMLReturn, Outcome)
            End If

            Return lResult

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, Outcome, "Order.LoadLoyaltyMemberReferenceData", msConfigUtilAppName)
            Return -3

        Finally
            If Not oLIMsgBuilder Is Nothing Then oLIMsgBuilder = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Convenience wrapper: it fetches the reference-data XML and parses it with
    ''' LoyaltyBaseDataLoad. It returns Nothing on a non-zero transport code, an empty reply, a
    ''' parse or loyalty failure, or an exception. LoyaltyReturn is set only when parsing was
    ''' reached.
    ''' </summary>
    Public Function LoadLoyaltyMemberReferenceData(ByRef LoyaltyReturn As Integer, ByVal LoyaltyViaSalesSrvr As Boolean, ByVal LoyaltyLocalSettings As String, ByRef Outcome As String, Optional PosType As String = Nothing) As Calrevel.Loyalty.Interpreter.LoyaltyReferenceData
        Dim lResult As Integer
        Dim sXMLReturn As String = ""

        Try
            lResult = LoadLoyaltyMemberReferenceData(LoyaltyViaSalesSrvr, LoyaltyLocalSettings, sXMLReturn, Outcome, PosType)

            If lResult = 0 Then
                If sXMLReturn <> "" Then
                    Dim refData As LoyaltyReferenceData = LoyaltyBaseDataLoad(sXMLReturn, LoyaltyReturn)
                    ' The PosType used for the request is stamped onto the result so callers can
                    ' tell which POS type the data was loaded for.
                    If Not refData Is Nothing Then refData.PosType = PosType
                    Return refData
                End If
            End If

            Return Nothing

        Catch ex As Exception
            Outcome = ex.Message.ToString
            Utility.ErrorMgr(0, Outcome, "Order.LoadLoyaltyMemberReferenceData", msConfigUtilAppName)
            Return Nothing
        End Try

    End Function

    Private Function ExecuteLoyaltyRequest(ByVal RequestType As String, ByVal RequestParams As String, ByRef ReturnData As String, ByRef Outcome As String) As Integer
        ' Sends with an empty data-items value.
        Return ExecuteLoyaltyRequest(RequestType, RequestParams, "", ReturnData, Outcome)
    End Function

    ''' <summary>
    ''' Sends one loyalty request through a Sales Server proxy created for this call and disposed in
    ''' Finally. If initialisation fails, the request goes ahead only when the order becomes, or
    ''' already is, an offline transaction; otherwise it returns -1. It returns -24 when the proxy
    ''' reports that loyalty is not allowed. On success, ReturnData gets the reply XML taken from
    ''' the parsed VSS return.
    ''' </summary>
    Private Function ExecuteLoyaltyRequest(ByVal RequestType As String, ByVal RequestParams As String, ByVal RequestDataItems As String, ByRef ReturnData As String, ByRef Outcome As String) As Integer

        Const METHOD_NAME As String = "Order.ExecuteLoyaltyRequest"
        Dim SalesSrvrProxy As ISalesSrvrProxy = Global.Calrevel.Connect.WebClient.SalesSrvrProxy.CreateProxy(msConfigUtilAppName, msConnectionString, msUserID, _enableSalesServerDecompression)
        Dim vssParams As Utility.VSSParameters = Nothing
        Dim lReturn As Long
        Dim sResponse As String
        Dim VSSReturnCollection As Collection


        Try

            If Not InitialiseSalesServerForLoyalty(SalesSrvrProxy) Then
                ' Marks the transaction as offline when the proxy says to process offline.
                ' IsOfflineTransaction, checked next, then decides whether to continue.
                If SalesSrvrProxy.ProcessOffline Then
                    Me.SetOfflineTransNo()
                End If

                If Not Me.IsOfflineTransaction Then
                    Return -1
                End If

            End If

            If SalesSrvrProxy.CinemaAllowsLoyalty Then

                Utility.InitVSSParams(vssParams)

                vssParams.Param1 = RequestType
                vssParams.Param4 = RequestParams
                vssParams.Param5 = RequestDataItems

                ' The request rides in fixed VSS slots: Param1 is the request type, Param4 the
                ' delimited params and Param5 the data-item nodes. msTransIdTemp identifies the
                ' transaction.
                lReturn = SalesSrvrProxy.ExecVSSCmd(msTransIdTemp, "LoyaltyRequest", vssParams, sResponse, Outcome)

                'Extract the return data
                ' Call in       LoyaltyRequest() return = {0|1st param in the return XML, the actual XML response}
                If lReturn <> 0 Then

                    ' A non-zero command result returns with empty ReturnData and the command's
                    ' own code, so callers see no XML to translate.
                    sResponse = ""

                Else
                    If Not SalesSrvrProxy.ParseVSSReturn(sResponse, VSSReturnCollection, Outcome) Then
                        Return -3
                    End If

                    If VSSReturnCollection.Count >= 2 Then
                        ' VB Collection indexes start at 1, so item 2 is the second parsed field.
                        ' For example, a reply parsed into {"0", "<Member…>"} gives ReturnData
                        ' "<Member…>".
                        sResponse = CStr(VSSReturnCollection(2))
                    Else
                        ' Fewer than two fields cannot hold the XML payload. The raw response is
                        ' put in Outcome and -3 is returned.
                        Outcome = "VSS.LoyaltyRequest Returned: " + sResponse + " this is unexpected"
                        Return -3
                    End If
                End If

                ReturnData = sResponse
                Return lReturn

            Else

                Return -24

            End If

        Catch ex As Exception
            Outcome = ex.Message.ToString
            Utility.ErrorMgr(0, Outcome, METHOD_NAME, msConfigUtilAppName)
            Return -3

        Finally
            If Not SalesSrvrProxy Is Nothing Then
                SalesSrvrProxy.Dispose()
                SalesSrvrProxy = Nothing
            End If
        End Try

    End Function

    Private Function ExecuteLoyaltyRequestLocal(ByVal CardType As String, ByVal RequestType As String, ByVal RequestParams As String, ByVal LoyaltySettings As String, ByRef ReturnData As String, ByRef Outcome As String) As Integer
        ' Sends with an empty data-items value to the seven-argument local executor.
        Return ExecuteLoyaltyRequestLocal(CardType, RequestType, RequestParams, "", LoyaltySettings, ReturnData, Outcome)
    End Function

End Class
