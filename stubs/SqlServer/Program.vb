' Stand-in for Microsoft SQL Server: the program. Listens on 127.0.0.1 at CALREVEL_SQL_PORT
' (default 14330) and serves each client connection on a thread of its own, with a MariaDB
' connection of its own (CALREVEL_MARIADB, default
' "Server=127.0.0.1;Port=3307;User ID=calrevel;Password=calrevel;Database=calrevel").
' CALREVEL_SQL_TRACE=1 logs every request. Log lines go to standard output.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace Calrevel.Stubs.SqlServer

    Public Class Settings
        ''' <summary>
        ''' The default of 14330 differs from SQL Server, whose default instance listens on 1433.
        ''' </summary>
        Public Port As Integer = 14330
        Public MariaDb As String = "Server=127.0.0.1;Port=3307;User ID=calrevel;Password=calrevel;Database=calrevel"
        Public Trace As Boolean = False

        Public Shared Function FromEnvironment() As Settings
            Dim s As New Settings()
            Dim port = Environment.GetEnvironmentVariable("CALREVEL_SQL_PORT")
            Dim p As Integer
            If Not String.IsNullOrEmpty(port) AndAlso Integer.TryParse(port, p) Then s.Port = p
            Dim maria = Environment.GetEnvironmentVariable("CALREVEL_MARIADB")
            If Not String.IsNullOrEmpty(maria) Then s.MariaDb = maria
            Dim trace = Environment.GetEnvironmentVariable("CALREVEL_SQL_TRACE")
            s.Trace = (trace = "1" OrElse String.Equals(trace, "true", StringComparison.OrdinalIgnoreCase))
            Return s
        End Function
    End Class

    Public Module Program
        Private ReadOnly LogLock As New Object()

        Public Sub Log(msg As String)
            SyncLock LogLock
                Console.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & msg)
                Console.Out.Flush()
            End SyncLock
        End Sub

        Private Sub AcceptLoop(listener As TcpListener, settings As Settings)
            Do
                Dim client As TcpClient
                Try
                    client = listener.AcceptTcpClient()
                Catch ex As SocketException
                    Log("accept failed: " & ex.Message)
                    Continue Do
                End Try
                Dim session As New TdsSession(client, settings)
                Dim t As New Thread(AddressOf session.Run)
                t.IsBackground = True
                t.Start()
            Loop
        End Sub

        Public Function Main(args As String()) As Integer
            Dim settings As Settings = Calrevel.Stubs.SqlServer.Settings.FromEnvironment()
            If args.Length > 0 AndAlso args(0) = "--rewrite" Then
                ' Shows what the stand-in makes of T-SQL text read from standard input (one batch).
                Dim text = Console.In.ReadToEnd()
                Dim rewritten = SqlRewriter.Rewrite(SqlRewriter.StripSetOptions(text))
                Console.WriteLine(rewritten)
                Dim procCall = SqlRewriter.AsProcedureCall(rewritten)
                If procCall IsNot Nothing Then
                    Console.WriteLine("-> procedure " & procCall.Item1 & "(" & String.Join(", ", procCall.Item2.Select(Function(p) p.Name & "=" & If(TypeOf p.Value Is DBNull, "NULL", "'" & CStr(p.Value) & "'"))) & ")")
                End If
                Return 0
            End If
            For i = 0 To args.Length - 1
                If args(i) = "--port" AndAlso i + 1 < args.Length Then settings.Port = CInt(args(i + 1))
                If args(i) = "--trace" Then settings.Trace = True
            Next
            ' Only the loopback addresses are bound, so clients on other machines cannot connect,
            ' unlike SQL Server, which can be set to accept remote connections.
            Dim listener As New TcpListener(IPAddress.Loopback, settings.Port)
            Try
                listener.Start()
            Catch ex As SocketException
                Log("cannot listen on 127.0.0.1:" & settings.Port & ": " & ex.Message)
                Return 1
            End Try
            Dim safe = System.Text.RegularExpressions.Regex.Replace(settings.MariaDb, "(?i)(password|pwd)=[^;]*", "$1=***")
            Log("SQL Server stand-in listening on 127.0.0.1:" & settings.Port & ", MariaDB: " & safe)
            ' Also [::1], for clients that resolve "localhost" to it first (skipped where there is no IPv6).
            Try
                Dim listener6 As New TcpListener(IPAddress.IPv6Loopback, settings.Port)
                listener6.Start()
                Dim t6 As New Thread(Sub() AcceptLoop(listener6, settings))
                t6.IsBackground = True
                t6.Start()
            Catch ex As Exception
            End Try
            AcceptLoop(listener, settings)
            Return 0
        End Function
    End Module

End Namespace
