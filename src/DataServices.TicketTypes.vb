' Reads ticket types, ticket packages, barcodes, ticket limits, session detail, showtimes and
' event lists through stored procedures, and returns each result as a DataSet. Most methods share
' one pattern: they set Outcome to OUT_OK, call EstablishConnection, fill a two-row string array
' (names in row 0, values in row 1), call GetDataSet, and on an exception log through
' Utility.ErrorMgr, put the message in Outcome and return Nothing. The Finally block of each such
' method calls Dispose(), so every call opens its own connection. GetTicketTypeList also asks
' IsCinemaLoyaltyEnabled, which calls Dispose() itself, before it connects. It then adds loyalty
' columns, classifies each row and appends loyalty copies of rows for a validated loyalty member.
#Region " Imports "
Imports System.Data.SqlClient
Imports Calrevel.Common.CreditCard
Imports Calrevel.Connect.WebClient.Common
Imports Calrevel.SalesServer.Client.Seating
Imports Calrevel.SalesServer.Client.Seating.DataContracts
Imports Calrevel.SalesServer.Client.Seating.ProxyServices
Imports Calrevel.Loyalty.Interpreter
Imports Calrevel.Loyalty.Client
Imports Calrevel.Common
Imports Calrevel.Common.Logging
Imports System.Web
Imports System.Web.Script.Services
Imports System.Web.Services
Imports Calrevel.Connect.WebClient.UI
Imports Calrevel.Utils.DataObjectBuilders
#End Region

Partial Public NotInheritable Class DataServices
    Implements IDisposable

#Region " Private Class Data "

    ''' <summary>
    ''' Prefix joined to the method name in the source text passed to Utility.ErrorMgr, e.g.
    ''' "DataServices.GetTicketTypeList".
    ''' </summary>
    Private Const CLASSNAME As String = "DataServices."
