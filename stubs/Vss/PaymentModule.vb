' Stand-in for the local payment module, COM "CalrevelPayment.PMAppInterfaceV2" (made with
' CreateObject at Order.PaymentComponent.vb:226, Order.PostChargeVoid.vb:242 and WebPaymentHistoryService.vb:44; called
' as Request(requestType, source, params, ByRef returnString) As Boolean). A payment device and
' host: it hands each request to the Sales Server stand-in through stubs/SalesServerChannel.vb
' as the PaymentRequest command, so the same rules (Luhn check, expiry, gift-card balances,
' payment log) decide as for the Sales Server's own PaymentRequest.
'
' Reply: True when the request was carried out (an approval or a decline alike: the verdict is
' in the reply's RESPONSE_CODE, "00" approved); False when it could not be (unknown request,
' bad data, no Sales Server). returnString is the module's reply: a one-character lead ("|")
' then NAME|value| pairs (RESPONSE_CODE, RESPONSE_TEXT, AUTH_ID, ...), the shape that
' Order.CalrevelPaymentRequest reads after dropping the first character.
Imports System.Runtime.InteropServices

Namespace CalrevelPayment

    <ComVisible(True), ProgId("CalrevelPayment.PMAppInterfaceV2")>
    Public Class PMAppInterfaceV2

        Private Const CLIENT_ID As String = "PMAPPV2"

        Public Property Url As String = Calrevel.Stubs.SalesServerChannel.DefaultUrl()

        ''' <summary>Text of the last failure, for the caller's log.</summary>
        Public Property LastError As String = ""

        Public Function Request(requestType As String, source As String, requestParams As String, ByRef returnString As String) As Boolean
            returnString = ""
            LastError = ""
            Try
                Dim data As String = ""
                Dim rc As Integer = Calrevel.Stubs.SalesServerChannel.Execute(Url, CLIENT_ID, "", "PaymentRequest",
                                                                              New String() {If(requestType, ""), If(source, ""), If(requestParams, "")}, data)
                ' The Sales Server's reply: delimiter, client id, four header fields, then the
                ' module's own reply, which starts with its one-character lead.
                Dim payload As String = StripHeader(If(data, ""))
                If rc <> 0 Then
                    LastError = payload
                    Return False
                End If
                returnString = payload
                Return True
            Catch ex As Exception
                LastError = ex.Message
                Return False
            End Try
        End Function

        Private Shared Function StripHeader(reply As String) As String
            If reply.Length = 0 Then Return ""
            Dim delimiter As Char = reply(0)
            Dim rest As String = reply
            For i As Integer = 1 To 6
                Dim p As Integer = rest.IndexOf(delimiter)
                If p < 0 Then Return ""
                rest = rest.Substring(p + 1)
            Next
            Return rest
        End Function

    End Class

End Namespace
