' Runs stored procedures and SQL text against SQL Server through one SqlConnection held in moCnn,
' returning open readers, filled DataSets, row counts or transactions. Each call reports status
' through a ByRef Outcome string that starts as "OK" and is replaced by an error message on
' failure, and writes a trace entry in its Finally block timed from a shared start-time field.
' EstablishConnection creates and opens the connection on demand; some methods call it themselves,
' others expect it to be open already. Several methods end by calling Dispose, which closes and
' drops the connection, so the next call that needs it must reopen it. Errors are logged through
' HandleDataException or Utility.ErrorMgr and become Nothing, False or negative codes; they are
' not rethrown.
Imports System.Data.SqlClient
Imports Calrevel.Web.Caching

Partial Public NotInheritable Class DataServices
    Implements IDisposable

#Region "Class Level Properties and Constants"
    ''' <summary>
    ''' Success value written to Outcome at the start of each call. Any failure overwrites it with a
    ''' message, so callers test for this exact text.
    ''' </summary>
    Private Const OUT_OK As String = "OK"
    ''' <summary>
    ''' Set to Now at the start of each data call and passed to Utility.LogTrace in that call's
    ''' Finally block, so each trace is timed from this instant. The field is shared by all methods,
    ''' so overlapping calls on one instance overwrite each other's start time.
    ''' </summary>
    Private mdtmDateTimeStartOfLastAction As Date
#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Returns True when moCnn ends up open and False otherwise, with Outcome holding the reason.
    ''' An already open connection returns True at once without being reopened.
    ''' </summary>
    Public Function EstablishConnection(ByRef Outcome As String) As Boolean
        Outcome = OUT_OK
        Try
            ' The connection object is created only when needed. After Dispose or a Broken state
            ' has set moCnn to Nothing, the next call builds a fresh one.
            If moCnn Is Nothing Then
                moCnn = New SqlConnection
            End If
            With moCnn
                Select Case .State
                    Case ConnectionState.Closed
                        Try
                            ' GetCnn is called only while msCNN is empty, and its result is then
                            ' cached. A string put in earlier through the ConnectionString
                            ' property is used instead.
                            If msCNN = "" Then
                                msCNN = GetCnn()
                            End If
                            ' Assigned on every reopen from Closed, so a change made through
                            ' ConnectionString takes effect the next time the connection goes from
                            ' Closed to Open.
                            .ConnectionString = msCNN
                            .Open()
                            Outcome = OUT_OK
                            Return True
                        Catch ex As Exception
                            Outcome = ex.Message
                            Return False
                        End Try
                    ' A Broken connection is not reopened here; the reference is dropped and False
                    ' returned. Example: the first call returns False with "Connection State Is
                    ' Broken". A second call then creates a new SqlConnection, finds it Closed and
                    ' opens it.
                    Case ConnectionState.Broken
                        Outcome = "Connection State Is Broken"
                        moCnn = Nothing
                        Return False
                    Case ConnectionState.Open
                        Return True
                    ' Covers transitional states such as Connecting or Executing. It returns False
                    ' while Outcome still reads "OK", so callers must rely on the Boolean and not
                    ' on the Outcome text.
                    Case Else
                        Return False
                End Select
            End With
        Catch dbEx As SqlException
            Outcome = dbEx.Message
            HandleDataException(dbEx, "EstablishConnection", , "Establish Connection")
            Return False
        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.ToString, CLASSNAME + "EstablishConnection", msConfigUtilAppName)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads or replaces the cached string used by EstablishConnection; an already open connection
    ''' is not touched.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return msCNN
        End Get
        Set(ByVal value As String)
            msCNN = value
        End Set
    End Property

#End Region

