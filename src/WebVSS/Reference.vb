Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WebVSS
    
    ''' <summary>
    ''' SOAP client for one web service binding, built on SoapHttpClientProtocol. Each of the five
    ''' operations is offered three ways: a blocking call, a Begin/End pair, and an Async method
    ''' that reports back through a Completed event. Every call reaches the server through the base
    ''' Invoke, BeginInvoke or InvokeAsync. Each call names its operation by a string that must
    ''' match the method's MessageName, or the method's own name when it has none. Url and
    ''' UseDefaultCredentials are shadowed so that the two settings stay linked through one private
    ''' flag.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="WSCalrevelSalesSrvrSoap", [Namespace]:="http://salesserver.example/webservices/wssalessrvr")>  _
    Public Class WSCalrevelSalesSrvr
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion callback handed to InvokeAsync for GetVersion. It stays Nothing until the
        ''' first GetVersionAsync call fills it in. Each of the next four fields plays the same part
        ''' for its own operation.
        ''' </summary>
        Private GetVersionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetVersion1OperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExecuteOperationCompleted As System.Threading.SendOrPostCallback
        
        Private Execute1OperationCompleted As System.Threading.SendOrPostCallback
        
        Private Execute2OperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while the constructor found a local address and nobody has since set
        ''' UseDefaultCredentials through this class. While it is false, the Url setter may switch
        ''' default credentials off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' The starting address comes from application settings. A localhost address on port 1024
        ''' or above starts with default credentials on.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' The base constructor has already run. The settings address is applied through the
            ' shadowed Url setter here, not through the base property.
            Me.Url = My.MySettings.Default.visWebClient_WebVSS_WSCalrevelSalesSrvr
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This goes through the shadowed setter, which sets the flag to true. The next
                ' line must follow it to put the flag back to false; otherwise a later move away
                ' from localhost would not switch credentials off.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local address the current setting is treated as explicit, so later Url
                ' changes never touch UseDefaultCredentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadowed so that changing the address can switch default credentials off when the client
        ''' leaves a localhost address.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Written to the base property so the flag stays false. Moving back to a local
                    ' address later does not turn credentials on again, because this setter never
                    ' sets them to true.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadowed to record that the caller chose this value, so Url changes keep it.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Once set here, the Url setter stops changing this value, even when the address
                ' leaves localhost.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event GetVersionCompleted As GetVersionCompletedEventHandler
        
        Public Event GetVersion1Completed As GetVersion1CompletedEventHandler
        
        Public Event ExecuteCompleted As ExecuteCompletedEventHandler
        
        Public Event Execute1Completed As Execute1CompletedEventHandler
        
        Public Event Execute2Completed As Execute2CompletedEventHandler
        
        ''' <summary>
        ''' Document-literal, wrapped style. The request body is a GetVersionEx element holding a
        ''' ServerName child, and the answer is read from GetVersionExResult inside
        ''' GetVersionExResponse.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://salesserver.example/webservices/wssalessrvr/GetVersionEx", RequestElementName:="GetVersionEx", RequestNamespace:="http://salesserver.example/webservices/wssalessrvr", ResponseElementName:="GetVersionExResponse", ResponseNamespace:="http://salesserver.example/webservices/wssalessrvr", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetVersion(ByVal ServerName As String) As <System.Xml.Serialization.XmlElementAttribute("GetVersionExResult")> String
            ' This overload goes out as the GetVersionEx action, while the parameterless
            ' GetVersion overload uses the GetVersion action.
            Dim results() As Object = Me.Invoke("GetVersion", New Object() {ServerName})
            ' Invoke returns the return value first, followed by any ByRef values. This operation
            ' has only the return value.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Starts the call and returns at once. Pass the IAsyncResult to EndGetVersion to get the
        ''' version string, or the error raised by the call.
        ''' </summary>
        Public Function BeginGetVersion(ByVal ServerName As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetVersion", New Object() {ServerName}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' EndInvoke waits until the call finishes and rethrows any failure from it before the cast
        ''' runs.
        ''' </summary>
        Public Function EndGetVersion(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Same as calling the overload below with Nothing as userState.
        ''' </summary>
        Public Overloads Sub GetVersionAsync(ByVal ServerName As String)
            Me.GetVersionAsync(ServerName, Nothing)
        End Sub
        
        ''' <summary>
        ''' The same callback is passed on every call. userState is what lets concurrent GetVersion
        ''' calls be told apart in the event.
        ''' </summary>
        Public Overloads Sub GetVersionAsync(ByVal ServerName As String, ByVal userState As Object)
            ' The callback delegate is created once, on first use, and reused for later calls.
            If (Me.GetVersionOperationCompleted Is Nothing) Then
                Me.GetVersionOperationCompleted = AddressOf Me.OnGetVersionOperationCompleted
            End If
            ' ServerName is the only request value. userState comes back unchanged on the
            ' GetVersionCompletedEventArgs.
            Me.InvokeAsync("GetVersion", New Object() {ServerName}, Me.GetVersionOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Called by the base class when a call started in GetVersionAsync finishes. arg is the
        ''' InvokeCompletedEventArgs that the base class built.
        ''' </summary>
        Private Sub OnGetVersionOperationCompleted(ByVal arg As Object)
            ' The event is raised only when a handler is attached; otherwise the completion is
            ' dropped silently, errors included.
            If (Not (Me.GetVersionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error and Cancelled are all passed on, so the handler's Result getter
                ' can throw instead of returning a value from a failed call.
                RaiseEvent GetVersionCompleted(Me, New GetVersionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' MessageName GetVersion1 gives this parameterless overload an operation name of its own,
        ''' separate from GetVersion(ServerName). The SOAP action and request element are
        ''' GetVersion.
        ''' </summary>
        <System.Web.Services.WebMethodAttribute(MessageName:="GetVersion1"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://salesserver.example/webservices/wssalessrvr/GetVersion", RequestElementName:="GetVersion", RequestNamespace:="http://salesserver.example/webservices/wssalessrvr", ResponseElementName:="GetVersionResponse", ResponseNamespace:="http://salesserver.example/webservices/wssalessrvr", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetVersion() As <System.Xml.Serialization.XmlElementAttribute("GetVersionResult")> String
            ' An empty array, since this overload has no parameters. "GetVersion1" matches its
            ' MessageName; the SOAP action sent is GetVersion.
            Dim results() As Object = Me.Invoke("GetVersion1", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Works like BeginGetVersion but sends no request values. Finish it with EndGetVersion1,
        ''' not EndGetVersion.
        ''' </summary>
        Public Function BeginGetVersion1(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetVersion1", New Object(-1) {}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Returns results(0), the text of the GetVersionResult element.
        ''' </summary>
        Public Function EndGetVersion1(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Starts the parameterless call with no user state.
        ''' </summary>
        Public Overloads Sub GetVersion1Async()
            Me.GetVersion1Async(Nothing)
        End Sub
        
        ''' <summary>
        ''' Creates its own callback field on first use and reuses it afterwards. The field is
        ''' separate from the GetVersion one, so each operation raises only its own event.
        ''' </summary>
        Public Overloads Sub GetVersion1Async(ByVal userState As Object)
            If (Me.GetVersion1OperationCompleted Is Nothing) Then
                Me.GetVersion1OperationCompleted = AddressOf Me.OnGetVersion1OperationCompleted
            End If
            ' The request array is empty, and the result arrives through GetVersion1Completed.
            Me.InvokeAsync("GetVersion1", New Object(-1) {}, Me.GetVersion1OperationCompleted, userState)
        End Sub
        
        Private Sub OnGetVersion1OperationCompleted(ByVal arg As Object)
            ' Nothing is raised when no handler is attached.
            If (Not (Me.GetVersion1CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetVersion1Completed(Me, New GetVersion1CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' No RequestElementName is given, so the request element takes the method name, Execute.
        ''' The ten values go out as its children in parameter order.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://salesserver.example/webservices/wssalessrvr/Execute", RequestNamespace:="http://salesserver.example/webservices/wssalessrvr", ResponseNamespace:="http://salesserver.example/webservices/wssalessrvr", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Execute(ByVal ClientID As String, ByVal TransIdTemp As String, ByVal CmdName As String, ByVal Param1 As String, ByVal Param2 As String, ByVal Param3 As String, ByVal Param4 As String, ByVal Param5 As String, ByVal Param6 As String, ByRef ReturnData As String) As Short
            ' The array order must follow the declared parameter order, because the values are
            ' serialized in that order. ReturnData is sent in the request as well as read back.
            Dim results() As Object = Me.Invoke("Execute", New Object() {ClientID, TransIdTemp, CmdName, Param1, Param2, Param3, Param4, Param5, Param6, ReturnData})
            ' results(0) holds the Short return value and results(1) the ByRef ReturnData, in that
            ' order.
            ReturnData = CType(results(1),String)
            ' With Option Strict Off, this cast unboxes the Object slot to Short. A Nothing slot
            ' would give 0.
            Return CType(results(0),Short)
        End Function
        
        ''' <summary>
        ''' ReturnData is passed by value here; the value the server returns comes back only through
        ''' EndExecute.
        ''' </summary>
        Public Function BeginExecute(ByVal ClientID As String, ByVal TransIdTemp As String, ByVal CmdName As String, ByVal Param1 As String, ByVal Param2 As String, ByVal Param3 As String, ByVal Param4 As String, ByVal Param5 As String, ByVal Param6 As String, ByVal ReturnData As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The same ten values in the same order as Execute, including the ReturnData value
            ' sent in.
            Return Me.BeginInvoke("Execute", New Object() {ClientID, TransIdTemp, CmdName, Param1, Param2, Param3, Param4, Param5, Param6, ReturnData}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' asyncResult must come from BeginExecute on this instance; ReturnData is filled from the
        ''' second result slot.
        ''' </summary>
        Public Function EndExecute(ByVal asyncResult As System.IAsyncResult, ByRef ReturnData As String) As Short
            ' Rethrows any error from the call before either result slot is read.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ReturnData = CType(results(1),String)
            Return CType(results(0),Short)
        End Function
        
        ''' <summary>
        ''' Starts Execute with no user state. The outcome comes back through ExecuteCompleted.
        ''' </summary>
        Public Overloads Sub ExecuteAsync(ByVal ClientID As String, ByVal TransIdTemp As String, ByVal CmdName As String, ByVal Param1 As String, ByVal Param2 As String, ByVal Param3 As String, ByVal Param4 As String, ByVal Param5 As String, ByVal Param6 As String, ByVal ReturnData As String)
            Me.ExecuteAsync(ClientID, TransIdTemp, CmdName, Param1, Param2, Param3, Param4, Param5, Param6, ReturnData, Nothing)
        End Sub
        
        ''' <summary>
        ''' userState may be Nothing. A non-Nothing value is needed to cancel this call with
        ''' CancelAsync.
        ''' </summary>
        Public Overloads Sub ExecuteAsync(ByVal ClientID As String, ByVal TransIdTemp As String, ByVal CmdName As String, ByVal Param1 As String, ByVal Param2 As String, ByVal Param3 As String, ByVal Param4 As String, ByVal Param5 As String, ByVal Param6 As String, ByVal ReturnData As String, ByVal userState As Object)
            ' Same lazy setup as GetVersionAsync. This field is not shared with Execute1 or
            ' Execute2.
            If (Me.ExecuteOperationCompleted Is Nothing) Then
                Me.ExecuteOperationCompleted = AddressOf Me.OnExecuteOperationCompleted
            End If
            ' ReturnData is sent as a request value. The value the server returns is read from
            ' ExecuteCompletedEventArgs.ReturnData, not from this argument.
            Me.InvokeAsync("Execute", New Object() {ClientID, TransIdTemp, CmdName, Param1, Param2, Param3, Param4, Param5, Param6, ReturnData}, Me.ExecuteOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when an Execute call started by ExecuteAsync finishes.
        ''' </summary>
        Private Sub OnExecuteOperationCompleted(ByVal arg As Object)
            If (Not (Me.ExecuteCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The full results array is kept, so the event args can expose both the Short
                ' result and the returned ReturnData.
                RaiseEvent ExecuteCompleted(Me, New ExecuteCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same as Execute with ServerName added in front. MessageName Execute1 keeps it apart from
        ''' the other two Execute overloads when the base class looks up the operation.
        ''' </summary>
        <System.Web.Services.WebMethodAttribute(MessageName:="Execute1"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://salesserver.example/webservices/wssalessrvr/ExecuteEx", RequestElementName:="ExecuteEx", RequestNamespace:="http://salesserver.example/webservices/wssalessrvr", ResponseElementName:="ExecuteExResponse", ResponseNamespace:="http://salesserver.example/webservices/wssalessrvr", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Execute(ByVal ServerName As String, ByVal ClientID As String, ByVal TransIdTemp As String, ByVal CmdName As String, ByVal Param1 As String, ByVal Param2 As String, ByVal Param3 As String, ByVal Param4 As String, ByVal Param5 As String, ByVal Param6 As String, ByRef ReturnData As String) As <System.Xml.Serialization.XmlElementAttribute("ExecuteExResult")> Short
            ' The name "Execute1" must match the MessageName on this overload, because Invoke
            ' finds the operation by that name. On the wire it is the ExecuteEx action, not
            ' Execute.
            Dim results() As Object = Me.Invoke("Execute1", New Object() {ServerName, ClientID, TransIdTemp, CmdName, Param1, Param2, Param3, Param4, Param5, Param6, ReturnData})
            ' Slot 1 holds ReturnData and slot 0 the ExecuteExResult Short, the same layout as
            ' Execute.
            ReturnData = CType(results(1),String)
            Return CType(results(0),Short)
        End Function
        
        ''' <summary>
        ''' As with BeginExecute, the returned ReturnData is available only from EndExecute1.
        ''' </summary>
        Public Function BeginExecute1(ByVal ServerName As String, ByVal ClientID As String, ByVal TransIdTemp As String, ByVal CmdName As String, ByVal Param1 As String, ByVal Param2 As String, ByVal Param3 As String, ByVal Param4 As String, ByVal Param5 As String, ByVal Param6 As String, ByVal ReturnData As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The same eleven values as the synchronous call, with ServerName first.
            Return Me.BeginInvoke("Execute1", New Object() {ServerName, ClientID, TransIdTemp, CmdName, Param1, Param2, Param3, Param4, Param5, Param6, ReturnData}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' asyncResult must come from BeginExecute1. The order of the out values matches Execute.
        ''' </summary>
        Public Function EndExecute1(ByVal asyncResult As System.IAsyncResult, ByRef ReturnData As String) As Short
            ' Any failure from the call is rethrown here, before ReturnData is written.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ReturnData = CType(results(1),String)
            Return CType(results(0),Short)
        End Function
        
        ''' <summary>
        ''' Starts ExecuteEx with no user state.
        ''' </summary>
        Public Overloads Sub Execute1Async(ByVal ServerName As String, ByVal ClientID As String, ByVal TransIdTemp As String, ByVal CmdName As String, ByVal Param1 As String, ByVal Param2 As String, ByVal Param3 As String, ByVal Param4 As String, ByVal Param5 As String, ByVal Param6 As String, ByVal ReturnData As String)
            Me.Execute1Async(ServerName, ClientID, TransIdTemp, CmdName, Param1, Param2, Param3, Param4, Param5, Param6, ReturnData, Nothing)
        End Sub
        
        ''' <summary>
        ''' ServerName goes first in the array, matching the ExecuteEx parameter order.
        ''' </summary>
        Public Overloads Sub Execute1Async(ByVal ServerName As String, ByVal ClientID As String, ByVal TransIdTemp As String, ByVal CmdName As String, ByVal Param1 As String, ByVal Param2 As String, ByVal Param3 As String, ByVal Param4 As String, ByVal Param5 As String, ByVal Param6 As String, ByVal ReturnData As String, ByVal userState As Object)
            If (Me.Execute1OperationCompleted Is Nothing) Then
                Me.Execute1OperationCompleted = AddressOf Me.OnExecute1OperationCompleted
            End If
            ' Uses its own callback field, so completion raises Execute1Completed and not
            ' ExecuteCompleted.
            Me.InvokeAsync("Execute1", New Object() {ServerName, ClientID, TransIdTemp, CmdName, Param1, Param2, Param3, Param4, Param5, Param6, ReturnData}, Me.Execute1OperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when an Execute1Async call finishes.
        ''' </summary>
        Private Sub OnExecute1OperationCompleted(ByVal arg As Object)
            If (Not (Me.Execute1CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Both slots reach the handler through the Result and ReturnData properties of
                ' Execute1CompletedEventArgs.
                RaiseEvent Execute1Completed(Me, New Execute1CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The request and response objects are bound to a namespace of their own. It is separate
        ''' from the service namespace used for the wrapping ExecuteXML and ExecuteXMLResponse
        ''' elements, so changing one does not change the other.
        ''' </summary>
        <System.Web.Services.WebMethodAttribute(MessageName:="Execute2"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://salesserver.example/webservices/wssalessrvr/ExecuteXML", RequestElementName:="ExecuteXML", RequestNamespace:="http://salesserver.example/webservices/wssalessrvr", ResponseElementName:="ExecuteXMLResponse", ResponseNamespace:="http://salesserver.example/webservices/wssalessrvr", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Execute(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://salesserver.example/webservices/wssalessrvr/VSSMessage.xsd")> ByVal VSSRequest As VSSRequest) As <System.Xml.Serialization.XmlElementAttribute("VSSResponse", [Namespace]:="http://salesserver.example/webservices/wssalessrvr/VSSMessage.xsd")> VSSResponse
            ' The single VSSRequest becomes the ExecuteXML body; "Execute2" matches this
            ' overload's MessageName.
            Dim results() As Object = Me.Invoke("Execute2", New Object() {VSSRequest})
            ' The response has a single result slot, which is deserialized into a VSSResponse.
            Return CType(results(0),VSSResponse)
        End Function
        
        ''' <summary>
        ''' Pass the IAsyncResult to EndExecute2 to get the VSSResponse.
        ''' </summary>
        Public Function BeginExecute2(ByVal VSSRequest As VSSRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Execute2", New Object() {VSSRequest}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Rethrows any call failure before the cast runs.
        ''' </summary>
        Public Function EndExecute2(ByVal asyncResult As System.IAsyncResult) As VSSResponse
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),VSSResponse)
        End Function
        
        ''' <summary>
        ''' Starts ExecuteXML with no user state.
        ''' </summary>
        Public Overloads Sub Execute2Async(ByVal VSSRequest As VSSRequest)
            Me.Execute2Async(VSSRequest, Nothing)
        End Sub
        
        Public Overloads Sub Execute2Async(ByVal VSSRequest As VSSRequest, ByVal userState As Object)
            If (Me.Execute2OperationCompleted Is Nothing) Then
                Me.Execute2OperationCompleted = AddressOf Me.OnExecute2OperationCompleted
            End If
            ' The VSSRequest is the only request value. The result comes back through
            ' Execute2Completed.
            Me.InvokeAsync("Execute2", New Object() {VSSRequest}, Me.Execute2OperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when an Execute2Async call finishes.
        ''' </summary>
        Private Sub OnExecute2OperationCompleted(ByVal arg As Object)
            If (Not (Me.Execute2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The handler reads the VSSResponse from Execute2CompletedEventArgs.Result.
                RaiseEvent Execute2Completed(Me, New Execute2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the InvokeAsync call started with this userState. Give each concurrent call its
        ''' own state object so the right one is cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Forwards to the base implementation, which tracks the calls started by every Async
            ' method of this class.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' True only for an absolute address whose host is localhost, compared without regard to
        ''' case, and whose port is 1024 or above.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' An empty or missing address is never local, and no Uri is built for it.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed address makes the Uri constructor throw, so the constructor
            ' and the Url setter pass that exception on.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Request message for Execute2. Its first ten properties line up with the parameters of
    ''' Execute1, ServerName through Param6, and returnbinary takes the place of ReturnData.
    ''' Properties left as Nothing are not written, because none of them is marked nullable.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34230"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://salesserver.example/webservices/wssalessrvr/VSSMessage.xsd")>  _
    Public Class VSSRequest
        
        Private serverField As String
        
        Private clientidField As String
        
        Private transidtempField As String
        
        Private cmdnameField As String
        
        Private param1Field As String
        
        Private param2Field As String
        
        Private param3Field As String
        
        Private param4Field As String
        
        Private param5Field As String
        
        Private param6Field As String
        
        ''' <summary>
        ''' returnbinary is text, not a byte array, unlike returndatabinary on VSSResponse.
        ''' </summary>
        Private returnbinaryField As String
        
        ''' <summary>
        ''' The properties of this class are plain field wrappers with no checks, so any string,
        ''' empty or Nothing, is accepted and sent as it is.
        ''' </summary>
        Public Property server() As String
            Get
                Return Me.serverField
            End Get
            Set
                Me.serverField = value
            End Set
        End Property
        
        Public Property clientid() As String
            Get
                Return Me.clientidField
            End Get
            Set
                Me.clientidField = value
            End Set
        End Property
        
        Public Property transidtemp() As String
            Get
                Return Me.transidtempField
            End Get
            Set
                Me.transidtempField = value
            End Set
        End Property
        
        Public Property cmdname() As String
            Get
                Return Me.cmdnameField
            End Get
            Set
                Me.cmdnameField = value
            End Set
        End Property
        
        Public Property param1() As String
            Get
                Return Me.param1Field
            End Get
            Set
                Me.param1Field = value
            End Set
        End Property
        
        Public Property param2() As String
            Get
                Return Me.param2Field
            End Get
            Set
                Me.param2Field = value
            End Set
        End Property
        
        Public Property param3() As String
            Get
                Return Me.param3Field
            End Get
            Set
                Me.param3Field = value
            End Set
        End Property
        
        Public Property param4() As String
            Get
                Return Me.param4Field
            End Get
            Set
                Me.param4Field = value
            End Set
        End Property
        
        Public Property param5() As String
            Get
                Return Me.param5Field
            End Get
            Set
                Me.param5Field = value
            End Set
        End Property
        
        Public Property param6() As String
            Get
                Return Me.param6Field
            End Get
            Set
                Me.param6Field = value
            End Set
        End Property
        
        Public Property returnbinary() As String
            Get
                Return Me.returnbinaryField
            End Get
            Set
                Me.returnbinaryField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Response message for Execute2. Each property is filled from the child element of the same
    ''' name, and an element missing from the reply leaves its property Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34230"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://salesserver.example/webservices/wssalessrvr/VSSMessage.xsd")>  _
    Public Class VSSResponse
        
        ''' <summary>
        ''' Kept as a string to match the integer schema type declared on returncode.
        ''' </summary>
        Private returncodeField As String
        
        Private returndataField As String
        
        ''' <summary>
        ''' Holds the decoded bytes of returndatabinary. The serializer handles the base64
        ''' conversion in both directions.
        ''' </summary>
        Private returndatabinaryField() As Byte
        
        ''' <summary>
        ''' A plain string, with none of the nullable or data type settings used on the properties
        ''' above.
        ''' </summary>
        Private logentrylistField As String
        
        ''' <summary>
        ''' The schema type is xsd:integer, which has no size limit, so the value is kept as text.
        ''' Parse it before using it as a number; "0" or "-1" arrive as strings.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="integer")>  _
        Public Property returncode() As String
            Get
                Return Me.returncodeField
            End Get
            Set
                Me.returncodeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Nullable, so Nothing is written as an xsi:nil element instead of being left out.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property returndata() As String
            Get
                Return Me.returndataField
            End Get
            Set
                Me.returndataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Sent as base64 text and decoded to bytes. An element marked xsi:nil gives Nothing here,
        ''' not an empty array.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary", IsNullable:=true)>  _
        Public Property returndatabinary() As Byte()
            Get
                Return Me.returndatabinaryField
            End Get
            Set
                Me.returndatabinaryField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Not marked nullable, so Nothing leaves the element out of the XML entirely.
        ''' </summary>
        Public Property logentrylist() As String
            Get
                Return Me.logentrylistField
            End Get
            Set
                Me.logentrylistField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Event data for GetVersionCompleted. The base class holds Error, Cancelled and UserState, and
    ''' this class adds the raw results array and a typed getter over it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetVersionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' results is kept as is; on failure or cancellation it may hold nothing usable, which is
        ''' why every getter checks first.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class stores the error, the cancel flag and the user state that
            ' RaiseExceptionIfNecessary checks.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Throws if the call failed or was cancelled, so Result is read only after that
                ' check. A cancelled call therefore never shows stale data.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Event data for GetVersion1Completed, built the same way as GetVersionCompletedEventArgs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetVersion1CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Declared Friend, so code outside this assembly can read these args but cannot build
        ''' them.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' RaiseExceptionIfNecessary throws when Error is set or the call was cancelled.
                ' The cast below runs only when neither holds.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Event data for ExecuteCompleted, with two getters over the same results array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ExecuteCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Slot 0 holds the Short return and slot 1 holds ReturnData, as in EndExecute.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Short
            Get
                ' results(0) is the Short return code. It is valid only when the call finished
                ' without error or cancellation.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Short)
            End Get
        End Property
        
        Public ReadOnly Property ReturnData() As String
            Get
                ' Same check as Result. results(1) is the ByRef ReturnData that came back from the
                ' server.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Event data for Execute1Completed, using the same slot layout as ExecuteCompletedEventArgs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Execute1CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Short
            Get
                ' Each getter repeats the check, so reading only ReturnData from a failed call
                ' also throws.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Short)
            End Get
        End Property
        
        Public ReadOnly Property ReturnData() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Event data for Execute2Completed, exposing the VSSResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Execute2CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Throws like the other Result getters when the call failed or was cancelled.
        ''' </summary>
        Public ReadOnly Property Result() As VSSResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' Nothing if the response element was empty or missing.
                Return CType(Me.results(0),VSSResponse)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Handler signature for GetVersionCompleted. sender is the client instance whose callback
    ''' raised the event.
    ''' </summary>
    Public Delegate Sub GetVersionCompletedEventHandler(ByVal sender As Object, ByVal e As GetVersionCompletedEventArgs)

    ''' <summary>
    ''' Handler signature for GetVersion1Completed.
    ''' </summary>
    Public Delegate Sub GetVersion1CompletedEventHandler(ByVal sender As Object, ByVal e As GetVersion1CompletedEventArgs)

    ''' <summary>
    ''' Handler signature for ExecuteCompleted. The handler gets both Result and ReturnData from e.
    ''' </summary>
    Public Delegate Sub ExecuteCompletedEventHandler(ByVal sender As Object, ByVal e As ExecuteCompletedEventArgs)

    ''' <summary>
    ''' Handler signature for Execute1Completed.
    ''' </summary>
    Public Delegate Sub Execute1CompletedEventHandler(ByVal sender As Object, ByVal e As Execute1CompletedEventArgs)

    ''' <summary>
    ''' Handler signature for Execute2Completed. e.Result gives the VSSResponse.
    ''' </summary>
    Public Delegate Sub Execute2CompletedEventHandler(ByVal sender As Object, ByVal e As Execute2CompletedEventArgs)

End Namespace
