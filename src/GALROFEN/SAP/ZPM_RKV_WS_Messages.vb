' Request and response messages of the ZPM_RKV_WS proxies (GALROFEN.SAP, .PinStatus, .TEST) that
' their generated files name but do not hold: the bodies of ZpmRkvWsPinsCreate/ZpmRkvWsPinsStatus/
' ZpmRkvWsPinsStatusMulti replies (EtReturn messages, EtZpmRkvIf01 pin rows) and the multi request
' (ItRgid), in the same XmlSerializer shape as the rest of the proxies.
Option Strict Off
Option Explicit On

Namespace GALROFEN.SAP
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Partial Public Class ZpmRkvWsPinsCreateResponse
        
        ''' <summary>
        ''' Holds the EtReturn messages of the create reply; it stays Nothing until the
        ''' XmlSerializer fills it or a caller sets it, and nothing here copies or checks the array.
        ''' </summary>
        Private etReturnField() As Bapiret2
        
        ''' <summary>
        ''' Pin rows of the create reply, kept apart from the messages; nothing ties the two arrays
        ''' together, so their lengths may differ and row i has no link to message i.
        ''' </summary>
        Private etZpmRkvIf01Field() As ZpmRkvIf01
        
        ''' <summary>
        ''' XmlArray makes EtReturn a wrapper element with one unqualified &lt;item&gt; child per
        ''' Bapiret2, written without a namespace. IsNullable:=false on the item skips a Nothing
        ''' entry on write instead of sending a nil item.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property EtReturn() As Bapiret2()
            Get
                ' Returns the stored array itself, so changing its elements changes this response
                ' object.
                Return Me.etReturnField
            End Get
            Set
                ' Replaces the reference. Assigning Nothing drops the EtReturn element from the
                ' serialized XML, because the wrapper element is not nullable by default.
                Me.etReturnField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Same wrapper-and-item shape as EtReturn. On reading, a reply without an EtZpmRkvIf01
        ''' element leaves this property Nothing, so callers check for Nothing before iterating.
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
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Partial Public Class ZpmRkvWsPinsStatusResponse
        
        ''' <summary>
        ''' The status reply carries pin rows only, with no EtReturn messages, so status failures
        ''' cannot be read from messages in this type.
        ''' </summary>
        Private etZpmRkvIf01Field() As ZpmRkvIf01
        
        ''' <summary>
        ''' The element name EtZpmRkvIf01 comes from the property name, because XmlArray gives none.
        ''' Renaming the property changes the XML this type reads and writes.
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

