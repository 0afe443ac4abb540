' Stands in for the maker's payments library Calrevel.Payments.OrderList, which no registry serves.
' Written from its caller, Order.LoyaltyCards.vb SerializeOrderDetails/GetConcessionItem (lines 215-326): an
' OrderList of OrderLines, each with a LineType (Ticket or Concession) and named Properties; Add
' puts a line under a key (the line number); Serialize turns the list plus the caller's extra
' order details into text for the payment page.
'
' Serialize writes XML:
'   <OrderList>
'     <OrderDetails><Detail Name="..." Value="..."/>...</OrderDetails>
'     <OrderLines>
'       <OrderLine Key="1" LineType="Ticket"><Property Name="TType_strCode" Value="A001"/>...</OrderLine>
'     </OrderLines>
'   </OrderList>
' Numbers and dates are written in the invariant culture. Deserialize reads it back (values as text).
Imports System.Globalization
Imports System.Xml

Namespace Calrevel.Payments.OrderList

    ''' <summary>The order's lines, in the order they were added, each under a unique key.</summary>
    Public Class OrderList
        Implements IEnumerable(Of OrderLine)

        Public Enum LineType
            Unknown = 0
            Ticket = 1
            Concession = 2
        End Enum

        Private ReadOnly _keys As New List(Of String)
        Private ReadOnly _lines As New Dictionary(Of String, OrderLine)(StringComparer.Ordinal)

        ''' <summary>Adds the line under key; a key already used throws ArgumentException.</summary>
        Public Sub Add(line As OrderLine, key As String)
            If line Is Nothing Then Throw New ArgumentNullException(NameOf(line))
            If key Is Nothing Then Throw New ArgumentNullException(NameOf(key))
            _lines.Add(key, line)
            _keys.Add(key)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _keys.Count
            End Get
        End Property

        ''' <summary>The line added under key, or Nothing.</summary>
        Default Public ReadOnly Property Item(key As String) As OrderLine
            Get
                Dim line As OrderLine = Nothing
                _lines.TryGetValue(key, line)
                Return line
            End Get
        End Property

        Public ReadOnly Property Keys As IList(Of String)
            Get
                Return _keys.AsReadOnly()
            End Get
        End Property

        ''' <summary>The list and the extra order details as XML text (see the top of this file).</summary>
        Public Function Serialize(Optional additionalOrderDetails As IDictionary(Of String, String) = Nothing) As String
            Dim root As New XElement("OrderList")
            Dim details As New XElement("OrderDetails")
            If additionalOrderDetails IsNot Nothing Then
                For Each pair In additionalOrderDetails
                    details.Add(New XElement("Detail", New XAttribute("Name", pair.Key), New XAttribute("Value", If(pair.Value, ""))))
                Next
            End If
            root.Add(details)
            Dim lines As New XElement("OrderLines")
            For Each key In _keys
                Dim line As OrderLine = _lines(key)
                Dim element As New XElement("OrderLine", New XAttribute("Key", key), New XAttribute("LineType", line.LineType.ToString()))
                For Each name In line.Properties.Names
                    element.Add(New XElement("Property", New XAttribute("Name", name), New XAttribute("Value", FormatValue(line.Properties(name)))))
                Next
                lines.Add(element)
            Next
            root.Add(lines)
            Return root.ToString(SaveOptions.DisableFormatting)
        End Function

        ''' <summary>
        ''' Reads text made by Serialize; property values come back as strings. The extra order
        ''' details go into additionalOrderDetails when it is given.
        ''' </summary>
        Public Shared Function Deserialize(text As String, Optional additionalOrderDetails As IDictionary(Of String, String) = Nothing) As OrderList
            Dim root As XElement = XElement.Parse(text)
            Dim list As New OrderList()
            If additionalOrderDetails IsNot Nothing Then
                For Each detail In root.Elements("OrderDetails").Elements("Detail")
                    additionalOrderDetails(CStr(detail.Attribute("Name"))) = CStr(detail.Attribute("Value"))
                Next
            End If
            For Each element In root.Elements("OrderLines").Elements("OrderLine")
                Dim line As New OrderLine()
                Dim kind As LineType = LineType.Unknown
                [Enum].TryParse(CStr(element.Attribute("LineType")), kind)
                line.LineType = kind
                For Each prop In element.Elements("Property")
                    line.Properties(CStr(prop.Attribute("Name"))) = CStr(prop.Attribute("Value"))
                Next
                list.Add(line, CStr(element.Attribute("Key")))
            Next
            Return list
        End Function

        Private Shared Function FormatValue(value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
            If TypeOf value Is DateTime Then Return DirectCast(value, DateTime).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            Dim formattable As IFormattable = TryCast(value, IFormattable)
            If formattable IsNot Nothing Then Return formattable.ToString(Nothing, CultureInfo.InvariantCulture)
            Return value.ToString()
        End Function

        Public Function GetEnumerator() As IEnumerator(Of OrderLine) Implements IEnumerable(Of OrderLine).GetEnumerator
            Return _keys.Select(Function(k) _lines(k)).GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

    ''' <summary>One line of an order: its kind and its named values.</summary>
    Public Class OrderLine

        Public Property LineType As OrderList.LineType

        Public ReadOnly Property Properties As New OrderLineProperties()

    End Class

    ''' <summary>Named values of a line, in the order first set; a name never set reads as Nothing.</summary>
    Public Class OrderLineProperties

        Private ReadOnly _names As New List(Of String)
        Private ReadOnly _values As New Dictionary(Of String, Object)(StringComparer.Ordinal)

        Default Public Property Item(name As String) As Object
            Get
                Dim value As Object = Nothing
                _values.TryGetValue(name, value)
                Return value
            End Get
            Set(value As Object)
                If Not _values.ContainsKey(name) Then _names.Add(name)
                _values(name) = value
            End Set
        End Property

        Public Function Contains(name As String) As Boolean
            Return _values.ContainsKey(name)
        End Function

        Public ReadOnly Property Names As IList(Of String)
            Get
                Return _names.AsReadOnly()
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _names.Count
            End Get
        End Property

    End Class

End Namespace
