' Wraps a remote sales server, called VSS, behind ISalesSrvrProxy, reaching it either through a
' late-bound COM object or through a WebVSS SOAP client. Callers get an instance from a
' CreateProxy factory and must call an Init overload before TransNew, ExecVSSCmd or GetVersion.
' Init records the client and cinema IDs and then calls GetVSS, which reads the cinema's server,
' routing and offline settings from the database and opens one channel. ExecVSSCmd sends every
' command over whichever channel exists. HandleCommunicationError can switch the instance to
' offline processing, and from then on commands return -26 without contacting the server.
Imports System.IO
Imports System.Text
Imports System.Guid
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports Calrevel.Connect.WebClient.Utility
Imports Calrevel.SalesServer.Client.Seating
Imports Calrevel.VSS



<Obsolete> Public Class SalesSrvrProxy
    Implements ISalesSrvrProxy

    ''' <summary>
    ''' Shared by every caller in the process: once a type is registered here, each later
    ''' CreateProxy call builds that type instead of this class.
    ''' </summary>
    Private Shared _salesServerProxyType As Type


    ' If ISalesSrvrProxy has a new implementation and you want the factory method 
    ' CreateProxy to return that implementation, you would call 
    ' SetSalesServerProxyImplementationType<NewSalesSrvrProxyImplementationType>()
    Public Shared Sub SetSalesServerProxyImplementationType(Of T As ISalesSrvrProxy)()
        _salesServerProxyType = GetType(T)
    End Sub

    ''' <summary>
    ''' Always returns this class and ignores any type registered in _salesServerProxyType.
    ''' </summary>
    Public Shared Function CreateSalesServerProxy() As SalesSrvrProxy
        Return New SalesSrvrProxy()
    End Function


    ''' <summary>
    ''' Nothing registered, or this class registered, both lead to a direct New, because this
    ''' class's constructors are private and Activator.CreateInstance would not find them.
    ''' </summary>
    Public Shared Function CreateProxy() As ISalesSrvrProxy

        If _salesServerProxyType Is Nothing OrElse _salesServerProxyType.Equals(GetType(SalesSrvrProxy)) Then
            Return New SalesSrvrProxy()
        Else
            ' The registered type needs an accessible parameterless constructor, or CreateInstance
            ' throws.
            Return DirectCast(Activator.CreateInstance(_salesServerProxyType), ISalesSrvrProxy)
        End If

    End Function

    Public Shared Function CreateProxy(ByVal AppId As String) As ISalesSrvrProxy

        If _salesServerProxyType Is Nothing OrElse _salesServerProxyType.Equals(GetType(SalesSrvrProxy)) Then
            Return New SalesSrvrProxy(AppId)
        Else
            ' The registered type needs a constructor that takes a single String, because the
            ' argument array holds only AppId.
            Return DirectCast(Activator.CreateInstance(_salesServerProxyType, New Object() {AppId}), ISalesSrvrProxy)
        End If

    End Function


    Public Shared Function CreateProxy(ByVal AppId As String, ByVal ConnectionString As String, _
                                       ByVal UserId As String, Optional ByVal EnableDecompression As Boolean = False) As ISalesSrvrProxy
        If _salesServerProxyType Is Nothing OrElse _salesServerProxyType.Equals(GetType(SalesSrvrProxy)) Then
            Return New SalesSrvrProxy(AppId, ConnectionString, UserId, EnableDecompression)
        Else
            ' The registered type needs a constructor that accepts these four arguments in this
            ' order; the optional EnableDecompression is always passed explicitly here.
            Return DirectCast(Activator.CreateInstance(_salesServerProxyType,
                                                       New Object() {AppId, ConnectionString,
                                                                     UserId, EnableDecompression}),
                              ISalesSrvrProxy)
        End If
    End Function

    Private Const CLASSNAME As String = "SalesSrvrProxy."

    ''' <summary>
    ''' Acts both as the COM host name and as a cache flag: GetVSS repeats its database lookup only
    ''' while this is empty.
    ''' </summary>
    Private msServerName As String = ""
    Private msCinemaDBName As String = ""
    Private msCinemaUseVSSWebService As String = ""
    Private msCinemaVSSWebServiceURL As String = ""
    ''' <summary>
    ''' The payment-route values are assigned only when the database column is non-blank, so a blank
    ''' column leaves any earlier value in place.
    ''' </summary>
    Private msCinemaUseVSSWebServicePay As String = ""
    Private msCinemaVSSWebServiceURLPay As String = ""
    ''' <summary>
    ''' Late-bound COM object, so Cmd, Execute, GetData and GetVersion are resolved at run time; at
    ''' most one of this and moVSSWebService is used per command.
    ''' </summary>
    Private moVSS As Object = Nothing
    Private moVSSWebService As WebVSS.WSCalrevelSalesSrvr = Nothing
    Private msClientID As String = ""
    Private msClientClass As String = ""
    Private msConfigUtilAppName As String = ""
    Private mbCinemaAllowsLoyalty As Boolean = False
    Private mbCinemaAllowsVoucherValidation As Boolean = False
    Private mbCinemaAllowsVoucherRedemption As Boolean = False
    Private mbCinemaAllowsPaymentVoid As Boolean = False
    Private msBizPartner As String = ""
    ''' <summary>
    ''' Records whether the current channel was built for payment requests, so GetVSS can tell
    ''' whether a cached COM object matches the kind of request being made.
    ''' </summary>
    Private mblnPaymentURLInUse As Boolean = False
    ''' <summary>
    ''' Zero means the database gave no value, and the web client keeps its own default timeout.
    ''' </summary>
    Private miWebServiceTimeout As Integer = 0
    Private msCinemaID As String = ""
    ''' <summary>
    ''' Within this file it is cleared only inside GetVSS, after a guard that returns early when it
    ''' is set, so an instance that has gone offline stays offline.
    ''' </summary>
    Private mbProcessOffline As Boolean = False


    Public Property CinemaAllowsLoyalty() As Boolean Implements ISalesSrvrProxy.CinemaAllowsLoyalty
        Get
            Return mbCinemaAllowsLoyalty
        End Get
        Set(value As Boolean)
            mbCinemaAllowsLoyalty = value
        End Set
    End Property

    Public Property CinemaAllowsVoucherValidation() As Boolean Implements ISalesSrvrProxy.CinemaAllowsVoucherValidation
        Get
            Return mbCinemaAllowsVoucherValidation
        End Get
        Set(value As Boolean)
            mbCinemaAllowsVoucherValidation = value
        End Set
    End Property

    Public Property CinemaAllowsVoucherRedemption() As Boolean Implements ISalesSrvrProxy.CinemaAllowsVoucherRedemption
        Get
            Return mbCinemaAllowsVoucherRedemption
        End Get
        Set(value As Boolean)
            mbCinemaAllowsVoucherRedemption = value
        End Set
    End Property

    Public Property CinemaAllowsPaymentVoid() As Boolean Implements ISalesSrvrProxy.CinemaAllowsPaymentVoid
        Get
            Return mbCinemaAllowsPaymentVoid
        End Get
        Set(value As Boolean)
            mbCinemaAllowsPaymentVoid = value
        End Set
    End Property

    Public Property BizPartner() As String Implements ISalesSrvrProxy.BizPartner
        Get
            Return msBizPartner
        End Get
        Set(value As String)
            msBizPartner = value
        End Set
    End Property

    Public ReadOnly Property ProcessOffline() As Boolean Implements ISalesSrvrProxy.ProcessOffline
        Get
            Return mbProcessOffline
        End Get
    End Property


    ''' <summary>
    ''' True for the OFF and ONOFF modes, which are also the two modes in which
    ''' HandleCommunicationError will switch the cinema offline.
    ''' </summary>
    Public ReadOnly Property OfflineModePermitted() As Boolean Implements ISalesSrvrProxy.OfflineModePermitted
        Get
            If msOfflineMode = MODE_OFF Or msOfflineMode = MODE_ONOFF Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    'Created factory methods to change from the Private Modifier to the Obsolete Modifier. This allowed this code 
    'to not require being stored in a private source repository.
    Private Sub New()
        msConfigUtilAppName = ""
    End Sub

    Private Sub New(ByVal AppId As String)
        msConfigUtilAppName = AppId
    End Sub

    ''' <summary>
    ''' Only this overload stores a connection string and a user ID, and DataServices in GetVSS and
    ''' HandleCommunicationError are built from that connection string.
    ''' </summary>
    Private Sub New(ByVal AppId As String, ByVal ConnectionString As String, ByVal UserId As String, _
                    Optional ByVal EnableDecompression As Boolean = False)
        msConfigUtilAppName = AppId
        msConnectionString = ConnectionString
        msCurrentUserId = UserId
        _enableDecompression = EnableDecompression
    End Sub


    '-----------------------------------------------------------------------------------------------
    Private Const MODE_ONOFF As String = "ONOFF"
    Private Const MODE_ON As String = "ON"
    Private Const MODE_OFF As String = "OFF"
    Private Const STATE_ON As String = ""
    ''' <summary>
    ''' In ONOFF mode a state equal to this value means the cinema is currently offline; any other
    ''' state value means it is online.
    ''' </summary>
    Private Const STATE_OFF As String = "X"

    ''' <summary>
    ''' MODE_ON is the default until GetVSS reads the cinema's mode, and HandleCommunicationError
    ''' does nothing while the mode is ON.
    ''' </summary>
    Private msOfflineMode As String = MODE_ON
    Private msOfflineState As String = ""
    ''' <summary>
    ''' When set by Init, GetVSS skips the offline-state lookup and HandleCommunicationError does
    ''' nothing, so communication failures never put the cinema offline.
    ''' </summary>
    Private m_blnOverrideOfflineState As Boolean
    Private msConnectionString As String = ""
    Private msCurrentUserId As String = ""
    Private _enableDecompression As Boolean = False

    ''' <summary>
    ''' Returns True once a channel exists. On the first call, or after the cached COM object is
    ''' dropped, it reads cinema settings through two stored procedures; later calls reuse the
    ''' cached values held in the fields. The channel then depends on the request kind: a payment
    ''' request with any payment setting present uses the payment URL or the normal web service URL,
    ''' or else COM; any other request uses the web service when the flag is "Y", or else COM.
    ''' </summary>
    Private Function GetVSS(ByVal CinemaID As String, ByVal IsPaymentTransaction As Boolean) As Boolean

        Dim sError As String = ""
        Dim oDS As DataSet = Nothing
        Dim oDSOff As DataSet = Nothing
        Dim ArgArray As String(,) = Nothing
        Dim objVoucherData As DataServices = Nothing

        ' A cached COM object is kept only if it was built for the same kind of request (payment
        ' or not). Otherwise it is released and msServerName is cleared, so the settings are read
        ' again. A web service client is not cached here and is rebuilt on every call.
        If moVSS IsNot Nothing Then
            If mblnPaymentURLInUse And Not IsPaymentTransaction Then
                msServerName = ""
                If Marshal.IsComObject(moVSS) Then Marshal.ReleaseComObject(moVSS)
                moVSS = Nothing
            ElseIf Not mblnPaymentURLInUse And IsPaymentTransaction Then
                msServerName = ""
                If Marshal.IsComObject(moVSS) Then Marshal.ReleaseComObject(moVSS)
                moVSS = Nothing
            Else
                Return True
            End If
        End If

        If CinemaID = "" Then
            ErrorMgr(0, "Required data missing for VSS initialisation.", "SalesSrvrProxy.GetVSS", msConfigUtilAppName)
            Return False
        End If

        ' Set by an earlier offline detection or failure, or by Init for an offline transaction;
        ' no database or server call is attempted.
        If ProcessOffline Then
            Return False
        End If

        'then get VSS details
        If msServerName = "" Then
            ' Any exception in the lookup, including reading row 0 of an empty result set, is
            ' logged and gives False, and the Finally block disposes the connection and both data
            ' sets.
            Try
                If objVoucherData Is Nothing Then objVoucherData = New DataServices(msConfigUtilAppName, msConnectionString)
                If Not objVoucherData.EstablishConnection(sError) Then Return False

                'Get the offline state of the cinema
                msOfflineMode = MODE_ON
                msOfflineState = ""
                ' The mode and state were reset to ON and empty just above, so with the override
                ' set the cinema is treated as online and only the server name lookup runs.
                If Not m_blnOverrideOfflineState Then
                    ReDim ArgArray(1, 0)
                    ArgArray(0, 0) = "@Cinema_strID"
                    ArgArray(1, 0) = CinemaID

                    oDSOff = objVoucherData.GetDataSet("spGetCinemaOfflineState", ArgArray, sError)
                    If oDSOff Is Nothing Or sError <> "OK" Then
                        ErrorMgr(0, sError, "SalesSrvrProxy.GetVSS", msConfigUtilAppName)
                        Return False
                    End If

                    'Set local vars to the Offline State values
                    msOfflineMode = MODE_ON
                    msOfflineState = ""
                    ' No row means the cinema keeps MODE_ON with an empty state, which is treated
                    ' as online.
                    If oDSOff.Tables(0).Rows.Count > 0 Then
                        msOfflineMode = CType(oDSOff.Tables(0).Rows(0)("Cinema_strOfflineMode"), String)
                        msOfflineState = CType(oDSOff.Tables(0).Rows(0)("Cinema_strOfflineState"), String)
                    End If
                    oDSOff.Dispose()
                    oDSOff = Nothing

                    ' Example: mode "ONOFF" with state "X" gives offline, and mode "ONOFF" with
                    ' state "" gives online. Offline returns False before any server details are
                    ' read.
                    If msOfflineMode = MODE_OFF Or (msOfflineMode = MODE_ONOFF And msOfflineState = STATE_OFF) Then
                        'We are in Offline Mode
                        mbProcessOffline = True
                        Return False
                    Else
                        mbProcessOffline = False
                    End If
                End If

                'Get the server name to talk to
                ReDim ArgArray(1, 0)
                ArgArray(0, 0) = "@Cinema_strID"
                ArgArray(1, 0) = CinemaID
                oDS = objVoucherData.GetDataSet("spGetCinemaServerName", ArgArray, sError)

                If oDS Is Nothing Or sError <> "OK" Then
                    ErrorMgr(0, sError, "SalesSrvrProxy.GetVSS", msConfigUtilAppName)
                    Return False
                End If

                ' Only the first row is read; if the procedure returns no rows the indexing throws
                ' and the outer Catch returns False.
                msServerName = CType(oDS.Tables(0).Rows(0)("Cinema_strServerName"), String)
                msCinemaDBName = CType(oDS.Tables(0).Rows(0)("Cinema_strDatabaseName"), String)
                msCinemaUseVSSWebService = CType(oDS.Tables(0).Rows(0)("Cinema_strUseVSSWebService"), String)
                msCinemaVSSWebServiceURL = CType(oDS.Tables(0).Rows(0)("Cinema_strVSSWebServiceURL"), String)
                ' Columns that are missing or hold DBNull throw here and are ignored, so the
                ' payment fields keep their previous values.
                Try
                    If CType(oDS.Tables(0).Rows(0)("Cinema_strUseVSSWebServicePay"), String).Trim <> "" Then
                        msCinemaUseVSSWebServicePay = CType(oDS.Tables(0).Rows(0)("Cinema_strUseVSSWebServicePay"), String).Trim.ToUpper
                    End If

                    If CType(oDS.Tables(0).Rows(0)("Cinema_strVSSWebServiceURLPay"), String).Trim <> "" Then
                        msCinemaVSSWebServiceURLPay = CType(oDS.Tables(0).Rows(0)("Cinema_strVSSWebServiceURLPay"), String).Trim
                    End If
                Catch ex As Exception
                    'Catch if these data fields don't exist
                End Try

                ' Convert.ToString turns DBNull into an empty string, so a null column means no
                ' loyalty; the comparison with "Y" ignores case.
                If UCase(Convert.ToString(oDS.Tables(0).Rows(0)("Cinema_strAllowLoyalty"))) = "Y" Then
                    mbCinemaAllowsLoyalty = True
                Else
                    mbCinemaAllowsLoyalty = False
                End If

                Dim sCheck As String
                ' The value is either "Y" or a pipe-delimited list of client classes. Example:
                ' "|KIOSK|WEB|" with client class "web" finds "|WEB|" and allows validation. If
                ' the column is absent the flag keeps its previous value.
                If oDS.Tables(0).Columns.Contains("Cinema_strAllowOnlineVoucherValidation") Then
                    sCheck = Convert.ToString(oDS.Tables(0).Rows(0)("Cinema_strAllowOnlineVoucherValidation"))
                    If UCase(sCheck) = "Y" Then
                        mbCinemaAllowsVoucherValidation = True
                    ElseIf UCase(sCheck).IndexOf("|" & UCase(msClientClass) & "|") >= 0 Then
                        mbCinemaAllowsVoucherValidation = True
                    Else
                        mbCinemaAllowsVoucherValidation = False
                    End If
                End If

                If oDS.Tables(0).Columns.Contains("Cinema_strAllowOnlineVoucherRedemption") Then
                    sCheck = Convert.ToString(oDS.Tables(0).Rows(0)("Cinema_strAllowOnlineVoucherRedemption"))
                    If UCase(sCheck) = "Y" Then
                        mbCinemaAllowsVoucherRedemption = True
                    ElseIf UCase(sCheck).IndexOf("|" & UCase(msClientClass) & "|") >= 0 Then
                        mbCinemaAllowsVoucherRedemption = True
                    Else
                        mbCinemaAllowsVoucherRedemption = False
                    End If
                End If

                If oDS.Tables(0).Columns.Contains("Cinema_strAllowPaymentVoid") Then
                    sCheck = Convert.ToString(oDS.Tables(0).Rows(0)("Cinema_strAllowPaymentVoid"))
                    If UCase(sCheck) = "Y" Then
                        mbCinemaAllowsPaymentVoid = True
                    ElseIf UCase(sCheck).IndexOf("|" + UCase(msClientClass) + "|") >= 0 Then
                        mbCinemaAllowsPaymentVoid = True
                    Else
                        mbCinemaAllowsPaymentVoid = False
                    End If
                End If

                ' Absent column leaves the timeout unchanged; a DBNull value makes the CType throw
                ' and fail the whole lookup.
                If oDS.Tables(0).Columns.Contains("Cinema_intVSSWebServiceTimeout") Then
                    miWebServiceTimeout =
                        CType(oDS.Tables(0).Rows(0)("Cinema_intVSSWebServiceTimeout"), Integer)
                End If

            Catch ex As Exception
                ErrorMgr(0, ex.Message.ToString, "SalesSrvrProxy.GetVSS", msConfigUtilAppName)
                Return False

            Finally
                ' Runs on every exit from the lookup, including the early Return False paths, so
                ' the connection and data sets are always disposed.
                If objVoucherData IsNot Nothing Then
                    objVoucherData.Dispose()
                    objVoucherData = Nothing
                End If
                If oDSOff IsNot Nothing Then
                    oDSOff.Dispose()
                    oDSOff = Nothing
                End If
                If oDS IsNot Nothing Then
                    oDS.Dispose()
                    oDS = Nothing
                End If

            End Try
        End If

        'Initialise VSS
        Try
            ' Example: a payment request for a cinema whose two payment columns are both blank
            ' goes to the Else branch and uses the normal route, with mblnPaymentURLInUse False.
            If IsPaymentTransaction And (msCinemaUseVSSWebServicePay <> "" Or msCinemaVSSWebServiceURLPay <> "") Then
                mblnPaymentURLInUse = True

                If msCinemaUseVSSWebServicePay = "Y" Then
                    moVSSWebService = New WebVSS.WSCalrevelSalesSrvr
                    moVSSWebService.Url = msCinemaVSSWebServiceURLPay
                    moVSSWebService.EnableDecompression = _enableDecompression
                ElseIf msCinemaUseVSSWebService = "Y" Then
                    'Use the VSS Web Service
                    moVSSWebService = New WebVSS.WSCalrevelSalesSrvr
                    moVSSWebService.Url = msCinemaVSSWebServiceURL
                    moVSSWebService.EnableDecompression = _enableDecompression
                Else
                    'Don't use the VSS Web Service 
                    moVSS = CreateObject("CalrevelSalesSrvr.KioskInterface", msServerName)
                End If
            Else
                mblnPaymentURLInUse = False
                ' The web service flag is compared with "Y" exactly as read, without trimming or
                ' case folding, unlike the payment flag.
                If msCinemaUseVSSWebService = "Y" Then
                    'Use the VSS Web Service
                    moVSSWebService = New WebVSS.WSCalrevelSalesSrvr
                    moVSSWebService.Url = msCinemaVSSWebServiceURL
                    moVSSWebService.EnableDecompression = _enableDecompression
                Else
                    'Don't use the VSS Web Service 
                    moVSS = CreateObject("CalrevelSalesSrvr.KioskInterface", msServerName)
                End If
            End If
            ' Creating the web client does not contact the server, so a bad URL is only detected
            ' when the first command runs.
            Return True
        Catch ex As Exception
            ' A failed COM creation counts as a communication failure and may put the cinema
            ' offline before the error is logged.
            HandleCommunicationError(ex)
            ErrorMgr(0, "Could Not Connect VSS at " + msServerName + ". Error: " + ex.Message.ToString, "GetVSS", msConfigUtilAppName)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Sends one command on whichever channel GetVSS created and returns the server's code, or a
    ''' negative local code. Offline returns -26, a missing Init or channel returns -8, a COM
    ''' failure returns -3 or -4, and a web service failure returns -1. Outcome carries the error
    ''' text and ReturnData the server's reply string.
    ''' </summary>
    Public Function ExecVSSCmd(ByVal TransIdTemp As String, ByVal CmdName As String, ByVal aParameters As _
                               VSSParameters, ByRef ReturnData As String, ByRef Outcome As String) As Integer _
                               Implements ISalesSrvrProxy.ExecVSSCmd

        ' Returns   0               'OK

        'On error  > 0             'Error Returned by VSS Component (call GetVssError to return error text)
        '          0               'Success
        '         -1               'VB Error
        '         -2               'VB Error
        '         -3               'VB Error
        '         -4               'VB Error
        '         -5               Specified Data Structure does not exist
        '         -6               No element with Specified Key in the Anchorage
        '         -7               Specified Key is not formatted correctly
        '         -8               Developer Init/Connection problem
        '         -9               Not logged in
        '         -10              Specified Script does not exist
        '         -11              Run File not found, or Error on run
        '         -12              Invalid Run file identifier
        '         -13              Invalid Command Index for Run File
        '         -14              Invalid Parameter Index
        '         -15              Invalid Data Index
        '         -16              Specified Movie does not exist
        '         -17              Specified Cinema does not exist
        '         -18              Specified Session does not exist
        '         -19              CodeBase error
        '         -20              Transaction ID not found

        Dim sTransIdPerm As String
        Dim lReturn As Integer
        Dim sData As String
        Dim abData() As Byte
        Dim dtStartTime As DateTime = Now
        Dim iReturn As Short
        Dim bHasError As Boolean = False
        Dim iIndex As Integer

        Outcome = "OK"
        ReturnData = ""

        ' Checked before the Try, so offline and uninitialised returns are not passed to LogTrace.
        If ProcessOffline Then
            Return -26
        End If

        ' Init stores the client ID even when it returns False, so a proxy whose channel failed to
        ' open fails the next check instead.
        If msClientID = "" Then
            Outcome = "Sales Srvr Proxy Not Initialised"
            Return -8
        End If

        If moVSS Is Nothing And moVSSWebService Is Nothing Then
            Outcome = "Sales Srvr Proxy Not Initialised"
            Return -8
        End If

        sTransIdPerm = ""

        ' Example: cinema "C1" and temporary ID "77" give "C1_77", and an empty ID gives
        ' "C1_NoTransId"; this key is used only for the trace entry.
        If TransIdTemp <> "" Then
            sTransIdPerm = msCinemaID & "_" + TransIdTemp
        Else
            sTransIdPerm = msCinemaID & "_" & "NoTransId"
        End If

        Try
            Dim sCmdTmp As String

            sCmdTmp = CmdName
            ' Example: command "TransNew" with database "CINDB" is sent as "TransNew|CINDB".
            If msCinemaDBName.Length > 0 Then
                sCmdTmp &= "|" & msCinemaDBName
            End If

            ' COM takes precedence; dropping the other reference leaves only one live channel for
            ' later calls.
            If Not moVSS Is Nothing Then
                moVSSWebService = Nothing
                Try
                    sData = moVSS.Cmd(msClientID, TransIdTemp, sCmdTmp, aParameters.Param1, aParameters.Param2, _
                        aParameters.Param3, aParameters.Param4, aParameters.Param5, aParameters.Param6)
                    ' An empty result from Cmd is treated as a failed setup and Execute is not
                    ' called.
                    If sData = "" Then
                        Outcome = "Error Initialising VSS Command: " + CmdName
                        Return -4
                    End If
                Catch ex As Exception
                    bHasError = True
                    Outcome = "VB Error Initialising VSS Command: " + sCmdTmp + ": " & ex.Message.ToString
                    ErrorMgr(0, Outcome, "ExecVSSCmd", msConfigUtilAppName)
                    HandleCommunicationError(ex)
                    Return -3
                End Try

                'Execute VSS command
                Try
                    ' The COM path returns the server's code unchanged, including nonzero error
                    ' codes, and ReturnData holds whatever GetData returns.
                    iReturn = moVSS.Execute()
                    ReturnData = moVSS.GetData()
                    Return iReturn
                Catch ex As Exception
                    bHasError = True
                    Outcome = "VB Error Executing VSS Command: " + sCmdTmp + ": " & ex.Message.ToString
                    ErrorMgr(0, Outcome, "ExecVSSCmd", msConfigUtilAppName)
                    HandleCommunicationError(ex)
                    Return -3
                End Try

            ElseIf Not moVSSWebService Is Nothing Then
                moVSS = Nothing
                Try
                    ' The web request carries the server name, so the web service is told which
                    ' host to reach; the timeout is set only when the database supplied a positive
                    ' value.
                    Dim oReq As New WebVSS.VSSRequest
                    Dim oResp As New WebVSS.VSSResponse

                    'Set the timeout if set in the database.
                    If miWebServiceTimeout > 0 Then moVSSWebService.Timeout = miWebServiceTimeout

                    With oReq
                        .server = msServerName
                        .clientid = msClientID
                        .transidtemp = TransIdTemp
                        .cmdname = sCmdTmp
                        .param1 = aParameters.Param1
                        .param2 = aParameters.Param2
                        .param3 = aParameters.Param3
                        .param4 = aParameters.Param4
                        .param5 = aParameters.Param5
                        .param6 = aParameters.Param6
                        ' Binary return is requested, so the reply is read from returndatabinary
                        ' and not from a text field.
                        .returnbinary = "Y"
                    End With

                    Try
                        Dim cReturncodes As New Collection
                        oResp = moVSSWebService.Execute(oReq)
                        With oResp
                            lReturn = CInt(.returncode)
                            abData = .returndatabinary
                            ' The bytes are decoded as UTF-16 little-endian, so the server must
                            ' encode its reply the same way; a null byte array throws and is
                            ' caught below.
                            ReturnData = Encoding.Unicode.GetString(abData)
                            ' Returncodes in String form were replaced by Long Values
                            ParseVSSReturn(.logentrylist, cReturncodes, "")
                        End With
                        ' For code 5 the log entries are parsed with the same routine as reply
                        ' data. If that parse fails, for example because the client ID does not
                        ' match, cReturncodes stays empty and the log message lists no entries.
                        If lReturn = 5 Then
                            'General error code returned by VSS
                            Dim sSB As New StringBuilder
                            sSB.Append("VSS Returns General Error to command: " + sCmdTmp + _
                                ". VSS Error Log Entries: " + vbCrLf)
                            For iIndex = 1 To cReturncodes.Count
                                sSB.Append("    **VSS: " & cReturncodes.Item(iIndex) & vbCrLf)
                            Next
                            ErrorMgr(lReturn, sSB.ToString, "ExecVSSCmd", msConfigUtilAppName)
                        End If
                        ' Returned whatever the server's code, so callers must treat any nonzero
                        ' value as a failure.
                        Return lReturn
                    Catch ex As Exception
                        bHasError = True
                        Outcome = "VB Error Executing VSS Web Service Command: " + sCmdTmp + ": " & ex.Message
                        ' Logged under code -3 while the caller receives -1.
                        ErrorMgr(-3, Outcome, "ExecVSSCmd", msConfigUtilAppName)
                        HandleCommunicationError(ex)
                        Return -1
                    End Try
                Catch ex As Exception
                    bHasError = True
                    Outcome = "VB Error Executing VSS Web Service Command: " + sCmdTmp + ": " & ex.Message.ToString
                    ErrorMgr(0, Outcome, "ExecVSSCmd", msConfigUtilAppName)
                    HandleCommunicationError(ex)
                    Return -1
                End Try
            Else
                Outcome = "Sales Srvr Proxy Not Initialised"
                Return -8
            End If

        Finally
            ' Runs for every return inside the Try, both success and failure, and passes bHasError
            ' so the trace can record a failed call.
            LogTrace(sTransIdPerm, "ExecVSSCmd\" + CmdName, True, dtStartTime, msCurrentUserId, TransIdTemp, msConfigUtilAppName, bHasError)
        End Try

    End Function

    ''' <summary>
    ''' Called after a COM or web service exception. In OFF or ONOFF mode, without the override, it
    ''' marks the cinema offline through a stored procedure and then sets mbProcessOffline. If the
    ''' database step fails, the error is logged and the instance stays online.
    ''' </summary>
    Private Sub HandleCommunicationError(ByVal ex As Exception)
        'Sets the cinema to Offline State if offline mode is switched on.
        'Log a critical error if issue setting Offline State.
        Dim sError As String = ""
        Dim oData As DataServices = Nothing
        Dim iRc As Integer = 0
        Dim ArgArray As String(,)

        'If we aren't supporting an offline mode - then do nothing
        If msOfflineMode = MODE_ON Or msOfflineMode = "" Then
            Exit Sub
        End If

        ' An override from Init means failures are logged by the caller only and the cinema's
        ' state is left untouched.
        If m_blnOverrideOfflineState Then
            Exit Sub
        End If

        'Set Cinema to go Offline
        Try
            oData = New DataServices(msConfigUtilAppName, msConnectionString)
            If Not oData.EstablishConnection(sError) Then
                ErrorMgr(-2, "Failed to connect to DB to set Offline State.", "SalesSrvrProxy.HandleCommunicationError", msConfigUtilAppName)
                Exit Sub
            End If

            ' Two parameters in a two-by-n array: row 0 holds the names and row 1 holds the
            ' values; the value 1 is stored as text because the array is String.
            ReDim ArgArray(1, 1)
            ArgArray(0, 0) = "Cinema_strID"
            ArgArray(1, 0) = msCinemaID

            ArgArray(0, 1) = "IsOffline"
            ArgArray(1, 1) = 1

            ' A nonzero return code leaves mbProcessOffline False, so the next command will try
            ' the server again.
            iRc = oData.ExecuteReturnCmd("spSetCinemaOfflineState", ArgArray, sError)
            If iRc <> 0 Then
                ErrorMgr(-3, "Failed to Set Offline State.  Return Code: " & iRc, "SalesSrvrProxy.HandleCommunicationError", msConfigUtilAppName)
                Exit Sub
            End If

            'Half-Assed algorithm to go into and out of Offline Processing.

            'Once Offline state is set, we won't try to talk to the sales server again until 
            'the transaction state changes.


            mbProcessOffline = True

        Catch oEx As Exception
            'Log an Exception processing the Offline State Set
            ErrorMgr(-3, "Unexpected exception setting Offline State: " & oEx.ToString, "SalesSrvrProxy.HandleCommunicationError", msConfigUtilAppName)
        Finally
            If oData IsNot Nothing Then
                oData.Dispose()
                oData = Nothing
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Releases only the COM object; a web service client is left for the garbage collector.
    ''' </summary>
    Public Sub Dispose() Implements ISalesSrvrProxy.Dispose
        If Not moVSS Is Nothing Then
            If Marshal.IsComObject(moVSS) Then Marshal.ReleaseComObject(moVSS)
            moVSS = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Expects a reply whose first character is the delimiter and whose last character is dropped.
    ''' After splitting, element 0 must equal the client ID and elements 0 to 4 are header. Example:
    ''' "|C1|a|b|c|d|T99|" with client ID "C1" yields a one-item collection holding "T99". Fewer
    ''' than six elements, or a mismatched ID, returns False with Outcome set.
    ''' </summary>
    Public Function ParseVSSReturn(ByVal ReturnData As String, ByRef colReturnData As _
                                    Collection, ByRef Outcome As String) As Boolean Implements ISalesSrvrProxy.ParseVSSReturn

        Dim iDataLen As Integer
        Dim sEndChars As String = ""
        Dim iIndex As Integer = 0
        Dim sStripped As String = ""
        Dim aData() As String
        Dim ex As Exception

        iDataLen = 0

        iDataLen = Len(ReturnData)

        If iDataLen = 0 Then
            Outcome = "Error Parsing VSS Return Data: Data Empty"
            Return False
        End If

        Try
            ' A one-character reply gives a negative length here, which throws and is reported by
            ' the Catch.
            sEndChars = Left(ReturnData, 1)
            sStripped = New String(ReturnData, 1, iDataLen - 2)

            aData = sStripped.Split(sEndChars)
            If aData Is Nothing Then
                Outcome = "Error Parsing VSS Return Data: Data Array Empty"
                Return False
            End If

            ' Compared with the ID stored by Init, so parsing needs an initialised proxy.
            If aData(0) <> msClientID Then
                Outcome = "Error Parsing VSS Return Data: Client ID Mismatch"
                Return False
            End If

            ' Upper bound 5 means six elements, header plus one payload item; fewer means no
            ' payload.
            If aData.GetUpperBound(0) < 5 Then
                Outcome = "Error Parsing VSS Return Data: Only Header Elements Exist"
                Return False
            End If

            ' Items are keyed "0", "1", … by their offset past the header, while Item(1) by
            ' position still returns the first payload item.
            colReturnData = New Collection
            For iIndex = 5 To aData.GetUpperBound(0)
                colReturnData.Add(aData(iIndex), iIndex - 5)
            Next

            Return True

        Catch ex
            Outcome = "Error Parsing VSS Return Data: " & ex.Message.ToString
            ErrorMgr(0, Outcome, "SalesSrvrProxy.ParseVSSReturn", msConfigUtilAppName)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Each shorter overload fills in the next argument with a default (no override, not a payment
    ''' request, empty client class) and delegates down to the six-argument version.
    ''' </summary>
    Public Function Init(ByVal CinemaID As String, ByVal ClientID As String, ByVal IsOfflineTransaction As Boolean) As Boolean Implements ISalesSrvrProxy.Init
        Return Init(CinemaID, ClientID, IsOfflineTransaction, False)
    End Function

    Public Function Init(ByVal CinemaID As String, ByVal ClientID As String, ByVal IsOfflineTransaction As Boolean, ByVal OverrideOfflineState As Boolean) As Boolean Implements ISalesSrvrProxy.Init
        Return Init(CinemaID, ClientID, IsOfflineTransaction, OverrideOfflineState, False)
    End Function

    Public Function Init(ByVal CinemaID As String, ByVal ClientID As String, ByVal IsOfflineTransaction As Boolean, ByVal OverrideOfflineState As Boolean, _
                         ByVal IsPaymentRequest As Boolean) As Boolean Implements ISalesSrvrProxy.Init
        Return Init(CinemaID, ClientID, IsOfflineTransaction, OverrideOfflineState, IsPaymentRequest, "")
    End Function

    ''' <summary>
    ''' ClientClass is matched against the pipe-delimited permission lists read in GetVSS, so it
    ''' must be set here before GetVSS runs to affect those flags.
    ''' </summary>
    Public Function Init(ByVal CinemaID As String, ByVal ClientID As String, ByVal IsOfflineTransaction As Boolean, ByVal OverrideOfflineState As Boolean, _
                             ByVal IsPaymentRequest As Boolean, ByVal ClientClass As String) As Boolean Implements ISalesSrvrProxy.Init
        msClientID = ClientID
        msCinemaID = CinemaID
        msClientClass = ClientClass

        ' An offline transaction returns before the override is stored and without reading any
        ' settings, so the instance is offline from the start.
        If IsOfflineTransaction Then
            mbProcessOffline = True
            Return False
        End If
        ' Must be stored before GetVSS, which reads it to decide whether to look up the offline
        ' state.
        m_blnOverrideOfflineState = OverrideOfflineState
        Return GetVSS(CinemaID, IsPaymentRequest)
    End Function

    ''' <summary>
    ''' Returns an empty string with Outcome set when the proxy is uninitialised or the call fails;
    ''' it never returns a negative code.
    ''' </summary>
    Public Function GetVersion(ByRef Outcome As String) As String Implements ISalesSrvrProxy.GetVersion
        Dim strResult As String = ""

        Outcome = "OK"

        If msClientID = "" Then
            Outcome = "Sales Srvr Proxy Not Initialised"
            Return ""
        End If

        If moVSS Is Nothing AndAlso moVSSWebService Is Nothing Then
            Outcome = "Sales Srvr Proxy Not Initialised"
            Return ""
        End If

        Try
            ' The same precedence as ExecVSSCmd: COM first, and the web service receives the
            ' server name to query.
            If moVSS IsNot Nothing Then
                strResult = moVSS.GetVersion()
            Else
                strResult = moVSSWebService.GetVersion(msServerName)
            End If
            Return strResult
        Catch ex As Exception
            Outcome = "Unexpected Exception: " + ex.ToString
            ErrorMgr(0, Outcome, "GetVersion", msConfigUtilAppName)
            Return ""
        End Try

    End Function


    ''' <summary>
    ''' Delegates with OfflineTransNo 0, which adds no OfflineTransNo parameter.
    ''' </summary>
    Public Function TransNew(ByRef TransIdTemp As String, ByVal IsAdditionToBooking As Boolean, ByVal _
        TransNo As Integer, ByVal BookingNo As Integer, ByRef Outcome As String) As Integer _
        Implements ISalesSrvrProxy.TransNew

        Return TransNew(TransIdTemp, IsAdditionToBooking, TransNo, BookingNo, 0, Outcome)

    End Function


    ''' <summary>
    ''' Starts a transaction on the server and returns the new temporary transaction ID through
    ''' TransIdTemp; the result is 0 on success, the nonzero code from ExecVSSCmd, or -3 when the
    ''' reply cannot be parsed.
    ''' </summary>
    Public Function TransNew(ByRef TransIdTemp As String, ByVal IsAdditionToBooking As Boolean, ByVal _
        TransNo As Integer, ByVal BookingNo As Integer, ByVal OfflineTransNo As Integer, ByRef Outcome As String) As Integer _
        Implements ISalesSrvrProxy.TransNew

        Dim aParameters As VSSParameters
        Dim colReturnData As Collection
        Dim strReturnData As String
        Dim ReturnValue As Long
        Dim sParams As String = ""

        ' For an addition to a booking, Param2 and Param3 carry the booking and transaction
        ' numbers; Param1 is overwritten below in every case.
        Call InitVSSParams(aParameters)
        If IsAdditionToBooking Then     'If it's an Addlocn to account add transaction
            aParameters.Param1 = ""
            aParameters.Param2 = BookingNo
            aParameters.Param3 = TransNo
        End If

        'Add the Bizpartner here - should you ever want to
        If Me.msBizPartner <> "" Then
            sParams = "BizPartner|" & msBizPartner & "|"
        End If

        ' Example: BizPartner "BP" and OfflineTransNo 42 build "BizPartner|BP|OfflineTransNo|42|",
        ' which becomes "|BizPartner|BP|OfflineTransNo|42|" once the leading pipe is added.
        If OfflineTransNo <> 0 Then
            sParams = sParams & "OfflineTransNo|" & CStr(OfflineTransNo) & "|"
        End If

        ' Without a partner or an offline number, Param1 stays empty and no leading pipe is added.
        If sParams.Length > 0 Then
            'We must start and parameter with "|"
            sParams = "|" & sParams
        End If

        ' The empty temporary ID makes ExecVSSCmd trace this call under the cinema ID followed by
        ' "_NoTransId".
        aParameters.Param1 = sParams

        ReturnValue = ExecVSSCmd("", "TransNew", aParameters, strReturnData, Outcome)
        ' Any nonzero value is returned as it stands. Positive server codes get a generic Outcome,
        ' while negative local codes keep the Outcome text set by ExecVSSCmd.
        If ReturnValue Then
            If ReturnValue > 0 Then
                Outcome = "VSS.TransNew Returned: " & ReturnValue.ToString & " check VSS Log for more detail"
            End If
            Return CInt(ReturnValue)
        End If

        If Not Me.ParseVSSReturn(strReturnData, colReturnData, Outcome) Then Return -3
        ' The first payload item after the five header fields is taken as the new temporary
        ' transaction ID.
        TransIdTemp = colReturnData.Item(1)

        Return 0

    End Function

End Class