Namespace GALROFEN.SAP.PinStatus
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Partial Public Class ZpmRkvWsPinsStatus
        
        ''' <summary>
        ''' A single request identifier, sent as it stands; no trimming or length check happens
        ''' here.
        ''' </summary>
        Private ivRgidField As String
        
        ''' <summary>
        ''' XmlElement rather than XmlArray, so IvRgid is one child element whose text is the
        ''' string. A Nothing value leaves the element out of the request altogether.
        ''' </summary>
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
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Partial Public Class ZpmRkvWsPinsStatusMulti
        
        ''' <summary>
        ''' Identifiers for the multi request, written as one &lt;item&gt; inside ItRgid for each
        ''' ZpmRkvWsRgid.
        ''' </summary>
        Private itRgidField() As ZpmRkvWsRgid
        
        ''' <summary>
        ''' With IsNullable:=false on the items, Nothing entries are dropped on write. For example,
        ''' an array of 3 with one Nothing sends only 2 items.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property ItRgid() As ZpmRkvWsRgid()
            Get
                Return Me.itRgidField
            End Get
            Set
                Me.itRgidField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Partial Public Class ZpmRkvWsPinsStatusMultiResponse
        
        ''' <summary>
        ''' Rows for all requested identifiers arrive in one flat array; nothing here groups or
        ''' orders them by identifier.
        ''' </summary>
        Private etZpmRkvIf01Field() As ZpmRkvIf01
        
        ''' <summary>
        ''' Read and written like the single status reply's EtZpmRkvIf01, so code that walks one can
        ''' walk the other.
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
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Partial Public Class ZpmRkvWsPinsStatusResponse
        
        ''' <summary>
        ''' This is a distinct type from GALROFEN.SAP.ZpmRkvWsPinsStatusResponse, despite the same
        ''' name and XML shape. An instance of one cannot be assigned to the other, so code passing
        ''' data between the two namespaces must copy EtZpmRkvIf01.
        ''' </summary>
        Private etZpmRkvIf01Field() As ZpmRkvIf01
        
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
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ZpmRkvWsPinsCreateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The asynchronous call's results as handed to the constructor; Result reads only element
        ''' 0, so the reply must be first.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Declared Friend, so only code in this assembly builds one. The exception, cancelled flag
        ''' and user state go to AsyncCompletedEventArgs, which exposes them as Error, Cancelled and
        ''' UserState.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As ZpmRkvWsPinsCreateResponse
            Get
                ' Throws a TargetInvocationException wrapping Error when the call failed, or an
                ' InvalidOperationException when it was cancelled. Read Result only after checking
                ' Error and Cancelled, or inside a Try.
                Me.RaiseExceptionIfNecessary
                ' CType from Object throws InvalidCastException if element 0 is any other type; a
                ' Nothing element gives Nothing.
                Return CType(Me.results(0),ZpmRkvWsPinsCreateResponse)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ZpmRkvWsPinsStatusMultiCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same shape as the create event arguments above; only the type of element 0 differs.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As ZpmRkvWsPinsStatusMultiResponse
            Get
                ' The same check runs on every read of Result, not once, so a failed call throws
                ' each time Result is read.
                Me.RaiseExceptionIfNecessary
                ' Element 0 must be a ZpmRkvWsPinsStatusMultiResponse of this namespace, not one
                ' from GALROFEN.SAP.TEST.
                Return CType(Me.results(0),ZpmRkvWsPinsStatusMultiResponse)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ZpmRkvWsPinsStatusCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Results for the single-identifier status call; the array reference is stored as given,
        ''' not copied.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As ZpmRkvWsPinsStatusResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' Returns the PinStatus ZpmRkvWsPinsStatusResponse. It carries pin rows only, so
                ' there are no messages to inspect after a successful call.
                Return CType(Me.results(0),ZpmRkvWsPinsStatusResponse)
            End Get
        End Property
    End Class
    
End Namespace

Namespace GALROFEN.SAP.TEST
    
    ''' <summary>
    ''' A separate type in GALROFEN.SAP.TEST with the same XML shape as
    ''' GALROFEN.SAP.ZpmRkvWsPinsCreateResponse; values do not convert between the two.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Public Class ZpmRkvWsPinsCreateResponse
        
        ''' <summary>
        ''' Messages and pin rows stay independent here too, and either may be Nothing after
        ''' reading.
        ''' </summary>
        Private etReturnField() As Bapiret2
        
        Private etZpmRkvIf01Field() As ZpmRkvIf01
        
        ''' <summary>
        ''' Uses the same &lt;item&gt; wrapping and unqualified names as the GALROFEN.SAP type, so
        ''' both deserialize the same reply body.
        ''' </summary>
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
    
    ''' <summary>
    ''' The TEST copy of the multi request; it sends the ItRgid wrapper with one item per
    ''' identifier.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Public Class ZpmRkvWsPinsStatusMulti
        
        Private itRgidField() As ZpmRkvWsRgid
        
        ''' <summary>
        ''' Nothing entries are skipped on write, as in the PinStatus request; an empty array writes
        ''' an empty ItRgid element, and Nothing omits it.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property ItRgid() As ZpmRkvWsRgid()
            Get
                Return Me.itRgidField
            End Get
            Set
                Me.itRgidField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' The TEST multi reply holds only pin rows, in one flat array for all identifiers.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Public Class ZpmRkvWsPinsStatusMultiResponse
        
        Private etZpmRkvIf01Field() As ZpmRkvIf01
        
        ''' <summary>
        ''' A missing EtZpmRkvIf01 element leaves the property Nothing rather than an empty array.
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
    
    ''' <summary>
    ''' The TEST status reply has the same XML shape as the PinStatus one but is a separate type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="urn:sap-com:document:sap:soap:functions:mc-style")>  _
    Public Class ZpmRkvWsPinsStatusResponse
        
        Private etZpmRkvIf01Field() As ZpmRkvIf01
        
        ''' <summary>
        ''' Each &lt;item&gt; becomes one ZpmRkvIf01, and the array keeps the order of the items in
        ''' the reply.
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
