' Stand-in for the maker's SOAP provider of the typed Sales Server client (namespace visVSSSoap,
' class VSSSOAPProvider(url, timeoutMs, decompress), made by Utility.CreateVssProvider,
' Utility.vb:925). It carries each typed command over stubs/SalesServerChannel.vb, the same
' SOAP ExecuteXML message that src/WebVSS/Reference.vb sends, so every way of reaching the
' Sales Server stand-in sees one state.
Namespace visVSSSoap

    Public Class VSSSOAPProvider
        Inherits visVSSDataContract.VSSProvider

        Private ReadOnly _url As String
        Private ReadOnly _timeoutMs As Integer
        Private ReadOnly _decompress As Boolean

        ''' <param name="url">The Sales Server web service address; empty means the channel's default.</param>
        ''' <param name="timeoutMs">Milliseconds; zero or less means the provider's default (60 s).</param>
        ''' <param name="decompress">Accepted and kept; the stand-in server never compresses.</param>
        Public Sub New(url As String, timeoutMs As Integer, decompress As Boolean)
            _url = url
            _timeoutMs = If(timeoutMs > 0, timeoutMs, 60000)
            _decompress = decompress
        End Sub

        Public ReadOnly Property Url As String
            Get
                Return _url
            End Get
        End Property

        Public ReadOnly Property TimeoutMs As Integer
            Get
                Return _timeoutMs
            End Get
        End Property

        Public ReadOnly Property Decompress As Boolean
            Get
                Return _decompress
            End Get
        End Property

        Public Overrides Function Execute(serverName As String, clientId As String, transIdTemp As String,
                                          cmdName As String, params As String(), ByRef returnData As String) As Integer
            Return Calrevel.Stubs.SalesServerChannel.Execute(_url, clientId, transIdTemp, cmdName, params, returnData, _timeoutMs)
        End Function

    End Class

End Namespace
