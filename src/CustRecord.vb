Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.ebutilities.at/schemata/customerprocesses/consumptionrecord/01p21"),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.ebutilities.at/schemata/customerprocesses/consumptionrecord/01p21", IsNullable:=False)>  _
Public Class ConsumptionRecord

    ''' <summary>
    ''' The root element is ConsumptionRecord in the consumptionrecord 01p21 namespace. Its
    ''' children are written in declaration order: MarketParticipantDirectory, then
    ''' ProcessDirectory.
    ''' </summary>
    Private marketParticipantDirectoryField As ConsumptionRecordMarketParticipantDirectory

    ''' <summary>
    ''' Written as the ProcessDirectory child element; when this is Nothing, XmlSerializer leaves
    ''' the element out of the output entirely.
    ''' </summary>
    Private processDirectoryField As ConsumptionRecordProcessDirectory

    '''<remarks/>
    Public Property MarketParticipantDirectory() As ConsumptionRecordMarketParticipantDirectory
        Get
            ' Returns the stored instance itself, so changes made through the returned object show
            ' up in this record.
            Return Me.marketParticipantDirectoryField
        End Get
        Set(ByVal value As ConsumptionRecordMarketParticipantDirectory)
            ' No checks are made here, so Nothing or a directory shared with another record is
            ' stored as given.
            Me.marketParticipantDirectoryField = value
        End Set
    End Property

    '''<remarks/>
    Public Property ProcessDirectory() As ConsumptionRecordProcessDirectory
        Get
            ' Returns the stored instance, so callers that change the returned directory change
            ' this record.
            Return Me.processDirectoryField
        End Get
        Set(ByVal value As ConsumptionRecordProcessDirectory)
            ' Any value is accepted without checks; a Nothing here means the ProcessDirectory
            ' element is dropped when the record is written.
            Me.processDirectoryField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ebutilities.at/schemata/customerprocesses/consumptionrecord/01p21")>  _
Public Class ConsumptionRecordMarketParticipantDirectory
    Inherits MarketParticipantDirectory

    ''' <summary>
    ''' XmlSerializer writes the members inherited from MarketParticipantDirectory before
    ''' MessageCode.
    ''' </summary>
    Private messageCodeField As String

    ''' <summary>
    ''' Because of the XmlAttribute on SchemaVersion, this value goes into the
    ''' MarketParticipantDirectory start tag rather than into a child element.
    ''' </summary>
    Private schemaVersionField As ConsumptionRecordVersion

    '''<remarks/>
    Public Property MessageCode() As String
        Get
            ' The string is returned as stored, with no trimming or check against any list of
            ' codes.
            Return Me.messageCodeField
        End Get
        Set(ByVal value As String)
            ' Stored as given; Nothing makes XmlSerializer omit the MessageCode element.
            Me.messageCodeField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property SchemaVersion() As ConsumptionRecordVersion
        Get
            ' Read back from the SchemaVersion attribute of the MarketParticipantDirectory element
            ' when the record is deserialized.
            Return Me.schemaVersionField
        End Get
        Set(ByVal value As ConsumptionRecordVersion)
            ' No checks are made here, so the stored value is written out as the attribute
            ' unchanged.
            Me.schemaVersionField = value
        End Set
    End Property
End Class
