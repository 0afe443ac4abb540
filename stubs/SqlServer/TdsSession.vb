' Stand-in for Microsoft SQL Server: one client connection. Speaks TDS 7.4 as Mono's
' System.Data.SqlClient does: pre-login (no encryption), login7, SQL batches, RPC calls (stored
' procedures by name, sp_executesql), transaction manager requests and attention; answers with
' result sets, return status, output values, DONE tokens, ENVCHANGE and ERROR tokens.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

Namespace Calrevel.Stubs.SqlServer

    Public Class TdsSession

        ' tokens
        Private Const TOK_COLMETADATA As Byte = &H81
        Private Const TOK_ROW As Byte = &HD1
        Private Const TOK_RETURNSTATUS As Byte = &H79
        Private Const TOK_RETURNVALUE As Byte = &HAC
        Private Const TOK_ERROR As Byte = &HAA
        Private Const TOK_INFO As Byte = &HAB
        Private Const TOK_LOGINACK As Byte = &HAD
        Private Const TOK_ENVCHANGE As Byte = &HE3
        Private Const TOK_DONE As Byte = &HFD
        Private Const TOK_DONEPROC As Byte = &HFE
        Private Const TOK_DONEINPROC As Byte = &HFF

        Private Const DONE_FINAL As Integer = &H0
        Private Const DONE_MORE As Integer = &H1
        Private Const DONE_ERROR As Integer = &H2
        Private Const DONE_INXACT As Integer = &H4
        Private Const DONE_COUNT As Integer = &H10
        Private Const DONE_ATTN As Integer = &H20

        Private Const CMD_SELECT As Integer = &HC1
        Private Const CMD_INSERT As Integer = &HC3
        Private Const CMD_EXECUTE As Integer = &HE0

        Private Const SERVER_NAME As String = "CALREVEL-SQL-STANDIN"

        Private Shared _nextSpid As Integer = 50

        Private ReadOnly _client As TcpClient
        Private ReadOnly _stream As NetworkStream
        Private ReadOnly _settings As Settings
        Private ReadOnly _spid As Integer
        Private _packetSize As Integer = 4096
        Private _backend As MariaBackend
        Private _database As String = ""
        Private _txnDescriptor As Long = 0
        Private _txnCounter As Long = 0

        Public Sub New(client As TcpClient, settings As Settings)
            _client = client
            _client.NoDelay = True
            _stream = client.GetStream()
            _settings = settings
            _spid = Threading.Interlocked.Increment(_nextSpid)
        End Sub

        Private Sub Log(msg As String)
            Program.Log("[spid " & _spid & "] " & msg)
        End Sub

        Private Sub Trace(msg As String)
            If _settings.Trace Then Log(msg)
        End Sub

        Public Sub Run()
            Try
                Do
                    Dim msg As TdsMessage
                    If _backend Is Nothing Then
                        msg = ReadMessage(_stream)   ' pre-login and login, before the reader thread starts
                    Else
                        msg = NextMessage()
                    End If
                    If msg Is Nothing Then Exit Do
                    Select Case msg.PacketType
                        Case PKT_PRELOGIN
                            HandlePreLogin(msg.Payload)
                        Case PKT_LOGIN7
                            If Not HandleLogin(msg.Payload) Then Exit Do
                            Dim reader As New Threading.Thread(AddressOf ReaderLoop)
                            reader.IsBackground = True
                            reader.Start()
                        Case PKT_SQLBATCH, PKT_RPC, PKT_TRANSMGR
                            If _backend Is Nothing Then
                                Dim w As New TdsWriter()
                                WriteError(w, 18456, 1, 14, "Login required before requests.", "")
                                WriteDone(w, TOK_DONE, DONE_ERROR, 0, 0)
                                Send(w)
                                Exit Do
                            End If
                            If (msg.FirstStatus And (STATUS_RESETCONNECTION Or STATUS_RESETCONNECTIONSKIPTRAN)) <> 0 Then ResetConnection(msg.FirstStatus)
                            RunWatched(msg)
                        Case PKT_ATTENTION
                            Dim w As New TdsWriter()
                            WriteDone(w, TOK_DONE, DONE_ATTN, 0, 0)
                            Send(w)
                        Case Else
                            Log("packet type " & msg.PacketType & " is not supported; closing")
                            Exit Do
                    End Select
                Loop
            Catch ex As IOException
                Trace("connection ended: " & ex.Message)
            Catch ex As Exception
                Log("connection failed: " & ex.ToString())
            Finally
                Try
                    If _backend IsNot Nothing Then _backend.Dispose()
                Catch
                End Try
                _client.Close()
            End Try
        End Sub

        Private Sub Send(w As TdsWriter)
            If _deferReply Then
                _reply = w
                Return
            End If
            WriteMessage(_stream, PKT_REPLY, w.ToArray(), _packetSize, _spid)
        End Sub

        ' ------------------------------------------------------------------ attention during a request

        Private _deferReply As Boolean
        Private _reply As TdsWriter
        Private _attention As Boolean
        Private _executing As Boolean
        Private ReadOnly _inbox As New Concurrent.BlockingCollection(Of TdsMessage)()

        ''' <summary>Reads the client's messages on a thread of its own, so that an attention (the client's
        ''' cancel) that comes while a request runs can cancel the MariaDB query.</summary>
        Private Sub ReaderLoop()
            Try
                Do
                    Dim msg = ReadMessage(_stream)
                    If msg Is Nothing Then Exit Do
                    If msg.PacketType = PKT_ATTENTION AndAlso Threading.Volatile.Read(_executing) Then
                        Trace("attention: cancelling the running query")
                        _attention = True
                        _backend.CancelCurrent()
                        Continue Do
                    End If
                    _inbox.Add(msg)
                Loop
            Catch ex As Exception
                Trace("connection read ended: " & ex.Message)
            Finally
                _inbox.CompleteAdding()
            End Try
        End Sub

        Private Function NextMessage() As TdsMessage
            Dim msg As TdsMessage = Nothing
            If _inbox.TryTake(msg, Threading.Timeout.Infinite) Then Return msg
            Return Nothing
        End Function

        ''' <summary>Runs a request; when an attention came meanwhile, the answer is DONE(ATTN) alone.</summary>
        Private Sub RunWatched(msg As TdsMessage)
            _attention = False
            _reply = Nothing
            _deferReply = True
            Threading.Volatile.Write(_executing, True)
            Try
                Select Case msg.PacketType
                    Case PKT_SQLBATCH : HandleBatch(msg.Payload)
                    Case PKT_RPC : HandleRpc(msg.Payload)
                    Case PKT_TRANSMGR : HandleTransaction(msg.Payload)
                End Select
            Finally
                Threading.Volatile.Write(_executing, False)
                _deferReply = False
            End Try
            If _attention Then
                Dim w As New TdsWriter()
                WriteDone(w, TOK_DONE, DONE_ATTN, 0, 0)
                Send(w)
            ElseIf _reply IsNot Nothing Then
                Send(_reply)
            End If
            _reply = Nothing
        End Sub

        ' ------------------------------------------------------------------ pre-login and login

        Private Sub HandlePreLogin(payload As Byte())
            ' Options: VERSION, ENCRYPTION (not supported, so nothing is encrypted), INSTOPT, THREADID, MARS (off).
            Dim opts As New List(Of KeyValuePair(Of Byte, Byte()))
            ' The client's pre-login payload is never read, so every client gets the same fixed
            ' option list. SQL Server reads the client's options and can agree to TLS encryption
            ' and MARS; here both stay off whatever the client asks.
            opts.Add(New KeyValuePair(Of Byte, Byte())(0, New Byte() {11, 0, &HC, &H38, 0, 0}))
            opts.Add(New KeyValuePair(Of Byte, Byte())(1, New Byte() {2}))
            opts.Add(New KeyValuePair(Of Byte, Byte())(2, New Byte() {0}))
            opts.Add(New KeyValuePair(Of Byte, Byte())(3, New Byte() {}))
            opts.Add(New KeyValuePair(Of Byte, Byte())(4, New Byte() {0}))
            Dim w As New TdsWriter()
            Dim offset = opts.Count * 5 + 1
            For Each o In opts
                w.WriteByte(o.Key)
                w.WriteUInt16BE(offset)
                w.WriteUInt16BE(o.Value.Length)
                offset += o.Value.Length
            Next
            w.WriteByte(&HFF)
            For Each o In opts
                w.WriteBytes(o.Value)
            Next
            Send(w)
        End Sub

        Private Function ReadLoginString(r As TdsReader, fieldOffset As Integer) As String
            r.Position = fieldOffset
            Dim ib = r.ReadUInt16()
            Dim cch = r.ReadUInt16()
            If cch = 0 Then Return ""
            r.Position = ib
            Return r.ReadUnicode(cch)
        End Function

        Private Function HandleLogin(payload As Byte()) As Boolean
            Dim r As New TdsReader(payload)
            r.Position = 8
            Dim requested = r.ReadInt32()
            If requested >= 512 AndAlso requested <= 32767 Then _packetSize = requested
            ' The password field of LOGIN7 is never read, so any user name logs in once MariaDB is
            ' reachable. SQL Server checks the credentials and refuses a bad login with error
            ' 18456.
            Dim user = ReadLoginString(r, 40)
            Dim appName = ReadLoginString(r, 48)
            Dim database = ReadLoginString(r, 68)
            Trace("login user=" & user & " app=" & appName & " database=" & database & " packet=" & _packetSize)
            Dim w As New TdsWriter()
            Try
                _backend = New MariaBackend(_settings.MariaDb, AddressOf Log)
            Catch ex As Exception
                Log("cannot reach MariaDB: " & ex.Message)
                WriteError(w, 18456, 1, 14, "Login failed for user '" & user & "'. (the SQL Server stand-in cannot reach MariaDB: " & ex.Message & ")", "")
                WriteDone(w, TOK_DONE, DONE_ERROR, 0, 0)
                Send(w)
                Return False
            End Try
            _database = If(database <> "", database, _backend.Database)
            WriteEnvChangeText(w, 1, _database, "master")
            WriteEnvChangeBytes(w, 7, DefaultCollation, New Byte() {})
            WriteEnvChangeText(w, 2, "us_english", "")
            ' LOGINACK
            Dim ack As New TdsWriter()
            ack.WriteByte(1)
            ' These version bytes are sent unchanged whatever version the client's LOGIN7 asked
            ' for. SQL Server answers with the version it agreed on with that client.
            ack.WriteBytes(New Byte() {&H74, 0, 0, 4})
            ack.WriteBVarChar("Microsoft SQL Server")
            ack.WriteBytes(New Byte() {11, 0, &HC, &H38})
            w.WriteByte(TOK_LOGINACK)
            w.WriteUInt16(ack.Length)
            w.WriteBytes(ack.ToArray())
            WriteEnvChangeText(w, 4, _packetSize.ToString(), "4096")
            WriteDone(w, TOK_DONE, DONE_FINAL, 0, 0)
            Send(w)
            Return True
        End Function

        Private Sub ResetConnection(status As Byte)
            ' sp_reset_connection: a pooled connection is handed to a new user (the skip-transaction form keeps the transaction).
            If (status And STATUS_RESETCONNECTION) <> 0 Then
                Try
                    _backend.ResetSession()
                Catch ex As Exception
                    Log("reset: " & ex.Message)
                End Try
                _txnDescriptor = 0
            End If
        End Sub

        ' ------------------------------------------------------------------ tokens

        Private Sub WriteEnvChangeText(w As TdsWriter, type As Integer, newValue As String, oldValue As String)
            Dim body As New TdsWriter()
            body.WriteByte(type)
            body.WriteBVarChar(newValue)
            body.WriteBVarChar(oldValue)
            w.WriteByte(TOK_ENVCHANGE)
            w.WriteUInt16(body.Length)
            w.WriteBytes(body.ToArray())
        End Sub

        Private Sub WriteEnvChangeBytes(w As TdsWriter, type As Integer, newValue As Byte(), oldValue As Byte())
            Dim body As New TdsWriter()
            body.WriteByte(type)
            body.WriteByte(newValue.Length)
            body.WriteBytes(newValue)
            body.WriteByte(oldValue.Length)
            body.WriteBytes(oldValue)
            w.WriteByte(TOK_ENVCHANGE)
            w.WriteUInt16(body.Length)
            w.WriteBytes(body.ToArray())
        End Sub

        Private Sub WriteDone(w As TdsWriter, token As Byte, status As Integer, curCmd As Integer, count As Long)
            If _backend IsNot Nothing AndAlso _backend.InTransaction Then status = status Or DONE_INXACT
            w.WriteByte(token)
            w.WriteUInt16(status)
            w.WriteUInt16(curCmd)
            w.WriteInt64(count)
        End Sub

        Private Sub WriteError(w As TdsWriter, number As Integer, state As Integer, severity As Integer, message As String, procName As String)
            Dim body As New TdsWriter()
            body.WriteInt32(number)
            body.WriteByte(state)
            body.WriteByte(severity)
            body.WriteUSVarChar(message)
            body.WriteBVarChar(SERVER_NAME)
            body.WriteBVarChar(If(procName, ""))
            ' The line number is always 1, and callers here always pass state 1. SQL Server
            ' reports the line of the batch or procedure where the error arose, and the state that
            ' belongs to the error.
            body.WriteInt32(1)
            w.WriteByte(TOK_ERROR)
            w.WriteUInt16(body.Length)
            w.WriteBytes(body.ToArray())
        End Sub

        Private Sub WriteResultSet(w As TdsWriter, rs As ResultSet, inProc As Boolean)
            Dim types As New List(Of TdsTypeInfo)
            w.WriteByte(TOK_COLMETADATA)
            w.WriteUInt16(rs.Columns.Count)
            For Each c In rs.Columns
                Dim ti = TypeInfoFor(c.ClrType, c.Scale, c.Plp)
                types.Add(ti)
                w.WriteUInt32(0)          ' user type
                ' Every column is marked nullable whatever the data holds. SQL Server reports each
                ' column's own nullability, which the client can see in the schema.
                w.WriteUInt16(&H9)        ' nullable, read/write unknown
                WriteTypeInfo(w, ti)
                w.WriteBVarChar(c.Name)
            Next
            For Each row In rs.Rows
                w.WriteByte(TOK_ROW)
                For i = 0 To types.Count - 1
                    WriteValue(w, types(i), row(i))
                Next
            Next
            WriteDone(w, If(inProc, TOK_DONEINPROC, TOK_DONE), DONE_MORE Or DONE_COUNT, CMD_SELECT, rs.Rows.Count)
        End Sub

        Private Sub WriteFailure(w As TdsWriter, ex As Exception, token As Byte)
            Dim sx = TryCast(ex, SqlStandInException)
            Dim number = If(sx IsNot Nothing, sx.Number, 50000)
            Dim procName = If(sx IsNot Nothing, sx.ProcName, "")
            WriteError(w, number, 1, 16, ex.Message, procName)
            If sx IsNot Nothing AndAlso _backend.TransactionLostBy(sx) Then
                Dim old = BitConverter.GetBytes(_txnDescriptor)
                _txnDescriptor = 0
                WriteEnvChangeBytes(w, 10, New Byte() {}, old)
            End If
        End Sub

        ' ------------------------------------------------------------------ requests

        ''' <summary>Skips ALL_HEADERS (TDS 7.2+) at the start of a batch, RPC or TM request.</summary>
        Private Sub SkipAllHeaders(r As TdsReader)
            If r.Remaining < 4 Then Return
            Dim start = r.Position
            Dim total = r.ReadInt32()
            If total >= 4 AndAlso total <= r.Length - start Then
                r.Position = start + total
            Else
                r.Position = start
            End If
        End Sub

        Private Sub HandleBatch(payload As Byte())
            Dim r As New TdsReader(payload)
            SkipAllHeaders(r)
            Dim text = Encoding.Unicode.GetString(payload, r.Position, payload.Length - r.Position)
            Trace("batch: " & text)
            Dim w As New TdsWriter()
            Try
                Dim outcome = RunText(text, Nothing)
                For Each rs In outcome.ResultSets
                    WriteResultSet(w, rs, False)
                Next
                If outcome.RowsAffected >= 0 Then
                    ' The row-count DONE always carries the INSERT command code, whatever kind of
                    ' statement ran. SQL Server sends the code of the statement that actually
                    ' produced the count.
                    WriteDone(w, TOK_DONE, DONE_COUNT, CMD_INSERT, outcome.RowsAffected)
                Else
                    WriteDone(w, TOK_DONE, DONE_FINAL, 0, 0)
                End If
            Catch ex As Exception
                Trace("batch failed: " & ex.Message)
                ' On failure, any result sets already written for this batch are dropped, so only
                ' the error and a DONE go back. SQL Server sends the results of the statements
                ' that finished before the error, and it may go on with the batch after a
                ' non-fatal error.
                w = New TdsWriter()
                WriteFailure(w, ex, TOK_DONE)
                WriteDone(w, TOK_DONE, DONE_ERROR, 0, 0)
            End Try
            Send(w)
        End Sub

        ''' <summary>Rewrites T-SQL text and runs it; statements that need no database get a local answer.</summary>
        Private Function RunText(text As String, params As IList(Of ClientParam)) As ExecOutcome
            text = SqlRewriter.StripSetOptions(text)
            Dim local = SqlRewriter.LocalAnswer(text, _database, _spid, _backend.InTransaction)
            If local IsNot Nothing Then Return local
            Dim rewritten = SqlRewriter.Rewrite(text)
            If rewritten <> text Then Trace("rewritten: " & rewritten)
            ' A bare procedure name, or EXECUTE proc args, sent as text: run it as a procedure call.
            Dim procCall = SqlRewriter.AsProcedureCall(rewritten)
            If procCall IsNot Nothing Then
                Dim args = procCall.Item2
                If args.Count = 0 AndAlso params IsNot Nothing Then args = params.ToList()
                Return _backend.ExecuteProcedure(procCall.Item1, args)
            End If
            Dim outcome = _backend.ExecuteText(rewritten, params)
            _backend.NoteTransactionText(rewritten)
            Return outcome
        End Function

        Private Sub HandleRpc(payload As Byte())
            Dim r As New TdsReader(payload)
            SkipAllHeaders(r)
            Dim w As New TdsWriter()
            Dim first = True
            While r.Remaining > 0
                If Not first Then
                    ' batched RPCs are separated by 0xFF (or 0x80)
                    r.ReadByte()
                    If r.Remaining = 0 Then Exit While
                End If
                first = False
                Dim procName As String
                Dim procId = -1
                Dim nameLen = r.ReadUInt16()
                If nameLen = &HFFFF Then
                    procId = r.ReadUInt16()
                    procName = ProcIdName(procId)
                Else
                    procName = r.ReadUnicode(nameLen)
                End If
                r.ReadUInt16()   ' option flags
                Dim params As New List(Of ClientParam)
                Dim ordinal = 0
                While r.Remaining > 0
                    Dim peek = payload(r.Position)
                    If peek = &HFF OrElse peek = &H80 OrElse peek = &HFE Then Exit While
                    Dim p As New ClientParam With {.Name = r.ReadBVarChar()}
                    Dim status = r.ReadByte()
                    p.IsOutput = (status And 1) <> 0
                    p.IsDefault = (status And 2) <> 0
                    p.TypeInfo = ReadTypeInfo(r)
                    p.Value = ReadValue(r, p.TypeInfo)
                    ordinal += 1
                    p.Ordinal = ordinal
                    params.Add(p)
                End While
                Trace("rpc " & procName & "(" & String.Join(", ", params.Select(Function(p) p.Name & If(p.IsOutput, " out", "") & "=" & FormatValue(p.Value))) & ")")
                If Not RunRpc(w, procName, params) Then Exit While
            End While
            Send(w)
        End Sub

        Private Shared Function FormatValue(v As Object) As String
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return "NULL"
            Dim s = ToText(v)
            If s.Length > 80 Then s = s.Substring(0, 80) & "..."
            Return "'" & s & "'"
        End Function

        Private Shared Function ProcIdName(id As Integer) As String
            Select Case id
                Case 1 : Return "sp_cursor"
                Case 2 : Return "sp_cursoropen"
                Case 3 : Return "sp_cursorprepare"
                Case 4 : Return "sp_cursorexecute"
                Case 5 : Return "sp_cursorprepexec"
                Case 6 : Return "sp_cursorunprepare"
                Case 7 : Return "sp_cursorfetch"
                Case 8 : Return "sp_cursoroption"
                Case 9 : Return "sp_cursorclose"
                Case 10 : Return "sp_executesql"
                Case 11 : Return "sp_prepare"
                Case 12 : Return "sp_execute"
                Case 13 : Return "sp_prepexec"
                Case 14 : Return "sp_prepexecrpc"
                Case 15 : Return "sp_unprepare"
                Case Else : Return "sp_" & id
            End Select
        End Function

        ''' <summary>Runs one RPC and writes its tokens; False when the rest of a batched request is to be skipped.</summary>
        Private Function RunRpc(w As TdsWriter, procName As String, params As List(Of ClientParam)) As Boolean
            Dim bare = SqlRewriter.BareObjectName(procName)
            Dim mark = w.Length
            Try
                Dim outcome As ExecOutcome
                Dim valueParams As List(Of ClientParam)
                If bare.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                    If params.Count = 0 Then Throw New SqlStandInException(201, "Procedure or function 'sp_executesql' expects parameter '@statement', which was not supplied.", "sp_executesql")
                    Dim stmt = ToText(params(0).Value)
                    ' The second parameter, when there is one, is the declaration list (sent unnamed, or as @params).
                    If params.Count > 1 AndAlso (params(1).BareName = "" OrElse params(1).BareName.Equals("params", StringComparison.OrdinalIgnoreCase)) Then
                        valueParams = params.Skip(2).ToList()
                    Else
                        valueParams = params.Skip(1).ToList()
                    End If
                    Trace("sp_executesql: " & stmt)
                    outcome = RunText(stmt, valueParams)
                    For Each rs In outcome.ResultSets
                        WriteResultSet(w, rs, True)
                    Next
                    If outcome.RowsAffected >= 0 AndAlso outcome.ResultSets.Count = 0 Then
                        WriteDone(w, TOK_DONEINPROC, DONE_MORE Or DONE_COUNT, CMD_INSERT, outcome.RowsAffected)
                    End If
                    w.WriteByte(TOK_RETURNSTATUS)
                    w.WriteInt32(0)
                    WriteOutputs(w, valueParams, outcome)
                    WriteDone(w, TOK_DONEPROC, DONE_FINAL, CMD_EXECUTE, 0)
                    Return True
                End If
                If bare.StartsWith("sp_", StringComparison.OrdinalIgnoreCase) AndAlso SqlRewriter.IsSystemProcedure(bare) Then
                    ' System procedures that SQL Server offers are refused here with error 2812,
                    ' which SQL Server raises only for a procedure that cannot be found.
                    Throw New SqlStandInException(2812, "The SQL Server stand-in does not offer the system procedure '" & bare & "'.", bare)
                End If
                outcome = _backend.ExecuteProcedure(bare, params)
                For Each rs In outcome.ResultSets
                    WriteResultSet(w, rs, True)
                Next
                If outcome.RowsAffected >= 0 Then
                    WriteDone(w, TOK_DONEINPROC, DONE_MORE Or DONE_COUNT, CMD_INSERT, outcome.RowsAffected)
                End If
                w.WriteByte(TOK_RETURNSTATUS)
                w.WriteInt32(outcome.ReturnStatus)
                WriteOutputs(w, params, outcome)
                WriteDone(w, TOK_DONEPROC, DONE_FINAL, CMD_EXECUTE, 0)
                Trace("rpc " & bare & " done: " & outcome.ResultSets.Count & " result sets, " & outcome.RowsAffected & " rows affected, return " & outcome.ReturnStatus)
                Return True
            Catch ex As Exception
                Log("rpc " & bare & " failed: " & ex.Message)
                If Not TypeOf ex Is SqlStandInException Then Log(ex.ToString())
                WriteFailure(w, ex, TOK_DONEPROC)
                w.WriteByte(TOK_RETURNSTATUS)
                w.WriteInt32(-6)
                WriteDone(w, TOK_DONEPROC, DONE_ERROR, CMD_EXECUTE, 0)
                Return False
            End Try
        End Function

        Private Sub WriteOutputs(w As TdsWriter, params As IList(Of ClientParam), outcome As ExecOutcome)
            Dim ordinal = 0
            For Each p In params
                If Not p.IsOutput Then Continue For
                Dim v As Object = DBNull.Value
                If Not outcome.OutputValues.TryGetValue(p.BareName, v) Then v = DBNull.Value
                Dim ti = NullableForm(p.TypeInfo)
                Dim body As New TdsWriter()
                w.WriteByte(TOK_RETURNVALUE)
                w.WriteUInt16(p.Ordinal - 1)
                w.WriteBVarChar(p.Name)
                w.WriteByte(1)
                w.WriteUInt32(0)
                w.WriteUInt16(&H9)
                WriteTypeInfo(w, ti)
                Try
                    Dim tmp As New TdsWriter()
                    WriteValue(tmp, ti, v)
                    w.WriteBytes(tmp.ToArray())
                Catch ex As Exception
                    ' A value that does not fit the caller's type comes back as NULL.
                    Dim tmp As New TdsWriter()
                    WriteValue(tmp, ti, DBNull.Value)
                    w.WriteBytes(tmp.ToArray())
                End Try
                ordinal += 1
            Next
        End Sub

        ' ------------------------------------------------------------------ transactions

        Private Sub HandleTransaction(payload As Byte())
            Dim r As New TdsReader(payload)
            SkipAllHeaders(r)
            Dim request = r.ReadUInt16()
            Dim w As New TdsWriter()
            Try
                Select Case request
                    Case 5 ' TM_BEGIN_XACT
                        Dim iso = If(r.Remaining > 0, CInt(r.ReadByte()), 0)
                        BeginTxn(w, iso)
                    Case 7, 8 ' TM_COMMIT_XACT, TM_ROLLBACK_XACT
                        Dim name = If(r.Remaining > 0, r.ReadBVarChar(), "")
                        Dim flags = If(r.Remaining > 0, CInt(r.ReadByte()), 0)
                        If request = 8 AndAlso name <> "" AndAlso _backend.InTransaction Then
                            ' rollback to a savepoint: the transaction goes on
                            Trace("rollback to savepoint " & name)
                            _backend.RollbackToSavepoint(name)
                            WriteDone(w, TOK_DONE, DONE_FINAL, 0, 0)
                            Send(w)
                            Return
                        End If
                        Dim old = BitConverter.GetBytes(_txnDescriptor)
                        If request = 7 Then
                            Trace("commit")
                            _backend.CommitTransaction()
                            WriteEnvChangeBytes(w, 9, New Byte() {}, old)
                        Else
                            Trace("rollback")
                            _backend.RollbackTransaction()
                            WriteEnvChangeBytes(w, 10, New Byte() {}, old)
                        End If
                        _txnDescriptor = 0
                        If (flags And 1) <> 0 Then
                            ' fBeginXact: start the next transaction at once
                            Dim iso = If(r.Remaining > 0, CInt(r.ReadByte()), 0)
                            BeginTxn(w, iso)
                        End If
                    Case 9 ' TM_SAVE_XACT
                        Dim name = If(r.Remaining > 0, r.ReadBVarChar(), "")
                        _backend.ExecuteText("SAVEPOINT `" & name.Replace("`", "") & "`", Nothing)
                    Case Else
                        ' Other transaction manager requests, such as getting the DTC address,
                        ' propagating a transaction or promoting one, all fail here with error
                        ' 8509. SQL Server supports these requests for distributed transactions.
                        Throw New SqlStandInException(8509, "The SQL Server stand-in does not support distributed transactions (request " & request & ").")
                End Select
                WriteDone(w, TOK_DONE, DONE_FINAL, 0, 0)
            Catch ex As Exception
                Log("transaction request failed: " & ex.Message)
                w = New TdsWriter()
                WriteFailure(w, ex, TOK_DONE)
                WriteDone(w, TOK_DONE, DONE_ERROR, 0, 0)
            End Try
            Send(w)
        End Sub

        Private Sub BeginTxn(w As TdsWriter, iso As Integer)
            Dim level As String
            Select Case iso
                Case 1 : level = "READ UNCOMMITTED"
                Case 2 : level = "READ COMMITTED"
                Case 3 : level = "REPEATABLE READ"
                Case 4 : level = "SERIALIZABLE"
                Case 5 : level = "REPEATABLE READ"   ' snapshot: the nearest that MariaDB has
                Case Else : level = ""
            End Select
            Trace("begin transaction " & level)
            _backend.BeginTransaction(level)
            _txnCounter += 1
            _txnDescriptor = (CLng(_spid) << 32) Or _txnCounter
            WriteEnvChangeBytes(w, 8, BitConverter.GetBytes(_txnDescriptor), New Byte() {})
        End Sub

    End Class

End Namespace
