' Stand-in for the cinema's Sales Server (its web service WSCalrevelSalesSrvr): a console program
' that listens with HttpListener on 127.0.0.1 and answers the SOAP messages of
' src/WebVSS/Reference.vb: ExecuteXML (VSSRequest/VSSResponse; returnbinary "Y" gives the reply
' as UTF-16 bytes in returndatabinary, else returndata), Execute and ExecuteEx (the plain
' parameter forms), GetVersionEx and GetVersion. The COM stand-ins and the typed client of
' stubs/Vss reach it with the same ExecuteXML message (stubs/SalesServerChannel.vb). The work
' is done by SalesServerCore (Server*.vb).
'
' Settings (environment):
'   CALREVEL_SALESSERVER_URL   its port is the port to listen on; else CALREVEL_SALES_PORT; else 8650
'   CALREVEL_SALESSERVER_DB    MariaDB connection string of the catalogue; else CALREVEL_MARIADB (as
'                              stubs/start sets it); else
'                              Server=127.0.0.1;Port=3307;Database=calrevel;User ID=calrevel;Password=calrevel
'   CALREVEL_SALESSERVER_TXN_MINUTES  idle minutes before an open transaction is cancelled (20)
'   CALREVEL_ROOT              log (Logs/SalesServerStandIn.log) and counters folder (else the temp folder)
' Arguments: --port N, --db "connection string" override the settings.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