#End Region

    ''' <summary>
    ''' Builds the ticket list for one session in three stages. It fetches the base rows from one of
    ''' three stored procedures and adds twelve loyalty and ordering columns. It then walks the rows
    ''' from last to first, setting each row's TicketCategory and OrderTicketsBy. For a validated
    ''' loyalty member it appends a loyalty copy of each matching row, and it removes loyalty-only
    ''' rows as the flags require. Returns Nothing if the connection or data set fails or an
    ''' exception occurs, with the reason in Outcome.
    ''' </summary>
    Public Function GetTicketTypeList(ByVal UserIdForLoyaltyTickets As String, _
                                      ByVal LoyaltyTicketMatchesHOCode As Boolean, _
                                      ByVal CinemaId As String, _
                                      ByVal SessionId As Integer, _
                                      ByVal ReturnRedemptionAndCompTickets As Boolean, _
                                      ByVal ReturnAllLoyaltyTickets As Boolean, _
                                      ByVal AreaCategoryCode As String, _
                                      ByVal ClientClass As String, _
                                      ByVal SalesChannel As String, _
                                      ByVal ReturnLoyaltyRewardFlag As Boolean, _
                                      SeparatePaymentBasedTickets As Boolean, _
                                      ByVal EnforceChildTicketLogic As Boolean, _
                                      ByVal IncludeZeroValueTickets As Boolean, _
                                      ByRef Outcome As String) As DataSet

        Const METHOD_NAME As String = "GetTicketTypeList "
        Dim lsMessage As String = ""
        ' Column i holds parameter i, with its name in row 0 and its value in row 1. Because the
        ' array is String, SessionId is stored as its decimal text and IncludeZeroValueTickets as
        ' "True" or "False".
        Dim lPriceParams(1, 3) As String
        Dim bIsLoyaltyCinema As Boolean
        Dim dOrderTicketPrice As Decimal
        Dim dsTickets As DataSet
        Dim liLoop As Integer
        Dim liLoopTickets As Integer = 0
        Dim objColumn As DataColumn
        Dim NewRow As DataRow
        Dim dsAllTickets As DataSet
        Dim objLoyaltyMember As LoyaltyMember = Nothing
        Dim LoyalityTicketItem As Calrevel.Loyalty.Interpreter.TicketType = Nothing
        Dim loyaltyTicketTypes As IEnumerable(Of Calrevel.Loyalty.Interpreter.TicketType) = Nothing

        Dim sCurrency As String
        ' Pipe-delimited list of the member's loyalty codes. It starts as "|", and codes A1 and B2
        ' make it "|A1|B2|". Lookups wrap the code in pipes, so "12" does not match inside "123".
        Dim sSearchString As String = "|"
        Dim iFoundPosition As Integer = 0

        Dim sTicketCode As String = ""
        Dim sLoyalityTicketCode As String
        Dim iIndex As Integer = 0
        Dim iLoyaltyTicketPrice As Integer
        Dim bHasMCAuthCode As Boolean


        bIsLoyaltyCinema = False
        Outcome = OUT_OK

        Try
            ' Runs before EstablishConnection because IsCinemaLoyaltyEnabled ends with its own
            ' Dispose() call.
            bIsLoyaltyCinema = IsCinemaLoyaltyEnabled(CinemaId)
            If Not EstablishConnection(lsMessage) Then
                Outcome = "Could Not Retrieve Ticket Type List: " & lsMessage
                Return Nothing
            End If

            If bIsLoyaltyCinema Then
                ' Outcome is passed by reference to this call and to
                ' GetTicketTypeListForLoyaltyMember. It is passed on again to GetDataSet later, so
                ' any text set here can be replaced.
                objLoyaltyMember = GetValidatedLoyaltyMember(UserIdForLoyaltyTickets, Outcome)

                If Not objLoyaltyMember Is Nothing Then

                    loyaltyTicketTypes = GetTicketTypeListForLoyaltyMember(objLoyaltyMember, CinemaId, SessionId, Outcome)
                    ' The loop uses the method-level variable, so afterwards it keeps the last
                    ' item enumerated. If the member has no loyalty types it stays Nothing, and
                    ' the check before cloning rows relies on this.
                    For Each LoyalityTicketItem In loyaltyTicketTypes
                        sSearchString += LoyalityTicketItem.CalrevelID & "|"
                    Next
                End If
            End If

            ' An empty area category is sent as Nothing rather than as an empty string.
            If AreaCategoryCode = "" Then
                AreaCategoryCode = Nothing
            End If

            lPriceParams(0, 0) = "@Cinema_strID"
            lPriceParams(1, 0) = CinemaId

            lPriceParams(0, 1) = "@Session_intID"
            lPriceParams(1, 1) = SessionId

            lPriceParams(0, 2) = "@AreaCat_strCode"
            lPriceParams(1, 2) = AreaCategoryCode

            lPriceParams(0, 3) = "@ClientClass"
            ' A non-empty SalesChannel takes the @ClientClass slot in place of ClientClass.
            If Not String.IsNullOrEmpty(SalesChannel) Then
                lPriceParams(1, 3) = SalesChannel
            Else
                lPriceParams(1, 3) = ClientClass
            End If


            ' Without redemption or comp tickets, spGetTicketTypes is used and it alone gets the
            ' fifth parameter. Otherwise the choice is spGetTicketTypesAllRestricted or
            ' spGetTicketTypesAll, depending on EnforceChildTicketLogic.
            If Not ReturnRedemptionAndCompTickets Then
                ' ReDim Preserve may only change the last dimension, which is why the array keeps
                ' parameters along columns rather than rows.
                ReDim Preserve lPriceParams(1, 4)
                lPriceParams(0, 4) = "@IncludeZeroValueTickets"
                lPriceParams(1, 4) = IncludeZeroValueTickets

                dsAllTickets = GetDataSet("spGetTicketTypes", lPriceParams, Outcome)
            Else
                If EnforceChildTicketLogic Then
                    dsAllTickets = GetDataSet("spGetTicketTypesAllRestricted", lPriceParams, Outcome)  ' Enforces child ticket only logic
                Else
                    dsAllTickets = GetDataSet("spGetTicketTypesAll", lPriceParams, Outcome)
                End If
            End If

            ' Outcome keeps whatever GetDataSet reported, and the Finally block still calls
            ' Dispose().
            If dsAllTickets Is Nothing Then
                Return Nothing
            End If

            'add "LoyaltyRewardTicket" column
            'to indicate that is a reward ticket
            objColumn = New DataColumn
            ' None of the added columns sets a DataType, so each takes the DataColumn default of
            ' String. Numeric loyalty values such as the price in cents are stored as text.
            objColumn.ColumnName = "LoyaltyRewardTicket"
            dsAllTickets.Tables(0).Columns.Add(objColumn)

            'add the rest of the columns for the loyalty tickets
            objColumn = New DataColumn
            objColumn.ColumnName = "LoyaltyTicketName"
            dsAllTickets.Tables(0).Columns.Add(objColumn)

            objColumn = New DataColumn
            objColumn.ColumnName = "LoyaltyTicketDescription"
            dsAllTickets.Tables(0).Columns.Add(objColumn)

            objColumn = New DataColumn
            objColumn.ColumnName = "LoyaltyTicketMessageText"
            dsAllTickets.Tables(0).Columns.Add(objColumn)

            objColumn = New DataColumn
            objColumn.ColumnName = "OrderTicketsBy"
            dsAllTickets.Tables(0).Columns.Add(objColumn)

            objColumn = New DataColumn
            objColumn.ColumnName = "TicketCategory"
            dsAllTickets.Tables(0).Columns.Add(objColumn)

            objColumn = New DataColumn
            objColumn.ColumnName = "Price_strLoyaltyRecognitionID"
            dsAllTickets.Tables(0).Columns.Add(objColumn)

            objColumn = New DataColumn
            objColumn.ColumnName = "Price_intLoyaltyDisplayPrice"
            dsAllTickets.Tables(0).Columns.Add(objColumn)

            objColumn = New DataColumn
            objColumn.ColumnName = "Price_intLoyaltyPriceCents"
            dsAllTickets.Tables(0).Columns.Add(objColumn)

            objColumn = New DataColumn
            objColumn.ColumnName = "Price_intLoyaltyPointsCost"
            dsAllTickets.Tables(0).Columns.Add(objColumn)

            objColumn = New DataColumn
            objColumn.ColumnName = "Price_intLoyaltyQtyAvailable"
            dsAllTickets.Tables(0).Columns.Add(objColumn)

            objColumn = New DataColumn
            objColumn.ColumnName = "Price_intLoyaltyRecognitionSequence"
            dsAllTickets.Tables(0).Columns.Add(objColumn)

            'loyalty
            For liLoop = dsAllTickets.Tables(0).Rows.Count - 1 To 0 Step -1

                ' Rows are walked from last to first for two reasons. Loyalty copies added with
                ' Rows.Add land beyond the starting index and are never visited. RemoveAt on the
                ' current row only shifts rows already handled. A non-blank MMC_strName, with
                ' DBNull treated as empty, marks the row as having an auth code.
                bHasMCAuthCode = Not String.IsNullOrWhiteSpace(Utility.Nz(dsAllTickets.Tables(0).Rows(liLoop).Item("MMC_strName"), String.Empty))

                ' And binds tighter than OrElse, so a row is SPECIAL either when separation is on
                ' and it is a member-card, non-loyalty-only row, or whenever it has an MMC name.
                ' The tests run in the order SPECIAL (4), LOYALTY (2), STANDARD (1), VOUCHER (3).
                ' For example, a loyalty-only row with an MMC name becomes SPECIAL, not LOYALTY.
                If SeparatePaymentBasedTickets And (Utility.Nz(dsAllTickets.Tables(0).Rows(liLoop).Item("TType_strMemberCard"), "N") = "Y" And _
                dsAllTickets.Tables(0).Rows(liLoop).Item("IsLoyaltyOnly") = 0) _
                OrElse bHasMCAuthCode Then
                    dsAllTickets.Tables(0).Rows(liLoop).Item("OrderTicketsBy") = "4"
                    dsAllTickets.Tables(0).Rows(liLoop).Item("TicketCategory") = "SPECIAL"
                ElseIf dsAllTickets.Tables(0).Rows(liLoop).Item("IsLoyaltyOnly") = 1 Then
                    dsAllTickets.Tables(0).Rows(liLoop).Item("OrderTicketsBy") = "2"
                    dsAllTickets.Tables(0).Rows(liLoop).Item("TicketCategory") = "LOYALTY"
                ElseIf dsAllTickets.Tables(0).Rows(liLoop).Item("IsPaid") = 1 Then
                    dsAllTickets.Tables(0).Rows(liLoop).Item("OrderTicketsBy") = "1"
                    dsAllTickets.Tables(0).Rows(liLoop).Item("TicketCategory") = "STANDARD"
                Else
                    dsAllTickets.Tables(0).Rows(liLoop).Item("OrderTicketsBy") = "3"
                    dsAllTickets.Tables(0).Rows(liLoop).Item("TicketCategory") = "VOUCHER"
                End If

                ' Chooses which code is compared with the loyalty CalrevelID values.
                If LoyaltyTicketMatchesHOCode Then
                    'Get HO code from TType_strHOCode field
                    sTicketCode = dsAllTickets.Tables(0).Rows(liLoop).Item("TType_strHOCode")
                Else
                    'Get Ticket Type code from Price_strTicket_Type_Code field
                    sTicketCode = dsAllTickets.Tables(0).Rows(liLoop).Item("Price_strTicket_Type_Code")
                End If

                ' Copies are made only at a loyalty-enabled cinema, when the pipe-wrapped code is
                ' in the member's list, at least one loyalty type was enumerated, and the row has
                ' no MMC name. Rows with an MMC name stay SPECIAL and get no loyalty copy.
                If bIsLoyaltyCinema AndAlso InStr(sSearchString, "|" & sTicketCode & "|") <> 0 _
                    AndAlso InStr(sSearchString, "|" & sTicketCode & "|") >= 1 AndAlso Not LoyalityTicketItem Is Nothing _
                    AndAlso Not bHasMCAuthCode Then

                    ' Each loyalty type whose CalrevelID equals the code yields its own copy, so
                    ' two types with the same code add two rows. The original row stays in the
                    ' table with its own category.
                    For Each LoyalityTicketItem In loyaltyTicketTypes

                        'if the ticket matches one of their loyalty calrevelId
                        If LoyalityTicketItem.CalrevelID = Utility.Nz(sTicketCode, "") Then
                            NewRow = dsAllTickets.Tables(0).NewRow()
                            ' The copy is made column by column by index. It takes every value,
                            ' including the added columns and the category set above, before the
                            ' loyalty fields overwrite them.
                            For liLoopTickets = 0 To dsAllTickets.Tables(0).Columns.Count - 1

                                NewRow(liLoopTickets) = dsAllTickets.Tables(0).Rows(liLoop).Item(liLoopTickets)
                            Next
                            NewRow("OrderTicketsBy") = "2"
                            NewRow("TicketCategory") = "LOYALTY"


                            ' Callers can tell a copy from its source either by
                            ' LoyaltyRewardTicket = "1" or by a "LTY|" prefix on the code, so "A1"
                            ' becomes "LTY|A1". Only one of the two marks is applied.
                            If ReturnLoyaltyRewardFlag Then
                                NewRow("LoyaltyRewardTicket") = "1"

                            Else
                                'prefix the ticket type code to indicate it is from LTY
                                NewRow("Price_strTicket_Type_Code") = "LTY|" & NewRow("Price_strTicket_Type_Code")

                            End If

                            ' Ticket price plus surcharge, with DBNull read as 0. For 1250 + 150 =
                            ' 1400 the decimal price is 1400 / 100 = 14.00. A total of zero or
                            ' less leaves the decimal price at 0.
                            iLoyaltyTicketPrice = Utility.Nz(NewRow.Item("Price_intTicket_Price"), 0) + Utility.Nz(NewRow.Item("Price_intSurcharge"), 0)
                            dOrderTicketPrice = 0
                            If iLoyaltyTicketPrice > 0 Then
                                dOrderTicketPrice = CDec(iLoyaltyTicketPrice / 100)
                            End If

                            NewRow("Price_strLoyaltyRecognitionID") = LoyalityTicketItem.RecognitionID
                            NewRow("LoyaltyTicketName") = LoyalityTicketItem.Name


                            'Overwrite the ticket description with the loyalty ticket name
                            NewRow("Price_strTicket_Type_Description") = LoyalityTicketItem.Name


                            NewRow("LoyaltyTicketDescription") = LoyalityTicketItem.Description
                            NewRow("LoyaltyTicketMessageText") = LoyalityTicketItem.MessageText

                            NewRow("Price_intLoyaltyQtyAvailable") = LoyalityTicketItem.QtyAvailable
                            ' The loyalty type works out the display price and points cost from
                            ' the decimal price. The cents column is that display price times 100,
                            ' so 12.50 is stored as 1250.
                            NewRow("Price_intLoyaltyDisplayPrice") = LoyalityTicketItem.CalcDisplayPrice(dOrderTicketPrice)
                            NewRow("Price_intLoyaltyPriceCents") = LoyalityTicketItem.CalcDisplayPrice(dOrderTicketPrice) * 100
                            NewRow("Price_intLoyaltyPointsCost") = LoyalityTicketItem.CalcPointsCost(dOrderTicketPrice)
                            NewRow("Price_intLoyaltyRecognitionSequence") = LoyalityTicketItem.SequenceNumber

                            'add the new ticket
                            dsAllTickets.Tables(0).Rows.Add(NewRow)

                        End If
                    Next

                End If

                'If not loyalty member, then remove loyalty tickets
                If Not ReturnAllLoyaltyTickets And objLoyaltyMember Is Nothing Then
                    ' Removal comes after copying, so copies appended at the end survive even when
                    ' their source row is removed. Without a member, and unless
                    ' ReturnAllLoyaltyTickets is set, every loyalty-only row is dropped. Otherwise
                    ' loyalty-only rows with TType_strShowOnPOS = "N" are dropped.
                    If dsAllTickets.Tables(0).Rows(liLoop).Item("IsLoyaltyOnly") = 1 Then
                        dsAllTickets.Tables(0).Rows.RemoveAt(liLoop)
                    End If
                    'otherwise remove loyalty only tickets
                    'that are not shown on POS
                ElseIf dsAllTickets.Tables(0).Rows(liLoop).Item("IsLoyaltyOnly") = 1 And Utility.Nz(dsAllTickets.Tables(0).Rows(liLoop).Item("TType_strShowOnPOS"), "") = "N" Then
                    dsAllTickets.Tables(0).Rows.RemoveAt(liLoop)
                End If

            Next

            ' The rows are not sorted here. OrderTicketsBy and TicketCategory are left for the
            ' caller, and loyalty copies follow the original rows.
            Return dsAllTickets

        Catch ex As Exception
            ' The catch covers every step above, including missing columns and failed conversions
            ' on row values.
            Outcome = ex.Message()
            Call Utility.ErrorMgr(ErrSource.DB, ex.Message(), CLASSNAME & "GetTicketTypeList", msConfigUtilAppName)
            Return Nothing

        Finally
            Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Sends Nothing as the client class.
    ''' </summary>
    Public Function GetTicketTypeDetail(ByVal CinemaId As String, _
                                                              ByVal SessionId As Integer, _
                                                              ByVal TicketTypeCode As String, _
                                                              ByRef Outcome As String) As DataSet
        Return GetTicketTypeDetail(CinemaId, SessionId, TicketTypeCode, Nothing, Outcome)
    End Function
    ''' <summary>
    ''' Returns the spGetTicketTypeDetail result for one ticket type code in a session. It follows
    ''' the shared connect, parameter, query and Dispose sequence.
    ''' </summary>
    Public Function GetTicketTypeDetail(ByVal CinemaId As String, _
                                                              ByVal SessionId As Integer, _
                                                              ByVal TicketTypeCode As String, _
                                                              ByVal ClientClass As String, _
                                                              ByRef Outcome As String) As DataSet

        Const METHOD_NAME As String = "GetTicketTypeDetail "
        Dim lsMessage As String = ""
        Dim lPriceParams(1, 3) As String

        Outcome = OUT_OK

        Try

            If Not EstablishConnection(lsMessage) Then
                Outcome = "Could Not Retrieve Ticket Type List: " & lsMessage
                Return Nothing
            End If

            lPriceParams(0, 0) = "@Cinema_strID"
            lPriceParams(1, 0) = CinemaId

            lPriceParams(0, 1) = "@Session_intID"
            lPriceParams(1, 1) = SessionId

            lPriceParams(0, 2) = "@Price_strCode"
            lPriceParams(1, 2) = TicketTypeCode


            lPriceParams(0, 3) = "@ClientClass"
            lPriceParams(1, 3) = ClientClass


            Return GetDataSet("spGetTicketTypeDetail", lPriceParams, Outcome)


        Catch ex As Exception
            Outcome = ex.Message()
            Call Utility.ErrorMgr(ErrSource.DB, ex.Message(), CLASSNAME & "GetTicketTypeDetail", msConfigUtilAppName)
            Return Nothing

        Finally
            Dispose()
        End Try

    End Function
    Public Function GetTicketPackageDetail(ByVal CinemaId As String, _
                                           ByVal SessionId As Integer, _
                                           ByVal TicketTypeCode As String, _
                                           ByRef Outcome As String) As DataSet

        Const METHOD_NAME As String = "GetTicketPackageDetail "
        Dim lsMessage As String = ""
        Dim lPriceParams(1, 2) As String

        Outcome = OUT_OK

        Try

            If Not EstablishConnection(lsMessage) Then
                Outcome = "Could Not Retrieve Ticket Package Data: " & lsMessage
                Return Nothing
            End If

            lPriceParams(0, 0) = "@Cinema_strID"
            lPriceParams(1, 0) = CinemaId

            lPriceParams(0, 1) = "@SessionId"
            lPriceParams(1, 1) = SessionId

            lPriceParams(0, 2) = "@Price_strCode"
            lPriceParams(1, 2) = TicketTypeCode

            Return GetDataSet("spGetTicketPackageDetail", lPriceParams, Outcome)

        Catch ex As Exception
            Outcome = ex.Message()
            Call Utility.ErrorMgr(ErrSource.DB, ex.Message(), CLASSNAME & "GetTicketPackageDetail", msConfigUtilAppName)
            Return Nothing

        Finally
            Dispose()
        End Try

    End Function
    Public Function GetTicketBarcodes(ByVal CinemaId As String, _
                                               ByVal TicketTypeCode As String, _
                                               ByRef Outcome As String) As DataSet

        Const METHOD_NAME As String = "GetTicketBarcodes "
        Dim lsMessage As String = ""
        Dim lPriceParams(1, 1) As String

        Outcome = OUT_OK

        Try

            If Not EstablishConnection(lsMessage) Then
                Outcome = "Could Not Retrieve Ticket Package Data: " & lsMessage
                Return Nothing
            End If

            lPriceParams(0, 0) = "@Cinema_strID"
            lPriceParams(1, 0) = CinemaId

            lPriceParams(0, 1) = "@TType_strCode"
            lPriceParams(1, 1) = TicketTypeCode

            Return GetDataSet("spGetTicketBarcodes", lPriceParams, Outcome)

        Catch ex As Exception
            Outcome = ex.Message()
            Call Utility.ErrorMgr(ErrSource.DB, ex.Message(), CLASSNAME & "GetTicketBarcodes", msConfigUtilAppName)
            Return Nothing

        Finally
            Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Passes Nothing in place of a parameter array, so spGetTicketTypeLimits is called with no
    ''' parameters.
    ''' </summary>
    Public Function GetTicketTypeLimitOverrides(ByRef Outcome As String) As DataSet

        Const METHOD_NAME As String = "GetTicketTypeLimitOverrides "
        Dim lsMessage As String = ""

        Outcome = OUT_OK

        Try

            If Not EstablishConnection(lsMessage) Then
                Outcome = "Could Not Retrieve Ticket Limit Overrides: " & lsMessage
                Return Nothing
            End If


            Return GetDataSet("spGetTicketTypeLimits", Nothing, Outcome)

        Catch ex As Exception
            Outcome = ex.Message()
            Call Utility.ErrorMgr(ErrSource.DB, ex.Message(), CLASSNAME & "GetTicketTypeLimitOverrides", msConfigUtilAppName)
            Return Nothing

        Finally
            Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Unlike the other methods here, the log receives ex.ToString(), which includes the stack
    ''' trace, while Outcome still receives only the message.
    ''' </summary>
    Public Function GetSessionDetail(ByVal CinemaId As String, _
                                     ByVal SessionId As Integer, _
                                     ByRef Outcome As String) As DataSet

        Const METHOD_NAME As String = "GetSessionDetail "
        Dim lsMessage As String = ""
        Dim lPriceParams(1, 1) As String

        Outcome = OUT_OK

        Try

            If Not EstablishConnection(lsMessage) Then
                Outcome = "Could Not Retrieve Session List: " & lsMessage
                Return Nothing
            End If

            lPriceParams(0, 0) = "@Cinema_strID"
            lPriceParams(1, 0) = CinemaId

            lPriceParams(0, 1) = "@Session_intID"
            lPriceParams(1, 1) = SessionId

            Return GetDataSet("spGetSessionDetail", lPriceParams, Outcome)

        Catch ex As Exception
            Outcome = ex.Message()
            Call Utility.ErrorMgr(ErrSource.DB, ex.ToString(), CLASSNAME & "GetSessionDetail", msConfigUtilAppName)
            Return Nothing

        Finally
            Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads Cinema_strAllowLoyalty from the first row of spGetCinemaServerName. Only the exact,
    ''' case-sensitive value "Y" returns True. A DBNull value, a missing data set or any exception
    ''' returns False; an empty table, for example, makes Rows(0) throw, which is logged. This
    ''' method does not call EstablishConnection. It sends a Hashtable through GetSQLDataSet, then
    ''' disposes the data set and calls Dispose().
    ''' </summary>
    Public Function IsCinemaLoyaltyEnabled(ByVal CinemaId As String) As Boolean

        Dim lODs As DataSet = Nothing
        Dim lHashtable As Hashtable
        Dim lsOut As String = ""
        Dim liResultsCount As Integer
        Dim lsAllowLoyalty As String = ""

        Try
            lHashtable = New Hashtable
            lHashtable.Add("@Cinema_strID", CinemaId)
            lODs = GetSQLDataSet("spGetCinemaServerName", lHashtable, lsOut)
            If Not lODs Is Nothing Then
                lsAllowLoyalty = Utility.Nz(lODs.Tables(0).Rows(0).Item("Cinema_strAllowLoyalty"), "")
            End If

            If lsAllowLoyalty = "Y" Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Call Utility.ErrorMgr(ErrSource.DB, ex.Message(), CLASSNAME & "IsCinemaLoyaltyEnabled", msConfigUtilAppName)
            Return False
        Finally
            If Not lODs Is Nothing Then
                lODs.Dispose()
                lODs = Nothing

            End If
            Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Retrieves the cinema server settings for the specified cinema
    ''' </summary>
    ''' <param name="cinemaId">Cinema POS identifier.</param>
    ''' <returns>The server settings for the cinema, or Nothing if the settings couldn't be retrieved.</returns>
    Public Function GetCinemaServerSettings(ByVal cinemaId As String) As DataRow
        ' Uses the same procedure as IsCinemaLoyaltyEnabled but returns the whole first row. The
        ' data set is not disposed because the returned row belongs to its table. The outcome text
        ' is discarded, Dispose() is not called, and an empty or table-less result gives Nothing.
        Dim methodName As String = "GetCinemaServerSettings"
        Dim lhParams As Hashtable = New Hashtable
        Dim ods As DataSet = Nothing
        Dim outcome As String = String.Empty
        lhParams.Add("@Cinema_strID", cinemaId)

        Try
            ods = GetSQLDataSet("spGetCinemaServerName", lhParams, outcome)

        Catch ex As Exception
            Call Utility.ErrorMgr(ErrSource.DB, ex.Message(), CLASSNAME & methodName, msConfigUtilAppName)
            Return Nothing
        End Try


        If ods Is Nothing OrElse ods.Tables.Count = 0 OrElse ods.Tables(0).Rows.Count = 0 Then
            Return Nothing
        End If
        Return ods.Tables(0).Rows(0)
    End Function

    ''' <summary>
    ''' Sends Nothing as the client class.
    ''' </summary>
    Public Function GetTicketTypeFromBarcode(ByVal CinemaId As String, _
                                             ByVal Barcode As String, _
                                             ByVal SessionId As String, _
                                             ByRef Outcome As String) As DataSet
        Return GetTicketTypeFromBarcode(CinemaId, Barcode, SessionId, Nothing, Outcome)
    End Function

    Public Function GetTicketTypeFromBarcode(ByVal CinemaId As String, _
                                             ByVal Barcode As String, _
                                             ByVal SessionId As String, _
                                             ByVal ClientClass As String, _
                                             ByRef Outcome As String) As DataSet

        Const METHOD_NAME As String = "GetTicketTypeFromBarcode "
        Dim lsMessage As String = ""
        ' SessionId is a String in this method and is sent as @Session_strID.
        Dim lPriceParams(1, 3) As String

        Outcome = OUT_OK

        Try

            If Not EstablishConnection(lsMessage) Then
                Outcome = "Could Not Retrieve Barcode Information: " & lsMessage
                Return Nothing
            End If

            lPriceParams(0, 0) = "@Cinema_strID"
            lPriceParams(1, 0) = CinemaId

            lPriceParams(0, 1) = "@TType_strBarcode"
            lPriceParams(1, 1) = Barcode

            lPriceParams(0, 2) = "@Session_strID"
            lPriceParams(1, 2) = SessionId


            lPriceParams(0, 3) = "@ClientClass"
            lPriceParams(1, 3) = ClientClass

            Return GetDataSet("spGetTicketTypeFromBarcode", lPriceParams, Outcome)


        Catch ex As Exception
            Outcome = ex.Message()
            Call Utility.ErrorMgr(ErrSource.DB, ex.Message(), CLASSNAME & "GetTicketTypeFromBarcode", msConfigUtilAppName)
            Return Nothing

        Finally
            Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Defaults are ShowEventSessions "Y", EventCode "", CinOpID "" and OrderByFilmSequence False.
    ''' Each overload fills one more default before reaching the seven-parameter version.
    ''' </summary>
    Public Function GetShowtimesForPrint(ByVal CinemaId As String, _
                                    ByVal BizStartTimeOfDay As Integer, _
                                    ByVal ClientClass As String, ByRef Outcome As String) As DataSet

        Return GetShowtimesForPrint(CinemaId, BizStartTimeOfDay, ClientClass, "Y", "", Outcome)

    End Function

    Public Function GetShowtimesForPrint(ByVal CinemaId As String, _
                                         ByVal BizStartTimeOfDay As Integer, _
                                         ByVal ClientClass As String, _
                                         ByVal ShowEventSessions As String, _
                                         ByVal EventCode As String, _
                                         ByRef Outcome As String) As DataSet

        Return GetShowtimesForPrint(CinemaId, BizStartTimeOfDay, ClientClass, ShowEventSessions, EventCode, "", Outcome)

    End Function

    Public Function GetShowtimesForPrint(ByVal CinemaId As String, _
                                         ByVal BizStartTimeOfDay As Integer, _
                                         ByVal ClientClass As String, _
                                         ByVal ShowEventSessions As String, _
                                         ByVal EventCode As String, _
                                         ByVal CinOpID As String, _
                                         ByRef Outcome As String) As DataSet

        Return GetShowtimesForPrint(CinemaId, BizStartTimeOfDay, ClientClass, ShowEventSessions, EventCode, CinOpID, False, Outcome)

    End Function

    ''' <summary>
    ''' Returns Nothing on failure, with the error text in Outcome. A failed connection is not
    ''' logged.
    ''' </summary>
    Public Function GetShowtimesForPrint(ByVal CinemaId As String, _
                                        ByVal BizStartTimeOfDay As Integer, _
                                        ByVal ClientClass As String, _
                                        ByVal ShowEventSessions As String, _
                                        ByVal EventCode As String, _
                                        ByVal CinOpID As String, _
                                        ByVal OrderByFilmSequence As Boolean, _
                                        ByRef Outcome As String) As DataSet

        Dim lsMessage As String = ""
        ' The array has seven columns for the seven parameters below.
        Dim lPriceParams(1, 6) As String

        Outcome = OUT_OK

        Try
            If Not EstablishConnection(lsMessage) Then
                Outcome = "Could Not Connect: " & lsMessage
                Return Nothing
            End If

            lPriceParams(0, 0) = "@Cinema_strID"
            lPriceParams(1, 0) = CinemaId

            lPriceParams(0, 1) = "@BizStartTimeOfDay"
            lPriceParams(1, 1) = BizStartTimeOfDay

            lPriceParams(0, 2) = "@ClientClass"
            lPriceParams(1, 2) = ClientClass

            lPriceParams(0, 3) = "@ShowEventSessions"
            lPriceParams(1, 3) = ShowEventSessions

            lPriceParams(0, 4) = "@Event_strCode"
            lPriceParams(1, 4) = EventCode

            lPriceParams(0, 5) = "@CinOperator_strCode"
            lPriceParams(1, 5) = CinOpID

            lPriceParams(0, 6) = "@OrderByFilmSequence"
            ' The flag is sent as "Y" or "N".
            lPriceParams(1, 6) = If(OrderByFilmSequence = True, "Y", "N")

            Return GetDataSet("spGetShowtimesForPrint", lPriceParams, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            Call Utility.ErrorMgr(ErrSource.DB, ex.Message(), CLASSNAME & "GetShowtimesForPrint", msConfigUtilAppName)
            Return Nothing
        Finally
            Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Each shorter overload passes "" for the arguments it omits: the client class here, then the
    ''' cinema in the next overload.
    ''' </summary>
    Public Function GetEventMovies(ByVal EventCode As String, ByRef Outcome As String) As DataSet

        Return GetEventMovies(EventCode, "", Outcome)

    End Function

    Public Function GetEventMovies(ByVal EventCode As String, ByVal ClientClass As String, ByRef Outcome As String) As DataSet

        Return GetEventMovies("", EventCode, ClientClass, Outcome)

    End Function

    Public Function GetEventMovies(ByVal CinemaID As String, ByVal EventCode As String, ByVal ClientClass As String, ByRef Outcome As String) As DataSet

        Const METHOD_NAME As String = "GetEventMovies "
        Dim lsMessage As String = ""
        Dim lPriceParams(1, 2) As String

        Outcome = OUT_OK

        Try

            If Not EstablishConnection(lsMessage) Then
                Outcome = "Could Not Retrieve Movies in Event: " & lsMessage
                Return Nothing
            End If

            lPriceParams(0, 0) = "@CinemaID"
            lPriceParams(1, 0) = CinemaID

            lPriceParams(0, 1) = "@EventCode"
            lPriceParams(1, 1) = EventCode

            lPriceParams(0, 2) = "@ClientClass"
            lPriceParams(1, 2) = ClientClass

            Return GetDataSet("spGetEventMovies", lPriceParams, Outcome)

        Catch ex As Exception
            Outcome = ex.Message()
            Call Utility.ErrorMgr(ErrSource.DB, ex.Message(), CLASSNAME & "GetEventMovies", msConfigUtilAppName)
            Return Nothing

        Finally
            Dispose()
        End Try

    End Function

    Public Function GetEventList(ByVal Mode As String, ByVal ClientClass As String, ByRef Outcome As String) As DataSet

        Return GetEventList(Mode, "", "", ClientClass, Outcome)

    End Function

    Public Function GetEventList(ByVal Mode As String, ByVal CinemaID As String, ByVal ClientClass As String, ByRef Outcome As String) As DataSet

        Return GetEventList(Mode, CinemaID, "", ClientClass, Outcome)

    End Function

    Public Function GetEventList(ByVal Mode As String, ByVal CinemaID As String, ByVal CinemaOpID As String, ByVal ClientClass As String, ByRef Outcome As String) As DataSet

        Return GetEventList(Mode, CinemaID, CinemaOpID, "", ClientClass, Outcome)

    End Function

    Public Function GetEventList(ByVal Mode As String, ByVal CinemaID As String, ByVal CinemaOpID As String, ByVal EventCode As String, ByVal ClientClass As String, ByRef Outcome As String) As DataSet

        Const METHOD_NAME As String = "GetEventList"
        Dim lsMessage As String = ""
        Dim lPriceParams(1, 4) As String

        Outcome = OUT_OK

        Try

            If Not EstablishConnection(lsMessage) Then
                Outcome = "Could Not Retrieve Event List: " & lsMessage
                Return Nothing
            End If

            lPriceParams(0, 0) = "@Mode"
            lPriceParams(1, 0) = Mode

            lPriceParams(0, 1) = "@Cinema_strID"
            lPriceParams(1, 1) = CinemaID

            lPriceParams(0, 2) = "@CinOperator_strCode"
            lPriceParams(1, 2) = CinemaOpID

            lPriceParams(0, 3) = "@ClientClass"
            lPriceParams(1, 3) = ClientClass

            lPriceParams(0, 4) = "@EventCode"
            lPriceParams(1, 4) = EventCode

            Return GetDataSet("spGetEventsList", lPriceParams, Outcome)

        Catch ex As Exception
            Outcome = ex.Message()
            Call Utility.ErrorMgr(ErrSource.DB, ex.Message(), CLASSNAME & "GetEventList", msConfigUtilAppName)
            Return Nothing

        Finally
            Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Passes "" as the first argument of the other GetMobileList overload, and returns its result
    ''' and Outcome unchanged.
    ''' </summary>
    Public Function GetMobileList(ByRef Outcome As String) As DataSet

        Return GetMobileList("", Outcome)

    End Function


End Class
