' Stand-in for the maker's local loyalty client (Calrevel.Loyalty.Client.LoyaltyRequest), which
' src/Order_Methods.vb (ExecuteLoyaltyRequestLocalAsynch) uses when loyalty does not go through the
' Sales Server proxy. It sends the same LoyaltyRequest command to the same Sales Server stand-in
' through Calrevel.Stubs.SalesServerChannel: Param1 the request type, Param4 the request text
' (rebuilt from RequestParams, see stubs/Loyalty/LoyaltyXml.vb), Param5 the data items.
' ClientSettings may name the server: "URL=http://host:port/..." (else the channel's default).
Imports System.Collections.Specialized
Imports Calrevel.Stubs
Imports Calrevel.Stubs.Loyalty

Namespace Calrevel.Loyalty.Client

    ''' <summary>A name and value of the answer: responsemsg (the answer's XML), responsedesc, responsecode.</summary>
    Public Class ResponseParam
        Public Property Name As String
        Public Property Value As String
        Public Sub New(name As String, value As String)
            Me.Name = name : Me.Value = value
        End Sub
    End Class

    Public Class LoyaltyRequest

        Private ReadOnly _params As New OrderedDictionary(StringComparer.OrdinalIgnoreCase)

        Public Property ClientSettings As String = ""
        ''' <summary>Kept for the caller; the answer is always handed back whole.</summary>
        Public Property SkipParse As Boolean
        Public Property ClientId As String = ""
        Public Property AppID As String = ""
        Public Property ClientDataItems As String = ""
        Public Property TimeoutMs As Integer = 100000
        Public ReadOnly Property ResponseParams As New List(Of ResponseParam)

        ''' <summary>The request's name and value pairs, in the order given.</summary>
        Public Property RequestParams(name As String) As String
            Get
                Return CStr(_params(name))
            End Get
            Set(value As String)
                _params(name) = value
            End Set
        End Property

        ''' <summary>Sends the request; 0 when answered, a negative code when it could not be sent or the
        ''' Sales Server refused it (-1 transport, -2 no loyalty answer, -rc for a Sales Server code).</summary>
        Public Function Request(cardType As String, requestType As String) As Integer
            ResponseParams.Clear()
            Try
                Dim pairs As New List(Of KeyValuePair(Of String, String))
                For Each k As String In _params.Keys
                    pairs.Add(New KeyValuePair(Of String, String)(k, CStr(_params(k))))
                Next
                If Not pairs.Any(Function(p) String.Equals(p.Key, "RequestType", StringComparison.OrdinalIgnoreCase)) Then
                    pairs.Insert(0, New KeyValuePair(Of String, String)("RequestType", requestType))
                End If
                Dim param4 As String = LoyaltyXml.EncodePairs(pairs)
                Dim reply As String = ""
                Dim rc As Integer = SalesServerChannel.Execute(ServerUrl(), ClientId, "", "LoyaltyRequest",
                                                               {requestType, "", "", param4, If(ClientDataItems, ""), ""}, reply, TimeoutMs)
                If rc <> 0 Then
                    ResponseParams.Add(New ResponseParam("responsedesc", "Sales Server returned " & rc & ": " & reply))
                    Return -Math.Abs(rc)
                End If
                ' The reply is delimited like every Sales Server reply: delimiter first, client id,
                ' four header fields, then the loyalty code and the loyalty answer.
                Dim parts As String() = If(reply.Length >= 2, reply.Substring(1, reply.Length - 2).Split(reply(0)), New String() {})
                If parts.Length < 7 Then
                    ResponseParams.Add(New ResponseParam("responsedesc", "No loyalty answer in: " & reply))
                    Return -2
                End If
                ResponseParams.Add(New ResponseParam("responsecode", parts(5)))
                ResponseParams.Add(New ResponseParam("responsemsg", parts(6)))
                ResponseParams.Add(New ResponseParam("responsedesc", "OK"))
                Return 0
            Catch ex As Exception
                ResponseParams.Add(New ResponseParam("responsedesc", ex.Message))
                Return -1
            End Try
        End Function

        Private Function ServerUrl() As String
            For Each part As String In If(ClientSettings, "").Split(";"c)
                Dim kv = part.Split(New Char() {"="c}, 2)
                If kv.Length = 2 AndAlso kv(0).Trim().Equals("URL", StringComparison.OrdinalIgnoreCase) Then Return kv(1).Trim()
            Next
            Return SalesServerChannel.DefaultUrl()
        End Function

    End Class

End Namespace
