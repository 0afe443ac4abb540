' Builds VSS clients for a given cinema. Each Create call looks up the cinema's server name, web
' service URL and timeout through spGetCinemaServerName. It then creates a provider with the
' factory's decompression setting and wraps it in a VSSProxy that carries the factory's client ID,
' plus a per-cinema unsupported-method checker.
Namespace Vss
Public Class VssClientFactory

    Private ReadOnly _dataServices As DataServices
    Private ReadOnly _clientId As String
    Private ReadOnly _enableDecompression As Boolean

    Public Sub New(dataServices As DataServices, clientId As String, Optional enableDecompression As Boolean = False)
        _dataServices = dataServices
        _clientId = clientId
        _enableDecompression = enableDecompression
    End Sub

    Public Function Create(cinemaId As String) As visVSSProxy.IVSSClient
        If String.IsNullOrEmpty(cinemaId) Then Throw New ArgumentNullException("cinemaId")
        Return GetVssClientForCinema(cinemaId)
    End Function

    Private Function GetVssClientForCinema(ByVal cinemaId As String) As visVSSProxy.IVSSClient
        Dim errorMsg As String = ""
        ' Two rows by one column: row 0 holds the parameter name and row 1 holds its value.
        Dim sqlParams(,) As String = New String(1, 0) {}
        sqlParams(0, 0) = "@Cinema_strID"
        sqlParams(1, 0) = cinemaId

        Dim dsResult = _dataServices.GetDataSet("spGetCinemaServerName", sqlParams, errorMsg)
        ' Any message other than "OK" is treated as a failure and thrown with that message.
        If dsResult Is Nothing OrElse errorMsg <> "OK" Then
            Throw New Exception(errorMsg)
        End If

        ' Only the first row of the first table is read.
        Dim serverName = CStr(dsResult.Tables(0).Rows(0)("Cinema_strServerName"))
        Dim url = CStr(dsResult.Tables(0).Rows(0)("Cinema_strVSSWebServiceURL"))
        Dim timeout = CInt(dsResult.Tables(0).Rows(0)("Cinema_intVSSWebServiceTimeout"))
        ' -1 indicates to vssProvider to use its internal default
        Dim timeoutToUse = If(timeout > 0, timeout, -1)
        Dim vssProvider = Utility.CreateVssProvider(url, timeoutToUse, _enableDecompression)
        Dim vss = New visVSSProxy.VSSProxy(vssProvider) With {.ClientId = _clientId, .ServerName = serverName}
        Dim vssUnsupportedMethodChecker = New CachingVssUnsupportedMethodChecker(cinemaId)
        Return New visVSSProxy.VSSClient(vss, vssUnsupportedMethodChecker)
    End Function

End Class
End Namespace
