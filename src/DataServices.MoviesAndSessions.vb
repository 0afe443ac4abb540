' Runs stored-procedure queries for movies, sessions, showtime details and ticket types. Each
' query returns a DataSet, or a sorted DataView, and reports status through the ByRef Outcome
' string. Short overloads fill in default values and forward to a longer overload. Each query body
' follows the same order: check any date input, call EstablishConnection (returning Nothing with a
' prefixed message if it fails), fill a two-row parameter array (names in row 0, values in row 1),
' then pass it with a procedure name to GetDataSet. Every query ends by calling Dispose on the
' instance in a Finally block, so each exit path disposes it.
Partial Public NotInheritable Class DataServices
    Implements IDisposable

#Region " Member Data "

#End Region

    Public Function GetMovieList(ByVal CinemaId As String, _
                                ByVal CinemaOpCode As String, _
                                ByVal OrderByCinOp As Boolean, _
                                ByVal ClientClass As String, _
                                ByVal BizDate As String, _
        ByVal BizStartTimeOfDay As Int32, ByRef Outcome As String) As DataSet
        Return Me.GetMovieList(CinemaId, CinemaOpCode, OrderByCinOp, ClientClass, BizDate, BizStartTimeOfDay, "Y", Outcome)
    End Function

    Public Function GetMovieList(ByVal CinemaId As String, _
                                 ByVal CinemaOpCode As String, _
                                 ByVal OrderByCinOp As Boolean, _
                                 ByVal ClientClass As String, _
                                 ByVal BizDate As String, _
                                 ByVal BizStartTimeOfDay As Int32, _
                                 ByVal IncludeGiftStores As String, _
                                 ByRef Outcome As String) As DataSet
        Return Me.GetMovieList(CinemaId, CinemaOpCode, OrderByCinOp, ClientClass, String.Empty, BizDate, BizStartTimeOfDay, IncludeGiftStores, Outcome)

    End Function

    ''' <summary>
    ''' Full GetMovieList: checks the optional BizDate, connects, fills seven named parameters and
    ''' runs spGetMovies. On any failure it returns Nothing, with Outcome holding the reason.
    ''' </summary>
    Public Function GetMovieList(ByVal CinemaId As String,
                            ByVal CinemaOpCode As String,
                            ByVal OrderByCinOp As Boolean,
                            ByVal ClientClass As String,
                            ByVal SalesChannel As String,
                            ByVal BizDate As String,
    ByVal BizStartTimeOfDay As Int32,
    ByVal IncludeGiftStores As String,
    ByRef Outcome As String) As DataSet

        Dim ErrContext As String = ""
        ' Two rows by seven columns: row 0 holds parameter names and row 1 the matching values at
        ' the same column index. The element type is Object rather than String so the nullable
        ' DateTime and the Int32 value go in unchanged.
        Dim CommandParms(1, 6) As Object
        ' Outcome starts as OUT_OK and changes only in the failure branches below or inside
        ' GetDataSet, which receives it ByRef.
        Outcome = DataServices.OUT_OK

        ' Stays Nothing when BizDate is empty or Nothing, so @BizDate is then sent with no value.
        Dim dateValue As DateTime?
        Try

            If Not String.IsNullOrEmpty(BizDate) Then

                ' Only the shape is checked here: exactly 14 characters that IsNumeric accepts. A
                ' 12-character string without seconds fails at this point, and the thrown message
                ' becomes Outcome through the Catch block.
                If BizDate.Length <> 14 OrElse Not IsNumeric(BizDate) Then
                    Throw New Exception("Invalid date string passed.  Dates should be in the format 'yyyyMMddHHmmss'")
                End If

                ' Slices fixed positions: characters 0-3 are the year, 4-5 the month, 6-7 the day,
                ' 8-9 the hour, 10-11 the minute and 12-13 the second. A part out of range, such
                ' as month "13" or hour "25", makes the DateTime constructor throw, and the Catch
                ' turns that into Outcome.
                Dim dto As New DateTime(CType(BizDate.Substring(0, 4), Integer), _
                                        CType(BizDate.Substring(4, 2), Integer), _
                                        CType(BizDate.Substring(6, 2), Integer), _
                                        CType(BizDate.Substring(8, 2), Integer), _
                                        CType(BizDate.Substring(10, 2), Integer), _
                                        CType(BizDate.Substring(12, 2), Integer)
                )
                dateValue = dto

            End If
            ' The date check runs before EstablishConnection, so a bad BizDate fails without
            ' reaching it. On a connection failure, ErrContext carries the reason, which is
            ' prefixed for the caller, and Finally still calls Dispose.
            If Not Me.EstablishConnection(ErrContext) Then
                Outcome = "Could Not Retrieve Movie List: " & ErrContext
                Return Nothing
            End If

            CommandParms(0, 0) = "@Cinema_strID"
            CommandParms(1, 0) = CinemaId
            CommandParms(0, 1) = "@CinOperator_strCode"
            CommandParms(1, 1) = CinemaOpCode
            CommandParms(0, 2) = "@OrderByOperator"
            ' IIf returns Object, so the flag is sent as the string "Y" or "N" rather than as a
            ' Boolean.
            CommandParms(1, 2) = IIf(OrderByCinOp, "Y", "N")

            CommandParms(0, 3) = "@ClientClass"
            ' A non-empty SalesChannel takes precedence over ClientClass for the single
            ' @ClientClass parameter. ClientClass "A" with SalesChannel "" sends "A", while
            ' SalesChannel "B" sends "B" whatever ClientClass holds.
            If Not String.IsNullOrEmpty(SalesChannel) Then
                CommandParms(1, 3) = SalesChannel
            Else
                CommandParms(1, 3) = ClientClass
            End If

            CommandParms(0, 4) = "@BizDate"
            CommandParms(1, 4) = dateValue

            CommandParms(0, 5) = "@BizStartTimeOfDay"
            CommandParms(1, 5) = BizStartTimeOfDay

            CommandParms(0, 6) = "@IncludeGiftStores"
            CommandParms(1, 6) = IncludeGiftStores

            ' A Return inside Try still runs Finally, so Dispose is called after GetDataSet
            ' finishes and before the DataSet reaches the caller.
            Return GetDataSet("spGetMovies", CommandParms, Outcome)

        Catch ex As Exception
            ' Any exception, including the date checks above, is reported twice: as the Outcome
            ' text and through Utility.ErrorMgr, tagged with the method name.
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetMovieList", msConfigUtilAppName)
            Return Nothing
        Finally
            ' Runs on every exit path: the early Return Nothing after a failed connection, the
            ' normal return and the Catch.
            Me.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks up a movie by cinema and name through spGetMovieID. This method does not set Outcome
    ''' to OUT_OK first, so Outcome keeps the caller's value until a failure branch or GetDataSet
    ''' writes it.
    ''' </summary>
    Public Function GetMovieID(ByVal CinemaID As String, _
                            ByVal MovieName As String, _
                            ByRef Outcome As String) As DataSet
        Dim ErrContext As String = ""
        ' A String array is enough because both values are strings. It has two rows by two
        ' columns, with names in row 0 and values in row 1.
        Dim CommandParms(1, 1) As String

        Try
            If Not Me.EstablishConnection(ErrContext) Then
                Outcome = "Could Not Retrieve Movie ID: " & ErrContext
                Return Nothing
            End If

            CommandParms(0, 0) = "@Cinema_strID"
            CommandParms(1, 0) = CinemaID

            CommandParms(0, 1) = "@Movie_strName"
            CommandParms(1, 1) = MovieName

            Return GetDataSet("spGetMovieID", CommandParms, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetMovieID", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Passes "" for both ComingShowingOrFeature and ClientClass; the empty mode is replaced with
    ''' "NowShowing" in the full overload.
    ''' </summary>
    Public Function GetMovieInfo(ByVal MovieName As String, ByRef Outcome As String) As DataSet
        Return GetMovieInfo(MovieName, "", "", Outcome)
    End Function

    ''' <summary>
    ''' Leaves ClientClass as "" while keeping the caller's mode.
    ''' </summary>
    Public Function GetMovieInfo(ByVal MovieName As String, ByVal ComingShowingOrFeature As String, ByRef Outcome As String) As DataSet
        Return GetMovieInfo(MovieName, ComingShowingOrFeature, "", Outcome)
    End Function

    Public Function GetMovieInfo(ByVal MovieName As String, ByVal ComingShowingOrFeature As String, ByVal ClientClass As String, ByRef Outcome As String) As DataSet

        Dim ErrContext As String = ""
        Dim CommandParms(1, 2) As String
        Outcome = DataServices.OUT_OK

        Try
            ' The default is applied before connecting. IsNullOrEmpty also catches Nothing, so
            ' both shorter overloads query with "NowShowing". Because the parameter is ByVal, the
            ' caller's variable is not changed.
            If String.IsNullOrEmpty(ComingShowingOrFeature) Then
                ComingShowingOrFeature = "NowShowing"
            End If
            If Not Me.EstablishConnection(ErrContext) Then
                Outcome = "Could Not Retrieve Movie Info: " & ErrContext
                Return Nothing
            End If

            CommandParms(0, 0) = "@Film_strTitle"
            CommandParms(1, 0) = MovieName

            CommandParms(0, 1) = "@ComingShowingOrFeature"
            CommandParms(1, 1) = ComingShowingOrFeature

            CommandParms(0, 2) = "@ClientClass"
            CommandParms(1, 2) = ClientClass

            Return GetDataSet("spGetMovieInfo", CommandParms, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetMovieInfo", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try
    End Function

    Public Function GetMovieInfoPeople(ByVal MovieCode As String, ByRef Outcome As String) As DataSet
        Dim ErrContext As String = ""
        Dim CommandParms(1, 0) As String
        Outcome = DataServices.OUT_OK

        Try
            If Not Me.EstablishConnection(ErrContext) Then
                Outcome = "Could Not Retrieve Movie People: " & ErrContext
                Return Nothing
            End If

            CommandParms(0, 0) = "@Film_strCode"
            CommandParms(1, 0) = MovieCode

            Return GetDataSet("spGetMovieInfoPeople", CommandParms, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetMovieInfoPeople", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Forwards with CinemaOpCode "", BizStartTimeOfDay 0 and ClientClass "".
    ''' </summary>
    Public Function GetSessionList(ByVal CinemaId As String, ByVal MovieId As String, ByRef Outcome As String) As DataSet
        Return GetSessionList(CinemaId, MovieId, "", 0, "", Outcome)
    End Function

    ''' <summary>
    ''' Adds CinemaOpCode; BizStartTimeOfDay stays 0 and ClientClass stays "".
    ''' </summary>
    Public Function GetSessionList(ByVal CinemaId As String, ByVal MovieId As String, ByVal CinemaOpCode As String, ByRef Outcome As String) As DataSet
        Return GetSessionList(CinemaId, MovieId, CinemaOpCode, 0, "", Outcome)
    End Function

    ''' <summary>
    ''' Adds ClientClass; BizStartTimeOfDay stays 0.
    ''' </summary>
    Public Function GetSessionList(ByVal CinemaId As String, ByVal MovieId As String, ByVal CinemaOpCode As String, ByVal ClientClass As String, ByRef Outcome As String) As DataSet
        Return GetSessionList(CinemaId, MovieId, CinemaOpCode, 0, ClientClass, Outcome)
    End Function

    ''' <summary>
    ''' Adds BizStartTimeOfDay; ClientClass stays "".
    ''' </summary>
    Public Function GetSessionList(ByVal CinemaId As String, ByVal MovieId As String, ByVal CinemaOpCode As String, ByVal BizStartTimeOfDay As Int32, ByRef Outcome As String) As DataSet
        Return GetSessionList(CinemaId, MovieId, CinemaOpCode, BizStartTimeOfDay, "", Outcome)
    End Function

    ''' <summary>
    ''' Forwards with EventCode "".
    ''' </summary>
    Public Function GetSessionList(ByVal CinemaId As String, ByVal MovieId As String, ByVal CinemaOpCode As String, ByVal BizStartTimeOfDay As Int32, ByVal ClientClass As String, ByRef Outcome As String) As DataSet
        Return GetSessionList(CinemaId, MovieId, CinemaOpCode, BizStartTimeOfDay, ClientClass, "", Outcome)
    End Function
    Public Function GetSessionList(ByVal CinemaId As String, ByVal MovieId As String, ByVal CinemaOpCode As String, ByVal BizStartTimeOfDay As Int32, ByVal ClientClass As String, ByVal EventCode As String, ByRef Outcome As String) As DataSet
        Return GetSessionList(CinemaId, MovieId, CinemaOpCode, BizStartTimeOfDay, ClientClass, EventCode, Nothing, 0, Outcome)
    End Function

    Public Function GetSessionList(ByVal CinemaId As String, ByVal MovieId As String, ByVal CinemaOpCode As String, ByVal BizStartTimeOfDay As Int32, ByVal ClientClass As String, ByVal EventCode As String, ByVal BizDate As String, ByVal SessionDisplayCutOffInMins As Int32, ByRef Outcome As String) As DataSet
        Return GetSessionList(CinemaId, MovieId, CinemaOpCode, BizStartTimeOfDay, ClientClass, "", EventCode, BizDate, SessionDisplayCutOffInMins, Outcome)
    End Function

    ''' <summary>
    ''' Full GetSessionList: it uses the same BizDate parsing and SalesChannel precedence as
    ''' GetMovieList, but fills eight parameters and runs spGetSessions.
    ''' </summary>
    Public Function GetSessionList(ByVal CinemaId As String,
                               ByVal MovieId As String,
                               ByVal CinemaOpCode As String,
                               ByVal BizStartTimeOfDay As Int32,
                               ByVal ClientClass As String,
                               ByVal SalesChannel As String,
                               ByVal EventCode As String,
                               ByVal BizDate As String,
                               ByVal SessionDisplayCutOffInMins As Int32,
                               ByRef Outcome As String) As DataSet

        Dim ErrContext As String = ""
        ' Eight columns, indexes 0-7. The type is Object to hold the nullable date and the two
        ' Int32 values.
        Dim CommandParms(1, 7) As Object
        Outcome = DataServices.OUT_OK

        Dim dateValue As DateTime?
        Try

            If Not String.IsNullOrEmpty(BizDate) Then

                ' The error text matches GetMovieList's exactly, so Outcome alone does not tell
                ' the two apart, although ErrorMgr receives the method name.
                If BizDate.Length <> 14 OrElse Not IsNumeric(BizDate) Then
                    Throw New Exception("Invalid date string passed.  Dates should be in the format 'yyyyMMddHHmmss'")
                End If

                Dim dto As New DateTime(CType(BizDate.Substring(0, 4), Integer), _
                                        CType(BizDate.Substring(4, 2), Integer), _
                                        CType(BizDate.Substring(6, 2), Integer), _
                                        CType(BizDate.Substring(8, 2), Integer), _
                                        CType(BizDate.Substring(10, 2), Integer), _
                                        CType(BizDate.Substring(12, 2), Integer)
                )
                dateValue = dto

            End If
            If Not Me.EstablishConnection(ErrContext) Then
                Outcome = "Could Not Retrieve Session List: " & ErrContext
                Return Nothing
            End If

            CommandParms(0, 0) = "@Cinema_strID"
            CommandParms(1, 0) = CinemaId

            CommandParms(0, 1) = "@Movie_strID"
            CommandParms(1, 1) = MovieId

            CommandParms(0, 2) = "@CinOperator_strCode"
            CommandParms(1, 2) = CinemaOpCode

            CommandParms(0, 3) = "@BizStartTimeOfDay"
            CommandParms(1, 3) = BizStartTimeOfDay

            CommandParms(0, 4) = "@ClientClass"
            ' The same precedence rule as in GetMovieList, here at column 4: a non-empty
            ' SalesChannel replaces ClientClass.
            If Not String.IsNullOrEmpty(SalesChannel) Then
                CommandParms(1, 4) = SalesChannel
            Else
                CommandParms(1, 4) = ClientClass
            End If

            CommandParms(0, 5) = "@Event_strCode"
            CommandParms(1, 5) = EventCode

            CommandParms(0, 6) = "@BizDate"
            ' Nothing when BizDate was empty, which includes the Nothing passed by the shorter
            ' overloads.
            CommandParms(1, 6) = dateValue

            CommandParms(0, 7) = "@SessionDisplayCutOffInMins"
            CommandParms(1, 7) = SessionDisplayCutOffInMins

            Return GetDataSet("spGetSessions", CommandParms, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetSessionList", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds a movie for a cinema from HOFilmCode through spGetMovieFromHOCode, using the same
    ''' connect, fill, query and Dispose order as the other queries.
    ''' </summary>
    Public Function GetMovieFromHOCode(ByVal CinemaId As String, ByVal HOFilmCode As String, ByRef Outcome As String) As DataSet
        Dim ErrContext As String = ""
        Dim CommandParms(1, 1) As String
        Outcome = DataServices.OUT_OK

        Try
            If Not Me.EstablishConnection(ErrContext) Then
                Outcome = "Could Not Retrieve Movie From HOCode: " & ErrContext
                Return Nothing
            End If

            CommandParms(0, 0) = "@Cinema_strID"
            CommandParms(1, 0) = CinemaId

            CommandParms(0, 1) = "@Movie_HOFilmCode"
            CommandParms(1, 1) = HOFilmCode

            Return GetDataSet("spGetMovieFromHOCode", CommandParms, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetMovieFromHOCode", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Each optional filter leaves its value slot as Nothing when not supplied, so that parameter
    ''' carries no value rather than an empty string. Only CinemaId is always filled.
    ''' </summary>
    Public Function GetShowtimeSelectionDetails(ByVal CinemaId As String, ByVal SessionId As String,
                                                  ByVal MovieId As String, ByVal SessionShowtime As Date,
                                                  ByVal CinOperatorCode As String, ByRef Outcome As String) As DataSet

        Dim ErrContext As String = ""
        Dim CommandParms(1, 4) As String
        Outcome = DataServices.OUT_OK

        Try
            If Not Me.EstablishConnection(ErrContext) Then
                Outcome = "Could Not Retrieve Showtime Session Details: " & ErrContext
                Return Nothing
            End If

            CommandParms(0, 0) = "@Cinema_strID"
            CommandParms(1, 0) = CinemaId

            CommandParms(0, 1) = "@Session_strID"
            ' In VB, Nothing = "" is True, so a Nothing SessionId also leaves slot (1, 1) unset.
            ' The same applies to MovieId and CinOperatorCode below.
            If SessionId <> "" Then
                CommandParms(1, 1) = SessionId
            End If

            CommandParms(0, 2) = "@Movie_strID"
            If MovieId <> "" Then
                CommandParms(1, 2) = MovieId
            End If

            CommandParms(0, 3) = "@Session_dtmDate_Time"
            ' Comparing a Date with Nothing compares it against Date.MinValue, so passing that
            ' default means no showtime filter. Any other Date is turned into text by
            ' Utility.FormatDateStringSQL, because the array holds Strings.
            If SessionShowtime <> Nothing Then
                CommandParms(1, 3) = Utility.FormatDateStringSQL(SessionShowtime, True)
            End If

            CommandParms(0, 4) = "@CinOperator_strCode"
            If CinOperatorCode <> "" Then
                CommandParms(1, 4) = CinOperatorCode
            End If

            Return GetDataSet("spGetSessionDetailsFromShowtimeSelection", CommandParms, Outcome)

        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.Message, "DataServices.GetShowtimeSelectionDetails", msConfigUtilAppName)
            Return Nothing
        Finally
            Me.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Passes "" for the loyalty user and False for OnlyATMAvailable. Five arguments bind to the
    ''' DataSet overload that takes UserIdForLoyaltyTickets first, not to the DataView overload,
    ''' whose fifth parameter is SortBy.
    ''' </summary>
    Public Function GetTicketTypeList(ByVal CinemaId As String, ByVal SessionId As Int32, ByRef Outcome As String) As DataSet
        Return GetTicketTypeList("", CinemaId, SessionId, False, Outcome)
    End Function

    ''' <summary>
    ''' Same as above, but the caller chooses OnlyATMAvailable.
    ''' </summary>
    Public Function GetTicketTypeList(ByVal CinemaId As String, ByVal SessionId As Int32, ByVal OnlyATMAvailable As Boolean, ByRef Outcome As String) As DataSet
        Return GetTicketTypeList("", CinemaId, SessionId, OnlyATMAvailable, Outcome)
    End Function

    ''' <summary>
    ''' DataView form: gets the DataSet through the five-argument overload, then sorts the first
    ''' table's DefaultView.
    ''' </summary>
    Public Function GetTicketTypeList(ByVal UserIdForLoyaltyTickets As String, _
                                   ByVal CinemaId As String, _
                                   ByVal SessionId As Int32, _
                                   ByVal OnlyATMAvailable As Boolean, _
                                   ByVal SortBy As String, _
                                   ByRef Outcome As String) As DataView


        Outcome = DataServices.OUT_OK
        Try
            ' An empty SortBy defaults to OrderTicketsBy, then description ascending. A SortBy
            ' that names a column missing from the first table makes the Sort assignment throw,
            ' and Outcome then gets that message.
            If SortBy = "" Then
                SortBy = "OrderTicketsBy, Price_strTicket_Type_Description ASC"
            End If
            Dim ds As DataSet = GetTicketTypeList(UserIdForLoyaltyTickets, CinemaId, SessionId, OnlyATMAvailable, Outcome)

            ' Nothing means the inner call failed; Outcome already holds its message and is
            ' returned unchanged.
            If ds Is Nothing Then
                Return Nothing
            End If

            ' DefaultView belongs to the table, so the sort is set on that table's own view. A
            ' DataSet with no tables makes Tables(0) throw into the Catch.
            Dim dView As DataView = ds.Tables(0).DefaultView
            dView.Sort = SortBy
            Return dView

        Catch ex As Exception
            ' This Catch only sets Outcome; it does not call Utility.ErrorMgr as the other query
            ' methods do.
            Outcome = ex.Message
            Return Nothing
        Finally
            ' Dispose runs here too, after the inner call has returned, on the sorted, Nothing and
            ' exception paths alike.
            Me.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Forwards with ReturnAllLoyaltyTickets False.
    ''' </summary>
    Public Function GetTicketTypeList(ByVal UserIdForLoyaltyTickets As String, _
                                   ByVal CinemaId As String, _
                                   ByVal SessionId As Int32, _
                                   ByVal OnlyATMAvailable As Boolean, _
                                   ByRef Outcome As String) As DataSet

        Return GetTicketTypeList(UserIdForLoyaltyTickets, CinemaId, SessionId, OnlyATMAvailable, False, Outcome)
    End Function

    Public Function GetTicketTypeList(ByVal UserIdForLoyaltyTickets As String,
                                   ByVal CinemaId As String,
                                   ByVal SessionId As Int32,
                                   ByVal OnlyATMAvailable As Boolean,
                                   ByVal ReturnAllLoyaltyTickets As Boolean,
                                   ByRef Outcome As String) As DataSet

        ' Forwards with AreaCategoryCode "".
        Return GetTicketTypeList(UserIdForLoyaltyTickets, CinemaId, SessionId, OnlyATMAvailable, ReturnAllLoyaltyTickets, "", Outcome)
    End Function

    Public Function GetTicketTypeList(ByVal UserIdForLoyaltyTickets As String,
                                   ByVal CinemaId As String,
                                   ByVal SessionId As Int32,
                                   ByVal OnlyATMAvailable As Boolean,
                                   ByVal ReturnAllLoyaltyTickets As Boolean,
                                   ByVal AreaCategoryCode As String,
                                   ByRef Outcome As String) As DataSet

        ' OnlyATMAvailable is inverted into the next overload's ReturnRedemptionAndCompTickets:
        ' True here passes False there, and False passes True. ClientClass is "" and
        ' ReturnLoyaltyRewardFlag is False.
        Return GetTicketTypeList(UserIdForLoyaltyTickets, CinemaId, SessionId, Not OnlyATMAvailable, ReturnAllLoyaltyTickets, AreaCategoryCode, "", False, Outcome)
    End Function

    Public Function GetTicketTypeList(ByVal UserIdForLoyaltyTickets As String,
                                   ByVal CinemaId As String,
                                   ByVal SessionId As Int32,
                                   ByVal ReturnRedemptionAndCompTickets As Boolean,
                                   ByVal ReturnAllLoyaltyTickets As Boolean,
                                   ByVal AreaCategoryCode As String,
                                   ByVal ClientClass As String,
                                   ByVal ReturnLoyaltyRewardFlag As Boolean,
                                   ByRef Outcome As String) As DataSet

        ' Inserts LoyaltyTicketMatchesHOCode False as the second argument; the other arguments
        ' keep their order.
        Return GetTicketTypeList(UserIdForLoyaltyTickets, False, CinemaId, SessionId, ReturnRedemptionAndCompTickets, ReturnAllLoyaltyTickets,
            AreaCategoryCode, ClientClass, ReturnLoyaltyRewardFlag, Outcome)
    End Function

    Public Function GetTicketTypeList(ByVal UserIdForLoyaltyTickets As String, _
                                   ByVal LoyaltyTicketMatchesHOCode As Boolean, _
                                   ByVal CinemaId As String, _
                                   ByVal SessionId As Int32, _
                                   ByVal ReturnRedemptionAndCompTickets As Boolean, _
                                   ByVal ReturnAllLoyaltyTickets As Boolean, _
                                   ByVal AreaCategoryCode As String, _
                                   ByVal ClientClass As String, _
                                   ByVal ReturnLoyaltyRewardFlag As Boolean, _
                                   ByRef Outcome As String) As DataSet

        ' Forwards with SeparatePaymentBasedTickets False.
        Return GetTicketTypeList(UserIdForLoyaltyTickets, LoyaltyTicketMatchesHOCode, _
                                 CinemaId, SessionId, ReturnRedemptionAndCompTickets, _
                                 ReturnAllLoyaltyTickets, AreaCategoryCode, ClientClass, _
                                 ReturnLoyaltyRewardFlag, False, Outcome)

    End Function

    Public Function GetTicketTypeList(ByVal UserIdForLoyaltyTickets As String, _
                                   ByVal LoyaltyTicketMatchesHOCode As Boolean, _
                                   ByVal CinemaId As String, _
                                   ByVal SessionId As Int32, _
                                   ByVal ReturnRedemptionAndCompTickets As Boolean, _
                                   ByVal ReturnAllLoyaltyTickets As Boolean, _
                                   ByVal AreaCategoryCode As String, _
                                   ByVal ClientClass As String, _
                                   ByVal ReturnLoyaltyRewardFlag As Boolean, _
                                   ByVal SeparatePaymentBasedTickets As Boolean, _
                                   ByRef Outcome As String) As DataSet

        ' Forwards with EnforceChildTicketLogic False.
        Return GetTicketTypeList(UserIdForLoyaltyTickets, LoyaltyTicketMatchesHOCode, _
                                 CinemaId, SessionId, ReturnRedemptionAndCompTickets, _
                                 ReturnAllLoyaltyTickets, AreaCategoryCode, ClientClass, _
                                 ReturnLoyaltyRewardFlag, SeparatePaymentBasedTickets, False, Outcome)

    End Function

    Public Function GetTicketTypeList(ByVal UserIdForLoyaltyTickets As String, _
                                   ByVal LoyaltyTicketMatchesHOCode As Boolean, _
                                   ByVal CinemaId As String, _
                                   ByVal SessionId As Int32, _
                                   ByVal ReturnRedemptionAndCompTickets As Boolean, _
                                   ByVal ReturnAllLoyaltyTickets As Boolean, _
                                   ByVal AreaCategoryCode As String, _
                                   ByVal ClientClass As String, _
                                   ByVal ReturnLoyaltyRewardFlag As Boolean, _
                                   ByVal SeparatePaymentBasedTickets As Boolean, _
                                   ByVal EnforceChildTicketLogic As Boolean, _
                                   ByRef Outcome As String) As DataSet

        ' Inserts String.Empty as SalesChannel right after ClientClass, so every later flag moves
        ' one position along. Keep this order when adding arguments.
        Return GetTicketTypeList(UserIdForLoyaltyTickets, LoyaltyTicketMatchesHOCode, _
                                 CinemaId, SessionId, ReturnRedemptionAndCompTickets, _
                                 ReturnAllLoyaltyTickets, AreaCategoryCode, ClientClass, String.Empty, _
                                 ReturnLoyaltyRewardFlag, SeparatePaymentBasedTickets, EnforceChildTicketLogic, Outcome)

    End Function
    Public Function GetTicketTypeList(ByVal UserIdForLoyaltyTickets As String,
                                   ByVal LoyaltyTicketMatchesHOCode As Boolean,
                                   ByVal CinemaId As String,
                                   ByVal SessionId As Int32,
                                   ByVal ReturnRedemptionAndCompTickets As Boolean,
                                   ByVal ReturnAllLoyaltyTickets As Boolean,
                                   ByVal AreaCategoryCode As String,
                                   ByVal ClientClass As String,
                                   ByVal SalesChannel As String,
                                   ByVal ReturnLoyaltyRewardFlag As Boolean,
                                   ByVal SeparatePaymentBasedTickets As Boolean,
                                   ByVal EnforceChildTicketLogic As Boolean,
                                   ByRef Outcome As String) As DataSet

        ' Passes all twelve inputs in order, plus one more Boolean, False, just before Outcome.
        Return GetTicketTypeList(UserIdForLoyaltyTickets,
                                 LoyaltyTicketMatchesHOCode,
                                 CinemaId,
                                 SessionId,
                                 ReturnRedemptionAndCompTickets,
                                 ReturnAllLoyaltyTickets,
                                 AreaCategoryCode,
                                 ClientClass,
                                 SalesChannel,
                                 ReturnLoyaltyRewardFlag,
                                 SeparatePaymentBasedTickets,
                                 EnforceChildTicketLogic,
                                 False,
                                 Outcome)

    End Function
End Class
