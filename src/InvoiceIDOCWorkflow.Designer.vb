<System.Serializable(),
 System.CodeDom.Compiler.GeneratedCode("xsd", "4.7.2046.0"),
 System.Diagnostics.DebuggerStepThrough(),
 System.ComponentModel.DesignerCategory("code"),
 System.Xml.Serialization.XmlType(AnonymousType:=True),
 System.Xml.Serialization.XmlRoot([Namespace]:="", IsNullable:=False)>
Public Class INVOIC02

    Private itemsField() As INVOIC02IDOC

    <System.Xml.Serialization.XmlElement("IDOC", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property Items() As INVOIC02IDOC()
        Get
            Return Me.itemsField
        End Get
        Set(ByVal value As INVOIC02IDOC())
            Me.itemsField = value
        End Set
    End Property
End Class


<System.Serializable(),
 System.CodeDom.Compiler.GeneratedCode("xsd", "4.7.2046.0"),
 System.Diagnostics.DebuggerStepThrough(),
 System.ComponentModel.DesignerCategory("code"),
 System.Xml.Serialization.XmlType(AnonymousType:=True)>
Public Class INVOIC02IDOC

    Private eDI_DC40Field() As INVOIC02IDOCEDI_DC40

    Private e1EDK01Field() As INVOIC02IDOCE1EDK01

    Private e1EDK02Field() As INVOIC02IDOCE1EDK02

    Private e1EDS01Field() As INVOIC02IDOCE1EDS01

    Private bEGINField As String

    <System.Xml.Serialization.XmlElement("EDI_DC40", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property EDI_DC40() As INVOIC02IDOCEDI_DC40()
        Get
            Return Me.eDI_DC40Field
        End Get
        Set(ByVal value As INVOIC02IDOCEDI_DC40())
            Me.eDI_DC40Field = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement("E1EDK01", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property E1EDK01() As INVOIC02IDOCE1EDK01()
        Get
            Return Me.e1EDK01Field
        End Get
        Set(ByVal value As INVOIC02IDOCE1EDK01())
            Me.e1EDK01Field = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement("E1EDK02", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property E1EDK02() As INVOIC02IDOCE1EDK02()
        Get
            Return Me.e1EDK02Field
        End Get
        Set(ByVal value As INVOIC02IDOCE1EDK02())
            Me.e1EDK02Field = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement("E1EDS01", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property E1EDS01() As INVOIC02IDOCE1EDS01()
        Get
            Return Me.e1EDS01Field
        End Get
        Set(ByVal value As INVOIC02IDOCE1EDS01())
            Me.e1EDS01Field = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute()>
    Public Property BEGIN() As String
        Get
            Return Me.bEGINField
        End Get
        Set(ByVal value As String)
            Me.bEGINField = value
        End Set
    End Property
End Class

<System.Serializable(),
 System.CodeDom.Compiler.GeneratedCode("xsd", "4.7.2046.0"),
 System.Diagnostics.DebuggerStepThrough(),
 System.ComponentModel.DesignerCategory("code"),
 System.Xml.Serialization.XmlType(AnonymousType:=True)>
Public Class INVOIC02IDOCEDI_DC40

    Private tABNAMField As String

    Private mANDTField As String

    Private dOCNUMField As String

    Private dOCRELField As String

    Private sTATUSField As String

    Private dIRECTField As String

    Private oUTMODField As String

    Private iDOCTYPField As String

    Private mESTYPField As String

    Private sNDPORField As String

    Private sNDPRTField As String

    Private sNDPRNField As String

    Private rCVPORField As String

    Private rCVPRTField As String

    Private rCVPFCField As String

    Private rCVPRNField As String

    Private cREDATField As String

    Private cRETIMField As String

    Private sERIALField As String

    Private sEGMENTField As String

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property TABNAM() As String
        Get
            Return Me.tABNAMField
        End Get
        Set(ByVal value As String)
            Me.tABNAMField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property MANDT() As String
        Get
            Return Me.mANDTField
        End Get
        Set(ByVal value As String)
            Me.mANDTField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property DOCNUM() As String
        Get
            Return Me.dOCNUMField
        End Get
        Set(ByVal value As String)
            Me.dOCNUMField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property DOCREL() As String
        Get
            Return Me.dOCRELField
        End Get
        Set(ByVal value As String)
            Me.dOCRELField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property STATUS() As String
        Get
            Return Me.sTATUSField
        End Get
        Set(ByVal value As String)
            Me.sTATUSField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property DIRECT() As String
        Get
            Return Me.dIRECTField
        End Get
        Set(ByVal value As String)
            Me.dIRECTField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property OUTMOD() As String
        Get
            Return Me.oUTMODField
        End Get
        Set(ByVal value As String)
            Me.oUTMODField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property IDOCTYP() As String
        Get
            Return Me.iDOCTYPField
        End Get
        Set(ByVal value As String)
            Me.iDOCTYPField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property MESTYP() As String
        Get
            Return Me.mESTYPField
        End Get
        Set(ByVal value As String)
            Me.mESTYPField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property SNDPOR() As String
        Get
            Return Me.sNDPORField
        End Get
        Set(ByVal value As String)
            Me.sNDPORField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property SNDPRT() As String
        Get
            Return Me.sNDPRTField
        End Get
        Set(ByVal value As String)
            Me.sNDPRTField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property SNDPRN() As String
        Get
            Return Me.sNDPRNField
        End Get
        Set(ByVal value As String)
            Me.sNDPRNField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property RCVPOR() As String
        Get
            Return Me.rCVPORField
        End Get
        Set(ByVal value As String)
            Me.rCVPORField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property RCVPRT() As String
        Get
            Return Me.rCVPRTField
        End Get
        Set(ByVal value As String)
            Me.rCVPRTField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property RCVPFC() As String
        Get
            Return Me.rCVPFCField
        End Get
        Set(ByVal value As String)
            Me.rCVPFCField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property RCVPRN() As String
        Get
            Return Me.rCVPRNField
        End Get
        Set(ByVal value As String)
            Me.rCVPRNField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property CREDAT() As String
        Get
            Return Me.cREDATField
        End Get
        Set(ByVal value As String)
            Me.cREDATField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property CRETIM() As String
        Get
            Return Me.cRETIMField
        End Get
        Set(ByVal value As String)
            Me.cRETIMField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property SERIAL() As String
        Get
            Return Me.sERIALField
        End Get
        Set(ByVal value As String)
            Me.sERIALField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute()>
    Public Property SEGMENT() As String
        Get
            Return Me.sEGMENTField
        End Get
        Set(ByVal value As String)
            Me.sEGMENTField = value
        End Set
    End Property
End Class

<System.Serializable(),
 System.CodeDom.Compiler.GeneratedCode("xsd", "4.7.2046.0"),
 System.Diagnostics.DebuggerStepThrough(),
 System.ComponentModel.DesignerCategory("code"),
 System.Xml.Serialization.XmlType(AnonymousType:=True)>
Public Class INVOIC02IDOCE1EDK01

    Private cURCYField As String

    Private wKURSField As String

    Private zTERMField As String

    Private kUNDEUINRField As String

    Private eIGENUINRField As String

    Private bSARTField As String

    Private bELNRField As String

    Private gEWEIField As String

    Private fKART_RLField As String

    Private rECIPNT_NOField As String

    Private fKTYPField As String

    Private sEGMENTField As String

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property CURCY() As String
        Get
            Return Me.cURCYField
        End Get
        Set(ByVal value As String)
            Me.cURCYField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property WKURS() As String
        Get
            Return Me.wKURSField
        End Get
        Set(ByVal value As String)
            Me.wKURSField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property ZTERM() As String
        Get
            Return Me.zTERMField
        End Get
        Set(ByVal value As String)
            Me.zTERMField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property KUNDEUINR() As String
        Get
            Return Me.kUNDEUINRField
        End Get
        Set(ByVal value As String)
            Me.kUNDEUINRField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property EIGENUINR() As String
        Get
            Return Me.eIGENUINRField
        End Get
        Set(ByVal value As String)
            Me.eIGENUINRField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property BSART() As String
        Get
            Return Me.bSARTField
        End Get
        Set(ByVal value As String)
            Me.bSARTField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property BELNR() As String
        Get
            Return Me.bELNRField
        End Get
        Set(ByVal value As String)
            Me.bELNRField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property GEWEI() As String
        Get
            Return Me.gEWEIField
        End Get
        Set(ByVal value As String)
            Me.gEWEIField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property FKART_RL() As String
        Get
            Return Me.fKART_RLField
        End Get
        Set(ByVal value As String)
            Me.fKART_RLField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property RECIPNT_NO() As String
        Get
            Return Me.rECIPNT_NOField
        End Get
        Set(ByVal value As String)
            Me.rECIPNT_NOField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property FKTYP() As String
        Get
            Return Me.fKTYPField
        End Get
        Set(ByVal value As String)
            Me.fKTYPField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute()>
    Public Property SEGMENT() As String
        Get
            Return Me.sEGMENTField
        End Get
        Set(ByVal value As String)
            Me.sEGMENTField = value
        End Set
    End Property
End Class

<System.Serializable(),
 System.CodeDom.Compiler.GeneratedCode("xsd", "4.7.2046.0"),
 System.Diagnostics.DebuggerStepThrough(),
 System.ComponentModel.DesignerCategory("code"),
 System.Xml.Serialization.XmlType(AnonymousType:=True)>
Public Class INVOIC02IDOCE1EDK02

    Private qUALFField As String

    Private bELNRField As String

    Private dATUMField As String

    Private sEGMENTField As String

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property QUALF() As String
        Get
            Return Me.qUALFField
        End Get
        Set(ByVal value As String)
            Me.qUALFField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property BELNR() As String
        Get
            Return Me.bELNRField
        End Get
        Set(ByVal value As String)
            Me.bELNRField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property DATUM() As String
        Get
            Return Me.dATUMField
        End Get
        Set(ByVal value As String)
            Me.dATUMField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute()>
    Public Property SEGMENT() As String
        Get
            Return Me.sEGMENTField
        End Get
        Set(ByVal value As String)
            Me.sEGMENTField = value
        End Set
    End Property
End Class

<System.Serializable(),
 System.CodeDom.Compiler.GeneratedCode("xsd", "4.7.2046.0"),
 System.Diagnostics.DebuggerStepThrough(),
 System.ComponentModel.DesignerCategory("code"),
 System.Xml.Serialization.XmlType(AnonymousType:=True)>
Public Class INVOIC02IDOCE1EDS01

    Private sUMIDField As String

    Private sUMMEField As String

    Private wAERQField As String

    Private sEGMENTField As String

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property SUMID() As String
        Get
            Return Me.sUMIDField
        End Get
        Set(ByVal value As String)
            Me.sUMIDField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property SUMME() As String
        Get
            Return Me.sUMMEField
        End Get
        Set(ByVal value As String)
            Me.sUMMEField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
    Public Property WAERQ() As String
        Get
            Return Me.wAERQField
        End Get
        Set(ByVal value As String)
            Me.wAERQField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute()>
    Public Property SEGMENT() As String
        Get
            Return Me.sEGMENTField
        End Get
        Set(ByVal value As String)
            Me.sEGMENTField = value
        End Set
    End Property
End Class
