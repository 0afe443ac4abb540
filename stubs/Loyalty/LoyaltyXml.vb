' Stand-in plumbing for the loyalty interpreter stand-in (not a class of the maker's): the one
' message format that MsgBuilder writes, the Sales Server's loyalty desk
' (stubs/SalesServer/Loyalty/LoyaltyDesk.vb) reads and answers, and MsgReader reads back.
'
' Request: one delimited text (what MsgBuilder.RequestDelimParams gives and the Sales Server
'   command LoyaltyRequest carries in Param4): the first character is the delimiter, then name and
'   value pairs, each followed by the delimiter: "|RequestType|ReturnMember|CardNumber|6001...|".
'   A "|" inside a value is written "^~^" (src/Order_Methods.vb turns it back). The pair
'   DataItems carries the data item nodes (a <DataItems> element with e.g. a <Member>), which
'   MsgBuilder.RequestDataItemNodes gives too (Param5).
' Answer: <LoyaltyResponse Type=".." Code="0" Description="OK"> with, as the request asks,
'   <Member> (scalar fields as <Param Name="..">, then <Balances>, <Messages>, <Recognitions>),
'   <Members>, <Transactions>, <ReferenceData>, <Values> (<Param Name=".."> results such as
'   TransactionId or CardNumber). ToWire writes it on one line with "|" as &#124;, so that the
'   Sales Server's delimited reply never splits it.
Imports System.Globalization
Imports System.Reflection
Imports System.Text
Imports Calrevel.Loyalty.Interpreter

