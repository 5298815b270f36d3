' Wraps three remote SOAP operations in one client class: creating pins for a Rundgang, and
' querying pin status either for one request or for several. It also defines the XML-serializable
' request classes those operations send. Each operation can be called three ways. The blocking
' method uses Invoke, the Begin/End pair uses BeginInvoke and EndInvoke, and the event-based Async
' method hands completion to a lazily cached SendOrPostCallback, which raises a public Completed
' event. Every path wraps the request as the only element of an object array and casts element 0
' of the returned array to the operation's response type.
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace GALROFEN.SAP.TEST
    
    ''' <summary>
    ''' The binding namespace must match the one on every SoapDocumentMethod and XmlElement
    ''' attribute below. If they differ, requests serialize under the wrong namespace and responses
    ''' fail to match. The base SoapHttpClientProtocol does the HTTP transport and XML
    ''' serialization, and turns SOAP faults into exceptions.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ZPM_RKV_WS", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Public Class ZPM_RKV_WS
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' One cached completion delegate per operation. Each stays Nothing until the first Async
        ''' call for that operation, then is reused by every later Async call on this instance.
        ''' </summary>
        Private ZpmRkvWsPinsCreateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ZpmRkvWsPinsStatusMultiOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ZpmRkvWsPinsStatusOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' The Url set here is only a default. Callers can assign a different endpoint to Url at
        ''' any time before a call, and each call uses the value current at that moment.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.Url = "https://sap-test.example:8445/sap/bc/srt/rfc/sap/zpm_rkv_ws/777/zpm_rkv_ws/zpm_rkv_ws"
        End Sub
        
        ''' <summary>
        ''' These events fire only for calls started through the ...Async methods, never for the
        ''' blocking or Begin/End paths. A handler must be attached before completion, or the result
        ''' is dropped.
        ''' </summary>
        Public Event ZpmRkvWsPinsCreateCompleted As ZpmRkvWsPinsCreateCompletedEventHandler
        
        Public Event ZpmRkvWsPinsStatusMultiCompleted As ZpmRkvWsPinsStatusMultiCompletedEventHandler
        
        Public Event ZpmRkvWsPinsStatusCompleted As ZpmRkvWsPinsStatusCompletedEventHandler
        
        ''' <summary>
        ''' The first argument is the SOAPAction header value, split over two lines only for length.
        ''' Literal plus Bare means the parameter object itself becomes the body element, named by
        ''' its XmlElement attribute. The response body element must likewise be named
        ''' ZpmRkvWsPinsCreateResponse, or deserialization yields nothing usable.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:sap-com:document:sap:soap:functions:mc-style:zpm_rkv_ws:ZpmRkvWsPinsCreateReq"& _ 
            "uest", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function ZpmRkvWsPinsCreate(<System.Xml.Serialization.XmlElementAttribute("ZpmRkvWsPinsCreate", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")> ByVal ZpmRkvWsPinsCreate1 As ZpmRkvWsPinsCreate) As <System.Xml.Serialization.XmlElementAttribute("ZpmRkvWsPinsCreateResponse", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")> ZpmRkvWsPinsCreateResponse
            ' Invoke blocks until the response arrives; a server fault surfaces here as a
            ' SoapException. With Bare style the response has a single body element, so the result
            ' array holds it at index 0.
            Dim results() As Object = Me.Invoke("ZpmRkvWsPinsCreate", New Object() {ZpmRkvWsPinsCreate1})
            Return CType(results(0),ZpmRkvWsPinsCreateResponse)
        End Function
        
        ''' <summary>
        ''' Returns at once. The caller must later pass the same IAsyncResult to
        ''' EndZpmRkvWsPinsCreate to get the response or the exception.
        ''' </summary>
        Public Function BeginZpmRkvWsPinsCreate(ByVal ZpmRkvWsPinsCreate1 As ZpmRkvWsPinsCreate, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ZpmRkvWsPinsCreate", New Object() {ZpmRkvWsPinsCreate1}, callback, asyncState)
        End Function
        
        Public Function EndZpmRkvWsPinsCreate(ByVal asyncResult As System.IAsyncResult) As ZpmRkvWsPinsCreateResponse
            ' EndInvoke waits if the call is still running, and rethrows any transport or SOAP
            ' error raised during the call.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ZpmRkvWsPinsCreateResponse)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as userState, so this call cannot be singled out later through
        ''' CancelAsync with a specific state object.
        ''' </summary>
        Public Overloads Sub ZpmRkvWsPinsCreateAsync(ByVal ZpmRkvWsPinsCreate1 As ZpmRkvWsPinsCreate)
            Me.ZpmRkvWsPinsCreateAsync(ZpmRkvWsPinsCreate1, Nothing)
        End Sub
        
        Public Overloads Sub ZpmRkvWsPinsCreateAsync(ByVal ZpmRkvWsPinsCreate1 As ZpmRkvWsPinsCreate, ByVal userState As Object)
            ' The delegate is created on the first call only, so repeated Async calls do not
            ' allocate a new delegate each time.
            If (Me.ZpmRkvWsPinsCreateOperationCompleted Is Nothing) Then
                Me.ZpmRkvWsPinsCreateOperationCompleted = AddressOf Me.OnZpmRkvWsPinsCreateOperationCompleted
            End If
            ' InvokeAsync returns at once. The cached callback later runs
            ' OnZpmRkvWsPinsCreateOperationCompleted through the AsyncOperation captured here,
            ' which posts to the caller's synchronization context when one exists.
            Me.InvokeAsync("ZpmRkvWsPinsCreate", New Object() {ZpmRkvWsPinsCreate1}, Me.ZpmRkvWsPinsCreateOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the base class's InvokeCompletedEventArgs and copies its Results, Error,
        ''' Cancelled and UserState into the typed event arguments. This lets handlers inspect
        ''' whether the call failed or was cancelled before reading the response.
        ''' </summary>
        Private Sub OnZpmRkvWsPinsCreateOperationCompleted(ByVal arg As Object)
            ' ZpmRkvWsPinsCreateCompletedEvent is the hidden delegate field VB creates for the
            ' event. Testing it skips the cast and the argument allocation when no handler is
            ' attached.
            If (Not (Me.ZpmRkvWsPinsCreateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ZpmRkvWsPinsCreateCompleted(Me, New ZpmRkvWsPinsCreateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same Literal/Bare pattern as the create operation: the request element is
        ''' ZpmRkvWsPinsStatusMulti and the reply element is ZpmRkvWsPinsStatusMultiResponse, both
        ''' in the service namespace.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:sap-com:document:sap:soap:functions:mc-style:zpm_rkv_ws:ZpmRkvWsPinsStatusMultiR"& _ 
            "equest", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function ZpmRkvWsPinsStatusMulti(<System.Xml.Serialization.XmlElementAttribute("ZpmRkvWsPinsStatusMulti", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")> ByVal ZpmRkvWsPinsStatusMulti1 As ZpmRkvWsPinsStatusMulti) As <System.Xml.Serialization.XmlElementAttribute("ZpmRkvWsPinsStatusMultiResponse", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")> ZpmRkvWsPinsStatusMultiResponse
            ' Blocking call; the single response element is again at index 0 of the result array.
            Dim results() As Object = Me.Invoke("ZpmRkvWsPinsStatusMulti", New Object() {ZpmRkvWsPinsStatusMulti1})
            Return CType(results(0),ZpmRkvWsPinsStatusMultiResponse)
        End Function
        
        ''' <summary>
        ''' Begin/End pair for the multi-status operation; EndZpmRkvWsPinsStatusMulti must receive
        ''' the IAsyncResult returned here.
        ''' </summary>
        Public Function BeginZpmRkvWsPinsStatusMulti(ByVal ZpmRkvWsPinsStatusMulti1 As ZpmRkvWsPinsStatusMulti, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ZpmRkvWsPinsStatusMulti", New Object() {ZpmRkvWsPinsStatusMulti1}, callback, asyncState)
        End Function
        
        Public Function EndZpmRkvWsPinsStatusMulti(ByVal asyncResult As System.IAsyncResult) As ZpmRkvWsPinsStatusMultiResponse
            ' Any exception from the call is rethrown here rather than in the Begin method.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ZpmRkvWsPinsStatusMultiResponse)
        End Function
        
        ''' <summary>
        ''' Convenience overload with no userState.
        ''' </summary>
        Public Overloads Sub ZpmRkvWsPinsStatusMultiAsync(ByVal ZpmRkvWsPinsStatusMulti1 As ZpmRkvWsPinsStatusMulti)
            Me.ZpmRkvWsPinsStatusMultiAsync(ZpmRkvWsPinsStatusMulti1, Nothing)
        End Sub
        
        Public Overloads Sub ZpmRkvWsPinsStatusMultiAsync(ByVal ZpmRkvWsPinsStatusMulti1 As ZpmRkvWsPinsStatusMulti, ByVal userState As Object)
            ' Lazily caches the completion delegate for this operation, separate from the other
            ' two so each raises its own event.
            If (Me.ZpmRkvWsPinsStatusMultiOperationCompleted Is Nothing) Then
                Me.ZpmRkvWsPinsStatusMultiOperationCompleted = AddressOf Me.OnZpmRkvWsPinsStatusMultiOperationCompleted
            End If
            Me.InvokeAsync("ZpmRkvWsPinsStatusMulti", New Object() {ZpmRkvWsPinsStatusMulti1}, Me.ZpmRkvWsPinsStatusMultiOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Wraps the completion data in ZpmRkvWsPinsStatusMultiCompletedEventArgs and raises the
        ''' event only if a handler is attached.
        ''' </summary>
        Private Sub OnZpmRkvWsPinsStatusMultiOperationCompleted(ByVal arg As Object)
            If (Not (Me.ZpmRkvWsPinsStatusMultiCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ZpmRkvWsPinsStatusMultiCompleted(Me, New ZpmRkvWsPinsStatusMultiCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Single-status operation: request element ZpmRkvWsPinsStatus and reply element
        ''' ZpmRkvWsPinsStatusResponse, with a SOAPAction built the same way as the other two.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:sap-com:document:sap:soap:functions:mc-style:zpm_rkv_ws:ZpmRkvWsPinsStatusReq"& _ 
            "uest", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function ZpmRkvWsPinsStatus(<System.Xml.Serialization.XmlElementAttribute("ZpmRkvWsPinsStatus", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")> ByVal ZpmRkvWsPinsStatus1 As ZpmRkvWsPinsStatus) As <System.Xml.Serialization.XmlElementAttribute("ZpmRkvWsPinsStatusResponse", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")> ZpmRkvWsPinsStatusResponse
            ' Blocks until the reply arrives and casts element 0 to the typed response.
            Dim results() As Object = Me.Invoke("ZpmRkvWsPinsStatus", New Object() {ZpmRkvWsPinsStatus1})
            Return CType(results(0),ZpmRkvWsPinsStatusResponse)
        End Function
        
        ''' <summary>
        ''' Starts the single-status call without blocking; pair it with EndZpmRkvWsPinsStatus.
        ''' </summary>
        Public Function BeginZpmRkvWsPinsStatus(ByVal ZpmRkvWsPinsStatus1 As ZpmRkvWsPinsStatus, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ZpmRkvWsPinsStatus", New Object() {ZpmRkvWsPinsStatus1}, callback, asyncState)
        End Function
        
        Public Function EndZpmRkvWsPinsStatus(ByVal asyncResult As System.IAsyncResult) As ZpmRkvWsPinsStatusResponse
            ' Rethrows any error from the call and otherwise returns the typed response.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ZpmRkvWsPinsStatusResponse)
        End Function
        
        ''' <summary>
        ''' Delegates to the overload below with Nothing as userState.
        ''' </summary>
        Public Overloads Sub ZpmRkvWsPinsStatusAsync(ByVal ZpmRkvWsPinsStatus1 As ZpmRkvWsPinsStatus)
            Me.ZpmRkvWsPinsStatusAsync(ZpmRkvWsPinsStatus1, Nothing)
        End Sub
        
        Public Overloads Sub ZpmRkvWsPinsStatusAsync(ByVal ZpmRkvWsPinsStatus1 As ZpmRkvWsPinsStatus, ByVal userState As Object)
            ' Lazily creates the third cached completion delegate.
            If (Me.ZpmRkvWsPinsStatusOperationCompleted Is Nothing) Then
                Me.ZpmRkvWsPinsStatusOperationCompleted = AddressOf Me.OnZpmRkvWsPinsStatusOperationCompleted
            End If
            Me.InvokeAsync("ZpmRkvWsPinsStatus", New Object() {ZpmRkvWsPinsStatus1}, Me.ZpmRkvWsPinsStatusOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises ZpmRkvWsPinsStatusCompleted only when a handler is attached.
        ''' </summary>
        Private Sub OnZpmRkvWsPinsStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.ZpmRkvWsPinsStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ZpmRkvWsPinsStatusCompleted(Me, New ZpmRkvWsPinsStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending ...Async call registered under this userState. That call's Completed
        ''' event still fires, with Cancelled set to True.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    ''' <summary>
    ''' The anonymous XML type means this class describes the inline content of the
    ''' ZpmRkvWsPinsCreate request element. It pairs one Rundgang header with its array of pins.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Public Class ZpmRkvWsPinsCreate
        
        Private isRundgangField As ZpmRkvWsRundgang
        
        Private itPinsField() As ZpmRkvWsPin
        
        ''' <summary>
        ''' Unqualified form writes IsRundgang as a child element without the service namespace, as
        ''' the schema's element form requires. When the property is Nothing, the element is left
        ''' out.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property IsRundgang() As ZpmRkvWsRundgang
            Get
                Return Me.isRundgangField
            End Get
            Set
                Me.isRundgangField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The array is written as a wrapper element named ItPins with one "item" child per pin.
        ''' Because IsNullable is false, Nothing entries are skipped rather than written as nil
        ''' elements.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property ItPins() As ZpmRkvWsPin()
            Get
                Return Me.itPinsField
            End Get
            Set
                Me.itPinsField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Holds the Rundgang header sent with a create request. Its five string properties serialize
    ''' as unqualified child elements in declaration order, and properties left as Nothing are
    ''' omitted from the XML.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Public Class ZpmRkvWsRundgang
        
        Private rgidField As String
        
        Private rgtextField As String
        
        Private tplnrField As String
        
        Private aduserField As String
        
        Private rgltextField As String
        
        ''' <summary>
        ''' The serialized element name comes from the property name, so renaming a property changes
        ''' the XML the service receives.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Rgid() As String
            Get
                Return Me.rgidField
            End Get
            Set
                Me.rgidField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Rgtext() As String
            Get
                Return Me.rgtextField
            End Get
            Set
                Me.rgtextField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Like the other properties here, this value is passed through as given, with no length or
        ''' format check on the client side.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Tplnr() As String
            Get
                Return Me.tplnrField
            End Get
            Set
                Me.tplnrField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Aduser() As String
            Get
                Return Me.aduserField
            End Get
            Set
                Me.aduserField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Rgltext() As String
            Get
                Return Me.rgltextField
            End Get
            Set
                Me.rgltextField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' A named XML type carrying only an Rgid string, serialized as an unqualified child element in
    ''' the service namespace. Being named rather than anonymous, it can be referenced as a type
    ''' from other elements.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Public Class ZpmRkvWsRgid
        
        Private rgidField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Rgid() As String
            Get
                Return Me.rgidField
            End Get
            Set
                Me.rgidField = value
            End Set
        End Property
    End Class
    
End Namespace
