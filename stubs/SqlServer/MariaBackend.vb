' Stand-in for Microsoft SQL Server: the MariaDB side. One client connection has one MariaDB
' connection (MySqlConnector). Runs rewritten T-SQL text and stored procedure calls there
' (CALL name(...) with the procedure's declared parameters, read from
' information_schema.PARAMETERS and cached), and hands back the result sets, the rows affected,
' the output parameter values and the return status.
Imports System.Collections.Concurrent
Imports System.Data
Imports System.Globalization
Imports MySqlConnector

Namespace Calrevel.Stubs.SqlServer

    ''' <summary>A parameter as the client sent it (RPC or sp_executesql).</summary>
    Public Class ClientParam
        Public Name As String            ' as sent, usually with @
        Public TypeInfo As TdsTypeInfo   ' as sent
        Public Value As Object           ' DBNull.Value for NULL
        Public IsOutput As Boolean       ' Output or InputOutput
        Public IsDefault As Boolean      ' "use the default value": sent as NULL
        Public Ordinal As Integer

        Public ReadOnly Property BareName As String
            Get
                Return If(Name, "").TrimStart("@"c)
            End Get
        End Property
    End Class

    Public Class ResultColumn
        Public Name As String
        Public ClrType As Type
        Public Scale As Integer
        Public Plp As Boolean
    End Class

    Public Class ResultSet
        Public Columns As New List(Of ResultColumn)
        Public Rows As New List(Of Object())
    End Class

    ''' <summary>What one request gave back.</summary>
    Public Class ExecOutcome
        Public ResultSets As New List(Of ResultSet)
        Public RowsAffected As Long = -1
        Public ReturnStatus As Integer = 0
        Public OutputValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    End Class

    ''' <summary>A MariaDB error, or one of the stand-in's own, to be sent as a TDS ERROR token.</summary>
    Public Class SqlStandInException
        Inherits Exception
        Public ReadOnly Number As Integer
        Public ReadOnly ProcName As String

        Public Sub New(number As Integer, message As String, Optional procName As String = "")
            MyBase.New(message)
            Me.Number = number
            Me.ProcName = If(procName, "")
        End Sub
    End Class

    Public Class ProcParamInfo
        Public Name As String
        Public Mode As String       ' IN, OUT, INOUT
        Public DataType As String   ' lower case: int, varchar, decimal, datetime ...
        Public Ordinal As Integer
    End Class

    Public Class ProcInfo
        Public Name As String
        Public Params As New List(Of ProcParamInfo)
    End Class

    Public Class MariaBackend
        Implements IDisposable

        Private Shared ReadOnly ProcCache As New ConcurrentDictionary(Of String, ProcInfo)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _conn As MySqlConnection
        Private ReadOnly _log As Action(Of String)
        Private _inTransaction As Boolean

        Public Sub New(connectionString As String, log As Action(Of String))
            _log = log
            Dim csb As New MySqlConnectionStringBuilder(connectionString)
            csb.SslMode = MySqlSslMode.None
            csb.AllowUserVariables = True
            csb.GuidFormat = MySqlGuidFormat.None
            csb.ConvertZeroDateTime = True
            csb.Pooling = False
            csb.AllowPublicKeyRetrieval = True
            csb.UseAffectedRows = False
            csb.DefaultCommandTimeout = 120
            csb.CharacterSet = "utf8mb4"
            _conn = New MySqlConnection(csb.ConnectionString)
            _conn.Open()
            ApplySessionSettings()
        End Sub

        Private Sub ApplySessionSettings()
            ' SQL Server's default isolation level.
            Exec("SET SESSION TRANSACTION ISOLATION LEVEL READ COMMITTED")
            ' A lock wait ends (error 1222) before SqlClient's default command timeout of 30 s.
            Exec("SET SESSION innodb_lock_wait_timeout = 25")
        End Sub

        ''' <summary>sp_reset_connection: a pooled connection goes to a new user. MariaDB's reset rolls back an
        ''' open transaction and drops temporary tables and user variables, as SQL Server's does.</summary>
        Public Sub ResetSession()
            Try
                _conn.ResetConnectionAsync().GetAwaiter().GetResult()
            Catch ex As Exception
                _log("reset: " & ex.Message)
                Try
                    Exec("ROLLBACK")
                Catch
                End Try
            End Try
            _inTransaction = False
            ApplySessionSettings()
        End Sub

        Public ReadOnly Property Database As String
            Get
                Return _conn.Database
            End Get
        End Property

        Public ReadOnly Property InTransaction As Boolean
            Get
                Return _inTransaction
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                If _inTransaction Then Exec("ROLLBACK")
            Catch
            End Try
            _conn.Dispose()
        End Sub

        Private _current As MySqlCommand

        ''' <summary>Cancels the query that runs now, if any (KILL QUERY on a connection of its own).</summary>
        Public Sub CancelCurrent()
            Dim c = _current
            If c Is Nothing Then Return
            Try
                c.Cancel()
            Catch ex As Exception
                _log("cancel failed: " & ex.Message)
            End Try
        End Sub

        Private Sub Exec(sql As String)
            Using cmd As New MySqlCommand(sql, _conn)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ' ------------------------------------------------------------- transactions

        Public Sub BeginTransaction(isolation As String)
            Try
                ' A BEGIN while a transaction is already open commits that transaction and then
                ' starts a fresh one. SQL Server nests instead: it raises @@TRANCOUNT and commits
                ' nothing until the outermost COMMIT.
                If _inTransaction Then Exec("COMMIT")
                If Not String.IsNullOrEmpty(isolation) Then Exec("SET TRANSACTION ISOLATION LEVEL " & isolation)
                Exec("START TRANSACTION")
                _inTransaction = True
            Catch ex As MySqlException
                Throw ToStandIn(ex, "")
            End Try
        End Sub

        Public Sub CommitTransaction()
            Try
                Exec("COMMIT")
            Catch ex As MySqlException
                Throw ToStandIn(ex, "")
            Finally
                _inTransaction = False
            End Try
        End Sub

        Public Sub RollbackToSavepoint(name As String)
            Try
                Exec("ROLLBACK TO SAVEPOINT `" & name.Replace("`", "") & "`")
            Catch ex As MySqlException
                Throw ToStandIn(ex, "")
            End Try
        End Sub

        Public Sub RollbackTransaction()
            Try
                Exec("ROLLBACK")
            Catch ex As MySqlException
                Throw ToStandIn(ex, "")
            Finally
                _inTransaction = False
            End Try
        End Sub

        ''' <summary>Notes transaction statements in text that the stand-in passes to MariaDB as they are.</summary>
        Public Sub NoteTransactionText(rewritten As String)
            Dim t = rewritten.Trim().TrimEnd(";"c).Trim().ToUpperInvariant()
            If t = "START TRANSACTION" OrElse t = "BEGIN" Then _inTransaction = True
            If t = "COMMIT" OrElse t = "ROLLBACK" Then _inTransaction = False
        End Sub

        ''' <summary>A deadlock makes MariaDB roll the whole transaction back.</summary>
        Public Function TransactionLostBy(ex As SqlStandInException) As Boolean
            If _inTransaction AndAlso ex.Number = 1205 Then
                _inTransaction = False
                Return True
            End If
            Return False
        End Function

        ' ------------------------------------------------------------- errors

        Public Shared Function ToStandIn(ex As MySqlException, procName As String) As SqlStandInException
            Dim number = ex.Number
            Select Case number
                Case 1213 : number = 1205          ' deadlock: SQL Server's number, which the callers test for
                Case 1205 : number = 1222          ' lock wait timeout: SQL Server's "lock request time out period exceeded"
                Case 1644 : number = 50000         ' SIGNAL from a procedure, like RAISERROR
                Case 0 : number = 50000
            End Select
            Return New SqlStandInException(number, ex.Message, procName)
        End Function

        ' ------------------------------------------------------------- text

        ''' <summary>Runs (already rewritten) SQL text with named parameters (@name).</summary>
        Public Function ExecuteText(sql As String, params As IList(Of ClientParam)) As ExecOutcome
            Dim outcome As New ExecOutcome()
            Try
                Using cmd As New MySqlCommand(sql, _conn)
                    If params IsNot Nothing Then
                        For Each p In params
                            Dim name = "@" & p.BareName
                            If cmd.Parameters.Contains(name) Then Continue For
                            cmd.Parameters.AddWithValue(name, ToMariaValue(p.Value))
                        Next
                    End If
                    ReadAll(cmd, outcome)
                End Using
            Catch ex As MySqlException
                Throw ToStandIn(ex, "")
            End Try
            If params IsNot Nothing Then
                For Each p In params
                    ' Output parameters of a text batch come back with the values the client sent,
                    ' not with values the batch assigned. SQL Server's sp_executesql returns the
                    ' values that the statement set.
                    If p.IsOutput Then outcome.OutputValues(p.BareName) = p.Value
                Next
            End If
            Return outcome
        End Function

        Private Shared Function ToMariaValue(v As Object) As Object
            If v Is Nothing Then Return DBNull.Value
            Return v
        End Function

        Private Sub ReadAll(cmd As MySqlCommand, outcome As ExecOutcome)
            _current = cmd
            Try
                ReadAllOf(cmd, outcome)
            Finally
                _current = Nothing
            End Try
        End Sub

        Private Sub ReadAllOf(cmd As MySqlCommand, outcome As ExecOutcome)
            Using r = cmd.ExecuteReader()
                Do
                    If r.FieldCount > 0 Then outcome.ResultSets.Add(ReadResultSet(r))
                Loop While r.NextResult()
                outcome.RowsAffected = r.RecordsAffected
            End Using
        End Sub

        ''' <summary>Reads one result set and chooses the type each column is sent in.</summary>
        Private Function ReadResultSet(r As MySqlDataReader) As ResultSet
            Dim rs As New ResultSet()
            Dim n = r.FieldCount
            Dim schema As DataTable = Nothing
            Try
                schema = r.GetSchemaTable()
            Catch
            End Try
            Dim computed(n - 1) As Boolean
            Dim typeNames(n - 1) As String
            Dim sizes(n - 1) As Long
            For i = 0 To n - 1
                Dim col As New ResultColumn With {.Name = r.GetName(i)}
                Dim ft = r.GetFieldType(i)
                typeNames(i) = If(r.GetDataTypeName(i), "").ToUpperInvariant()
                If schema IsNot Nothing AndAlso i < schema.Rows.Count Then
                    Dim srow = schema.Rows(i)
                    computed(i) = String.IsNullOrEmpty(TryCast(If(TypeOf srow("BaseTableName") Is DBNull, Nothing, srow("BaseTableName")), String))
                    If Not TypeOf srow("ColumnSize") Is DBNull Then sizes(i) = Convert.ToInt64(srow("ColumnSize"))
                    If Not TypeOf srow("NumericScale") Is DBNull Then col.Scale = Convert.ToInt32(srow("NumericScale"))
                End If
                col.ClrType = ChooseType(ft, typeNames(i), sizes(i))
                If col.ClrType Is GetType(String) AndAlso sizes(i) > 4000 Then col.Plp = True
                If col.ClrType Is GetType(Byte()) AndAlso sizes(i) > 8000 Then col.Plp = True
                rs.Columns.Add(col)
            Next
            While r.Read()
                Dim row(n - 1) As Object
                For i = 0 To n - 1
                    Dim v As Object
                    Try
                        v = r.GetValue(i)
                    Catch ex As InvalidCastException
                        v = r.GetString(i)
                    End Try
                    row(i) = ConvertForColumn(v, rs.Columns(i))
                Next
                rs.Rows.Add(row)
            End While
            ' Computed whole numbers (COUNT(*), SUM of int) are int in SQL Server: send them as Int32 where every value fits.
            For i = 0 To n - 1
                Dim col = rs.Columns(i)
                Dim narrow = False
                If computed(i) AndAlso col.ClrType Is GetType(Long) Then narrow = True
                If computed(i) AndAlso col.ClrType Is GetType(Decimal) AndAlso col.Scale = 0 Then narrow = True
                If narrow Then
                    For Each row In rs.Rows
                        If row(i) Is DBNull.Value Then Continue For
                        Dim d = Convert.ToDecimal(row(i))
                        If d <> Decimal.Truncate(d) OrElse d > Integer.MaxValue OrElse d < Integer.MinValue Then narrow = False : Exit For
                    Next
                End If
                If narrow Then
                    col.ClrType = GetType(Integer)
                    For Each row In rs.Rows
                        If row(i) IsNot DBNull.Value Then row(i) = Convert.ToInt32(row(i))
                    Next
                End If
                ' Long text found in the rows: send the column as nvarchar(max).
                If col.ClrType Is GetType(String) AndAlso Not col.Plp Then
                    For Each row In rs.Rows
                        Dim s = TryCast(row(i), String)
                        If s IsNot Nothing AndAlso s.Length > 4000 Then col.Plp = True : Exit For
                    Next
                End If
                If col.ClrType Is GetType(Byte()) AndAlso Not col.Plp Then
                    For Each row In rs.Rows
                        Dim b = TryCast(row(i), Byte())
                        If b IsNot Nothing AndAlso b.Length > 8000 Then col.Plp = True : Exit For
                    Next
                End If
            Next
            Return rs
        End Function

        Private Shared Function ChooseType(ft As Type, typeName As String, size As Long) As Type
            If ft Is GetType(Boolean) Then Return GetType(Boolean)
            If typeName = "BIT" Then Return If(size <= 1, GetType(Boolean), GetType(Long))
            If ft Is GetType(SByte) OrElse ft Is GetType(Byte) OrElse ft Is GetType(Short) OrElse ft Is GetType(UShort) OrElse ft Is GetType(Integer) Then Return GetType(Integer)
            If ft Is GetType(UInteger) OrElse ft Is GetType(Long) OrElse ft Is GetType(ULong) Then Return GetType(Long)
            If ft Is GetType(Single) OrElse ft Is GetType(Double) Then Return GetType(Double)
            If ft Is GetType(Decimal) Then Return GetType(Decimal)
            If ft Is GetType(DateTime) OrElse ft Is GetType(DateTimeOffset) Then Return GetType(DateTime)
            If ft Is GetType(TimeSpan) Then Return GetType(TimeSpan)
            If ft Is GetType(Byte()) Then Return GetType(Byte())
            If ft Is GetType(Guid) Then Return GetType(Guid)
            Return GetType(String)
        End Function

        Private Shared Function ConvertForColumn(v As Object, col As ResultColumn) As Object
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
            Dim t = col.ClrType
            If t Is GetType(Integer) Then Return Convert.ToInt32(v)
            If t Is GetType(Long) Then Return Convert.ToInt64(v)
            If t Is GetType(Boolean) Then Return ToBool(v)
            If t Is GetType(Double) Then Return Convert.ToDouble(v)
            If t Is GetType(Decimal) Then Return Convert.ToDecimal(v)
            If t Is GetType(DateTime) Then
                Dim d = ToDate(v)
                If d < BaseDate1900.AddYears(-147) Then d = BaseDate1900   ' MariaDB's zero date: SQL Server's empty date
                Return d
            End If
            If t Is GetType(TimeSpan) Then Return v
            If t Is GetType(Byte()) Then Return v
            If t Is GetType(Guid) Then Return v
            Return ToText(v)
        End Function

        ' ------------------------------------------------------------- procedures

        Public Shared Sub ForgetProcedures()
            ProcCache.Clear()
        End Sub

        Private Function GetProc(name As String) As ProcInfo
            Dim key = _conn.Database & "." & name
            Dim info As ProcInfo = Nothing
            If ProcCache.TryGetValue(key, info) Then Return info
            Dim realName As String = Nothing
            Using cmd As New MySqlCommand("SELECT ROUTINE_NAME FROM information_schema.ROUTINES WHERE ROUTINE_SCHEMA = DATABASE() AND ROUTINE_TYPE = 'PROCEDURE' AND ROUTINE_NAME = @n", _conn)
                cmd.Parameters.AddWithValue("@n", name)
                Dim o = cmd.ExecuteScalar()
                If o Is Nothing OrElse TypeOf o Is DBNull Then Return Nothing
                realName = CStr(o)
            End Using
            info = New ProcInfo With {.Name = realName}
            Using cmd As New MySqlCommand("SELECT PARAMETER_NAME, PARAMETER_MODE, DATA_TYPE, ORDINAL_POSITION FROM information_schema.PARAMETERS " &
                                          "WHERE SPECIFIC_SCHEMA = DATABASE() AND ROUTINE_TYPE = 'PROCEDURE' AND SPECIFIC_NAME = @n AND ORDINAL_POSITION > 0 ORDER BY ORDINAL_POSITION", _conn)
                cmd.Parameters.AddWithValue("@n", realName)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        info.Params.Add(New ProcParamInfo With {
                            .Name = r.GetString(0),
                            .Mode = r.GetString(1).ToUpperInvariant(),
                            .DataType = r.GetString(2).ToLowerInvariant(),
                            .Ordinal = Convert.ToInt32(r.GetValue(3))})
                    End While
                End Using
            End Using
            ProcCache(key) = info
            Return info
        End Function

        ''' <summary>Runs a stored procedure by name: CALL name(...) with the declared parameters.</summary>
        Public Function ExecuteProcedure(procName As String, params As IList(Of ClientParam)) As ExecOutcome
            Try
                Return ExecuteProcedureOnce(procName, params)
            Catch ex As MySqlException When ex.Number = 1305 OrElse ex.Number = 1318
                ' The procedure was dropped or re-created since it was cached: read it again once.
                ProcCache.Clear()
                Try
                    Return ExecuteProcedureOnce(procName, params)
                Catch ex2 As MySqlException
                    Throw ToStandIn(ex2, procName)
                End Try
            Catch ex As SqlStandInException When ex.Number = 8145
                ProcCache.Clear()
                Try
                    Return ExecuteProcedureOnce(procName, params)
                Catch ex2 As MySqlException
                    Throw ToStandIn(ex2, procName)
                End Try
            Catch ex As MySqlException
                Throw ToStandIn(ex, procName)
            End Try
        End Function

        Private Function ExecuteProcedureOnce(procName As String, params As IList(Of ClientParam)) As ExecOutcome
            Dim info = GetProc(procName)
            If info Is Nothing Then
                Throw New SqlStandInException(2812, "Could not find stored procedure '" & procName & "'.", procName)
            End If
            Dim byName As New Dictionary(Of String, ClientParam)(StringComparer.OrdinalIgnoreCase)
            For Each p In params
                If p.BareName = "" Then Continue For
                If Not info.Params.Any(Function(d) String.Equals(d.Name, p.BareName, StringComparison.OrdinalIgnoreCase)) Then
                    Throw New SqlStandInException(8145, p.Name & " is not a parameter for procedure " & info.Name & ".", info.Name)
                End If
                byName(p.BareName) = p
            Next
            ' Parameters sent without names bind by position, as in SQL Server.
            Dim unnamed = params.Where(Function(p) p.BareName = "").ToList()
            ' Unnamed arguments are dropped without error when they go beyond the declared
            ' parameter count or when their position is already bound by name. SQL Server rejects
            ' a call with too many arguments.
            For i = 0 To Math.Min(unnamed.Count, info.Params.Count) - 1
                If Not byName.ContainsKey(info.Params(i).Name) Then byName(info.Params(i).Name) = unnamed(i)
            Next

            Dim outcome As New ExecOutcome()
            Dim args As New List(Of String)
            Dim presets As New List(Of String)
            Dim outVars As New List(Of KeyValuePair(Of String, String))   ' procedure parameter name, user variable
            Using cmd As New MySqlCommand()
                cmd.Connection = _conn
                Using pre As New MySqlCommand()
                    pre.Connection = _conn
                    For i = 0 To info.Params.Count - 1
                        Dim d = info.Params(i)
                        Dim cp As ClientParam = Nothing
                        byName.TryGetValue(d.Name, cp)
                        If d.Mode = "IN" Then
                            ' An input parameter that is missing or sent as DEFAULT becomes NULL
                            ' here. SQL Server uses the parameter's declared default, and it
                            ' raises an error when a parameter without a default is not supplied.
                            If cp Is Nothing OrElse cp.IsDefault Then
                                args.Add("NULL")
                            Else
                                Dim pn = "@p" & i
                                cmd.Parameters.AddWithValue(pn, ConvertToDeclared(cp.Value, d.DataType))
                                args.Add(pn)
                            End If
                        Else
                            Dim var = "@__out" & i
                            If d.Mode = "INOUT" AndAlso cp IsNot Nothing AndAlso Not cp.IsDefault Then
                                Dim pn = "@p" & i
                                pre.Parameters.AddWithValue(pn, ConvertToDeclared(cp.Value, d.DataType))
                                presets.Add("SET " & var & " = " & pn)
                            Else
                                presets.Add("SET " & var & " = NULL")
                            End If
                            args.Add(var)
                            outVars.Add(New KeyValuePair(Of String, String)(d.Name, var))
                        End If
                    Next
                    If presets.Count > 0 Then
                        pre.CommandText = String.Join("; ", presets)
                        pre.ExecuteNonQuery()
                    End If
                End Using
                cmd.CommandText = "CALL `" & info.Name.Replace("`", "``") & "`(" & String.Join(", ", args) & ")"
                ReadAll(cmd, outcome)
            End Using
            If outVars.Count > 0 Then
                Using sel As New MySqlCommand("SELECT " & String.Join(", ", outVars.Select(Function(kv) kv.Value)), _conn)
                    Using r = sel.ExecuteReader()
                        If r.Read() Then
                            For i = 0 To outVars.Count - 1
                                Dim v As Object
                                Try
                                    v = r.GetValue(i)
                                Catch ex As InvalidCastException
                                    v = r.GetString(i)
                                End Try
                                If TypeOf v Is Byte() Then v = Text.Encoding.UTF8.GetString(DirectCast(v, Byte()))
                                outcome.OutputValues(outVars(i).Key) = v
                            Next
                        End If
                    End Using
                End Using
            End If
            Dim rv As Object = Nothing
            ' The return status comes from an output parameter named RETURN_VALUE. It stays 0 when
            ' the procedure has no such parameter or its value does not convert to an integer. SQL
            ' Server takes the status from the procedure's RETURN statement.
            If outcome.OutputValues.TryGetValue("RETURN_VALUE", rv) AndAlso rv IsNot Nothing AndAlso Not TypeOf rv Is DBNull Then
                Try
                    outcome.ReturnStatus = Convert.ToInt32(rv, CultureInfo.InvariantCulture)
                Catch
                    outcome.ReturnStatus = 0
                End Try
            End If
            ' A parameter the client wants back but that the procedure takes only as input comes back as sent.
            For Each p In params
                ' SQL Server rejects a call that asks for output from a parameter not declared as
                ' OUTPUT. Here the call goes ahead and the value is echoed back.
                If p.IsOutput AndAlso Not outcome.OutputValues.ContainsKey(p.BareName) Then outcome.OutputValues(p.BareName) = p.Value
            Next
            Return outcome
        End Function

        ''' <summary>SQL Server's implicit conversions of a value to a procedure parameter's declared type.</summary>
        Public Shared Function ConvertToDeclared(v As Object, dataType As String) As Object
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
            Select Case dataType
                Case "tinyint", "smallint", "mediumint", "int", "integer", "bigint", "bit", "year"
                    If TypeOf v Is String Then
                        Dim s = DirectCast(v, String).Trim()
                        If s = "" Then Return 0L
                        ' The strings true and false become 1 and 0 for every integer type here.
                        ' SQL Server accepts them only for bit and fails the conversion for int
                        ' and the other integer types.
                        If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return 1L
                        If s.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return 0L
                        Dim l As Long
                        If Long.TryParse(s, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, l) Then Return l
                        Dim dec As Decimal
                        ' Text with a fraction, such as "2.5", sent for an integer parameter is
                        ' handed on as a Decimal. SQL Server fails to convert such a varchar to
                        ' int.
                        If Decimal.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, dec) Then Return dec
                        Return v
                    End If
                    If TypeOf v Is Boolean Then Return If(DirectCast(v, Boolean), 1L, 0L)
                    Return v
                Case "decimal", "numeric", "float", "double", "real"
                    If TypeOf v Is String Then
                        Dim s = DirectCast(v, String).Trim()
                        ' An empty string becomes 0 for decimal and numeric parameters as well as
                        ' float. SQL Server gives 0 only for float and fails the conversion of an
                        ' empty string to decimal or numeric.
                        If s = "" Then Return 0D
                        Dim dec As Decimal
                        If Decimal.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, dec) Then Return dec
                        Dim dbl As Double
                        If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, dbl) Then Return dbl
                        Return v
                    End If
                    If TypeOf v Is Boolean Then Return If(DirectCast(v, Boolean), 1D, 0D)
                    Return v
                Case "date", "datetime", "timestamp"
                    If TypeOf v Is String Then
                        Dim s = DirectCast(v, String).Trim()
                        If s = "" Then Return BaseDate1900
                        Dim dt As DateTime
                        If DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then Return dt
                        If DateTime.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, dt) Then Return dt
                        If DateTime.TryParseExact(s, {"yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then Return dt
                        Return v
                    End If
                    Return v
                Case "char", "varchar", "text", "tinytext", "mediumtext", "longtext", "enum", "set"
                    If TypeOf v Is String Then Return v
                    Return ToText(v)
                Case Else
                    Return v
            End Select
        End Function

    End Class

End Namespace
