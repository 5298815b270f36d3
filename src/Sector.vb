''' <summary>
''' Two sector codes. XmlEnumAttribute maps Item01 and Item02 to the XML text "01" and "02", so the
''' member names never appear in XML.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")> _
<System.SerializableAttribute()> _
<System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.ebutilities.at/schemata/customerprocesses/consumptionrecord/01p21", IncludeInSchema:=True)> _
Public Enum Sector

    '''<remarks/>
    <System.Xml.Serialization.XmlEnumAttribute("01")> _
    Item01


    '''<remarks/>
    <System.Xml.Serialization.XmlEnumAttribute("02")> _
    Item02

End Enum