Namespace Calrevel.Stubs.Loyalty

    Public Module LoyaltyXml

        Public Const PIPE_ESCAPE As String = "^~^"
        Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        ' ---- request text ----

        ''' <summary>"|RequestType|type|name|value|...|DataItems|xml|"</summary>
        Public Function EncodeRequest(requestType As String, pairs As IEnumerable(Of KeyValuePair(Of String, String)), dataItems As String) As String
            Dim all As New List(Of KeyValuePair(Of String, String)) From {New KeyValuePair(Of String, String)("RequestType", requestType)}
            all.AddRange(pairs)
            If Not String.IsNullOrEmpty(dataItems) Then all.Add(New KeyValuePair(Of String, String)("DataItems", dataItems))
            Return EncodePairs(all)
        End Function

        ''' <summary>"|name|value|...|", a "|" inside a name or value written "^~^".</summary>
        Public Function EncodePairs(pairs As IEnumerable(Of KeyValuePair(Of String, String))) As String
            Dim sb As New StringBuilder("|")
            For Each p In pairs
                sb.Append(If(p.Key, "").Replace("|", PIPE_ESCAPE)).Append("|"c).Append(If(p.Value, "").Replace("|", PIPE_ESCAPE)).Append("|"c)
            Next
            Return sb.ToString()
        End Function

        ''' <summary>Reads a delimited request text into its pairs (names compared without case).</summary>
        Public Function DecodeRequest(text As String) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            If String.IsNullOrEmpty(text) Then Return result
            Dim delim As Char = text(0)
            Dim parts = text.Substring(1).Split(delim)
            ' The last part follows the closing delimiter and is dropped.
            For i As Integer = 0 To parts.Length - 3 Step 2
                result(parts(i).Replace(PIPE_ESCAPE, "|")) = parts(i + 1).Replace(PIPE_ESCAPE, "|")
            Next
            Return result
        End Function

        ' ---- answers ----

        Public Function NewResponse(requestType As String, code As Integer, description As String) As XElement
            Return New XElement("LoyaltyResponse", New XAttribute("Type", If(requestType, "")),
                                New XAttribute("Code", code.ToString(Inv)), New XAttribute("Description", If(description, "")))
        End Function

        ''' <summary>One line, with "|" written as a character reference.</summary>
        Public Function ToWire(response As XElement) As String
            Return response.ToString(SaveOptions.DisableFormatting).Replace("|", "&#124;")
        End Function

        ''' <summary>The answer's root, or Nothing when the text is no answer.</summary>
        Public Function ParseResponse(xml As String) As XElement
            If String.IsNullOrWhiteSpace(xml) Then Return Nothing
            Try
                Dim root = XElement.Parse(xml)
                Return If(root.Name.LocalName = "LoyaltyResponse", root, root.Descendants("LoyaltyResponse").FirstOrDefault())
            Catch ex As System.Xml.XmlException
                Return Nothing
            End Try
        End Function

        Public Function ResponseCode(root As XElement) As Integer
            Dim v As Integer
            If root Is Nothing OrElse Not Integer.TryParse(CStr(root.Attribute("Code")), NumberStyles.Integer, Inv, v) Then Return -1
            Return v
        End Function

        Public Function ResponseDescription(root As XElement) As String
            If root Is Nothing Then Return "No loyalty response"
            Return If(CStr(root.Attribute("Description")), "")
        End Function

        ''' <summary>Result values of an answer as &lt;Values&gt;&lt;Param Name=".."&gt;.</summary>
        Public Function ValuesElement(ParamArray pairs As String()) As XElement
            Dim el As New XElement("Values")
            For i As Integer = 0 To pairs.Length - 2 Step 2
                el.Add(ParamElement(pairs(i), pairs(i + 1)))
            Next
            Return el
        End Function

        Public Function GetValue(root As XElement, name As String) As String
            If root Is Nothing Then Return ""
            Dim v = root.Elements("Values").Elements("Param").FirstOrDefault(Function(p) String.Equals(CStr(p.Attribute("Name")), name, StringComparison.OrdinalIgnoreCase))
            Return If(v Is Nothing, "", v.Value)
        End Function

        ' ---- member ----

        Public Function MemberToXml(m As LoyaltyMember, includePassword As Boolean) As XElement
            Dim el As New XElement("Member")
            For Each p In SimpleProperties(GetType(LoyaltyMember))
                If p.Name = "Password" AndAlso Not includePassword Then Continue For
                Dim v As String = FormatValue(p.GetValue(m, Nothing))
                If v <> "" Then el.Add(ParamElement(If(p.Name = "Password", "MemberPassword", p.Name), v))
            Next
            el.Add(New XElement("Balances", m.BalanceList.Select(Function(b) ObjectElement("Balance", b))))
            el.Add(New XElement("Messages", m.MessageList.Select(Function(x) ObjectElement("Message", x))))
            el.Add(New XElement("Recognitions",
                                m.TicketTypeList.Select(Function(x) ObjectElement("Ticket", x)),
                                m.ConcessionList.Select(Function(x) ObjectElement("Concession", x)),
                                m.DiscountList.Select(Function(x) ObjectElement("Discount", x)),
                                m.AdvanceBookingList.Select(Function(x) ObjectElement("AdvanceBooking", x))))
            Return el
        End Function

        Public Function MemberFromXml(el As XElement) As LoyaltyMember
            Dim m As New LoyaltyMember()
            Dim props = SimpleProperties(GetType(LoyaltyMember)).ToDictionary(Function(p) p.Name, StringComparer.OrdinalIgnoreCase)
            For Each p In el.Elements("Param")
                Dim name As String = CStr(p.Attribute("Name"))
                If String.Equals(name, "MemberPassword", StringComparison.OrdinalIgnoreCase) Then name = "Password"
                Dim pi As PropertyInfo = Nothing
                If name IsNot Nothing AndAlso props.TryGetValue(name, pi) Then pi.SetValue(m, ParseValue(p.Value, pi.PropertyType), Nothing)
            Next
            m.BalanceList = el.Elements("Balances").Elements("Balance").Select(Function(x) ReadObject(Of BalanceType)(x)).ToList()
            m.MessageList = el.Elements("Messages").Elements("Message").Select(Function(x) ReadObject(Of Message)(x)).ToList()
            Dim rec = el.Elements("Recognitions")
            m.TicketTypeList = rec.Elements("Ticket").Select(Function(x) ReadObject(Of TicketType)(x)).ToList()
            m.ConcessionList = rec.Elements("Concession").Select(Function(x) ReadObject(Of Concession)(x)).ToList()
            m.DiscountList = rec.Elements("Discount").Select(Function(x) ReadObject(Of Discount)(x)).ToList()
            m.AdvanceBookingList = rec.Elements("AdvanceBooking").Select(Function(x) ReadObject(Of AdvanceBooking)(x)).ToList()
            Return m
        End Function

        ''' <summary>A deep copy (through the XML form), password included.</summary>
        Public Function CloneMember(m As LoyaltyMember) As LoyaltyMember
            Return MemberFromXml(MemberToXml(m, True))
        End Function

        ' ---- plain objects: each read/write property of a simple type is an attribute ----

        Public Function ObjectElement(name As String, obj As Object) As XElement
            Dim el As New XElement(name)
            For Each p In SimpleProperties(obj.GetType())
                Dim v As String = FormatValue(p.GetValue(obj, Nothing))
                If v <> "" Then el.Add(New XAttribute(p.Name, v))
            Next
            Return el
        End Function

        Public Function ReadObject(Of T As New)(el As XElement) As T
            Dim obj As New T()
            For Each p In SimpleProperties(GetType(T))
                Dim a = el.Attribute(p.Name)
                If a IsNot Nothing Then p.SetValue(obj, ParseValue(a.Value, p.PropertyType), Nothing)
            Next
            Return obj
        End Function

        ''' <summary>Copies each simple read/write property of a member but those named in except.</summary>
        Public Sub CopyFields(source As LoyaltyMember, target As LoyaltyMember, ParamArray except As String())
            For Each p In SimpleProperties(GetType(LoyaltyMember))
                If Not except.Contains(p.Name, StringComparer.OrdinalIgnoreCase) Then p.SetValue(target, p.GetValue(source, Nothing), Nothing)
            Next
        End Sub

        Public Function ParamElement(name As String, value As String) As XElement
            Return New XElement("Param", New XAttribute("Name", name), If(value, ""))
        End Function

        Private Function SimpleProperties(t As Type) As IEnumerable(Of PropertyInfo)
            Return t.GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(
                Function(p) p.CanRead AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0 AndAlso IsSimple(p.PropertyType))
        End Function

        Private Function IsSimple(t As Type) As Boolean
            Dim u As Type = If(Nullable.GetUnderlyingType(t), t)
            Return u Is GetType(String) OrElse u Is GetType(Boolean) OrElse u Is GetType(Integer) OrElse u Is GetType(Decimal) OrElse u Is GetType(Date)
        End Function

        Public Function FormatValue(v As Object) As String
            If v Is Nothing Then Return ""
            If TypeOf v Is Date Then
                Dim d = CDate(v)
                Return If(d = Date.MinValue, "", d.ToString("yyyy-MM-ddTHH:mm:ss", Inv))
            End If
            If TypeOf v Is Boolean Then Return If(CBool(v), "Y", "N")
            Return Convert.ToString(v, Inv)
        End Function

        Public Function ParseValue(s As String, t As Type) As Object
            Dim u As Type = If(Nullable.GetUnderlyingType(t), t)
            If u Is GetType(String) Then Return If(s, "")
            If String.IsNullOrEmpty(s) Then
                If Nullable.GetUnderlyingType(t) IsNot Nothing Then Return Nothing
                If u Is GetType(Date) Then Return Date.MinValue
                Return Activator.CreateInstance(u)
            End If
            If u Is GetType(Boolean) Then Return s = "Y" OrElse s.Equals("true", StringComparison.OrdinalIgnoreCase) OrElse s = "1"
            If u Is GetType(Date) Then Return Date.Parse(s, Inv)
            Return Convert.ChangeType(s, u, Inv)
        End Function

    End Module

End Namespace
