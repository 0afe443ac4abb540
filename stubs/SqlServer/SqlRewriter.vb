' Stand-in for Microsoft SQL Server: T-SQL text to MariaDB. Rewrites only the T-SQL forms that
' the given SQL of src/ uses and that MariaDB lacks:
'   dbo. prefixes; GETDATE(); NEWID(); ISNULL(a, b); dateadd(unit, n, date);
'   CONVERT(varchar, date, 112); SELECT TOP n ... ; DELETE FROM a FROM tbl a ...;
'   UPDATE tbl SET ... FROM tbl a JOIN ... WHERE ...; IF NOT EXISTS (...) BEGIN ... END;
'   EXECUTE proc args (and a bare procedure name) sent as text; dates quoted as SQLStr writes
'   them ('MM/dd/yyyy HH:mm:ss'); @name parameters of sp_executesql stay @name (bound by MySqlConnector).
' It also answers locally what needs no database: T-SQL SET options and SELECT @@SPID / @@TRANCOUNT.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Calrevel.Stubs.SqlServer

    Public Module SqlRewriter

        Private Const Mark As Char = ChrW(1)
        Private Const RO As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant

        ''' <summary>The last part of [db].[dbo].[name] or dbo.name, without brackets or ;n.</summary>
        Public Function BareObjectName(name As String) As String
            Dim s = If(name, "").Trim()
            Dim parts = s.Split("."c)
            s = parts(parts.Length - 1).Trim()
            s = s.Trim("["c, "]"c, """"c, "`"c)
            Dim semi = s.IndexOf(";"c)
            If semi > 0 Then s = s.Substring(0, semi)
            Return s
        End Function

        ''' <summary>System procedures other than sp_executesql, which the stand-in does not offer.</summary>
        Public Function IsSystemProcedure(name As String) As Boolean
            Select Case name.ToLowerInvariant()
                Case "sp_prepare", "sp_execute", "sp_prepexec", "sp_unprepare", "sp_cursor", "sp_cursoropen", "sp_cursorfetch",
                     "sp_cursorclose", "sp_cursorprepare", "sp_cursorexecute", "sp_cursorprepexec", "sp_cursorunprepare",
                     "sp_cursoroption", "sp_prepexecrpc", "sp_reset_connection", "sp_describe_parameter_encryption"
                    Return True
            End Select
            Return False
        End Function

        ' ------------------------------------------------------------------ literals

        ''' <summary>Replaces each string literal ('...' or N'...') by a marker; returns the code and the literal texts (unquoted).</summary>
        Private Function MaskLiterals(sql As String, literals As List(Of String)) As String
            Dim sb As New StringBuilder()
            Dim i = 0
            While i < sql.Length
                Dim c = sql(i)
                Dim isN = (c = "N"c OrElse c = "n"c) AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "'"c AndAlso (i = 0 OrElse Not (Char.IsLetterOrDigit(sql(i - 1)) OrElse sql(i - 1) = "_"c))
                If c = "'"c OrElse isN Then
                    Dim j = If(isN, i + 2, i + 1)
                    Dim lit As New StringBuilder()
                    While j < sql.Length
                        If sql(j) = "'"c Then
                            If j + 1 < sql.Length AndAlso sql(j + 1) = "'"c Then
                                lit.Append("'"c)
                                j += 2
                                Continue While
                            End If
                            Exit While
                        End If
                        lit.Append(sql(j))
                        j += 1
                    End While
                    sb.Append(Mark).Append(literals.Count.ToString(CultureInfo.InvariantCulture)).Append(Mark)
                    literals.Add(lit.ToString())
                    i = j + 1
                ElseIf c = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                    ' line comment: dropped
                    Dim j = sql.IndexOf(ControlChars.Lf, i)
                    If j < 0 Then j = sql.Length
                    sb.Append(" "c)
                    i = j
                Else
                    sb.Append(c)
                    i += 1
                End If
            End While
            Return sb.ToString()
        End Function

        Private ReadOnly UsDate As New Regex("^\s*(\d{1,2})/(\d{1,2})/(\d{4})(\s+\d{1,2}:\d{2}(:\d{2}(\.\d+)?)?(\s*[AP]M)?)?\s*$", RO)

        ''' <summary>Quotes a literal for MariaDB; a date in SQLStr's form (MM/dd/yyyy HH:mm:ss) becomes yyyy-MM-dd HH:mm:ss.</summary>
        Private Function QuoteLiteral(s As String) As String
            If UsDate.IsMatch(s) Then
                Dim dt As DateTime
                ' Slash dates are always read month first here, whatever SET DATEFORMAT or SET
                ' LANGUAGE the batch gave, while SQL Server reads them by the session's date
                ' format.
                If DateTime.TryParse(s, CultureInfo.GetCultureInfo("en-US"), DateTimeStyles.None, dt) Then
                    s = dt.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                End If
            End If
            ' T-SQL literals know no backslash escapes; MariaDB's do, so a backslash is doubled.
            Return "'" & s.Replace("\", "\\").Replace("'", "''") & "'"
        End Function

        Private Function Unmask(code As String, literals As List(Of String)) As String
            Return Regex.Replace(code, Mark & "(\d+)" & Mark, Function(m) QuoteLiteral(literals(Integer.Parse(m.Groups(1).Value, CultureInfo.InvariantCulture))))
        End Function

        ' ------------------------------------------------------------------ function calls

        ''' <summary>Index of the parenthesis that closes the one at openIdx (literals are masked).</summary>
        Private Function MatchParen(s As String, openIdx As Integer) As Integer
            Dim depth = 0
            For i = openIdx To s.Length - 1
                If s(i) = "("c Then depth += 1
                If s(i) = ")"c Then
                    depth -= 1
                    If depth = 0 Then Return i
                End If
            Next
            Return -1
        End Function

        Private Function SplitTopLevel(s As String) As List(Of String)
            Dim parts As New List(Of String)
            Dim depth = 0
            Dim start = 0
            For i = 0 To s.Length - 1
                If s(i) = "("c Then depth += 1
                If s(i) = ")"c Then depth -= 1
                If s(i) = ","c AndAlso depth = 0 Then
                    parts.Add(s.Substring(start, i - start).Trim())
                    start = i + 1
                End If
            Next
            parts.Add(s.Substring(start).Trim())
            Return parts
        End Function

        ''' <summary>Rewrites every call name(args) through a function of its argument list (innermost first).</summary>
        Private Function RewriteCalls(code As String, name As String, f As Func(Of List(Of String), String)) As String
            Dim re As New Regex("(?<![\w@.`])" & name & "\s*\(", RO)
            Dim guard = 0
            Do
                Dim ms = re.Matches(code)
                If ms.Count = 0 Then Return code
                ' the last match first, so nested calls are rewritten from the inside out
                Dim m = ms(ms.Count - 1)
                Dim open = m.Index + m.Length - 1
                Dim close = MatchParen(code, open)
                If close < 0 Then Return code
                Dim args = SplitTopLevel(code.Substring(open + 1, close - open - 1))
                Dim repl = f(args)
                If repl Is Nothing Then Return code
                code = code.Substring(0, m.Index) & repl & code.Substring(close + 1)
                guard += 1
            Loop While guard < 1000
            Return code
        End Function

        Private Function IntervalUnit(tsqlPart As String) As String
            Select Case tsqlPart.Trim().Trim("'"c).ToLowerInvariant()
                Case "ss", "s", "second" : Return "SECOND"
                Case "mi", "n", "minute" : Return "MINUTE"
                Case "hh", "hour" : Return "HOUR"
                Case "dd", "d", "day", "dy", "y", "dayofyear", "dw", "weekday" : Return "DAY"
                Case "wk", "ww", "week" : Return "WEEK"
                Case "mm", "m", "month" : Return "MONTH"
                Case "qq", "q", "quarter" : Return "QUARTER"
                Case "yy", "yyyy", "year" : Return "YEAR"
                Case "ms", "millisecond" : Return "MICROSECOND"
                Case Else : Return Nothing
            End Select
        End Function

        ' ------------------------------------------------------------------ statements

        Private Function FindTopLevelKeyword(code As String, keyword As String, startAt As Integer) As Integer
            Dim re As New Regex("\b" & keyword & "\b", RO)
            Dim m = re.Match(code, startAt)
            While m.Success
                Dim depth = 0
                For i = 0 To m.Index - 1
                    If code(i) = "("c Then depth += 1
                    If code(i) = ")"c Then depth -= 1
                Next
                If depth = 0 Then Return m.Index
                m = m.NextMatch()
            End While
            Return -1
        End Function

        Private ReadOnly DeleteFromFrom As New Regex("^\s*DELETE\s+FROM\s+(\w+)\s+FROM\s+", RO)
        Private ReadOnly UpdateHead As New Regex("^\s*UPDATE\s+(\S+)\s+SET\s+", RO)
        Private ReadOnly SelectTop As New Regex("^(\s*SELECT\s+(?:DISTINCT\s+)?)TOP\s*\(?\s*(\d+)\s*\)?\s+", RO)
        Private ReadOnly IfExists As New Regex("^\s*IF\s+(NOT\s+)?EXISTS\s*\(", RO)
        Private ReadOnly DboPrefix As New Regex("(?<![\w.])(\[dbo\]|dbo)\.", RO)

        Private Function RewriteStatementForms(code As String) As String
            ' DELETE FROM a FROM tbl a WHERE ...  ->  DELETE a FROM tbl a WHERE ...
            code = DeleteFromFrom.Replace(code, "DELETE $1 FROM ")

            ' UPDATE tbl SET ... FROM tbl a JOIN ... WHERE ...  ->  UPDATE tbl a JOIN ... SET ... WHERE ...
            Dim um = UpdateHead.Match(code)
            If um.Success Then
                Dim setStart = um.Index + um.Length
                Dim fromIdx = FindTopLevelKeyword(code, "FROM", setStart)
                If fromIdx > 0 Then
                    Dim whereIdx = FindTopLevelKeyword(code, "WHERE", fromIdx)
                    Dim assignments = code.Substring(setStart, fromIdx - setStart).Trim()
                    Dim fromPart = If(whereIdx > 0, code.Substring(fromIdx + 4, whereIdx - fromIdx - 4), code.Substring(fromIdx + 4)).Trim()
                    Dim wherePart = If(whereIdx > 0, " " & code.Substring(whereIdx).Trim(), "")
                    code = "UPDATE " & fromPart & " SET " & assignments & wherePart
                End If
            End If

            ' SELECT TOP n ...  ->  SELECT ... LIMIT n
            Dim tm = SelectTop.Match(code)
            If tm.Success Then
                Dim body = code.Substring(tm.Length).TrimEnd().TrimEnd(";"c)
                code = tm.Groups(1).Value & body & " LIMIT " & tm.Groups(2).Value
            End If

            ' IF [NOT] EXISTS (...) BEGIN ... END  ->  a compound statement
            Dim im = IfExists.Match(code)
            If im.Success Then
                Dim open = im.Index + im.Length - 1
                Dim close = MatchParen(code, open)
                If close > 0 Then
                    Dim cond = code.Substring(im.Index, close + 1 - im.Index).Trim()
                    cond = cond.Substring(2).Trim()   ' drop IF
                    Dim rest = code.Substring(close + 1).Trim().TrimEnd(";"c).Trim()
                    Dim bm = Regex.Match(rest, "^BEGIN\b(.*)\bEND$", RO)
                    Dim body As String
                    If bm.Success Then
                        body = bm.Groups(1).Value.Trim().TrimEnd(";"c)
                    Else
                        body = rest
                    End If
                    code = "BEGIN NOT ATOMIC IF " & cond & " THEN " & body & "; END IF; END"
                End If
            End If
            Return code
        End Function

        ''' <summary>Rewrites the T-SQL text of one batch for MariaDB.</summary>
        Public Function Rewrite(text As String) As String
            Dim literals As New List(Of String)
            Dim code = MaskLiterals(text, literals)

            code = DboPrefix.Replace(code, "")
            ' NOW() without a precision gives whole seconds in MariaDB, while GETDATE() in SQL
            ' Server keeps fractions of a second, so times read back can lose their milliseconds.
            code = Regex.Replace(code, "(?<![\w@.])GETDATE\s*\(\s*\)", "NOW()", RO)
            code = Regex.Replace(code, "(?<![\w@.])NEWID\s*\(\s*\)", "UUID()", RO)
            ' IFNULL takes the broader type of its two arguments, whereas SQL Server's ISNULL
            ' gives the type of the first and cuts a longer replacement to it, so results can
            ' differ in length or type.
            code = Regex.Replace(code, "(?<![\w@.])ISNULL\s*\(", "IFNULL(", RO)
            code = RewriteCalls(code, "DATEADD", Function(a)
                                                     If a.Count <> 3 Then Return Nothing
                                                     Dim unit = IntervalUnit(a(0))
                                                     If unit Is Nothing Then Return Nothing
                                                     Dim n = a(1)
                                                     If unit = "MICROSECOND" Then n = "(" & n & ") * 1000"
                                                     Return "DATE_ADD(" & a(2) & ", INTERVAL " & n & " " & unit & ")"
                                                 End Function)
            code = RewriteCalls(code, "CONVERT", Function(a)
                                                     ' Only style 112 is rewritten; any other CONVERT
                                                     ' call is left as written for MariaDB, whose CONVERT
                                                     ' takes its arguments in another order, whereas SQL
                                                     ' Server handles all its styles.
                                                     If a.Count = 3 AndAlso a(2).Trim() = "112" Then Return "DATE_FORMAT(" & a(1) & ", '%Y%m%d')"
                                                     Return Nothing
                                                 End Function)
            code = RewriteStatementForms(code)
            Return Unmask(code, literals)
        End Function

        ' ------------------------------------------------------------------ procedure calls sent as text

        Private ReadOnly ExecCall As New Regex("^\s*EXEC(?:UTE)?\s+([\w.\[\]]+)(.*?)\s*;?\s*$", RO)
        Private ReadOnly BareCall As New Regex("^\s*([\w.\[\]]+)\s*;?\s*$", RO)

        ''' <summary>For "EXECUTE proc args" or a bare procedure name (already rewritten text): the name and positional or named arguments.</summary>
        Public Function AsProcedureCall(sql As String) As Tuple(Of String, List(Of ClientParam))
            Dim literals As New List(Of String)
            Dim code = MaskLiterals(sql, literals)
            Dim name As String
            Dim argText As String
            Dim m = ExecCall.Match(code)
            If m.Success Then
                name = m.Groups(1).Value
                argText = m.Groups(2).Value.Trim()
            Else
                Dim b = BareCall.Match(code)
                If Not b.Success Then Return Nothing
                Dim word = b.Groups(1).Value.ToUpperInvariant()
                If word = "COMMIT" OrElse word = "ROLLBACK" OrElse word = "BEGIN" OrElse word = "START" Then Return Nothing
                name = b.Groups(1).Value
                argText = ""
            End If
            If code.Contains(";") AndAlso code.TrimEnd().TrimEnd(";"c).Contains(";") Then Return Nothing   ' more than one statement
            Dim params As New List(Of ClientParam)
            If argText <> "" Then
                Dim ordinal = 0
                For Each a In SplitTopLevel(argText)
                    ordinal += 1
                    Dim p As New ClientParam With {.Ordinal = ordinal, .Name = ""}
                    Dim valueText = a
                    Dim nm = Regex.Match(a, "^(@\w+)\s*=\s*(.*)$", RO)
                    If nm.Success Then
                        p.Name = nm.Groups(1).Value
                        valueText = nm.Groups(2).Value.Trim()
                    End If
                    Dim isOut = Regex.IsMatch(valueText, "\s+OUT(PUT)?$", RO)
                    If isOut Then valueText = Regex.Replace(valueText, "\s+OUT(PUT)?$", "", RO)
                    p.Value = LiteralValue(valueText, literals)
                    params.Add(p)
                Next
            End If
            Return Tuple.Create(BareObjectName(name), params)
        End Function

        Private Function LiteralValue(valueText As String, literals As List(Of String)) As Object
            Dim v = valueText.Trim()
            Dim lm = Regex.Match(v, "^" & Mark & "(\d+)" & Mark & "$")
            If lm.Success Then Return literals(Integer.Parse(lm.Groups(1).Value, CultureInfo.InvariantCulture))
            If v.Equals("NULL", StringComparison.OrdinalIgnoreCase) OrElse v = "" Then Return DBNull.Value
            Return v
        End Function

        ' ------------------------------------------------------------------ local answers

        Private ReadOnly TsqlSetOption As New Regex("^\s*SET\s+(NOCOUNT|ANSI_NULLS|ANSI_PADDING|ANSI_WARNINGS|ANSI_NULL_DFLT_ON|ARITHABORT|CONCAT_NULL_YIELDS_NULL|QUOTED_IDENTIFIER|NUMERIC_ROUNDABORT|XACT_ABORT|TEXTSIZE|DATEFORMAT|DATEFIRST|LANGUAGE|LOCK_TIMEOUT|DEADLOCK_PRIORITY|FMTONLY|NO_BROWSETABLE|IMPLICIT_TRANSACTIONS|CURSOR_CLOSE_ON_COMMIT|ANSI_DEFAULTS|STATISTICS|SHOWPLAN_\w+)\b[^;]*;?", RO)

        ''' <summary>Drops T-SQL SET options (NOCOUNT, ANSI_NULLS, ...) at the start of a batch: MariaDB has none of them.</summary>
        Public Function StripSetOptions(text As String) As String
            ' Only SET options at the very start are removed, and one later in the batch reaches
            ' MariaDB unchanged; none of them takes effect for the session, unlike SQL Server,
            ' which keeps such options until they are changed.
            Dim rest = text.TrimStart()
            Do
                Dim m = TsqlSetOption.Match(rest)
                If Not m.Success OrElse m.Index <> 0 Then Exit Do
                rest = rest.Substring(m.Length).TrimStart()
            Loop
            Return rest
        End Function

        ''' <summary>An answer for text that needs no database (SELECT @@SPID, @@TRANCOUNT); Nothing otherwise.</summary>
        Public Function LocalAnswer(text As String, database As String, spid As Integer, inTransaction As Boolean) As ExecOutcome
            Dim t = text.Trim()
            If t = "" Then Return New ExecOutcome()
            Dim sm = Regex.Match(t, "^SELECT\s+@@(SPID|TRANCOUNT)\s*;?$", RO)
            If sm.Success Then
                Dim o As New ExecOutcome()
                Dim rs As New ResultSet()
                rs.Columns.Add(New ResultColumn With {.Name = "", .ClrType = GetType(Integer)})
                ' @@TRANCOUNT is only ever 0 or 1 here, while SQL Server counts each nested BEGIN
                ' TRANSACTION, so two open levels give 2 there.
                rs.Rows.Add(New Object() {If(sm.Groups(1).Value.ToUpperInvariant() = "SPID", spid, If(inTransaction, 1, 0))})
                o.ResultSets.Add(rs)
                Return o
            End If
            Return Nothing
        End Function

    End Module

End Namespace
