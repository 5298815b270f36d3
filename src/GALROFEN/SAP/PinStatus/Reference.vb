' A SOAP client proxy for one web service with three operations: ZpmRkvWsPinsCreate,
' ZpmRkvWsPinsStatusMulti and ZpmRkvWsPinsStatus. Each operation can be called three ways: a
' blocking call, a Begin/End pair built on IAsyncResult, or an Async method that later raises a
' Completed event. Every path hands the request object to the SoapHttpClientProtocol base class.
' The base class serializes it as the bare SOAP body, posts it to Url, and casts the first
' deserialized result back to the typed response. For the create operation, the caller fills a
' ZpmRkvWsPinsCreate with one ZpmRkvWsRundgang header and an array of ZpmRkvWsPin items, and gets
' back Bapiret2 message rows plus ZpmRkvIf01 result rows. The only state the client shares between
' calls is Url and one cached completion delegate per operation.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace GALROFEN.SAP.PinStatus
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ZPM_RKV_WS", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Partial Public Class ZPM_RKV_WS
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion delegate for ZpmRkvWsPinsCreateAsync. It stays Nothing until the first async
        ''' call, then points at OnZpmRkvWsPinsCreateOperationCompleted and is reused, so every
        ''' event-based call of this operation finishes through that one handler.
        ''' </summary>
        Private ZpmRkvWsPinsCreateOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached completion delegate for ZpmRkvWsPinsStatusMultiAsync. It is created lazily on
        ''' first use, in the same way as the create delegate.
        ''' </summary>
        Private ZpmRkvWsPinsStatusMultiOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached completion delegate for ZpmRkvWsPinsStatusAsync. It is set on the first async
        ''' call and reused by later ones.
        ''' </summary>
        Private ZpmRkvWsPinsStatusOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' The constructor fixes the endpoint in Url. The base class reads Url each time a request
        ''' is sent, so a caller that needs another host must set Url after construction and before
        ''' starting any call.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.Url = "https://sap-host.example:8443/sap/bc/srt/rfc/sap/zpm_rkv_ws/777/zpm_rkv_w"& _ 
                "s/zpm_rkv_ws"
        End Sub
        
        ''' <summary>
        ''' Raised only from OnZpmRkvWsPinsCreateOperationCompleted, so only calls started through
        ''' ZpmRkvWsPinsCreateAsync reach it. Blocking calls and Begin/End calls return their result
        ''' directly and do not raise it.
        ''' </summary>
        Public Event ZpmRkvWsPinsCreateCompleted As ZpmRkvWsPinsCreateCompletedEventHandler
        
        Public Event ZpmRkvWsPinsStatusMultiCompleted As ZpmRkvWsPinsStatusMultiCompletedEventHandler
        
        Public Event ZpmRkvWsPinsStatusCompleted As ZpmRkvWsPinsStatusCompletedEventHandler
        
        ''' <summary>
        ''' With Bare parameter style and literal use, the request object itself becomes the SOAP
        ''' body element ZpmRkvWsPinsCreate in the mc-style namespace, with no wrapper element. The
        ''' SOAP action string and the element names must match what the service expects, or it will
        ''' not recognise the call. This method blocks until the response arrives or the call fails.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:sap-com:document:sap:soap:functions:mc-style:zpm_rkv_ws:ZpmRkvWsPinsCreateRe"& _ 
            "quest", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function ZpmRkvWsPinsCreate(<System.Xml.Serialization.XmlElementAttribute("ZpmRkvWsPinsCreate", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")> ByVal ZpmRkvWsPinsCreate1 As ZpmRkvWsPinsCreate) As <System.Xml.Serialization.XmlElementAttribute("ZpmRkvWsPinsCreateResponse", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")> ZpmRkvWsPinsCreateResponse
            ' Invoke finds this method's SOAP attributes by the name string, so the string must
            ' stay equal to the method name. Service faults surface here as a thrown SoapException
            ' rather than as a return value.
            Dim results() As Object = Me.Invoke("ZpmRkvWsPinsCreate", New Object() {ZpmRkvWsPinsCreate1})
            ' Under the bare style the whole response element is the single result, so results(0)
            ' is the deserialized ZpmRkvWsPinsCreateResponse.
            Return CType(results(0),ZpmRkvWsPinsCreateResponse)
        End Function
        
        ''' <summary>
        ''' Starts the same request without blocking. The callback receives an IAsyncResult carrying
        ''' asyncState, and that IAsyncResult must then be passed to EndZpmRkvWsPinsCreate to get
        ''' the response.
        ''' </summary>
        Public Function BeginZpmRkvWsPinsCreate(ByVal ZpmRkvWsPinsCreate1 As ZpmRkvWsPinsCreate, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ZpmRkvWsPinsCreate", New Object() {ZpmRkvWsPinsCreate1}, callback, asyncState)
        End Function
        
        Public Function EndZpmRkvWsPinsCreate(ByVal asyncResult As System.IAsyncResult) As ZpmRkvWsPinsCreateResponse
            ' EndInvoke waits if the call is still running, and rethrows here any failure of the
            ' request, so errors appear on End and not on Begin.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ZpmRkvWsPinsCreateResponse)
        End Function
        
        ''' <summary>
        ''' Convenience overload that starts the event-based call with no user state.
        ''' </summary>
        Public Overloads Sub ZpmRkvWsPinsCreateAsync(ByVal ZpmRkvWsPinsCreate1 As ZpmRkvWsPinsCreate)
            Me.ZpmRkvWsPinsCreateAsync(ZpmRkvWsPinsCreate1, Nothing)
        End Sub
        
        ''' <summary>
        ''' userState travels unchanged to the Completed event and is the key that CancelAsync uses
        ''' to find this call. Callers running several calls at once should therefore give each one
        ''' a distinct state object.
        ''' </summary>
        Public Overloads Sub ZpmRkvWsPinsCreateAsync(ByVal ZpmRkvWsPinsCreate1 As ZpmRkvWsPinsCreate, ByVal userState As Object)
            ' The delegate is bound once per client instance. Repeated async calls then reuse it
            ' instead of allocating a new one each time.
            If (Me.ZpmRkvWsPinsCreateOperationCompleted Is Nothing) Then
                Me.ZpmRkvWsPinsCreateOperationCompleted = AddressOf Me.OnZpmRkvWsPinsCreateOperationCompleted
            End If
            ' InvokeAsync captures the caller's synchronization context and posts the completion
            ' through the cached delegate. In a UI application the Completed event therefore runs
            ' on the thread that started the call.
            Me.InvokeAsync("ZpmRkvWsPinsCreate", New Object() {ZpmRkvWsPinsCreate1}, Me.ZpmRkvWsPinsCreateOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the InvokeCompletedEventArgs posted by InvokeAsync and turns it into the
        ''' operation-specific event.
        ''' </summary>
        Private Sub OnZpmRkvWsPinsCreateOperationCompleted(ByVal arg As Object)
            ' ZpmRkvWsPinsCreateCompletedEvent is the hidden field behind the event. If no handler
            ' is attached, the outcome of the call, including any error, is dropped without
            ' notice.
            If (Not (Me.ZpmRkvWsPinsCreateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Passes along the raw results array together with Error, Cancelled and UserState.
                ' A handler should inspect Error and Cancelled before it uses the result.
                RaiseEvent ZpmRkvWsPinsCreateCompleted(Me, New ZpmRkvWsPinsCreateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same bare literal binding for the multi status query. The request serializes as the
        ''' ZpmRkvWsPinsStatusMulti body element and the reply is expected as
        ''' ZpmRkvWsPinsStatusMultiResponse.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:sap-com:document:sap:soap:functions:mc-style:zpm_rkv_ws:ZpmRkvWsPinsStatusMul"& _ 
            "tiRequest", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function ZpmRkvWsPinsStatusMulti(<System.Xml.Serialization.XmlElementAttribute("ZpmRkvWsPinsStatusMulti", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")> ByVal ZpmRkvWsPinsStatusMulti1 As ZpmRkvWsPinsStatusMulti) As <System.Xml.Serialization.XmlElementAttribute("ZpmRkvWsPinsStatusMultiResponse", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")> ZpmRkvWsPinsStatusMultiResponse
            ' The name string must equal this method's name so Invoke can find its attributes. A
            ' fault is thrown as SoapException.
            Dim results() As Object = Me.Invoke("ZpmRkvWsPinsStatusMulti", New Object() {ZpmRkvWsPinsStatusMulti1})
            Return CType(results(0),ZpmRkvWsPinsStatusMultiResponse)
        End Function
        
        ''' <summary>
        ''' Non-blocking start of the multi status query. The returned IAsyncResult must later go to
        ''' EndZpmRkvWsPinsStatusMulti.
        ''' </summary>
        Public Function BeginZpmRkvWsPinsStatusMulti(ByVal ZpmRkvWsPinsStatusMulti1 As ZpmRkvWsPinsStatusMulti, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ZpmRkvWsPinsStatusMulti", New Object() {ZpmRkvWsPinsStatusMulti1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Rethrows any failure of the request, then casts the single bare result to the typed
        ''' response.
        ''' </summary>
        Public Function EndZpmRkvWsPinsStatusMulti(ByVal asyncResult As System.IAsyncResult) As ZpmRkvWsPinsStatusMultiResponse
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ZpmRkvWsPinsStatusMultiResponse)
        End Function
        
        Public Overloads Sub ZpmRkvWsPinsStatusMultiAsync(ByVal ZpmRkvWsPinsStatusMulti1 As ZpmRkvWsPinsStatusMulti)
            Me.ZpmRkvWsPinsStatusMultiAsync(ZpmRkvWsPinsStatusMulti1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based variant. It binds the completion delegate on first use, and userState
        ''' identifies this call for CancelAsync and in the event.
        ''' </summary>
        Public Overloads Sub ZpmRkvWsPinsStatusMultiAsync(ByVal ZpmRkvWsPinsStatusMulti1 As ZpmRkvWsPinsStatusMulti, ByVal userState As Object)
            If (Me.ZpmRkvWsPinsStatusMultiOperationCompleted Is Nothing) Then
                Me.ZpmRkvWsPinsStatusMultiOperationCompleted = AddressOf Me.OnZpmRkvWsPinsStatusMultiOperationCompleted
            End If
            Me.InvokeAsync("ZpmRkvWsPinsStatusMulti", New Object() {ZpmRkvWsPinsStatusMulti1}, Me.ZpmRkvWsPinsStatusMultiOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises ZpmRkvWsPinsStatusMultiCompleted only when a handler is attached. Otherwise the
        ''' result is discarded.
        ''' </summary>
        Private Sub OnZpmRkvWsPinsStatusMultiOperationCompleted(ByVal arg As Object)
            If (Not (Me.ZpmRkvWsPinsStatusMultiCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ZpmRkvWsPinsStatusMultiCompleted(Me, New ZpmRkvWsPinsStatusMultiCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Bare literal binding for the single status query, using the ZpmRkvWsPinsStatus request
        ''' element and the ZpmRkvWsPinsStatusResponse reply element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:sap-com:document:sap:soap:functions:mc-style:zpm_rkv_ws:ZpmRkvWsPinsStatusReq"& _ 
            "uest", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function ZpmRkvWsPinsStatus(<System.Xml.Serialization.XmlElementAttribute("ZpmRkvWsPinsStatus", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")> ByVal ZpmRkvWsPinsStatus1 As ZpmRkvWsPinsStatus) As <System.Xml.Serialization.XmlElementAttribute("ZpmRkvWsPinsStatusResponse", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")> ZpmRkvWsPinsStatusResponse
            ' Blocking call. The operation name passed to Invoke must keep matching this method's
            ' name.
            Dim results() As Object = Me.Invoke("ZpmRkvWsPinsStatus", New Object() {ZpmRkvWsPinsStatus1})
            Return CType(results(0),ZpmRkvWsPinsStatusResponse)
        End Function
        
        ''' <summary>
        ''' Begin half of the asynchronous pair for the single status query. It carries asyncState
        ''' to the callback.
        ''' </summary>
        Public Function BeginZpmRkvWsPinsStatus(ByVal ZpmRkvWsPinsStatus1 As ZpmRkvWsPinsStatus, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ZpmRkvWsPinsStatus", New Object() {ZpmRkvWsPinsStatus1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' End half. It surfaces any failure and returns the deserialized response from results(0).
        ''' </summary>
        Public Function EndZpmRkvWsPinsStatus(ByVal asyncResult As System.IAsyncResult) As ZpmRkvWsPinsStatusResponse
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ZpmRkvWsPinsStatusResponse)
        End Function
        
        Public Overloads Sub ZpmRkvWsPinsStatusAsync(ByVal ZpmRkvWsPinsStatus1 As ZpmRkvWsPinsStatus)
            Me.ZpmRkvWsPinsStatusAsync(ZpmRkvWsPinsStatus1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based variant. The first call caches the delegate, and the same delegate serves
        ''' all later calls on this instance.
        ''' </summary>
        Public Overloads Sub ZpmRkvWsPinsStatusAsync(ByVal ZpmRkvWsPinsStatus1 As ZpmRkvWsPinsStatus, ByVal userState As Object)
            If (Me.ZpmRkvWsPinsStatusOperationCompleted Is Nothing) Then
                Me.ZpmRkvWsPinsStatusOperationCompleted = AddressOf Me.OnZpmRkvWsPinsStatusOperationCompleted
            End If
            Me.InvokeAsync("ZpmRkvWsPinsStatus", New Object() {ZpmRkvWsPinsStatus1}, Me.ZpmRkvWsPinsStatusOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Converts the base class completion into ZpmRkvWsPinsStatusCompleted. Nothing is raised
        ''' when no handler is attached.
        ''' </summary>
        Private Sub OnZpmRkvWsPinsStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.ZpmRkvWsPinsStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ZpmRkvWsPinsStatusCompleted(Me, New ZpmRkvWsPinsStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the protected base method to make it public. It cancels the pending event-based
        ''' call that was started with the same userState, and that call's Completed event then
        ''' reports Cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Partial Public Class ZpmRkvWsPinsCreate
        
        ''' <summary>
        ''' Header of the tour, sent as the IsRundgang element. When it is Nothing the element is
        ''' left out of the request.
        ''' </summary>
        Private isRundgangField As ZpmRkvWsRundgang
        
        ''' <summary>
        ''' Pins to create. They are serialized under ItPins with one item element per entry, and
        ''' when the array is Nothing the ItPins element is omitted.
        ''' </summary>
        Private itPinsField() As ZpmRkvWsPin
        
        ''' <summary>
        ''' Unqualified form means the child elements carry no namespace prefix even though the
        ''' enclosing body element is namespaced. The service's schema relies on this layout.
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
        ''' IsNullable:=false on the item attribute means Nothing entries inside the array are
        ''' skipped rather than sent as nil elements. As a result, the count of items sent can be
        ''' lower than the array length.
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
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Partial Public Class ZpmRkvWsRundgang
        
        ''' <summary>
        ''' All five fields are plain strings passed through without validation or trimming. Any
        ''' that are Nothing are simply not written to the XML.
        ''' </summary>
        Private rgidField As String
        
        Private rgtextField As String
        
        Private tplnrField As String
        
        Private aduserField As String
        
        Private rgltextField As String
        
        ''' <summary>
        ''' Rgid is also the single member of ZpmRkvWsRgid and a column of ZpmRkvIf01, so the same
        ''' value can be matched across request and result rows.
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
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Partial Public Class ZpmRkvWsRgid
        
        ''' <summary>
        ''' The one field of a single-value wrapper type, serialized as an unqualified Rgid element.
        ''' </summary>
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
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Partial Public Class ZpmRkvIf01
        
        ''' <summary>
        ''' One result row returned in EtZpmRkvIf01. Every column is a string, so values are kept
        ''' exactly as the service sent them and any parsing is left to the caller.
        ''' </summary>
        Private mandtField As String
        
        Private rgidField As String
        
        Private pinField As String
        
        Private rgtextField As String
        
        Private rgltextField As String
        
        Private tplnrField As String
        
        Private pintextField As String
        
        Private deeplinkField As String
        
        Private aduserField As String
        
        ''' <summary>
        ''' Created and Changed arrive as raw text. Nothing here parses them as dates, so their
        ''' format is whatever the service sends.
        ''' </summary>
        Private createdField As String
        
        Private changedField As String
        
        Private qmnumField As String
        
        Private manumField As String
        
        ''' <summary>
        ''' Pinstat and Errtext are per-row values, so one response can report a different outcome
        ''' for each pin row.
        ''' </summary>
        Private pinstatField As String
        
        Private errtextField As String
        
        Private pinidField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Mandt() As String
            Get
                Return Me.mandtField
            End Get
            Set
                Me.mandtField = value
            End Set
        End Property
        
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
        Public Property Pin() As String
            Get
                Return Me.pinField
            End Get
            Set
                Me.pinField = value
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
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Rgltext() As String
            Get
                Return Me.rgltextField
            End Get
            Set
                Me.rgltextField = value
            End Set
        End Property
        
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
        Public Property Pintext() As String
            Get
                Return Me.pintextField
            End Get
            Set
                Me.pintextField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Deeplink() As String
            Get
                Return Me.deeplinkField
            End Get
            Set
                Me.deeplinkField = value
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
        Public Property Created() As String
            Get
                Return Me.createdField
            End Get
            Set
                Me.createdField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Changed() As String
            Get
                Return Me.changedField
            End Get
            Set
                Me.changedField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Qmnum() As String
            Get
                Return Me.qmnumField
            End Get
            Set
                Me.qmnumField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Manum() As String
            Get
                Return Me.manumField
            End Get
            Set
                Me.manumField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Pinstat() As String
            Get
                Return Me.pinstatField
            End Get
            Set
                Me.pinstatField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Errtext() As String
            Get
                Return Me.errtextField
            End Get
            Set
                Me.errtextField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Pinid() As String
            Get
                Return Me.pinidField
            End Get
            Set
                Me.pinidField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Partial Public Class Bapiret2
        
        ''' <summary>
        ''' Message row returned in EtReturn. Apart from Row, all fields are strings that are
        ''' Nothing when the response omits the element.
        ''' </summary>
        Private typeField As String
        
        Private idField As String
        
        Private numberField As String
        
        Private messageField As String
        
        Private logNoField As String
        
        Private logMsgNoField As String
        
        Private messageV1Field As String
        
        Private messageV2Field As String
        
        Private messageV3Field As String
        
        Private messageV4Field As String
        
        Private parameterField As String
        
        ''' <summary>
        ''' Row is the only value-type field. A response without a Row element leaves it at 0, which
        ''' cannot be told apart from a real row 0, and when serialized it is always written, 0
        ''' included.
        ''' </summary>
        Private rowField As Integer
        
        Private fieldField As String
        
        Private systemField As String
        
        ''' <summary>
        ''' The attributes here use Global.System because this class has a property named System.
        ''' Inside the class a plain System.Xml would resolve against that property instead of the
        ''' namespace and fail to compile.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Type() As String
            Get
                Return Me.typeField
            End Get
            Set
                Me.typeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Id() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Number() As String
            Get
                Return Me.numberField
            End Get
            Set
                Me.numberField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LogNo() As String
            Get
                Return Me.logNoField
            End Get
            Set
                Me.logNoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LogMsgNo() As String
            Get
                Return Me.logMsgNoField
            End Get
            Set
                Me.logMsgNoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MessageV1() As String
            Get
                Return Me.messageV1Field
            End Get
            Set
                Me.messageV1Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MessageV2() As String
            Get
                Return Me.messageV2Field
            End Get
            Set
                Me.messageV2Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MessageV3() As String
            Get
                Return Me.messageV3Field
            End Get
            Set
                Me.messageV3Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MessageV4() As String
            Get
                Return Me.messageV4Field
            End Get
            Set
                Me.messageV4Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Parameter() As String
            Get
                Return Me.parameterField
            End Get
            Set
                Me.parameterField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Row() As Integer
            Get
                Return Me.rowField
            End Get
            Set
                Me.rowField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Field() As String
            Get
                Return Me.fieldField
            End Get
            Set
                Me.fieldField = value
            End Set
        End Property
        
        ''' <summary>
        ''' This property's name hides the System namespace throughout this class, so any code added
        ''' here must reference framework types through Global.System.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=Global.System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property System() As String
            Get
                Return Me.systemField
            End Get
            Set
                Me.systemField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Partial Public Class ZpmRkvWsPin
        
        ''' <summary>
        ''' One pin in the ItPins array of a create request. It carries four string fields, and Pin,
        ''' Pintext, Deeplink and Pinid also appear as columns of ZpmRkvIf01.
        ''' </summary>
        Private pinField As String
        
        Private pintextField As String
        
        Private deeplinkField As String
        
        Private pinidField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Pin() As String
            Get
                Return Me.pinField
            End Get
            Set
                Me.pinField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Pintext() As String
            Get
                Return Me.pintextField
            End Get
            Set
                Me.pintextField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Deeplink() As String
            Get
                Return Me.deeplinkField
            End Get
            Set
                Me.deeplinkField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Pinid() As String
            Get
                Return Me.pinidField
            End Get
            Set
                Me.pinidField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Partial Public Class ZpmRkvWsPinsCreateResponse
        
        ''' <summary>
        ''' Message rows from the create call. If the response has no EtReturn element this stays
        ''' Nothing rather than an empty array, so callers must check for Nothing before looping.
        ''' </summary>
        Private etReturnField() As Bapiret2
        
        ''' <summary>
        ''' Result rows from the create call. Like EtReturn, this is Nothing when the element is
        ''' absent and an empty array when the element is present but has no items.
        ''' </summary>
        Private etZpmRkvIf01Field() As ZpmRkvIf01
        
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property EtReturn() As Bapiret2()
            Get
                Return Me.etReturnField
            End Get
            Set
                Me.etReturnField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The item element name must match what the service sends. Renamed or differently named
        ''' children are ignored, so the array comes back empty.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property EtZpmRkvIf01() As ZpmRkvIf01()
            Get
                Return Me.etZpmRkvIf01Field
            End Get
            Set
                Me.etZpmRkvIf01Field = value
            End Set
        End Property
    End Class
    
End Namespace
