' Stand-in plumbing, not a library of the maker's: the one way that the stand-ins of the
' Sales Server's COM object and typed client (stubs/Vss) reach the Sales Server stand-in
' (stubs/SalesServer). It posts the same SOAP ExecuteXML message that the project's own proxy
' (src/WebVSS/Reference.vb) sends, so that all three ways of reaching it see one state.
' The address is the setting CALREVEL_SALESSERVER_URL (environment), else 127.0.0.1:8650.
Imports System.IO
Imports System.Net
Imports System.Text

Namespace Calrevel.Stubs

    Public Module SalesServerChannel

        Private Const WS_NS As String = "http://salesserver.example/webservices/wssalessrvr"
        Private Const MSG_NS As String = "http://salesserver.example/webservices/wssalessrvr/VSSMessage.xsd"

        Public Function DefaultUrl() As String
            Dim url As String = Environment.GetEnvironmentVariable("CALREVEL_SALESSERVER_URL")
            If String.IsNullOrEmpty(url) Then url = "http://127.0.0.1:8650/WSCalrevelSalesSrvr.asmx"
            Return url
        End Function

        ''' <summary>Sends one command; returns the Sales Server's return code and its data.</summary>
        Public Function Execute(url As String, clientId As String, transIdTemp As String, cmdName As String,
                                params As String(), ByRef returnData As String, Optional timeoutMs As Integer = 100000) As Integer
            If String.IsNullOrEmpty(url) Then url = DefaultUrl()
            Dim req As New XElement(XName.Get("VSSRequest", MSG_NS),
                                    New XElement(XName.Get("server", MSG_NS), ""),
                                    New XElement(XName.Get("clientid", MSG_NS), If(clientId, "")),
                                    New XElement(XName.Get("transidtemp", MSG_NS), If(transIdTemp, "")),
                                    New XElement(XName.Get("cmdname", MSG_NS), If(cmdName, "")))
            For i As Integer = 0 To 5
                Dim p As String = If(params IsNot Nothing AndAlso i < params.Length, params(i), "")
                req.Add(New XElement(XName.Get("param" & (i + 1), MSG_NS), If(p, "")))
            Next
            req.Add(New XElement(XName.Get("returnbinary", MSG_NS), "N"))
            Dim reply As XDocument = Post(url, "ExecuteXML", req, timeoutMs)
            Dim result As XElement = reply.Descendants(XName.Get("VSSResponse", MSG_NS)).First()
            returnData = CStr(result.Element(XName.Get("returndata", MSG_NS)))
            If returnData Is Nothing Then returnData = ""
            Return CInt(CStr(result.Element(XName.Get("returncode", MSG_NS))))
        End Function

        ''' <summary>Asks the Sales Server for its version (the GetVersionEx message of src/WebVSS/Reference.vb).</summary>
        Public Function GetVersion(url As String, Optional serverName As String = "", Optional timeoutMs As Integer = 100000) As String
            If String.IsNullOrEmpty(url) Then url = DefaultUrl()
            Dim reply As XDocument = Post(url, "GetVersionEx", New XElement(XName.Get("ServerName", WS_NS), If(serverName, "")), timeoutMs)
            Dim result As XElement = reply.Descendants(XName.Get("GetVersionExResult", WS_NS)).FirstOrDefault()
            Return If(result Is Nothing, "", result.Value)
        End Function

        ''' <summary>Posts one SOAP message whose body element is the action, holding content.</summary>
        Private Function Post(url As String, action As String, content As XElement, timeoutMs As Integer) As XDocument
            Dim soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
            Dim env As New XElement(soap + "Envelope", New XElement(soap + "Body", New XElement(XName.Get(action, WS_NS), content)))
            Dim body As Byte() = Encoding.UTF8.GetBytes(env.ToString(SaveOptions.DisableFormatting))
            Dim http As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            http.Method = "POST"
            http.ContentType = "text/xml; charset=utf-8"
            http.Headers.Add("SOAPAction", """" & WS_NS & "/" & action & """")
            http.Timeout = timeoutMs
            Using s As Stream = http.GetRequestStream()
                s.Write(body, 0, body.Length)
            End Using
            Using resp As WebResponse = http.GetResponse(), rs As Stream = resp.GetResponseStream()
                Return XDocument.Load(rs)
            End Using
        End Function

    End Module

End Namespace
