' Two address kinds, ECNumber and Other, which XmlSerializer writes and reads by member name in
' this type's XML namespace.
Imports System
Imports System.Xml.Serialization

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")> _
<System.SerializableAttribute()> _
<System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.ebutilities.at/schemata/customerprocesses/consumptionrecord/01p21", _
IncludeInSchema:=True)> _
Public Enum AddressType

    '''<remarks/>
    ECNumber

    '''<remarks/>
    Other

End Enum
