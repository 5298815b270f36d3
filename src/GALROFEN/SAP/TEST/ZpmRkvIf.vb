' Holds the message types and asynchronous result wrappers for a SOAP client of the
' urn:sap-com:document:sap:soap:functions:mc-style service. ZpmRkvIf01, Bapiret2 and ZpmRkvWsPin
' are plain property bags over private fields; XmlSerializer reads and writes them only through
' their public properties, so each property becomes an unqualified child element named after it.
' ZpmRkvWsPinsStatus wraps a single IvRgid value. The three CompletedEventArgs classes are
' returned when an asynchronous call ends; their Result property rethrows any stored error or
' cancellation, then casts the first results slot to the matching response type.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace GALROFEN.SAP.TEST
    
    ''' <summary>
    ''' The class attributes do the wiring: XmlType puts the type in the service namespace so its
    ''' XML matches the schema, Serializable also allows binary serialization, DesignerCategory
    ''' "code" stops the IDE from opening a designer for it, and DebuggerStepThrough makes the
    ''' debugger step over the accessors below.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Public Class ZpmRkvIf01
        
        ''' <summary>
        ''' Every backing field is a String with no initial value, so an element missing from a
        ''' received message leaves its property Nothing rather than an empty string; callers need
        ''' to check for Nothing before using it.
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
        
        Private createdField As String
        
        Private changedField As String
        
        Private qmnumField As String
        
        Private manumField As String
        
        Private pinstatField As String
        
        Private errtextField As String
        
        ''' <summary>
        ''' Keep the properties below in their current order: XmlSerializer writes child elements in
        ''' declaration order, so moving one changes the element sequence sent to the service.
        ''' </summary>
        Private pinidField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Mandt() As String
            Get
                ' Each accessor only reads or writes its backing field, with no trimming, padding
                ' or validation, so text goes to and from the wire exactly as stored.
                Return Me.mandtField
            End Get
            Set
                ' Assigning Nothing makes XmlSerializer leave the Mandt element out of the
                ' outgoing message, because the attribute does not mark it nillable; an empty
                ' string produces an empty element instead.
                Me.mandtField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Rgid() As String
            Get
                ' Rgid is plain text, like IvRgid on ZpmRkvWsPinsStatus, so a value read here can
                ' be passed there without conversion.
                Return Me.rgidField
            End Get
            Set
                Me.rgidField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Pin() As String
            Get
                ' Pin, Pintext, Deeplink and Pinid also appear on ZpmRkvWsPin; the two classes
                ' share no base type, so moving values between them means copying each property by
                ' hand.
                Return Me.pinField
            End Get
            Set
                Me.pinField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Rgtext() As String
            Get
                Return Me.rgtextField
            End Get
            Set
                Me.rgtextField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Rgltext() As String
            Get
                Return Me.rgltextField
            End Get
            Set
                Me.rgltextField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Tplnr() As String
            Get
                Return Me.tplnrField
            End Get
            Set
                Me.tplnrField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Pintext() As String
            Get
                Return Me.pintextField
            End Get
            Set
                Me.pintextField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Deeplink() As String
            Get
                Return Me.deeplinkField
            End Get
            Set
                Me.deeplinkField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Aduser() As String
            Get
                Return Me.aduserField
            End Get
            Set
                Me.aduserField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Created() As String
            Get
                ' Created and Changed are kept as raw strings and nothing here parses them, so
                ' sorting or comparing them works on the text, not on a date value.
                Return Me.createdField
            End Get
            Set
                Me.createdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Changed() As String
            Get
                Return Me.changedField
            End Get
            Set
                Me.changedField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Qmnum() As String
            Get
                Return Me.qmnumField
            End Get
            Set
                Me.qmnumField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Manum() As String
            Get
                Return Me.manumField
            End Get
            Set
                Me.manumField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Pinstat() As String
            Get
                Return Me.pinstatField
            End Get
            Set
                Me.pinstatField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Errtext() As String
            Get
                Return Me.errtextField
            End Get
            Set
                Me.errtextField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Pinid() As String
            Get
                Return Me.pinidField
            End Get
            Set
                ' XmlSerializer only fills properties that have a public setter, so making any of
                ' these read-only would stop that element from being read out of a response.
                Me.pinidField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.SerializableAttribute()>  _
    Public Class Bapiret2
        
        ''' <summary>
        ''' Holds one row of a return message, with the same serialization setup as ZpmRkvIf01;
        ''' Type, Id, Number and the four MessageV slots are separate strings that this class never
        ''' combines into Message.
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
        ''' Row is the only non-string member: an Integer defaults to 0, so a message without a Row
        ''' element and one with Row set to 0 read back the same, and unlike the strings, Row is
        ''' always written out, as 0 when unset.
        ''' </summary>
        Private rowField As Integer
        
        Private fieldField As String
        
        Private systemField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Type() As String
            Get
                Return Me.typeField
            End Get
            Set
                Me.typeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Id() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Number() As String
            Get
                Return Me.numberField
            End Get
            Set
                Me.numberField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LogNo() As String
            Get
                Return Me.logNoField
            End Get
            Set
                Me.logNoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LogMsgNo() As String
            Get
                Return Me.logMsgNoField
            End Get
            Set
                Me.logMsgNoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MessageV1() As String
            Get
                Return Me.messageV1Field
            End Get
            Set
                Me.messageV1Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MessageV2() As String
            Get
                Return Me.messageV2Field
            End Get
            Set
                Me.messageV2Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MessageV3() As String
            Get
                Return Me.messageV3Field
            End Get
            Set
                Me.messageV3Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MessageV4() As String
            Get
                Return Me.messageV4Field
            End Get
            Set
                Me.messageV4Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Parameter() As String
            Get
                Return Me.parameterField
            End Get
            Set
                Me.parameterField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Row() As Integer
            Get
                Return Me.rowField
            End Get
            Set
                Me.rowField = value
            End Set
        End Property
        
        '''<remarks/>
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
    
    '''<remarks/>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.SerializableAttribute()>  _
    Public Class ZpmRkvWsPin
        
        ''' <summary>
        ''' A smaller record holding only the four Pin-related strings; it uses the same namespace
        ''' and unqualified element form as ZpmRkvIf01, so matching element names map to properties
        ''' of the same names.
        ''' </summary>
        Private pinField As String
        
        Private pintextField As String
        
        Private deeplinkField As String
        
        Private pinidField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Pin() As String
            Get
                Return Me.pinField
            End Get
            Set
                Me.pinField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Pintext() As String
            Get
                Return Me.pintextField
            End Get
            Set
                Me.pintextField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Deeplink() As String
            Get
                Return Me.deeplinkField
            End Get
            Set
                Me.deeplinkField = value
            End Set
        End Property
        
        '''<remarks/>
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
    
    '''<remarks/>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style", AnonymousType:=true),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.SerializableAttribute()>  _
    Public Class ZpmRkvWsPinsStatus
        
        ''' <summary>
        ''' AnonymousType:=true means the schema defines this type inline in its element rather than
        ''' as a named type, so XmlSerializer writes no xsi:type name for it; IvRgid is its only
        ''' content.
        ''' </summary>
        Private ivRgidField As String
        
        '''<remarks/>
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
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ZpmRkvWsPinsCreateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' This array is filled when the call ends; slot 0 holds the response object, and any
        ''' further slots are not exposed by this class.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend limits construction to code in the same assembly; exception and cancelled go to
        ''' the base class, which Result checks before it touches results.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As ZpmRkvWsPinsCreateResponse
            Get
                ' RaiseExceptionIfNecessary throws a TargetInvocationException wrapping Error when
                ' the call failed, or an InvalidOperationException when it was cancelled, so a
                ' handler should check Error and Cancelled before reading Result.
                Me.RaiseExceptionIfNecessary
                ' CType throws InvalidCastException if slot 0 holds a different type, and an empty
                ' array fails with IndexOutOfRangeException; after a failed call this line is
                ' never reached, because the check above throws first.
                Return CType(Me.results(0),ZpmRkvWsPinsCreateResponse)
            End Get
        End Property
        
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ZpmRkvWsPinsStatusMultiCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same pattern as ZpmRkvWsPinsCreateCompletedEventArgs, but the first slot is typed as
        ''' ZpmRkvWsPinsStatusMultiResponse.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As ZpmRkvWsPinsStatusMultiResponse
            Get
                ' Reading Result twice repeats both the check and the cast; because the response
                ' is a reference type, the same object is returned each time, not a copy.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),ZpmRkvWsPinsStatusMultiResponse)
            End Get
        End Property
        
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ZpmRkvWsPinsStatusCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Third wrapper of the same shape, this time for ZpmRkvWsPinsStatusResponse.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As ZpmRkvWsPinsStatusResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' Example: after a successful call with results = {response}, Result returns that
                ' response; after a call with Error set, the line above throws and this cast never
                ' runs.
                Return CType(Me.results(0),ZpmRkvWsPinsStatusResponse)
            End Get
        End Property
        
    End Class
    
End Namespace
