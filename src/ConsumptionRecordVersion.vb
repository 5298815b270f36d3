' The single record version; XmlEnumAttribute makes XmlSerializer write and read Item0121 as the
' text "01.21" rather than its member name.
Imports System
Imports System.Xml.Serialization

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")> _
<System.SerializableAttribute()> _
<System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.ebutilities.at/schemata/customerprocesses/consumptionrecord/01p21", _
IncludeInSchema:=True)> _
Public Enum ConsumptionRecordVersion

    '''<remarks/>
    <System.Xml.Serialization.XmlEnumAttribute("01.21")> _
    Item0121
End Enum
