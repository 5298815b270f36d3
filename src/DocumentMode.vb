' Two document modes, PROD and SIMU, which XmlSerializer maps to and from XML text by member name.
Imports System.Xml.Serialization

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")> _
<System.SerializableAttribute()> _
<System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.ebutilities.at/schemata/customerprocesses/consumptionrecord/01p21", _
IncludeInSchema:=True)> _
Public Enum DocumentMode

    '''<remarks/>
    PROD

    '''<remarks/>
    SIMU
End Enum