#Region "Interfaces: "
    ''' <summary>
    ''' Closes and releases the connection but leaves the instance usable, because a later
    ''' EstablishConnection builds a new SqlConnection from the cached msCNN. Errors from Close are
    ''' swallowed so Dispose itself does not throw. Closing also ends any transaction still pending
    ''' on the connection, and SQL Server rolls it back.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If moCnn IsNot Nothing Then
            Try
                If moCnn.State <> ConnectionState.Closed Then
                    moCnn.Close()
                End If
            Catch ex As Exception

            Finally
                ' Runs whether or not Close failed, so moCnn is always Nothing afterwards.
                moCnn = Nothing
            End Try
        End If
    End Sub
#End Region

#Region "Overload Functions: GetDataReader"
    '-----------------------------------------------------------------------------------------------------------------
    ''<summary>
    ''This function is used to return sql data reader. Use it only when you have to
    ''do data exploration of the data based on certain conditions. But do not forget
    ''to close data reader before exit the function that calls this function
    ''</summary>
    ''<remarks>
    ''Use this overloading when you use Stored Procedure to retrieve data from SQL server
    ''</remarks>
    Friend Overloads Function GetDataReader(ByVal SProcName As String, _
                                     ByVal Parameters As String(,), _
                                     ByRef Outcome As String) As SqlDataReader

        Dim mocmd As New SqlCommand
        Dim moReader As SqlDataReader
        Dim mi As Integer

        mdtmDateTimeStartOfLastAction = Now
        Outcome = OUT_OK
        Try
            With mocmd
                ' Unlike the SQL text overload, this one never calls EstablishConnection. moCnn
                ' must already be open; otherwise ExecuteReader throws and Nothing is returned
                ' with the message in Outcome.
                .Connection = moCnn
                .CommandType = CommandType.StoredProcedure
                .CommandText = SProcName
                .Parameters.Clear()
                ' Parameters has two rows: row 0 holds names and row 1 values, one column per
                ' parameter. Example: a (1,2) array gives GetUpperBound(1) = 2, so mi runs 0, 1, 2
                ' and adds three parameters. Values arrive as strings, so AddWithValue types each
                ' as NVarChar and SQL Server converts it to the procedure's declared type.
                For mi = 0 To Parameters.GetUpperBound(1)
                    mocmd.Parameters.AddWithValue(Parameters(0, mi), _
                                                  CType(Parameters(1, mi), Object))
                Next mi
                ' The reader is returned open and the caller owns it. It normally must be closed
                ' before the connection can run another command. Closing it does not close the
                ' connection, because no CommandBehavior is passed.
                moReader = mocmd.ExecuteReader
                Return moReader
            End With
        Catch dbEx As SqlException
            Outcome = dbEx.Message
            HandleDataException(dbEx, "GetDataReader_1", , SProcName)
            Return Nothing
        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.ToString, CLASSNAME + "GetDataReader_1", msConfigUtilAppName)
            Return Nothing
        Finally
            ' Runs on success and failure alike. It records the procedure name after a fixed
            ' prefix, timed from the start captured at entry.
            Utility.LogTrace("NoTransId", "CalrevelIT\execute " + SProcName, True, mdtmDateTimeStartOfLastAction, _
                   msCurrentUserID, msTransIDTemp, msConfigUtilAppName, False)
            If mocmd IsNot Nothing Then
                mocmd = Nothing
            End If
            ' Only the local reference is cleared. VB evaluates the Return value before Finally
            ' runs, so the caller still receives the open reader.
            If moReader IsNot Nothing Then
                moReader = Nothing
            End If
        End Try
    End Function

    '-----------------------------------------------------------------------------------------------------------------
    ''<summary>
    ''This function is used to return sql data reader. Use it only when you have to
    ''do data exploration of the data based on certain conditions. But do not forget
    ''to close data reader before exit the function that calls this function
    ''</summary>
    ''<remarks>
    ''Use this overloading when you use SQL satement to retrieve data from SQL server
    ''</remarks>
    Friend Overloads Function GetDataReader(ByVal SQLStatement As String, _
                                     ByRef Outcome As String) As SqlDataReader

        Dim mocmd As New SqlCommand
        Dim moReader As SqlDataReader

        mdtmDateTimeStartOfLastAction = Now
        Outcome = OUT_OK
        Try
            ' Opens the connection only when it is missing or Closed, and the Boolean result is
            ' not checked. A failed connect therefore surfaces as the exception from
            ' ExecuteReader, whose message then replaces Outcome.
            If moCnn Is Nothing OrElse moCnn.State = ConnectionState.Closed Then
                EstablishConnection(Outcome)
            End If
            With mocmd
                .Connection = moCnn
                .CommandType = CommandType.Text
                .CommandText = SQLStatement
                ' SQLStatement runs as CommandType.Text with no parameters, so any values must
                ' already be part of the text.
                moReader = mocmd.ExecuteReader
                Return moReader
            End With
        Catch dbEx As SqlException
            Outcome = dbEx.Message
            HandleDataException(dbEx, "GetDataReader_2", , SQLStatement)
            Return Nothing
        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.ToString, CLASSNAME + "GetDataReader_2", msConfigUtilAppName)
            Return Nothing
        Finally
            ' The full SQL text is written into the trace entry.
            Utility.LogTrace("NoTransId", "CalrevelIT\" + SQLStatement, True, mdtmDateTimeStartOfLastAction, _
                   msCurrentUserID, msTransIDTemp, msConfigUtilAppName, False)
            If mocmd IsNot Nothing Then
                mocmd = Nothing
            End If
            If moReader IsNot Nothing Then
                moReader = Nothing
            End If
        End Try
    End Function
#End Region

#Region "Overload Functions: GetDataSet"
    '-----------------------------------------------------------------------------------------------------------------
    ''<summary>
    '' DataSet
    ''</summary>
    ''<remarks>
    ''Use this overload when you use Stored Procedure to retrieve data from SQL server
    ''</remarks>
    Friend Overloads Function GetDataSet(ByVal SProcName As String, _
                                          ByVal Parameters(,) As Object, _
                                          ByRef OutputParameters(,) As Object, _
                                          ByRef Outcome As String) As DataSet

        Dim motDS As New DataSet()
        Dim mi As Integer
        Dim moDA As New SqlDataAdapter()
        Dim mocmd As New SqlCommand()
        mdtmDateTimeStartOfLastAction = Now
        Outcome = OUT_OK
        Try
            ' Returns Nothing as soon as the connection cannot be opened, leaving
            ' EstablishConnection's message in Outcome.
            If Not EstablishConnection(Outcome) Then
                Return Nothing
            End If

            With mocmd
                .Connection = moCnn
                .CommandType = CommandType.StoredProcedure
                .CommandText = SProcName
                .Parameters.Clear()
                ' Unlike the String(,) overloads, input values keep their .NET types, so
                ' AddWithValue infers each SqlDbType from the value. A Nothing array means no
                ' inputs.
                If Parameters IsNot Nothing Then
                    For mi = 0 To Parameters.GetUpperBound(1)
                        mocmd.Parameters.AddWithValue(CStr((Parameters(0, mi))), (Parameters(1, mi)))
                    Next mi
                End If
                ' OutputParameters has four rows, one column per parameter: row 0 name, row 1
                ' SqlDbType, row 2 size, and row 3, which receives the value. Example: a (3,1)
                ' array describes two output parameters, and after the call their values sit in
                ' (3,0) and (3,1).
                If OutputParameters IsNot Nothing Then
                    Dim param As SqlParameter
                    For mi = 0 To OutputParameters.GetUpperBound(1)
                        param = New SqlParameter()
                        param.Direction = ParameterDirection.Output
                        param.ParameterName = CType(OutputParameters(0, mi), String)
                        ' Row 1 must hold a SqlDbType value or its integer equivalent, or the
                        ' CType conversion throws into the general handler.
                        param.SqlDbType = CType(OutputParameters(1, mi), SqlDbType)
                        param.Size = CType(OutputParameters(2, mi), Integer)
                        mocmd.Parameters.Add(param)
                    Next mi
                End If
                moDA.SelectCommand = mocmd
                ' Fill opens a closed connection itself and loads every result set into motDS as
                ' Table, Table1 and so on. Output values are only available once all results have
                ' been read, which is why they are copied after Fill.
                moDA.Fill(motDS)
                If OutputParameters IsNot Nothing Then
                    For mi = 0 To OutputParameters.GetUpperBound(1)
                        If Not mocmd.Parameters.Contains(OutputParameters(0, mi).ToString) Then
                            Continue For
                        End If
                        ' Writes each output value back into row 3 of the caller's ByRef array; a
                        ' NULL from the procedure arrives as DBNull.Value.
                        OutputParameters(3, mi) = mocmd.Parameters.Item(OutputParameters(0, mi).ToString).Value
                    Next mi
                End If
                Return motDS
            End With
        Catch dbEx As SqlException
            Outcome = dbEx.Message
            HandleDataException(dbEx, "GetDataSet_1", , SProcName)
            Return Nothing
        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.ToString, CLASSNAME + "GetDataSet_1", msConfigUtilAppName)
            Return Nothing
        Finally
            Utility.LogTrace("NoTransId", "CalrevelIT\execute " + SProcName, True, mdtmDateTimeStartOfLastAction, _
                   msCurrentUserID, msTransIDTemp, msConfigUtilAppName, False)
            If mocmd IsNot Nothing Then
                mocmd = Nothing
            End If
            If motDS IsNot Nothing Then
                motDS = Nothing
            End If
            If moDA IsNot Nothing Then
                moDA = Nothing
            End If
        End Try
    End Function

    Friend Overloads Function GetDataSet(ByVal SProcName As String, ByVal Parameters(,) As Object, _
                    ByRef Outcome As String) As DataSet

        ' Passing Nothing for OutputParameters skips both output loops, leaving a plain input-only
        ' call.
        Return GetDataSet(SProcName, Parameters, Nothing, Outcome)
    End Function

    '-----------------------------------------------------------------------------------------------------------------
    ''<summary>
    '' DataSet
    ''</summary>
    ''<remarks>
    ''Use this overload when you use SQL statement to retrieve data from SQL server
    ''</remarks>
    Friend Overloads Function GetDataSet(ByVal SQLStatement As String, ByRef Outcome As String) As DataSet

        Dim motDS As New DataSet()
        Dim moDA As New SqlDataAdapter()
        Dim mocmd As New SqlCommand()
        mdtmDateTimeStartOfLastAction = Now
        Outcome = OUT_OK
        Try
            With mocmd
                ' This overload never calls EstablishConnection and relies on moCnn already being
                ' assigned. Fill opens a closed connection only for the fill and closes it again,
                ' and leaves an open one open.
                .Connection = moCnn
                .CommandType = CommandType.Text
                .CommandText = SQLStatement
                moDA.SelectCommand = mocmd
                moDA.Fill(motDS)
                Return motDS
            End With
        Catch dbEx As SqlException
            Outcome = dbEx.Message
            HandleDataException(dbEx, "GetDataSet_2", , SQLStatement)
            Return Nothing
        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.ToString, CLASSNAME + "GetDataSet_2", msConfigUtilAppName)
            Return Nothing
        Finally
            Utility.LogTrace("NoTransId", "CalrevelIT\" + SQLStatement, True, mdtmDateTimeStartOfLastAction, _
                   msCurrentUserID, msTransIDTemp, msConfigUtilAppName, False)
            If mocmd IsNot Nothing Then
                mocmd = Nothing
            End If
            If motDS IsNot Nothing Then
                motDS = Nothing
            End If
            If moDA IsNot Nothing Then
                moDA = Nothing
            End If
        End Try
    End Function

#Region "GetSQLDataSet"
    'Use ADO.NET to create DataSet
    Public Function GetSQLDataSet(ByVal Text As String, _
                                     ByRef Outcome As String) As DataSet
        Dim msOutcome As String
        Dim motDS As DataSet
        Dim moDA As SqlDataAdapter
        Dim mocmd As SqlCommand

        msOutcome = ""
        motDS = New DataSet()
        moDA = New SqlDataAdapter()
        mocmd = New SqlCommand()
        mdtmDateTimeStartOfLastAction = Now
        'assume ok until notified otherwise
        Outcome = OUT_OK
        Try
            ' The connect failure text goes to the local msOutcome and is copied into Outcome with
            ' a "Could Not Connect: " prefix.
            If Not EstablishConnection(msOutcome) Then
                Outcome = String.Concat("Could Not Connect: ", msOutcome)
                Return Nothing
            Else
                With mocmd
                    .Connection = moCnn
                    .CommandType = CommandType.Text
                    .CommandText = Text
                    moDA.SelectCommand = mocmd
                    moDA.Fill(motDS)
                    mocmd = Nothing
                    Return motDS
                End With
            End If

        Catch ex As Exception
            ' SqlException lands here too, since this overload has no separate handler, so SQL
            ' errors go to Utility.ErrorMgr rather than HandleDataException.
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.ToString, CLASSNAME + "GetSQLDataSet", msConfigUtilAppName)
            Return Nothing
        Finally
            Utility.LogTrace("NoTransId", "CalrevelIT\" + Text, True, mdtmDateTimeStartOfLastAction, _
                   msCurrentUserID, msTransIDTemp, msConfigUtilAppName, False)
            If mocmd IsNot Nothing Then
                mocmd = Nothing
            End If
            If motDS IsNot Nothing Then
                motDS = Nothing
            End If
            If moDA IsNot Nothing Then
                moDA = Nothing
            End If
            ' Closes and drops the connection after every call, whether it succeeded or failed.
            ' The DataSet is already filled and is unaffected, but any transaction begun on this
            ' instance is ended with it.
            Dispose()
        End Try
    End Function
#End Region

    '----
    Public Function GetSQLDataSet(ByVal Text As String, _
                                         ByVal Parameters As Hashtable, _
                                         ByRef Outcome As String) As DataSet
        Dim msOutcome As String
        Dim motDS As DataSet
        Dim moDA As SqlDataAdapter
        Dim mocmd As SqlCommand
        Dim myEnum As IDictionaryEnumerator

        msOutcome = ""
        motDS = New DataSet()
        moDA = New SqlDataAdapter()
        mocmd = New SqlCommand()
        mdtmDateTimeStartOfLastAction = Now
        'assume ok until notified otherwise
        Outcome = OUT_OK
        Try
            If Not EstablishConnection(msOutcome) Then
                Outcome = String.Concat("Could Not Connect: ", msOutcome)
                Return Nothing
            Else
                With mocmd
                    .Connection = moCnn
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = Text
                    .Parameters.Clear()
                    ' Each key becomes a parameter name and each value its value. Hashtable order
                    ' is undefined, which does not matter because stored procedure parameters are
                    ' sent by name. MoveNext is tested before each Add, so an empty table adds
                    ' nothing; a Nothing table throws into the general handler.
                    myEnum = Parameters.GetEnumerator
                    Do Until myEnum.MoveNext = False
                        mocmd.Parameters.AddWithValue(CStr(myEnum.Key), (myEnum.Value))
                    Loop
                    moDA.SelectCommand = mocmd
                    moDA.Fill(motDS)
                    Return motDS
                End With
            End If

        Catch dbEx As SqlException
            Outcome = dbEx.Message
            HandleDataException(dbEx, "GetSQLDataSet", , Text)
            Return Nothing
        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.ToString, CLASSNAME + "GetSQLDataSet", msConfigUtilAppName)
            Return Nothing
        Finally
            Utility.LogTrace("NoTransId", "CalrevelIT\execute " + Text, True, mdtmDateTimeStartOfLastAction, _
                   msCurrentUserID, msTransIDTemp, msConfigUtilAppName, False)
            If mocmd IsNot Nothing Then
                mocmd = Nothing
            End If
            If motDS IsNot Nothing Then
                motDS = Nothing
            End If
            If moDA IsNot Nothing Then
                moDA = Nothing
            End If
            ' Like the SQL text overload, this closes and drops the connection after every call.
            Dispose()
        End Try
    End Function

    Public Function GetCmdDataSet(ByVal SProcName As String, ByVal hashParameters As Hashtable, _
                                       ByRef Outcome As String) As DataSet
        ' Delegates to the Hashtable overload of GetSQLDataSet, so SProcName runs as a stored
        ' procedure and the connection is closed afterwards.
        Return GetSQLDataSet(SProcName, hashParameters, Outcome)

    End Function

#End Region

#Region "Overload Functions: GetSQLTransation"
    '-----------------------------------------------------------------------------------------------------------------
    Public Function GetSQLTransaction() As SqlTransaction

        Dim Tranx As SqlTransaction

        Try
            ' Needs moCnn to be open; a closed or missing connection throws, the general handler
            ' logs it, and Nothing is returned. The caller owns the transaction: pass it to the
            ' ExistTransaction overload of ExecuteCmd, then Commit or Rollback it. Avoid methods
            ' that call Dispose until then.
            Tranx = moCnn.BeginTransaction(IsolationLevel.ReadCommitted)
        Catch dbEx As SqlException
            HandleDataException(dbEx, "GetSQLTransaction", , "GetSQLTransaction")
            ' SqlException also yields Nothing, so callers only need to check the result for
            ' Nothing.
            Return Nothing
        Catch ex As Exception
            Utility.ErrorMgr(0, "Could Not Initiate Transaction. " + ex.ToString, _
                             CLASSNAME + "GetSQLTransaction", msConfigUtilAppName)
            Tranx = Nothing
        End Try

        Return Tranx

    End Function

#End Region

#Region "Overload Function: ExecuteCmd"
    '-----------------------------------------------------------------------------------------------------------------
    ''<summary>
    '' ExecuteBuffer
    ''</summary>
    Friend Function ExecuteBuffer(ByVal SQLInputBuffer As String()) As Boolean
        ''Execute a SQL command array, perform commit or rollback, and return True or False

        Dim mocmd As SqlCommand
        Dim Tranx As SqlTransaction
        Dim bIsDeadlock As Boolean
        Dim i As Integer
        Dim ex As Exception
        Dim retval As Boolean
        Dim SQLcmd As String
        Dim mi As Integer
        Dim msg As String

        SQLcmd = ""
        mocmd = New SqlCommand()
        bIsDeadlock = False
        mi = 0
        Dim rc As Integer
        retval = False
        mdtmDateTimeStartOfLastAction = Now
        ' Runs every string in SQLInputBuffer in order inside one ReadCommitted transaction on
        ' moCnn, and commits only if all succeed. The first failing statement rolls back the
        ' earlier ones and ends the call. Nothing here opens the connection, so moCnn must already
        ' be open.
        Try
            'Begin Trx
            Tranx = moCnn.BeginTransaction(IsolationLevel.ReadCommitted)
            'Execute the SQL commands
            For i = 0 To SQLInputBuffer.GetUpperBound(0)
                ' One SqlCommand is reused and only CommandText changes, so every statement shares
                ' the connection and transaction. Example: with three statements, i runs 0, 1, 2
                ' and Commit follows the third.
                SQLcmd = SQLInputBuffer(i)
                mocmd.CommandType = CommandType.Text
                mocmd.Connection = moCnn
                mocmd.Transaction = Tranx
                mocmd.CommandText = SQLcmd
                Try
                    rc = mocmd.ExecuteNonQuery()
                Catch dbEx As SqlException
                    ' If the server has already ended the transaction, as it does for a deadlock
                    ' victim, Connection reads Nothing. The Rollback is then skipped so it does
                    ' not throw a second exception.
                    If Tranx.Connection IsNot Nothing Then
                        Tranx.Rollback()
                    End If
                    HandleDataException(dbEx, "ExecuteBuffer", bIsDeadlock, SQLcmd)
                    ' Both branches return False, so a deadlock cannot be told apart from another
                    ' SQL error by the result.
                    If bIsDeadlock Then
                        Return False 'returns False for deadlock
                    Else
                        Return False
                    End If
                End Try
            Next
            'Commit trx
            Tranx.Commit()
            Return True
        Catch dbEx As SqlException
            'handle exception
            HandleDataException(dbEx, "ExecuteBuffer", bIsDeadlock, SQLcmd)
            ' Reached only for SQL errors outside the per-statement Try, that is from
            ' BeginTransaction or Commit; no Rollback is attempted on this path.
            Return False
        Catch ex
            ' Tranx is still Nothing when BeginTransaction itself failed, for example on a closed
            ' connection, so the Rollback is skipped.
            If Tranx IsNot Nothing Then
                Tranx.Rollback()
            End If
            msg = ". Buffer Contents: "
            ' Lists every buffer entry after its index. Example: the buffer {"A","B"} gives ".
            ' Buffer Contents: 0. A1. B". The value of i names the statement that was running when
            ' the exception was raised.
            For mi = 0 To SQLInputBuffer.GetUpperBound(0)
                msg = msg + CStr(mi) + ". " + SQLInputBuffer(mi)
            Next
            Utility.ErrorMgr(0, "Error: " + ex.ToString + " at Buffer point: " + _
                             CStr(i) + msg, CLASSNAME + "ExecuteBuffer", msConfigUtilAppName)
            Return False
        Finally
            ' Only the last statement attempted is traced, not the whole buffer.
            Utility.LogTrace("NoTransId", "CalrevelIT\" + SQLcmd, True, mdtmDateTimeStartOfLastAction, _
                    msCurrentUserID, msTransIDTemp, msConfigUtilAppName, False)
            If mocmd IsNot Nothing Then
                mocmd = Nothing
            End If
        End Try

    End Function


    '-----------------------------------------------------------------------------------------------------------------
    ''<summary>
    '' ExecuteCmd
    ''</summary>
    Public Overloads Function ExecuteCmd(ByVal SProcName As String, _
                                  ByVal Parameters As String(,), _
                                  ByRef Outcome As String) As Integer
        Dim mocmd As New SqlCommand
        Dim mi As Integer
        Dim rc As Integer

        mdtmDateTimeStartOfLastAction = Now
        Outcome = OUT_OK
        Try
            ' Returns -2 when the connection cannot be opened, -1 on any exception, and otherwise
            ' the row count from ExecuteNonQuery. ExecuteNonQuery itself yields -1 when the
            ' procedure reports no row count, for example under SET NOCOUNT ON, so Outcome = "OK"
            ' is what marks success.
            If Not EstablishConnection(Outcome) Then
                Outcome = "Error Executing Stored Procedure - Could Not Connect to DB " + Outcome
                Return -2
            End If

            With mocmd
                .Connection = moCnn
                .CommandType = CommandType.StoredProcedure
                .CommandText = SProcName
                .Parameters.Clear()
                ' Uses the same name/value layout as the GetDataReader procedure overload, with
                ' every value passed as a String.
                For mi = 0 To Parameters.GetUpperBound(1)
                    mocmd.Parameters.AddWithValue(Parameters(0, mi), _
                                                  CType(Parameters(1, mi), Object))
                Next mi
                rc = .ExecuteNonQuery
                Return rc
            End With
        Catch ex As Exception
            ' Every exception, SqlException included, is handled here through Utility.ErrorMgr.
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.ToString, CLASSNAME + "ExecuteCmd_1", msConfigUtilAppName)
            Return -1
        Finally
            Utility.LogTrace("NoTransId", "CalrevelIT\execute " + SProcName, True, mdtmDateTimeStartOfLastAction, _
                    msCurrentUserID, msTransIDTemp, msConfigUtilAppName, False)
            If mocmd IsNot Nothing Then
                mocmd = Nothing
            End If
            ' Closes and drops the connection after every call, ending any transaction open on it;
            ' work inside a transaction belongs in the ExistTransaction overload.
            Dispose()
        End Try

    End Function

    '-----------------------------------------------------------------------------------------------------------------
    ''<summary>
    '' ExecuteCmd with ExistTransaction parameter
    ''</summary>
    Friend Overloads Function ExecuteCmd(ByVal SProcName As String, _
                                  ByVal Parameters As String(,), _
                                  ByVal ExistTransaction As SqlTransaction, _
                                  ByRef Outcome As String) As Integer

        Dim mocmd As New SqlCommand
        Dim mi As Integer
        Dim rc As Integer
        Dim retval As Boolean
        Dim bIsDeadlock As Boolean

        bIsDeadlock = False
        mdtmDateTimeStartOfLastAction = Now
        Outcome = OUT_OK
        ' Never calls EstablishConnection or Dispose. The command joins ExistTransaction on the
        ' already open moCnn, and both are left for the caller to commit or roll back.
        ' ExistTransaction must belong to moCnn, such as one from GetSQLTransaction, or
        ' ExecuteNonQuery throws.
        Try
            With mocmd
                .Connection = moCnn
                .CommandType = CommandType.StoredProcedure
                .CommandText = SProcName
                .Transaction = ExistTransaction
                .Parameters.Clear()
                For mi = 0 To Parameters.GetUpperBound(1)
                    mocmd.Parameters.AddWithValue(Parameters(0, mi), _
                                                  CType(Parameters(1, mi), Object))
                Next mi
                Try
                    rc = .ExecuteNonQuery

                Catch dbEx As SqlException
                    Outcome = dbEx.Message
                    HandleDataException(dbEx, "ExecuteCmd_2", bIsDeadlock, SProcName)
                    ' Returns -1205 when bIsDeadlock is True after HandleDataException and -1 for
                    ' other SQL errors, so callers can tell a deadlock apart. The value matches
                    ' the SQL Server deadlock error number.
                    If bIsDeadlock Then
                        rc = -1205
                    Else
                        rc = -1
                    End If

                End Try
                ' After a SQL error, rc holds the failure code and Outcome the message. No
                ' rollback is done here; that is left to the transaction's owner.
                Return rc
            End With
        Catch dbEx As SqlException
            ' Reached only for SqlExceptions raised outside the inner Try, and it returns -1
            ' whatever bIsDeadlock says.
            Outcome = dbEx.Message
            HandleDataException(dbEx, "ExecuteCmd_2", bIsDeadlock, SProcName)
            retval = bIsDeadlock
            Return -1
        Catch ex As Exception
            Outcome = ex.Message
            Utility.ErrorMgr(0, ex.ToString, CLASSNAME + "ExecuteCmd_2", msConfigUtilAppName)
            Return -1
        Finally
            Utility.LogTrace("NoTransId", "CalrevelIT\execute " + SProcName, True, mdtmDateTimeStartOfLastAction, _
                    msCurrentUserID, msTransIDTemp, msConfigUtilAppName, False)
            If mocmd IsNot Nothing Then
                mocmd = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Execute Stored Procedure using name value collection as parameter source 
    ''' </summary>
    Public Overloads Function ExecuteCmd(ByVal SProcName As String, _
                               ByVal Parameters As System.Collections.Specialized.NameValueCollection, _
                               ByRef Outcome As String) As Integer
        Dim mocmd As New SqlCommand
        Dim mi As String

        mdtmDateTimeStartOfLastAction = Now
        Outcome = OUT_OK
        Try
            If Not EstablishConnection(Outcome) Then
                Outcome = "Error Executing Stored Procedure - Could Not Connect to DB " + Outcome
                Return -2
            End If

            With mocmd
                .Connection = moCnn
                .CommandType = CommandType.StoredProcedure
                .CommandText = SProcName
                .Parameters.Clear()

                ' For Each over a NameValueCollection yields its keys. Parameters(mi) joins all
                ' values stored under one key with commas, so adding "@Ids" twice with "1" and "2"
                ' sends "1,2". A Nothing collection throws into the general handler.
                For Each mi In Parameters
                    mocmd.Parameters.AddWithValue(mi, CType(Parameters(mi), Object))
                Next
                ' Return codes match the String(,) overload: -2 with no connection, -1 on an
                ' exception, otherwise ExecuteNonQuery's count.
                Return .ExecuteNonQuery
            End With
        Catch ex As Exception
            Outcome = ex.Message
            ' Logs under the "ExecuteCmd_1" label it shares with the String(,) overload.
            Utility.ErrorMgr(0, ex.ToString, CLASSNAME + "ExecuteCmd_1", msConfigUtilAppName)
            Return -1
        Finally
            Utility.LogTrace("NoTransId", "CalrevelIT\execute " + SProcName, True, mdtmDateTimeStartOfLastAction, _
                    msCurrentUserID, msTransIDTemp, msConfigUtilAppName, False)
            If mocmd IsNot Nothing Then
                mocmd = Nothing
            End If
            ' Like the String(,) overload, this closes and drops the connection after each call.
            Dispose()
        End Try

    End Function
#End Region

End Class
