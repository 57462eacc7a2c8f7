Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


''' <summary>
''' A SOAP-over-HTTP client for two remote operations, GetInquiry and RunCTask, each offered in
''' three calling styles: blocking, a Begin/End pair, and event-based Async. Every style builds the
''' same positional argument array and hands it to the base protocol's Invoke, BeginInvoke or
''' InvokeAsync, using the operation name that the SOAP method attribute maps to its action.
''' Event-based calls finish through a lazily created SendOrPostCallback that goes to a private
''' handler. That handler wraps the outcome in a completed-event-args object and raises the public
''' event. The two event-args classes keep the raw result array and rethrow a stored failure when
''' Result is read.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="VpnServerSoap", [Namespace]:="http://www.service-host.example/WsServer/VpnServer")>  _
Friend Class SWSRequest
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Created on the first GetInquiryAsync call and reused by every later one, so no new delegate
    ''' is allocated per call.
    ''' </summary>
    Private GetInquiryOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Serves RunCTaskAsync in the same way that GetInquiryOperationCompleted serves
    ''' GetInquiryAsync.
    ''' </summary>
    Private RunCTaskOperationCompleted As System.Threading.SendOrPostCallback
    
    '''<remarks/>
    Public Sub New()
        MyBase.New
        ' Sends the credentials with the first request instead of waiting for a 401 challenge and
        ' then retrying.
        Me.PreAuthenticate = true
        ' The timeout is in milliseconds, so 60000 allows 60 seconds per request.
        Me.Timeout = 60000
        Me.Url = "http://www.service-host.example/WsServer/VpnServer.asmx"
        ' Every new instance starts with these fixed network credentials, so a caller that needs
        ' others must replace Credentials after construction.
        Me.Credentials = New System.Net.NetworkCredential("SERVICE_USER_PLACEHOLDER", "SERVICE_PASSWORD_PLACEHOLDER")
    End Sub
    
    '''<remarks/>
    Public Event GetInquiryCompleted As GetInquiryCompletedEventHandler
    
    '''<remarks/>
    Public Event RunCTaskCompleted As RunCTaskCompletedEventHandler
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.service-host.example/WsServer/VpnServer/GetInquiry", RequestNamespace:="http://www.service-host.example/WsServer/VpnServer", ResponseNamespace:="http://www.service-host.example/WsServer/VpnServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetInquiry(ByVal lngCompID As Integer, ByVal strLocCode As String, ByVal strVersionInfo As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal bytParameter() As Byte) As String
        ' Invoke serializes the arguments by position, so this order must match the operation's
        ' declared parameters. The byte array travels as base64 text because of its XmlElement
        ' attribute.
        Dim results() As Object = Me.Invoke("GetInquiry", New Object() {lngCompID, strLocCode, strVersionInfo, bytParameter})
        ' The wrapped response holds a single return element, so index 0 is the whole result.
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Function BeginGetInquiry(ByVal lngCompID As Integer, ByVal strLocCode As String, ByVal strVersionInfo As String, ByVal bytParameter() As Byte, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Returns at once. Passing the same IAsyncResult to EndGetInquiry later gives the value or
        ' rethrows the failure.
        Return Me.BeginInvoke("GetInquiry", New Object() {lngCompID, strLocCode, strVersionInfo, bytParameter}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndGetInquiry(ByVal asyncResult As System.IAsyncResult) As String
        ' If the call has not finished yet, this waits for it to complete.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub GetInquiryAsync(ByVal lngCompID As Integer, ByVal strLocCode As String, ByVal strVersionInfo As String, ByVal bytParameter() As Byte)
        ' Passes Nothing as userState, so handlers of the completion event see Nothing as
        ' UserState.
        Me.GetInquiryAsync(lngCompID, strLocCode, strVersionInfo, bytParameter, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub GetInquiryAsync(ByVal lngCompID As Integer, ByVal strLocCode As String, ByVal strVersionInfo As String, ByVal bytParameter() As Byte, ByVal userState As Object)
        If (Me.GetInquiryOperationCompleted Is Nothing) Then
            Me.GetInquiryOperationCompleted = AddressOf Me.OnGetInquiryOperationCompleted
        End If
        ' The completion callback runs through the asynchronous operation that InvokeAsync starts.
        ' Handlers are therefore reached only through OnGetInquiryOperationCompleted.
        Me.InvokeAsync("GetInquiry", New Object() {lngCompID, strLocCode, strVersionInfo, bytParameter}, Me.GetInquiryOperationCompleted, userState)
    End Sub
    
    Private Sub OnGetInquiryOperationCompleted(ByVal arg As Object)
        ' The event's backing field is Nothing while no handler is attached. In that case the
        ' outcome is dropped, including any error.
        If (Not (Me.GetInquiryCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Result is not read here, so a failure or cancellation shows up only when a handler
            ' reads Result.
            RaiseEvent GetInquiryCompleted(Me, New GetInquiryCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.service-host.example/WsServer/VpnServer/RunCTask", RequestNamespace:="http://www.service-host.example/WsServer/VpnServer", ResponseNamespace:="http://www.service-host.example/WsServer/VpnServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function RunCTask(ByVal lngCompID As Integer, ByVal strVersionInfo As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal bytParameter() As Byte) As String
        ' Unlike GetInquiry, this operation takes no location code, so the array has three
        ' elements in declared order.
        Dim results() As Object = Me.Invoke("RunCTask", New Object() {lngCompID, strVersionInfo, bytParameter})
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Function BeginRunCTask(ByVal lngCompID As Integer, ByVal strVersionInfo As String, ByVal bytParameter() As Byte, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("RunCTask", New Object() {lngCompID, strVersionInfo, bytParameter}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndRunCTask(ByVal asyncResult As System.IAsyncResult) As String
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub RunCTaskAsync(ByVal lngCompID As Integer, ByVal strVersionInfo As String, ByVal bytParameter() As Byte)
        Me.RunCTaskAsync(lngCompID, strVersionInfo, bytParameter, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub RunCTaskAsync(ByVal lngCompID As Integer, ByVal strVersionInfo As String, ByVal bytParameter() As Byte, ByVal userState As Object)
        If (Me.RunCTaskOperationCompleted Is Nothing) Then
            Me.RunCTaskOperationCompleted = AddressOf Me.OnRunCTaskOperationCompleted
        End If
        ' Same flow as GetInquiryAsync: the cached callback leads to OnRunCTaskOperationCompleted
        ' and then to the RunCTaskCompleted event.
        Me.InvokeAsync("RunCTask", New Object() {lngCompID, strVersionInfo, bytParameter}, Me.RunCTaskOperationCompleted, userState)
    End Sub
    
    Private Sub OnRunCTaskOperationCompleted(ByVal arg As Object)
        ' Without attached handlers the completion is discarded.
        If (Not (Me.RunCTaskCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent RunCTaskCompleted(Me, New RunCTaskCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        ' Cancels a pending event-based call started with a matching userState. Its completion
        ' event then reports Cancelled.
        MyBase.CancelAsync(userState)
    End Sub
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Friend Class GetInquiryCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' The raw response array. It may hold nothing usable when the call failed or was cancelled, so
    ''' it is read only through Result.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' Throws first if the call was cancelled or recorded an error, so results(0) is
            ' reached only after a successful call.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Friend Class RunCTaskCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the RunCTask response array and is guarded the same way by Result.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' A cancelled or failed RunCTask call raises here instead of returning a string.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class
