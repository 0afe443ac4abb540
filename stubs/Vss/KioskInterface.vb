' Stand-in for the Sales Server's COM object "CalrevelSalesSrvr.KioskInterface" (made by
' SalesSrvrProxy.GetVSS with CreateObject("CalrevelSalesSrvr.KioskInterface", server),
' SalesSrvrProxy.vb:390/403, when the cinema does not use the web service). Under Mono,
' CreateObject makes this class by its ProgId. Cmd prepares one command, Execute sends it to
' the Sales Server stand-in over stubs/SalesServerChannel.vb and returns its code, GetData
' returns its reply; GetVersion asks for the server's version.
Imports System.Runtime.InteropServices

Namespace CalrevelSalesSrvr

    <ComVisible(True), ProgId("CalrevelSalesSrvr.KioskInterface")>
    Public Class KioskInterface

        Private _clientId As String = ""
        Private _transIdTemp As String = ""
        Private _cmdName As String = ""
        Private _params As String() = New String(5) {}
        Private _data As String = ""
        Private _url As String

        Public Sub New()
            _url = Calrevel.Stubs.SalesServerChannel.DefaultUrl()
        End Sub

        ''' <summary>The Sales Server's address; the channel's default unless set.</summary>
        Public Property Url As String
            Get
                Return _url
            End Get
            Set(value As String)
                _url = value
            End Set
        End Property

        ''' <summary>Prepares a command; returns a non-empty token (the command name) when it is set up.</summary>
        Public Function Cmd(clientId As String, transIdTemp As String, cmdName As String,
                            Optional param1 As String = "", Optional param2 As String = "", Optional param3 As String = "",
                            Optional param4 As String = "", Optional param5 As String = "", Optional param6 As String = "") As String
            If String.IsNullOrEmpty(cmdName) Then Return ""
            _clientId = If(clientId, "")
            _transIdTemp = If(transIdTemp, "")
            _cmdName = cmdName
            _params = New String() {If(param1, ""), If(param2, ""), If(param3, ""), If(param4, ""), If(param5, ""), If(param6, "")}
            _data = ""
            Return cmdName
        End Function

        ''' <summary>Sends the prepared command; returns the Sales Server's return code.</summary>
        Public Function Execute() As Short
            If _cmdName = "" Then Return -4
            Dim data As String = ""
            Dim rc As Integer = Calrevel.Stubs.SalesServerChannel.Execute(_url, _clientId, _transIdTemp, _cmdName, _params, data)
            _data = If(data, "")
            Return CShort(rc)
        End Function

        ''' <summary>The reply of the last Execute.</summary>
        Public Function GetData() As String
            Return _data
        End Function

        Public Function GetVersion() As String
            Return Calrevel.Stubs.SalesServerChannel.GetVersion(_url)
        End Function

    End Class

End Namespace