Namespace Calrevel.Stubs.SalesServer

    Public Module Program

        Private Const WS_NS As String = "http://salesserver.example/webservices/wssalessrvr"
        Private Const MSG_NS As String = "http://salesserver.example/webservices/wssalessrvr/VSSMessage.xsd"
        Private ReadOnly SOAP As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
        Private ReadOnly _logLock As New Object()
        Private _logFile As String
        Private _core As SalesServerCore

        Public Function Main(args As String()) As Integer
            Dim port As Integer = 8650
            Dim url As String = Environment.GetEnvironmentVariable("CALREVEL_SALESSERVER_URL")
            Dim u As Uri = Nothing
            If Not String.IsNullOrEmpty(url) AndAlso Uri.TryCreate(url, UriKind.Absolute, u) Then
                port = u.Port
            ElseIf Not Integer.TryParse(Environment.GetEnvironmentVariable("CALREVEL_SALES_PORT"), port) Then
                port = 8650
            End If
            Dim db As String = Environment.GetEnvironmentVariable("CALREVEL_SALESSERVER_DB")
            If String.IsNullOrEmpty(db) Then db = Environment.GetEnvironmentVariable("CALREVEL_MARIADB")
            If String.IsNullOrEmpty(db) Then db = "Server=127.0.0.1;Port=3307;Database=calrevel;User ID=calrevel;Password=calrevel"
            For i As Integer = 0 To args.Length - 2
                If args(i) = "--port" Then port = CInt(args(i + 1))
                If args(i) = "--db" Then db = args(i + 1)
            Next

            Dim root As String = Environment.GetEnvironmentVariable("CALREVEL_ROOT")
            Dim folder As String = If(String.IsNullOrEmpty(root), Path.Combine(Path.GetTempPath(), "calrevel-salesserver"), Path.Combine(root, "Logs"))
            Try
                Directory.CreateDirectory(folder)
                _logFile = Path.Combine(folder, "SalesServerStandIn.log")
            Catch
                _logFile = Nothing
            End Try

            _core = New SalesServerCore(db, folder, AddressOf Log)

            Dim listener As New HttpListener()
            listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", port))
            Try
                listener.Start()
            Catch ex As Exception
                Log("Cannot listen on 127.0.0.1:" & port & ": " & ex.Message)
                Return 1
            End Try
            Log(String.Format("{0} listening on http://127.0.0.1:{1}/WSCalrevelSalesSrvr.asmx", SalesServerCore.VERSION, port))
            While listener.IsListening
                Dim context As HttpListenerContext
                Try
                    context = listener.GetContext()
                Catch ex As Exception
                    Log("Listener stopped: " & ex.Message)
                    Exit While
                End Try
                ThreadPool.QueueUserWorkItem(Sub(state) Serve(CType(state, HttpListenerContext)), context)
            End While
            Return 0
        End Function

        Public Sub Log(message As String)
            Dim line As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & message
            SyncLock _logLock
                Console.WriteLine(line)
                If _logFile IsNot Nothing Then
                    Try
                        File.AppendAllText(_logFile, line & Environment.NewLine)
                    Catch
                    End Try
                End If
            End SyncLock
        End Sub

        Private Sub Serve(context As HttpListenerContext)
            Dim status As Integer = 200
            Dim body As String
            Try
                If context.Request.HttpMethod = "GET" Then
                    body = "<html><body>" & SalesServerCore.VERSION & "</body></html>"
                    Send(context, 200, "text/html; charset=utf-8", body)
                    Return
                End If
                Dim text As String
                Using reader As New StreamReader(context.Request.InputStream, If(context.Request.ContentEncoding, Encoding.UTF8))
                    text = reader.ReadToEnd()
                End Using
                body = Handle(text, status)
            Catch ex As Exception
                Log("Request failed: " & ex.ToString())
                status = 500
                body = Fault(ex.Message)
            End Try
            Send(context, status, "text/xml; charset=utf-8", body)
        End Sub

        Private Sub Send(context As HttpListenerContext, status As Integer, contentType As String, body As String)
            Try
                Dim bytes As Byte() = New UTF8Encoding(False).GetBytes(body)
                context.Response.StatusCode = status
                context.Response.ContentType = contentType
                context.Response.ContentLength64 = bytes.Length
                context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                context.Response.OutputStream.Close()
            Catch ex As Exception
                Log("Reply not sent: " & ex.Message)
            End Try
        End Sub

        Private Function Envelope(content As XElement) As String
            Dim env As New XElement(SOAP + "Envelope",
                                    New XAttribute(XNamespace.Xmlns + "soap", SOAP.NamespaceName),
                                    New XElement(SOAP + "Body", content))
            Return "<?xml version=""1.0"" encoding=""utf-8""?>" & env.ToString(SaveOptions.DisableFormatting)
        End Function

        Private Function Fault(message As String) As String
            Return Envelope(New XElement(SOAP + "Fault", New XElement("faultcode", "soap:Server"), New XElement("faultstring", message)))
        End Function

        ''' <summary>Answers one SOAP message.</summary>
        Private Function Handle(text As String, ByRef status As Integer) As String
            Dim doc As XDocument = XDocument.Parse(text)
            Dim bodyElement As XElement = doc.Descendants(SOAP + "Body").FirstOrDefault()
            Dim op As XElement = If(bodyElement Is Nothing, Nothing, bodyElement.Elements().FirstOrDefault())
            If op Is Nothing Then
                status = 500
                Return Fault("No SOAP body")
            End If
            Dim ws As XNamespace = WS_NS
            Dim msg As XNamespace = MSG_NS
            Select Case op.Name.LocalName
                Case "ExecuteXML"
                    Dim req As XElement = op.Elements().FirstOrDefault()
                    If req Is Nothing Then
                        status = 500
                        Return Fault("No VSSRequest")
                    End If
                    Dim f = Function(n As String) As String
                                Dim e As XElement = req.Elements().FirstOrDefault(Function(x) x.Name.LocalName = n)
                                Return If(e Is Nothing, "", e.Value)
                            End Function
                    Dim params As String() = {f("param1"), f("param2"), f("param3"), f("param4"), f("param5"), f("param6")}
                    Dim r As CommandResult = _core.Execute(f("clientid"), f("transidtemp"), f("cmdname"), params)
                    Dim resp As New XElement(msg + "VSSResponse", New XElement(msg + "returncode", r.Code))
                    If f("returnbinary").Trim().ToUpperInvariant() = "Y" Then
                        resp.Add(New XElement(msg + "returndatabinary", Convert.ToBase64String(Encoding.Unicode.GetBytes(r.Data))))
                    Else
                        resp.Add(New XElement(msg + "returndata", r.Data))
                    End If
                    ' On a general error (5) the log entries are the reply itself (client id first, as
                    ' SalesSrvrProxy parses them).
                    resp.Add(New XElement(msg + "logentrylist", If(r.Code = 5 AndAlso r.Data.StartsWith("|"), r.Data, "")))
                    Return Envelope(New XElement(ws + "ExecuteXMLResponse", resp))
                Case "Execute", "ExecuteEx"
                    Dim f = Function(n As String) As String
                                Dim e As XElement = op.Elements().FirstOrDefault(Function(x) x.Name.LocalName = n)
                                Return If(e Is Nothing, "", e.Value)
                            End Function
                    Dim params As String() = {f("Param1"), f("Param2"), f("Param3"), f("Param4"), f("Param5"), f("Param6")}
                    Dim r As CommandResult = _core.Execute(f("ClientID"), f("TransIdTemp"), f("CmdName"), params)
                    Dim resultName As String = If(op.Name.LocalName = "Execute", "ExecuteResult", "ExecuteExResult")
                    Return Envelope(New XElement(ws + (op.Name.LocalName & "Response"),
                                                 New XElement(ws + resultName, r.Code),
                                                 New XElement(ws + "ReturnData", r.Data)))
                Case "GetVersionEx"
                    Return Envelope(New XElement(ws + "GetVersionExResponse", New XElement(ws + "GetVersionExResult", SalesServerCore.VERSION)))
                Case "GetVersion"
                    Return Envelope(New XElement(ws + "GetVersionResponse", New XElement(ws + "GetVersionResult", SalesServerCore.VERSION)))
                Case Else
                    status = 500
                    Return Fault("Unknown operation: " & op.Name.LocalName)
            End Select
        End Function

    End Module

End Namespace
