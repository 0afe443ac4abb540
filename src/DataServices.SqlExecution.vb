' Runs stored procedures and ad-hoc SQL against the class connection moCnn, and builds cinema and
' movie lookups on top of those helpers. Most helpers report failure in two ways: a sentinel
' return value (-1, -2 when no connection could be made, or the deadlock constant) and an Outcome
' string that starts as OUT_OK and is replaced by the exception message. The transaction-aware
' helpers, ExecuteSQL, GetScalar and GetScalarForLog expect moCnn to be open already. The cinema
' list lookups and two of the ExecuteReturnCmd overloads call EstablishConnection first and call
' Dispose on exit, so each of those calls is its own round trip. mdtmDateTimeStartOfLastAction
' carries the start time from the top of a traced method to its LogTrace call.
Option Explicit On
Option Strict On

Imports System.Data.SqlClient
Imports Calrevel.Connect.DataContracts
Imports Calrevel.Common
Imports Calrevel.Common.Configuration


Partial Public NotInheritable Class DataServices
    Implements IDisposable

#Region " Class Constants / Enums "

#End Region

#Region " Sql / Results / Update Methods (Internal) "

    ''' <summary>
    ''' Runs a stored procedure on moCnn inside the caller's transaction. The return value is the
    ''' ExecuteNonQuery count, or a sentinel when the call fails. -1 is ambiguous, because
    ''' ExecuteNonQuery also returns -1 when the procedure suppresses row counts.
    ''' </summary>
    Friend Overloads Function ExecuteCmd(ByVal SProcName As String, ByVal Parameters As Specialized.NameValueCollection, ByVal ExistTransaction As SqlClient.SqlTransaction, ByRef Outcome As String) As Integer
        'Executes a stored procedure with UpdateParameters collection

        Dim cm As New SqlCommand()
        Dim bSqlErr As Boolean = False

        ' This start time is recorded before any work so that the Finally block's LogTrace call
        ' can measure the whole call, including the failure paths.
        mdtmDateTimeStartOfLastAction = Now
        Outcome = OUT_OK

        Try
            With cm
                .Connection = moCnn
                .CommandType = CommandType.StoredProcedure
                .CommandText = SProcName
                .Transaction = ExistTransaction
                .Parameters.Clear()

                'loops through parameter collection and adds them as sql parameters
                For Each sParameter As String In Parameters
                    ' Iterating a NameValueCollection yields its keys, and the indexer joins every
                    ' value stored under one key with commas. For example, "@Id" added with "1"
                    ' and then "2" is sent as one parameter whose value is "1,2".
                    cm.Parameters.AddWithValue(sParameter, Parameters(sParameter))
                Next

                'runs sp
                Dim intResult As Integer
                ' SqlExceptions from the execution itself are caught here, so the outer handler
                ' does not see them. On this path Outcome stays OUT_OK, and the caller has only
                ' the return value: the deadlock constant when HandleDataException leaves bSqlErr
                ' True, otherwise -1.
                Try
                    intResult = .ExecuteNonQuery()
                Catch ex As SqlException
                    HandleDataException(ex, "ExecuteCmd_2", bSqlErr, SProcName)
                    If bSqlErr Then
                        intResult = MSSQL2005_DEADLOCK_RETURN_VALUE
                    Else
                        intResult = -1
                    End If
                End Try

                'returns number of rows affected
                Return intResult
            End With
        Catch ex As SqlException
            ' This catch is reached only for SqlExceptions raised before execution. A null
            ' Parameters collection or a bad command setup falls to the general handler below and
            ' also gives -1.
            Outcome = ex.Message
            HandleDataException(ex, "ExecuteCmd_2", bSqlErr, SProcName)
            If bSqlErr Then
            End If

            Return -1
        Catch ex As Exception
            Outcome = ex.Message
            ErrorMgr(errMssgCode, ex.ToString, "DataServices.ExecuteCmd_2", msConfigUtilAppName)
            Return -1

        Finally
            ' The Finally block runs on every exit, including the Return statements inside the
            ' Try, so each execution is traced whether or not it succeeded.
            LogTrace("NoTransId", "CalrevelIT\execute " & SProcName, True, mdtmDateTimeStartOfLastAction, msCurrentUserID, msTransIDTemp, msConfigUtilAppName, False)

            If cm IsNot Nothing Then cm = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Only the connection is replaced. The caller's CommandType, text, parameters and transaction
    ''' are used as they are. If moCnn has a pending local transaction and InCmd carries none,
    ''' ADO.NET throws, and the result is -1 with the message in Outcome.
    ''' </summary>
    Friend Overloads Function ExecuteCmd(ByRef InCmd As SqlClient.SqlCommand, ByRef Outcome As String) As Integer
        'Executes a stored procedure from sql command object

        Outcome = OUT_OK

        Try
            With InCmd
                .Connection = moCnn
                Dim intResults As Integer
                intResults = .ExecuteNonQuery()
                Return intResults
            End With
        Catch ex As Exception
            Outcome = ex.Message
            ErrorMgr(errMssgCode, ex.ToString, "DataServices.ExecuteCmd_3", msConfigUtilAppName)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Returns the stored procedure's RETURN value, not a row count, so callers can tell its own
    ''' result codes apart from -1 and the deadlock constant only if the procedure avoids those
    ''' values.
    ''' </summary>
    Public Function ExecuteReturnCmd(ByVal SProcName As String, ByVal Parameters(,) As String, ByVal ExistTransaction As SqlClient.SqlTransaction, ByRef Outcome As String) As Integer
        'Executes a stored procedure with UpdateParameters collection

        Dim cm As New SqlCommand()
        Dim iReturn As Integer
        Dim i As Integer
        Dim bSqlErr As Boolean = False

        Dim sReturn As Integer = 0

        Outcome = OUT_OK

        Try
            With cm
                .Connection = moCnn
                .CommandType = CommandType.StoredProcedure
                .CommandText = SProcName
                .Transaction = ExistTransaction
                .Parameters.Clear()


                'loops through parameter collection and adds them as sql parameters
                cm.Parameters.AddWithValue("ReturnValue", iReturn)
                ' The return-value parameter is added before the caller's parameters and is read
                ' back by name after execution. Its initial value of 0 only lets AddWithValue
                ' infer an integer type.
                cm.Parameters("ReturnValue").Direction = ParameterDirection.ReturnValue

                ' Parameters is a 2 x n array in which row 0 holds the names and row 1 holds the
                ' values. GetUpperBound(1) is the last column index. For example, Params(1, 2)
                ' gives three parameters, at columns 0, 1 and 2. An array declared with no columns
                ' has upper bound -1, so no parameters are added.
                For i = 0 To Parameters.GetUpperBound(1)
                    cm.Parameters.AddWithValue(Parameters(0, i), Parameters(1, i))
                Next

                'runs sp
                Try
                    ' The row count stored in i is discarded. Only the RETURN value read
                    ' afterwards is the result, and it is read only after a successful execution.
                    i = .ExecuteNonQuery()
                Catch ex As SqlException
                    HandleDataException(ex, "ExecuteReturnCmd_1", bSqlErr, SProcName)
                    If bSqlErr Then
                        Return MSSQL2005_DEADLOCK_RETURN_VALUE
                    Else
                        Return -1
                    End If
                End Try

                'returns number of rows affected
                Return CInt(.Parameters("ReturnValue").Value)
            End With
        Catch ex As SqlException
            ' HandleDataException is called again here for errors raised outside the inner block.
            ' The deadlock constant is returned only if it flags the error.
            Outcome = ex.Message
            HandleDataException(ex, "ExecuteReturnCmd_1", bSqlErr, SProcName)
            If bSqlErr Then
                Return MSSQL2005_DEADLOCK_RETURN_VALUE
            Else
                Return -1
            End If
        Catch ex As Exception
            Outcome = ex.Message
            ErrorMgr(errMssgCode, ex.ToString, "DataServices.ExecuteReturnCmd_1", msConfigUtilAppName)
            Return -1
        Finally
            If cm IsNot Nothing Then cm = Nothing
        End Try
    End Function
    ''' <summary>
    ''' This overload opens its own connection and runs without a transaction. It has no
    ''' SqlException-specific handling, so a deadlock surfaces as -1 here rather than as the
    ''' deadlock constant.
    ''' </summary>
    Public Function ExecuteReturnCmd(ByVal SProcName As String, ByVal Parameters(,) As String, ByRef Outcome As String) As Integer
        'Executes a stored procedure with UpdateParameters collection

        Dim cm As New SqlCommand()
        Dim iReturn As Integer
        Dim i As Integer
        Dim sReturn As Integer

        Outcome = OUT_OK

        Try
            ' -2 marks a connection failure, as distinct from -1 for a failure during execution.
            ' Outcome then carries the prefix followed by EstablishConnection's own message.
            If Not EstablishConnection(Outcome) Then
                Outcome = "Error Executing Stored Procedure - Could Not Connect to DB " & Outcome
                Return -2
            End If

            With cm
                .Connection = moCnn
                .CommandType = CommandType.StoredProcedure
                .CommandText = SProcName
                .Parameters.Clear()


                'loops through parameter collection and adds them as sql parameters
                cm.Parameters.AddWithValue("ReturnValue", iReturn)
                cm.Parameters("ReturnValue").Direction = ParameterDirection.ReturnValue

                For i = 0 To Parameters.GetUpperBound(1)
                    cm.Parameters.AddWithValue(Parameters(0, i), Parameters(1, i))
                Next

                'runs sp
                i = .ExecuteNonQuery()

                'returns number of rows affected
                Return CInt(.Parameters("ReturnValue").Value)
            End With
        Catch ex As Exception

            Outcome = ex.Message
            ErrorMgr(errMssgCode, ex.ToString, "DataServices.ExecuteReturnCmd_2", msConfigUtilAppName)
            Return -1
        Finally
            If cm IsNot Nothing Then cm = Nothing
            ' Dispose runs on every exit, including the early -2 return, so each call is a
            ' complete open, execute and dispose cycle.
            Me.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same flow as the array overload above, but each Hashtable key becomes a parameter name
    ''' (through CStr) and each value is passed through with its own type rather than as a string.
    ''' </summary>
    Public Function ExecuteReturnCmd(ByVal SProcName As String, ByVal Parameters As Hashtable,
                                     ByRef Outcome As String) As Integer
        'Executes a stored procedure with UpdateParameters collection

        Dim cm As New SqlCommand()
        Dim iReturn As Integer
        Dim i As Integer
        Dim enumParams As IDictionaryEnumerator
        Dim sReturn As Integer

        Outcome = OUT_OK

        Try
            If Not EstablishConnection(Outcome) Then
                Outcome = "Error Executing Stored Procedure - Could Not Connect to DB " & Outcome
                Return -2
            End If
            With cm
                .Connection = moCnn
                .CommandType = CommandType.StoredProcedure
                .CommandText = SProcName
                .Parameters.Clear()


                'loops through parameter collection and adds them as sql parameters
                cm.Parameters.AddWithValue("ReturnValue", iReturn)
                cm.Parameters("ReturnValue").Direction = ParameterDirection.ReturnValue
                ' Hashtable enumeration order is not defined. That is harmless here because stored
                ' procedure parameters are matched by name, not by position.
                enumParams = Parameters.GetEnumerator()

                While enumParams.MoveNext()
                    cm.Parameters.AddWithValue(CStr(enumParams.Key), enumParams.Value)
                End While

                ''runs sp
                i = .ExecuteNonQuery()

                ''returns number of rows affected
                Return CInt(.Parameters("ReturnValue").Value)
            End With
        Catch ex As Exception
            Outcome = ex.Message
            ErrorMgr(errMssgCode, ex.ToString, "DataServices.ExecuteReturnCmd_2", msConfigUtilAppName)
            Return -1
        Finally
            If cm IsNot Nothing Then cm = Nothing
            Me.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs raw SQL text inside the caller's transaction and returns the affected row count. Any
    ''' values must already be embedded in SQLStatement, because no parameters are attached.
    ''' </summary>
    Public Function ExecuteSQL(ByVal SQLStatement As String, ByRef ExistTransaction As SqlClient.SqlTransaction, ByRef Outcome As String) As Integer
        'Executes a SQL statement with in a transaction

        Dim cm As New SqlCommand()
        Dim bSqlErr As Boolean = False
        Dim bReturn As Boolean = False
        Dim iReturn As Integer
        Dim i As Integer
        Dim sReturn As Integer = 0

        mdtmDateTimeStartOfLastAction = Now
        Outcome = OUT_OK

        Try
            With cm
                .Connection = moCnn
                .CommandType = CommandType.Text
                .CommandText = SQLStatement
                .Transaction = ExistTransaction

                ''runs sql statment
                Try
                    iReturn = .ExecuteNonQuery()
                Catch ex As SqlException
                    ' Unlike ExecuteCmd, this inner catch also records the message in Outcome, so
                    ' callers can distinguish a real failure from a -1 row count.
                    Outcome = ex.Message
                    HandleDataException(ex, "ExecuteSQL_1", bSqlErr, SQLStatement)
                    If bSqlErr Then
                        iReturn = MSSQL2005_DEADLOCK_RETURN_VALUE
                    Else
                        iReturn = -1
                    End If
                End Try

                ''returns number of rows affected
                Return iReturn

            End With
        Catch ex As SqlException
            Outcome = ex.Message
            HandleDataException(ex, "ExecuteSQL_1", bSqlErr, SQLStatement)
            If bSqlErr Then
            End If

            Return -1
        Catch ex As Exception
            Outcome = ex.Message
            ErrorMgr(errMssgCode, ex.ToString, "DataServices.ExecuteSQL_1", msConfigUtilAppName)
            Return -1
        Finally
            ' The full statement text is logged, so anything embedded in SQLStatement appears in
            ' the trace.
            LogTrace("NoTransId", "CalrevelIT\" & SQLStatement, True, mdtmDateTimeStartOfLastAction, msCurrentUserID, msTransIDTemp, msConfigUtilAppName, False)
            If Not cm Is Nothing Then cm = Nothing
        End Try
    End Function
    ''' <summary>
    ''' This overload neither opens the connection nor sets a transaction. moCnn must already be
    ''' open, and if it has a pending local transaction ADO.NET rejects the command. That case
    ''' reaches the general catch and gives -1.
    ''' </summary>
    Friend Function ExecuteSQL(ByVal SQLStatement As String, ByRef Outcome As String) As Integer
        'executes sql statement without transaction

        Dim cm As New SqlCommand()
        Dim iReturn As Integer
        Dim i As Integer
        Dim sReturn As Integer
        mdtmDateTimeStartOfLastAction = Now
        Outcome = OUT_OK

        Try
            With cm
                .Connection = moCnn
                .CommandType = CommandType.Text
                .CommandText = SQLStatement

                'runs sp
                iReturn = .ExecuteNonQuery()

                'returns number of rows affected
                Return iReturn

            End With
        Catch ex As Exception
            Outcome = ex.Message
            ErrorMgr(errMssgCode, ex.ToString, "DataServices.ExecuteSQL_2", msConfigUtilAppName)
            Return -1
        Finally
            LogTrace("NoTransId", "CalrevelIT\" & SQLStatement, True, mdtmDateTimeStartOfLastAction, msCurrentUserID, msTransIDTemp, msConfigUtilAppName, False)
            If cm IsNot Nothing Then cm = Nothing
        End Try
    End Function
    ''' <summary>
    ''' ExecuteScalar returns the first column of the first row. It returns Nothing when there are
    ''' no rows and DBNull.Value when that cell is NULL. Because Nothing is also the error result,
    ''' callers must check Outcome to tell an empty result from a failure.
    ''' </summary>
    Friend Function GetScalar(ByVal SProcName As String, ByVal Parameters(,) As String, ByRef Outcome As String) As [Object]
        'returns a single result
        Dim cm As New SqlClient.SqlCommand()
        Dim i As Integer

        Outcome = OUT_OK

        Try
            With cm
                .Connection = moCnn
                .CommandType = CommandType.StoredProcedure
                .CommandText = SProcName
                .Parameters.Clear()

                'loops through parameters and adds them to sql parameter collection
                For i = 0 To Parameters.GetUpperBound(1)
                    cm.Parameters.AddWithValue(Parameters(0, i), Parameters(1, i))
                Next

                ''runs sp and returns result
                Return cm.ExecuteScalar()
            End With
        Catch ex As Exception
            Outcome = ex.Message
            ErrorMgr(errMssgCode, ex.ToString, "DataServices.GetScalar_1", msConfigUtilAppName)
            Return Nothing
        Finally
            If cm IsNot Nothing Then cm = Nothing
        End Try
    End Function
    ''' <summary>
    ''' This is the text-command counterpart of the overload above. It has the same open-connection
    ''' requirement and the same ambiguity of Nothing between an empty result and a failure.
    ''' </summary>
    Friend Function GetScalar(ByVal SQLStatment As String, ByRef Outcome As String) As [Object]
        'runs straight sql query and returns single result

        Dim cm As New SqlClient.SqlCommand()

        Outcome = OUT_OK

        Try
            With cm
                .Connection = moCnn
                .CommandType = CommandType.Text
                .CommandText = SQLStatment

                ''runs sql and returns result
                Return cm.ExecuteScalar()
            End With
        Catch ex As Exception
            Outcome = ex.Message
            ErrorMgr(errMssgCode, ex.ToString, "DataServices.GetScalar_2", msConfigUtilAppName)
            Return Nothing
        Finally
            If cm IsNot Nothing Then cm = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Values are Objects, so typed values reach the procedure without conversion to string, while
    ''' names still go through CStr. On error it returns a boxed -1 rather than Nothing and reports
    ''' only through Outcome, never through ErrorMgr.
    ''' </summary>
    Friend Function GetScalarForLog(ByVal SProcName As String, ByVal Parameters(,) As [Object], ByRef Outcome As String) As [Object]
        'returns a single result

        Dim cm As New SqlClient.SqlCommand()
        Dim i As Integer

        Outcome = OUT_OK

        Try
            With cm
                .Connection = moCnn
                .CommandType = CommandType.StoredProcedure
                .CommandText = SProcName
                .Parameters.Clear()

                'loops through parameter collection and adds them to sql parameters
                For i = 0 To Parameters.GetUpperBound(1)
                    cm.Parameters.AddWithValue(CStr(Parameters(0, i)), Parameters(1, i))
                Next

                'runs sql and returns result
                Return cm.ExecuteScalar()
            End With
        Catch ex As Exception
            Outcome = ex.Message
            Return -1
        Finally
            If cm IsNot Nothing Then cm = Nothing
        End Try
    End Function
    ''' <summary>
    ''' The caller supplies the command and its connection. moCnn is not used, and outcome is
    ''' written only on failure.
    ''' </summary>
    Friend Function ExecuteQuery(ByVal command As SqlClient.SqlCommand, ByRef outcome As String) As DataSet
        'execute query for Calrevel_DataEntry db

        Dim adapter As New SqlClient.SqlDataAdapter
        adapter.SelectCommand = command
        Dim ds As New DataSet
        Try
            ' Fill opens the command's connection if it is closed and closes it again afterwards.
            ' An already open connection is left open.
            adapter.Fill(ds)
            Return ds
        Catch e As Exception
            outcome = e.Message
            ErrorMgr(errMssgCode, e.ToString, "DataServices.ExecuteQuery", msConfigUtilAppName)
            Return Nothing
        End Try
    End Function

#End Region

#Region " Methods "

#Region "Cinema"

    '***********************************************************************
    ' Returns list of cinemas matching criteria
    '***********************************************************************
    Public Function GetCinemaList(ByVal MovieName As String, ByRef Outcome As String) As DataSet
        ' Each shorter overload fills the next parameter with a default ("" for strings, False for
        ' flags, Nothing for BizDate, 0 for the start time, "Y" for gift stores) until the full
        ' ten-argument version runs.
        Return GetCinemaList(MovieName, "", False, False, "", "", Outcome)
    End Function
    Public Function GetCinemaList(ByVal MovieName As String, ByVal IncludeCinOp As Boolean, ByVal OrderByCinOp As Boolean, ByRef Outcome As String) As DataSet
        Return GetCinemaList(MovieName, "", IncludeCinOp, OrderByCinOp, "", "", Outcome)
    End Function
    Public Function GetCinemaList(ByVal MovieName As String, ByVal CinemaOpCode As String, ByVal IncludeCinOp As Boolean, ByVal OrderByCinOp As Boolean, ByRef Outcome As String) As DataSet
        Return GetCinemaList(MovieName, CinemaOpCode, IncludeCinOp, OrderByCinOp, "", "", Outcome)
    End Function

    Public Function GetCinemaList(ByVal MovieName As String, ByVal CinemaOpCode As String, ByVal IncludeCinOp As Boolean, ByVal OrderByCinOp As Boolean, ByVal ClientClass As String, ByRef Outcome As String) As DataSet
        Return GetCinemaList(MovieName, CinemaOpCode, IncludeCinOp, OrderByCinOp, ClientClass, "", Outcome)
    End Function

    Public Function GetCinemaList(ByVal MovieName As String, ByVal CinemaOpCode As String, ByVal IncludeCinOp As Boolean, ByVal OrderByCinOp As Boolean, ByVal ClientClass As String, ByVal CinemaID As String, ByRef Outcome As String) As DataSet
        Return GetCinemaList(MovieName, CinemaOpCode, IncludeCinOp, OrderByCinOp, ClientClass, CinemaID, Nothing, 0, Outcome)
    End Function

    Public Function GetCinemaList(ByVal MovieName As String, ByVal CinemaOpCode As String, ByVal IncludeCinOp As Boolean, ByVal OrderByCinOp As Boolean, ByVal ClientClass As String, ByVal CinemaID As String, ByVal BizDate As String, ByVal BizStartTimeOfDay As Integer, ByRef Outcome As String) As DataSet
        Return GetCinemaList(MovieName, CinemaOpCode, IncludeCinOp, OrderByCinOp, ClientClass, CinemaID, BizDate, BizStartTimeOfDay, "Y", Outcome)
    End Function

    ''' <summary>
    ''' Validates BizDate, opens the connection, packs nine named parameters into a 2 x 9 Object
    ''' array and returns the spGetCinemas result set. Every exit ends in Dispose.
    ''' </summary>
    Public Function GetCinemaList(ByVal MovieName As String, ByVal CinemaOpCode As String, ByVal IncludeCinOp As Boolean, ByVal OrderByCinOp As Boolean,
                                  ByVal ClientClass As String, ByVal CinemaID As String, ByVal BizDate As String, ByVal BizStartTimeOfDay As Integer,
                                  ByVal IncludeGiftStores As String, ByRef Outcome As String) As DataSet
        Dim Params(1, 8) As [Object]
        Dim Returns As DataSet

        Dim tmpOutcome As String = ""
        Try
            Dim BizDateTime As DateTime?
            If Not String.IsNullOrEmpty(BizDate) Then
                ' BizDate must be exactly 14 numeric characters in yyyyMMddHHmmss order. It is
                ' sliced at offsets 0/4, 4/2, 6/2, 8/2, 10/2 and 12/2 into year, month, day, hour,
                ' minute and second. A 14-digit string with an impossible month or day makes the
                ' DateTime constructor throw, and that exception is caught below.
                If BizDate.Length = 14 AndAlso IsNumeric(BizDate) Then
                    BizDateTime = New DateTime(CInt(BizDate.Substring(0, 4)), CInt(BizDate.Substring(4, 2)),
                              CInt(BizDate.Substring(6, 2)), CInt(BizDate.Substring(8, 2)), CInt(BizDate.Substring(10, 2)),
                               CInt(BizDate.Substring(12, 2)))
                Else
                    ' Thrown before the connection is opened. The catch below turns it into
                    ' Outcome and a Nothing result, and Dispose still runs.
                    Throw New Exception("Invalid date string passed.  Dates should be in the format 'yyyyMMddHHmmss'")
                End If
            End If

            ' A separate tmpOutcome is used so that the prefix is added once. The caller's Outcome
            ' is passed straight to GetDataSet later.
            If Not EstablishConnection(tmpOutcome) Then
                ' error establishing connection
                ' build an error to pass back to the calling function/page
                Outcome = "Could Not Retrieve Cinema List: " & tmpOutcome
                Return Nothing
            End If

            Params(0, 0) = "@Movie_strName"
            Params(1, 0) = MovieName

            Params(0, 1) = "@CinOperator_strCode"
            Params(1, 1) = CinemaOpCode

            ' OrderByOperator is "Y" only when both flags are True. For example, IncludeCinOp
            ' False with OrderByCinOp True sends "N" and "N".
            If IncludeCinOp Then
                Params(0, 2) = "@IncludeCinemaOperator"
                Params(1, 2) = "Y"

                Params(0, 3) = "@OrderByOperator"
                Params(1, 3) = (If(OrderByCinOp, "Y", "N"))
            Else
                Params(0, 2) = "@IncludeCinemaOperator"
                Params(1, 2) = "N"

                Params(0, 3) = "@OrderByOperator"
                Params(1, 3) = "N"
            End If

            Params(0, 4) = "@ClientClass"
            Params(1, 4) = ClientClass

            Params(0, 5) = "@Cinema_strID"
            Params(1, 5) = CinemaID

            Params(0, 6) = "@BizDate"
            ' When no BizDate was given, BizDateTime has no value and is passed as Nothing.
            Params(1, 6) = BizDateTime

            Params(0, 7) = "@BizStartTimeOfDay"
            Params(1, 7) = BizStartTimeOfDay

            Params(0, 8) = "@IncludeGiftStores"
            Params(1, 8) = IncludeGiftStores

            Returns = GetDataSet("spGetCinemas", Params, Outcome)
            Return Returns
        Catch ex As Exception
            Outcome = ex.Message
            ErrorMgr(errMssgCode, ex.Message, "DataServices.GetCinemaList", msConfigUtilAppName)
            Return Nothing
        Finally
            ' Runs on every path, including the early connection-failure return and the
            ' invalid-date exception.
            Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Passing Nothing for BizStartTimeOfDay, an Integer, gives 0, so this matches the other
    ''' defaults apart from the explicit gift-store flag.
    ''' </summary>
    Public Function GetCinemaListAll(ByVal includeCinOp As Boolean, ByVal orderByCinOp As Boolean, ByVal includeGiftStores As String,
                                     ByRef outcome As String) As DataSet
        Return GetCinemaList(Nothing, Nothing, includeCinOp, orderByCinOp, Nothing, Nothing, Nothing, Nothing, includeGiftStores, outcome)

    End Function

    ''' <summary>
    ''' Same connect, pack and GetDataSet pattern as GetCinemaList, using a String array of three
    ''' parameters.
    ''' </summary>
    Public Function GetCinemaNameBySession(ByVal SessionId As Integer, ByVal CinemaID As String, ByVal IncludeCinOp As Boolean, ByRef Outcome As String) As DataSet
        Dim Params(1, 2) As String
        Dim Returns As DataSet
        Dim tmpOutcome As String = ""

        Try
            If Not EstablishConnection(tmpOutcome) Then
                ' error establishing connection
                ' build an error to pass back to the calling function/page
                Outcome = "Could Not Retrieve Cinema Name: " & tmpOutcome
                Return Nothing
            End If

            Params(0, 0) = "@Session_intID"
            ' The array is String-typed, so the session number is sent as its string form.
            Params(1, 0) = CStr(SessionId)

            Params(0, 1) = "@Cinema_strID"
            Params(1, 1) = CinemaID

            If IncludeCinOp Then
                Params(0, 2) = "@IncludeCinemaOperator"
                Params(1, 2) = "Y"
            Else
                Params(0, 2) = "@IncludeCinemaOperator"
                Params(1, 2) = "N"
            End If

            Returns = GetDataSet("spGetCinemaNameBySession", Params, Outcome)
            Return Returns
        Catch ex As Exception
            Outcome = ex.Message
            ErrorMgr(errMssgCode, ex.Message, "DataServices.GetCinemaNameBySession", msConfigUtilAppName)
            Return Nothing
        Finally
            Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Get Cinema gift store details.
    ''' </summary>
    Public Function GetCinemaGiftStore(ByRef Outcome As String) As DataSet
        Dim tmpOutcome As String = OUT_OK
        Try
            ' Loads every cinema with the default overload, which opens and disposes its own
            ' connection. Errors from that call land in tmpOutcome and are copied into Outcome
            ' only when no gift store results.
            Dim DS As DataSet = GetCinemaList("", tmpOutcome)
            If Not DS Is Nothing Then
                If DS.Tables.Count > 0 Then
                    ' Rows are removed from the last index down to 0 so that each RemoveAt leaves
                    ' the indexes still to be visited unchanged. Rows whose gift-store flag is not
                    ' "Y" (compared in upper case) are dropped.
                    For j As Integer = DS.Tables(0).Rows.Count - 1 To 0 Step -1
                        If Nz(DS.Tables(0).Rows(j)("Cinema_strIsGiftStore"), "").ToString.ToUpper = "Y" Then
                        Else
                            DS.Tables(0).Rows.RemoveAt(j)
                        End If
                    Next
                    ' When several gift stores remain, the error is logged and all rows except
                    ' index 0 are removed, so the caller always gets at most one row.
                    If DS.Tables(0).Rows.Count > 1 Then
                        ErrorMgr(-39, "Multiple cinema gift stores found.", "DataServices.GetCinemaGiftStore")
                        For j As Integer = DS.Tables(0).Rows.Count - 1 To 1 Step -1
                            DS.Tables(0).Rows.RemoveAt(j)
                        Next
                    End If
                    ' An empty table after filtering is reported as a failure with a Nothing
                    ' result, the same as a missing result set.
                    If DS.Tables(0).Rows.Count = 0 Then
                        Outcome = "Could Not Get Cinema Gift store details: " & tmpOutcome
                        DS = Nothing
                    End If
                Else
                    Outcome = "Could Not Get Cinema Gift store details: " & tmpOutcome
                    DS = Nothing
                End If
            Else
                Outcome = "Could Not Get Cinema Gift store details: " & tmpOutcome
                DS = Nothing
            End If

            Return DS
        Catch ex As Exception
            Outcome = ex.Message
            ErrorMgr(errMssgCode, ex.Message, "DataServices.GetCinemaGiftStore", msConfigUtilAppName)
            Return Nothing
        Finally
            ' This is a second Dispose on top of the one inside GetCinemaList.
            Dispose()
        End Try
    End Function

    'Maps the settings names to the actual cinema setting field to query
    'Returns true if enabled
    Friend Function GetCinemaSetting(ByVal SettingName As String, ByVal CinemaId As String, ByVal ClientClass As String, ByRef Outcome As String) As Boolean
        ' Reads one cinema's row from spGetCinemaServerName and decides whether a named feature is
        ' enabled for ClientClass. Any connection failure, query failure, empty result, missing
        ' column or empty value yields False. Outcome is written only on connection failure, and
        ' this method does not call Dispose.
        Dim tmpOutcome As String = ""
        If Not EstablishConnection(tmpOutcome) Then
            Outcome = "Could Not Retrieve Cinema settings: " & tmpOutcome
            Return False
        End If
        Dim Params(1, 0) As String
        Params = New String(1, 0) {}
        Params(0, 0) = "@Cinema_strID"
        Params(1, 0) = CinemaId

        ' Both checks are needed: a non-Nothing result set can still come with an error message in
        ' tmpOutcome.
        Dim Returns = GetDataSet("spGetCinemaServerName", Params, tmpOutcome)
        If Returns Is Nothing OrElse tmpOutcome <> OUT_OK Then
            ErrorMgr(errMssgCode, tmpOutcome, "DataServices.GetCinemaSetting", msConfigUtilAppName)
            Return False
        End If
        If Returns.Tables.Count = 0 Then
            Return False
        End If
        Dim dt As DataTable = Returns.Tables(0)
        If dt.Rows.Count = 0 Then
            Return False
        End If
        Dim fieldName As String
        Dim tmpResult As String
        ' SettingName is matched case-insensitively, so "loyaltyactive" selects the same column as
        ' "LOYALTYACTIVE".
        If String.Equals(SettingName, "LOYALTYACTIVE", StringComparison.OrdinalIgnoreCase) Then
            fieldName = "Cinema_strAllowLoyalty"
        ElseIf String.Equals(SettingName, "OVVVOUCHERVALIDATION", StringComparison.OrdinalIgnoreCase) Then
            fieldName = "Cinema_strAllowOnlineVoucherValidation"
        ElseIf String.Equals(SettingName, "OVVVOUCHERREDEMPTION", StringComparison.OrdinalIgnoreCase) Then
            fieldName = "Cinema_strAllowOnlineVoucherRedemption"
        ElseIf String.Equals(SettingName, "PAYMENTVOID", StringComparison.OrdinalIgnoreCase) Then
            fieldName = "Cinema_strAllowPaymentVoid"
        End If
        ' A column absent from the result set is treated as disabled rather than as an error.
        If Not dt.Columns.Contains(fieldName) Then
            'Treat as no access until the setting is defined for the cinema
            Return False
        End If
        tmpResult = Convert.ToString(dt.Rows(0)(fieldName))
        If String.IsNullOrEmpty(tmpResult) Then
            Return False
        End If
        ' "Y" enables the feature for every client class. Otherwise the value is read as a
        ' pipe-delimited list. For example, "|WEB|KIOSK|" with ClientClass "kiosk" finds "|kiosk|"
        ' case-insensitively and returns True, while "WEB|KIOSK" without the outer pipes would not
        ' match "KIOSK".
        Return If(String.Equals(tmpResult, "Y", StringComparison.OrdinalIgnoreCase) OrElse tmpResult.IndexOf("|" & ClientClass & "|", StringComparison.OrdinalIgnoreCase) >= 0, True, False)
    End Function

#End Region

#Region "Movie"
    '***********************************************************************
    ' Returns list of movies matching criteria
    '***********************************************************************
    Public Function GetMovieList(ByVal CinemaId As String, ByRef Outcome As String) As DataSet
        ' Each overload supplies defaults ("" for the operator code and client class, False for
        ' ordering, Nothing and 0 for the last two arguments) and delegates to the next longer
        ' GetMovieList signature.
        Return GetMovieList(CinemaId, "", False, "", Outcome)
    End Function
    Public Function GetMovieList(ByVal CinemaId As String, ByVal CinemaOpCode As String, ByRef Outcome As String) As DataSet
        Return GetMovieList(CinemaId, CinemaOpCode, False, "", Outcome)
    End Function
    Public Function GetMovieList(ByVal CinemaId As String, ByVal CinemaOpCode As String, ByVal OrderByCinOp As Boolean, ByRef Outcome As String) As DataSet
        Return GetMovieList(CinemaId, CinemaOpCode, OrderByCinOp, "", Outcome)
    End Function
    Public Function GetMovieList(ByVal CinemaId As String, ByVal CinemaOpCode As String, ByVal OrderByCinOp As Boolean, ByVal ClientClass As String, ByRef Outcome As String) As DataSet
        Return GetMovieList(CinemaId, CinemaOpCode, OrderByCinOp, ClientClass, Nothing, 0, Outcome)
    End Function
#End Region

#End Region

End Class
