' Client proxy for a two-operation SOAP service: one operation submits a Rundgang record with its
' list of pins, and one queries status by an IvRgid value. ZPM_RKV_WS sends each request in one of
' three ways: a blocking call, a Begin/End pair, or an Async method that raises a completion
' event. All three pass the request object to the same operation name and cast element 0 of the
' results to the response type. The other classes are plain XML-serialized data holders whose
' property names become the element names on the wire, so renaming a property changes the message
' format.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace GALROFEN.SAP
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="zpm_rkv_ws", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Partial Public Class ZPM_RKV_WS
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion delegate for the event-based create call, cached so that repeated Async calls
        ''' reuse one delegate instead of allocating a new one per request.
        ''' </summary>
        Private ZpmRkvWsPinsCreateOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Same cached-delegate role as the create field above, but for the status operation; it
        ''' stays Nothing until the first ZpmRkvWsPinsStatusAsync call.
        ''' </summary>
        Private ZpmRkvWsPinsStatusOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Every new instance starts pointing at the fixed endpoint assigned here; callers who need
        ''' another endpoint must overwrite Url before the first request, because each Invoke
        ''' variant reads it at call time.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.Url = "https://sap-test.example:8443/sap/bc/srt/rfc/sap/zpm_rkv_ws/001/zpm_rkv_ws/zp"& _ 
                "m_rkv_ws"
        End Sub
        
        ''' <summary>
        ''' Raised only for requests started through ZpmRkvWsPinsCreateAsync; the blocking and
        ''' Begin/End paths never fire it.
        ''' </summary>
        Public Event ZpmRkvWsPinsCreateCompleted As ZpmRkvWsPinsCreateCompletedEventHandler
        
        ''' <summary>
        ''' Raised only for ZpmRkvWsPinsStatusAsync requests; handlers receive the typed event args
        ''' defined at the end of this file.
        ''' </summary>
        Public Event ZpmRkvWsPinsStatusCompleted As ZpmRkvWsPinsStatusCompletedEventHandler
        
        ''' <summary>
        ''' Sends the request as the SOAP body itself: Literal use with Bare parameter style means
        ''' the parameter is serialized directly as the ZpmRkvWsPinsCreate element, with no wrapper
        ''' element. The first attribute argument is the SOAPAction header value sent with the
        ''' request.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:sap-com:document:sap:soap:functions:mc-style:zpm_rkv_ws:ZpmRkvWsPinsCreateRe"& _ 
            "quest", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function ZpmRkvWsPinsCreate(<System.Xml.Serialization.XmlElementAttribute("ZpmRkvWsPinsCreate", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")> ByVal ZpmRkvWsPinsCreate1 As ZpmRkvWsPinsCreate)  _
                    As <System.Xml.Serialization.XmlElementAttribute("ZpmRkvWsPinsCreateResponse", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")> ZpmRkvWsPinsCreateResponse
            ' The string must match this method's own name, because the base Invoke finds the
            ' method's SOAP metadata by that name; renaming the function without changing the
            ' string breaks the call. A SOAP fault from the server surfaces here as an exception,
            ' not as a result.
            Dim results() As Object = Me.Invoke("ZpmRkvWsPinsCreate", New Object() {ZpmRkvWsPinsCreate1})
            ' With Bare style the response body holds one element, so the results array has
            ' exactly one entry, the deserialized ZpmRkvWsPinsCreateResponse.
            Return CType(results(0),ZpmRkvWsPinsCreateResponse)
        End Function
        
        ''' <summary>
        ''' Begins the same create request without blocking; the returned IAsyncResult must later be
        ''' passed to EndZpmRkvWsPinsCreate to get the response or the error.
        ''' </summary>
        Public Function BeginZpmRkvWsPinsCreate(ByVal ZpmRkvWsPinsCreate1 As ZpmRkvWsPinsCreate, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ZpmRkvWsPinsCreate", New Object() {ZpmRkvWsPinsCreate1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Blocks until the started request finishes; any transport or SOAP error from the request
        ''' is thrown here, not in the Begin call.
        ''' </summary>
        Public Function EndZpmRkvWsPinsCreate(ByVal asyncResult As System.IAsyncResult) As ZpmRkvWsPinsCreateResponse
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ZpmRkvWsPinsCreateResponse)
        End Function
        
        ''' <summary>
        ''' Convenience overload that passes Nothing as userState, so the caller cannot later single
        ''' out this request with CancelAsync.
        ''' </summary>
        Public Overloads Sub ZpmRkvWsPinsCreateAsync(ByVal ZpmRkvWsPinsCreate1 As ZpmRkvWsPinsCreate)
            Me.ZpmRkvWsPinsCreateAsync(ZpmRkvWsPinsCreate1, Nothing)
        End Sub
        
        ''' <summary>
        ''' The completion is delivered through the base class's async machinery, which posts it
        ''' back to the synchronization context that was current when this method was called, for
        ''' example a UI thread.
        ''' </summary>
        Public Overloads Sub ZpmRkvWsPinsCreateAsync(ByVal ZpmRkvWsPinsCreate1 As ZpmRkvWsPinsCreate, ByVal userState As Object)
            ' The delegate is created lazily and only once per proxy instance; all later create
            ' calls reuse the stored delegate.
            If (Me.ZpmRkvWsPinsCreateOperationCompleted Is Nothing) Then
                Me.ZpmRkvWsPinsCreateOperationCompleted = AddressOf Me.OnZpmRkvWsPinsCreateOperationCompleted
            End If
            ' userState travels with the request, comes back in the event args, and is the key
            ' that CancelAsync uses to find this operation.
            Me.InvokeAsync("ZpmRkvWsPinsCreate", New Object() {ZpmRkvWsPinsCreate1}, Me.ZpmRkvWsPinsCreateOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Converts the generic completion argument into the typed event args and raises the public
        ''' event.
        ''' </summary>
        Private Sub OnZpmRkvWsPinsCreateOperationCompleted(ByVal arg As Object)
            ' Reads the event's implicit backing field, so when no handler is attached no args
            ' object is built and the outcome, including any error, is dropped.
            If (Not (Me.ZpmRkvWsPinsCreateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The results, error, cancel flag and userState are copied as they are; the typed
                ' Result property only checks Error and Cancelled when someone reads it.
                RaiseEvent ZpmRkvWsPinsCreateCompleted(Me, New ZpmRkvWsPinsCreateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same Literal, Bare binding as the create operation: the ZpmRkvWsPinsStatus object is the
        ''' whole SOAP body, and the matching response element is read back.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:sap-com:document:sap:soap:functions:mc-style:zpm_rkv_ws:ZpmRkvWsPinsStatusReq"& _ 
            "uest", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function ZpmRkvWsPinsStatus(<System.Xml.Serialization.XmlElementAttribute("ZpmRkvWsPinsStatus", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")> ByVal ZpmRkvWsPinsStatus1 As ZpmRkvWsPinsStatus)  _
                    As <System.Xml.Serialization.XmlElementAttribute("ZpmRkvWsPinsStatusResponse", [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")> ZpmRkvWsPinsStatusResponse
            ' As with the create call, the operation name string has to equal this method's name
            ' for Invoke to find the attribute metadata above.
            Dim results() As Object = Me.Invoke("ZpmRkvWsPinsStatus", New Object() {ZpmRkvWsPinsStatus1})
            Return CType(results(0),ZpmRkvWsPinsStatusResponse)
        End Function
        
        ''' <summary>
        ''' Starts the status request without blocking; pair it with EndZpmRkvWsPinsStatus using the
        ''' returned IAsyncResult.
        ''' </summary>
        Public Function BeginZpmRkvWsPinsStatus(ByVal ZpmRkvWsPinsStatus1 As ZpmRkvWsPinsStatus, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ZpmRkvWsPinsStatus", New Object() {ZpmRkvWsPinsStatus1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Waits for the started status request and rethrows any failure from it.
        ''' </summary>
        Public Function EndZpmRkvWsPinsStatus(ByVal asyncResult As System.IAsyncResult) As ZpmRkvWsPinsStatusResponse
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ZpmRkvWsPinsStatusResponse)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as userState, so the request cannot be targeted by CancelAsync with a
        ''' distinct key.
        ''' </summary>
        Public Overloads Sub ZpmRkvWsPinsStatusAsync(ByVal ZpmRkvWsPinsStatus1 As ZpmRkvWsPinsStatus)
            Me.ZpmRkvWsPinsStatusAsync(ZpmRkvWsPinsStatus1, Nothing)
        End Sub
        
        ''' <summary>
        ''' Mirrors the create Async path: the delegate is cached, the request is queued, and the
        ''' result later arrives through ZpmRkvWsPinsStatusCompleted on the caller's context.
        ''' </summary>
        Public Overloads Sub ZpmRkvWsPinsStatusAsync(ByVal ZpmRkvWsPinsStatus1 As ZpmRkvWsPinsStatus, ByVal userState As Object)
            If (Me.ZpmRkvWsPinsStatusOperationCompleted Is Nothing) Then
                Me.ZpmRkvWsPinsStatusOperationCompleted = AddressOf Me.OnZpmRkvWsPinsStatusOperationCompleted
            End If
            ' The stored delegate OnZpmRkvWsPinsStatusOperationCompleted is the callback the base
            ' class runs when the response or error arrives.
            Me.InvokeAsync("ZpmRkvWsPinsStatus", New Object() {ZpmRkvWsPinsStatus1}, Me.ZpmRkvWsPinsStatusOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Turns the base completion argument into ZpmRkvWsPinsStatusCompletedEventArgs; nothing is
        ''' raised when the event has no subscribers.
        ''' </summary>
        Private Sub OnZpmRkvWsPinsStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.ZpmRkvWsPinsStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ZpmRkvWsPinsStatusCompleted(Me, New ZpmRkvWsPinsStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Hides the base method only to expose it on this type; it cancels the pending Async
        ''' request registered under the same userState, and that request's completion event then
        ''' arrives with Cancelled set.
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
        ''' Serialized as the IsRundgang child of the ZpmRkvWsPinsCreate body element; when left
        ''' Nothing the element is omitted from the request.
        ''' </summary>
        Private isRundgangField As ZpmRkvWsRundgang
        
        ''' <summary>
        ''' Sent as an ItPins element wrapping one item element per pin. For example, an array of
        ''' three pins where the middle entry is Nothing produces two item elements, because items
        ''' are declared non-nullable and null entries are skipped.
        ''' </summary>
        Private itPinsField() As ZpmRkvWsPin
        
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
        ''' The array attributes control the wire shape: ItPins is the container element name and
        ''' each entry is written as an unqualified item element, not as ZpmRkvWsPin.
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
        ''' All six values are plain strings, so the serializer does no format checking; any length
        ''' or content limits are enforced only by the server.
        ''' </summary>
        Private rgidField As String
        
        Private rgtextField As String
        
        Private tplnrField As String
        
        Private aduserField As String
        
        Private rgltextField As String

        ''' <summary>
        ''' Its property is declared between Tplnr and Aduser, and the serializer writes elements in
        ''' property declaration order, so the request carries TRANSFER_TYPE before Aduser.
        ''' </summary>
        Private TRANSFER_TYPEField As String
        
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
        
        ''' <summary>
        ''' Unlike the other properties, its element name on the wire is the all-capitals
        ''' TRANSFER_TYPE, because the attribute gives no ElementName and the property name is used
        ''' as written.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property TRANSFER_TYPE() As String
            Get
                Return Me.TRANSFER_TYPEField
            End Get
            Set
                Me.TRANSFER_TYPEField = value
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
    Partial Public Class ZpmRkvIf01
        
        ''' <summary>
        ''' Each of the fifteen values is a string and maps to an unqualified element named after
        ''' its property; a missing element leaves the field Nothing after deserialization.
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
        ''' Created and Changed are kept as raw text; the serializer does not parse them into date
        ''' values, so callers must parse them in whatever format the server sends.
        ''' </summary>
        Private createdField As String
        
        Private changedField As String
        
        Private qmnumField As String
        
        Private manumField As String
        
        ''' <summary>
        ''' Pinstat and Errtext are also plain text; nothing in this class interprets or validates
        ''' their values.
        ''' </summary>
        Private pinstatField As String
        
        Private errtextField As String
        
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
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Partial Public Class Bapiret2
        
        ''' <summary>
        ''' Fields map one-to-one to same-named properties, except systemField, which has no
        ''' property and so is never serialized or filled.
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
        ''' Row is the only value-type member, so it is always written; an unset instance sends Row
        ''' as 0, and a response that omits Row also leaves 0.
        ''' </summary>
        Private rowField As Integer
        
        Private fieldField As String
        
        Private systemField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Type() As String
            Get
                Return Me.typeField
            End Get
            Set
                Me.typeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Id() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Number() As String
            Get
                Return Me.numberField
            End Get
            Set
                Me.numberField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LogNo() As String
            Get
                Return Me.logNoField
            End Get
            Set
                Me.logNoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LogMsgNo() As String
            Get
                Return Me.logMsgNoField
            End Get
            Set
                Me.logMsgNoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MessageV1() As String
            Get
                Return Me.messageV1Field
            End Get
            Set
                Me.messageV1Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MessageV2() As String
            Get
                Return Me.messageV2Field
            End Get
            Set
                Me.messageV2Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MessageV3() As String
            Get
                Return Me.messageV3Field
            End Get
            Set
                Me.messageV3Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MessageV4() As String
            Get
                Return Me.messageV4Field
            End Get
            Set
                Me.messageV4Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Parameter() As String
            Get
                Return Me.parameterField
            End Get
            Set
                Me.parameterField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Integer parsing happens during deserialization, so a Row element whose text is not a
        ''' valid integer makes the whole response fail to read.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Row() As Integer
            Get
                Return Me.rowField
            End Get
            Set
                Me.rowField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Field() As String
            Get
                Return Me.fieldField
            End Get
            Set
                Me.fieldField = value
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
        ''' One element of the ItPins array in the create request; every member is an optional
        ''' string that is left out of the XML when Nothing.
        ''' </summary>
        Private pinField As String
        
        Private pinidField As String
        
        Private pintextField As String
        
        Private deeplinkField As String
        
        ''' <summary>
        ''' Despite its capitalised field name, Priority serializes like the other members: the
        ''' element name comes from the property, and the value goes out as free text.
        ''' </summary>
        Private PriorityField as String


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
        Public Property Pinid() As String
            Get
                Return Me.pinidField
            End Get
            Set
                Me.pinidField = value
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
        Public Property Priority() As String
            Get
                Return Me.PriorityField
            End Get
            Set
                Me.PriorityField = value
            End Set
        End Property
        
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Partial Public Class ZpmRkvWsPinsStatus
        
        ''' <summary>
        ''' The only member of the status request body, written as an unqualified IvRgid element
        ''' inside ZpmRkvWsPinsStatus; if it is Nothing the body element is sent empty.
        ''' </summary>
        Private ivRgidField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property IvRgid() As String
            Get
                Return Me.ivRgidField
            End Get
            Set
                Me.ivRgidField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ZpmRkvWsPinsCreateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the raw results array from the base completion; element 0 is the response object
        ''' when the call succeeded.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend scope means only code in the same assembly, such as the proxy's completion
        ''' handler, can build these args.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Reading Result on a failed or cancelled call throws instead of returning Nothing, so
        ''' handlers should check Error and Cancelled first.
        ''' </summary>
        Public ReadOnly Property Result() As ZpmRkvWsPinsCreateResponse
            Get
                ' Throws a TargetInvocationException wrapping Error when it is set, or an
                ' InvalidOperationException when the call was cancelled; the cast below runs only
                ' after both checks pass.
                MyBase.RaiseExceptionIfNecessary
                Return CType(Me.results(0),ZpmRkvWsPinsCreateResponse)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ZpmRkvWsPinsStatusCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same role as in the create args: this array holds the deserialized status response at
        ''' index 0.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Passes the error, cancel flag and userState to the base class, which exposes them as
        ''' Error, Cancelled and UserState.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Gives typed access to the status response; like the create variant, it enforces the
        ''' error and cancel checks before returning.
        ''' </summary>
        Public ReadOnly Property Result() As ZpmRkvWsPinsStatusResponse
            Get
                ' Ensures a failed or cancelled status call throws here rather than returning a
                ' missing response, so results(0) is only read on success.
                MyBase.RaiseExceptionIfNecessary
                Return CType(Me.results(0),ZpmRkvWsPinsStatusResponse)
            End Get
        End Property
    End Class
    
End Namespace
